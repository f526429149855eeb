''' <summary>
''' Runs Form1 as the program does, a New Form1 under Application.Run on its own thread, plugs
''' stand-in terminals into it and reads its port list.
''' </summary>
Friend Class Reflasher
    Implements IDisposable

    Public Shared ReadOnly HexFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Hex")
    Public Shared ReadOnly TraceFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "IRIS USB Reflasher", "Diagnostics", "Trace-" + DateTime.Now.ToString("yyyyMMdd") + ".txt")
    Public Form As Form1
    Private ReadOnly ui As Thread
    Private ReadOnly terminals As New List(Of IrisTerminal)

    Shared Sub New()
        Directory.CreateDirectory(HexFolder)
        For Each name As String In {"T100 v3.9.0.0", "T100 v3.10.0.0", "EDGE_VS5300 v2.1.0.0", "T400 v4.9.0.0", "400NG v4.9.0.0", "HOME20 v19.15.0.0", "TDA7400 v4.9.0.0"}
            WriteHex(Path.Combine(HexFolder, name + ".hex"), 100)
        Next
        WriteHex(Path.Combine(HexFolder, "T200 v4.9.0.0.hex"), 100, badFirstRecord:=True)
    End Sub

    ''' <summary>Writes an Intel HEX file of 16-byte records, data varied by the record count.</summary>
    Public Shared Sub WriteHex(file As String, records As Integer, Optional badFirstRecord As Boolean = False)
        Dim text As New System.Text.StringBuilder
        For r As Integer = 0 To records - 1
            Dim bytes As New List(Of Integer) From {16, (r * 16) >> 8, (r * 16) And &HFF, 0}
            For i As Integer = 0 To 15
                bytes.Add((r * 7 + i + records) And &HFF)
            Next
            Dim check As Integer = (256 - (bytes.Sum() And &HFF)) And &HFF
            If badFirstRecord AndAlso r = 0 Then check = (check + 1) And &HFF
            bytes.Add(check)
            text.Append(":" + String.Concat(bytes.Select(Function(b) b.ToString("X2"))) + vbCrLf)
        Next
        text.Append(":00000001FF" + vbCrLf)
        IO.File.WriteAllText(file, text.ToString())
    End Sub

    Public Sub New()
        Dim loaded As New ManualResetEvent(False)
        ui = New Thread(Sub()
                            Form = New Form1()
                            AddHandler Form.Shown, Sub() loaded.Set()
                            Application.Run(Form)
                        End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        Assert.True(loaded.WaitOne(30000), "the window did not open")
    End Sub

    ''' <summary>Plugs in a stand-in terminal behind an adaptor named in the link.</summary>
    Public Function Plug(link As String, identification As String, build As String, Optional memoryId As String = "", Optional refuse As Boolean = False) As IrisTerminal
        Dim terminal As New IrisTerminal(link, identification, build, memoryId, refuse)
        terminal.Start()
        terminals.Add(terminal)
        Return terminal
    End Function

    Public Sub Unplug(terminal As IrisTerminal)
        terminal.Stop()
        terminals.Remove(terminal)
    End Sub

    Public Function OnUI(Of T)(read As Func(Of T)) As T
        Return CType(Form.Invoke(read), T)
    End Function

    Public Function Control(Of T As Windows.Forms.Control)(name As String) As T
        Return CType(Form.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>The Status and Progress of the port's row, or Nothing when it has none.</summary>
    Public Function Row(link As String) As String
        Return OnUI(Function()
                        For Each item As ListViewItem In Control(Of ListView)("ListViewPortStatus").Items
                            If item.Text = link Then Return item.SubItems(1).Text + " | " + item.SubItems(2).Text
                        Next
                        Return Nothing
                    End Function)
    End Function

    ''' <summary>Waits up to the limit for the condition; answers whether it came true.</summary>
    Public Shared Function Eventually(condition As Func(Of Boolean), Optional seconds As Double = 20) As Boolean
        Dim limit As DateTime = DateTime.Now.AddSeconds(seconds)
        While Not condition()
            If DateTime.Now > limit Then Return False
            Thread.Sleep(50)
        End While
        Return True
    End Function

    ''' <summary>Waits for the port's row to hold the text, and returns the row.</summary>
    Public Function RowWith(link As String, text As String, Optional seconds As Double = 20) As String
        Eventually(Function() If(Row(link), "").Contains(text), seconds)
        Return Row(link)
    End Function

    ''' <summary>Closes the window as a user does, which also writes the trace out.</summary>
    Public Sub Close()
        If ui.IsAlive Then Form.Invoke(New MethodInvoker(Sub() Form.Close()))
        ui.Join(30000)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each terminal In terminals.ToArray()
            Unplug(terminal)
        Next
        Close()
    End Sub
End Class
