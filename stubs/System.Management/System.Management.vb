' Stand-in for WMI (System.Management), which Mono does not implement: only the members that
' Form1's port scan calls. A "Win32_PnPEntity" query lists one entity per serial port of this
' machine, named by the port's own name (a device path such as "/dev/ttyUSB0" on Linux).

Public Class ManagementObjectSearcher
    Private ReadOnly queryString As String

    Public Sub New(queryString As String)
        Me.queryString = queryString
    End Sub

    Public Function [Get]() As ManagementObjectCollection
        Dim found As New List(Of ManagementObject)
        If queryString.Contains("Win32_PnPEntity") Then
            For Each portName As String In SerialPort.GetPortNames()
                Dim entity As New ManagementObject
                entity.Item("Name") = portName
                found.Add(entity)
            Next
        End If
        Return New ManagementObjectCollection(found)
    End Function
End Class

Public Class ManagementObjectCollection
    Implements IEnumerable

    Private ReadOnly objects As List(Of ManagementObject)

    Friend Sub New(objects As List(Of ManagementObject))
        Me.objects = objects
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return objects.GetEnumerator()
    End Function
End Class

Public Class ManagementObject
    Private ReadOnly properties As New Dictionary(Of String, Object)

    Default Public Property Item(propertyName As String) As Object
        Get
            Dim value As Object = Nothing
            properties.TryGetValue(propertyName, value)
            Return value
        End Get
        Set(value As Object)
            properties(propertyName) = value
        End Set
    End Property
End Class
