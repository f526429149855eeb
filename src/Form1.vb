' Finds USB serial adaptors whose device name contains one of three adaptor names. It opens each
' at 115200 baud and takes every attached unit through an AT-command dialogue that reads its build
' date, identification and build number, then picks the newest matching hex file from the Hex
' folder and streams it, with a 16-bit checksum, when the unit's firmware is older.
' TimerComPortScanning adds and removes ports, keeping a list view row, a PortStatus in PortsOpen
' and a PortControls in ComPorts for each one, all keyed by the full device name. SystemTimer
' calls ProcessPortTick for each PortsOpen entry, which copies that port's PortControls into the
' shared TmpPortControls field, advances the state machine and stores both structures back. Output
' and the logging helpers therefore act on whichever port is loaded at the time. The timers start
' only at the end of Form1_Load, after it has filled the model tables, opened the daily trace file
' and built FileList.
Imports System.Drawing.Text
Imports System.IO.Ports
Imports System.Resources
Imports System.Management
Imports System.Reflection
Imports System.IO
Public Class Form1

    ''' <summary>
    ''' Per-port dialogue state, held boxed in PortsOpen. As a Structure, every read from the list
    ''' is a copy, so a changed copy lasts only once it is stored back. Name is the full device
    ''' name, the same text as the list view row and as the matching PortControls.Name; ShortName is
    ''' the COM name cut from it.
    ''' </summary>
    Structure PortStatus
        Dim Name As String
        Dim ShortName As String
        ''' <summary>
        ''' Selects which case of ProcessPortTick's Select handles the next reply; only SENDING_HEX
        ''' also makes a tick send file data.
        ''' </summary>
        Dim CurrentState As ReflashStates
        Dim RxBuf As String
        ''' <summary>
        ''' Running sum of the Asc value of every char sent from the hex file, kept to 16 bits and
        ''' sent after the data in the B command.
        ''' </summary>
        Dim CheckSum As UInt16
        ''' <summary>
        ''' Set to 10 when storage is cleared and raised towards 100 as the file goes out.
        ''' LastProgress is the value last shown, so a reply during SENDING_HEX is handled only once
        ''' progress has moved.
        ''' </summary>
        Dim Progress As Byte
        Dim LastProgress As Byte
        Dim BuildDate As String
        Dim lock As Object
        ''' <summary>
        ''' Becomes True when the fix command is answered with OK, after which the branch that sends
        ''' it is skipped for this port.
        ''' </summary>
        Dim homeFix As Boolean
        Dim Sw As StreamWriter
        ''' <summary>
        ''' Raw ATI3 reply, kept until the ATI9 build number arrives and both are parsed together.
        ''' </summary>
        Dim IdentificationString As String
    End Structure

    ''' <summary>
    ''' Per-port I/O, held in ComPorts at the same index as its PortStatus in PortsOpen:
    ''' StartReflash adds the two together and the scan removes both at one index. SerialPort and
    ''' the reader are references, so every copy of the structure drives the same port and file.
    ''' </summary>
    Structure PortControls
        Dim Name As String
        Dim SerialPort As SerialPort
        Dim ds As StreamReader
        ''' <summary>
        ''' Largest number of chars sent per tick: 200 by default, 100 for types starting with 74,
        ''' and 50000 when the installed firmware is above 4.9, which is checked last and so wins.
        ''' </summary>
        Dim BufferSize As Integer
        ''' <summary>
        ''' Milliseconds slept before each block is read and sent.
        ''' </summary>
        Dim throttle As Integer
        ''' <summary>
        ''' Set to Slow, Fast or Unknown from the AT&amp;T188 reply. Until that reply arrives, an
        ''' NG, Duo or Solo type sends the query first.
        ''' </summary>
        Dim MemChip As String
        ''' <summary>
        ''' Starts at the file length and falls by the count read from each block; it decides the
        ''' size of the next block.
        ''' </summary>
        Dim FileSizeLeftToSend As Long
    End Structure

    ''' <summary>
    ''' Values a port moves through in ProcessPortTick. No case handles FAILED, so a port that gets
    ''' a Nak stays there and later replies are ignored.
    ''' </summary>
    Enum ReflashStates
        INIT_STRING_SENT
        WAIT_BUILD_DATE
        WAITING_IDENTIFICATION
        WAITING_BUILD_NUMBER
        WAITING_MEMIDENTIFICATION
        AWAITING_STORGAGE_CLEARED
        SENDING_HEX
        BURN_SENT
        AWIATING_DEFAULT_RESPONSE
        AWAITING_HOME_FIX_RESPONSE
        FAILED
    End Enum


    ''' <summary>
    ''' One boxed PortStatus per opened port; ComPorts holds the PortControls for the same port at
    ''' the same index.
    ''' </summary>
    Private PortsOpen As New ArrayList
    Private ComPorts As New ArrayList
    ''' <summary>
    ''' Throttle every port gets before the NG slow-memory rule may raise it to 20 ms.
    ''' </summary>
    Private throttling As Integer = 0
    ''' <summary>
    ''' Working copy of the PortControls for the port currently being processed. Output,
    ''' Diagnostic_Receive and the log error path all read it, so outside a tick it still holds the
    ''' last port handled.
    ''' </summary>
    Private TmpPortControls As New PortControls
    ''' <summary>
    ''' Trace files go in this folder under the roaming application data folder; Form1_Load creates
    ''' it when absent.
    ''' </summary>
    Dim Diagnostic_Directory = Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "IRIS USB Reflasher\Diagnostics")
    Dim Diagnostic_File = String.Empty
    ''' <summary>
    ''' Trace writer opened by Form1_Load in append mode. A StreamWriter buffers, so lines reach the
    ''' file as it flushes.
    ''' </summary>
    Dim Sw As StreamWriter
    ''' <summary>
    ''' Hex file paths after Form1_Load's passes: sorted, with every entry blanked to "" except the
    ''' last one for each model prefix.
    ''' </summary>
    Private FileList As String()
    ''' <summary>
    ''' Form-level, but written and read within the same WAITING_BUILD_NUMBER case, so one port's
    ''' value is used before another port's tick can replace it.
    ''' </summary>
    Dim BuildNumber As String
    Dim executingAssembly As [Assembly] = [Assembly].GetExecutingAssembly()
    ''' <summary>
    ''' Folder of the running assembly with its trailing backslash: for C:\App\x.exe, InStrRev gives
    ''' 7 and Substring(0, 7) gives C:\App\.
    ''' </summary>
    Dim myAssemblyPath As String = executingAssembly.Location.Substring(0, InStrRev(executingAssembly.Location, "\"))
    ''' <summary>
    ''' Upper bound, not a count: TARGETS has rows 0 to 78, and Form1_Load fills all 79.
    ''' </summary>
    Const TARGET_LIST_SIZE As Integer = 78
    ''' <summary>
    ''' Column 0 is the model text left after the identification string is stripped; column 1 is the
    ''' text searched for in hex file paths.
    ''' </summary>
    Dim TARGETS(TARGET_LIST_SIZE, 1) As String
    Const TYPE_LIST_SIZE As Integer = 13
    ''' <summary>
    ''' Column 0 is the label shown in ListViewVersions; column 1 is the text looked for in FileList
    ''' to find that label's file. Rows run from 0 to 13.
    ''' </summary>
    Dim TYPES(TYPE_LIST_SIZE, 1) As String

    ''' <summary>
    ''' Lists every PnP device, starts a reflash for each matching adaptor that has no row yet, and
    ''' tears down every row whose adaptor was not seen in this scan.
    ''' </summary>
    Private Sub TimerComPortScanning_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerComPortScanning.Tick

        Try
            ' Stops the timer for the length of the scan; it is restarted at the end only when the
            ' scan finishes without an exception.
            TimerComPortScanning.Enabled = False
            Dim moc As ManagementObjectCollection = Nothing
            ' Devices are matched by their display Name, which for a serial device carries its COM
            ' name in brackets.
            Dim objScr As New ManagementObjectSearcher("Select * from Win32_PnPEntity")
            Dim mo As ManagementObject
            Dim lvi As ListViewItem
            Dim ports As New ArrayList
            If objScr IsNot Nothing Then
                moc = objScr.Get
                If moc IsNot Nothing Then
                    For Each mo In moc
                        If mo.Item("Name") <> Nothing Then
                            Dim PortName As String = mo.Item("Name").ToString     ' PortName may have value like "Prolific USB-to-Serial Comm Port (COM5)" or "Communications Port (COM1)" or "Communications Port  (COM3)" 
                            ' For "Renbelia Adaptor (COM5)", InStr finds the bracket, Mid from the
                            ' next char gives "COM5)", and Trim(")") gives "COM5". The device is
                            ' taken only when that name is also a current serial port.
                            If PortName <> Nothing AndAlso (InStr(PortName, "Renbelia Adaptor") > 0 Or InStr(PortName, "Renbelia Adapter") > 0 Or InStr(PortName, "Telratix Adaptor") > 0) AndAlso My.Computer.Ports.SerialPortNames.Contains(Mid(PortName, InStr(PortName, "(COM", CompareMethod.Text) + 1).Trim(")")) Then
                                Dim tmp As ListViewItem = ListViewPortStatus.FindItemWithText(PortName)
                                ' Every adaptor seen in this scan, known or new, is collected so
                                ' the pass below can tell which rows are gone.
                                ports.Add(PortName)
                                If tmp Is Nothing Then
                                    ' we found a Renbelia Adaptor which we has no record of, so start it
                                    lvi = New ListViewItem
                                    lvi.Text = PortName
                                    ' Two empty subitems give UpdateStatusList the status and
                                    ' progress columns it writes; without them SubItems(1) throws
                                    ' and the update is lost.
                                    lvi.SubItems.Add("")
                                    lvi.SubItems.Add("")
                                    ListViewPortStatus.Items.Add(lvi)
                                    ' A port that fails to open keeps its row, so later scans find
                                    ' the row and do not try it again while the device stays
                                    ' present.
                                    StartReflash(PortName)
                                End If
                            End If
                        End If
                    Next
                    For Each lvint As ListViewItem In ListViewPortStatus.Items
                        ' An item not seen in this scan is missing, and its port is torn down.
                        Dim missing As Boolean = True
                        For Each Name As String In ports
                            If lvint.Text = Name Then
                                missing = False
                                Exit For
                            End If
                        Next
                        If missing Then
                            Dim port_name As String = lvint.Text
                            lvint.Remove()
                            ' Stays -1 when ComPorts has no entry for this name.
                            Dim i As Integer = -1
                            For Each tmpSp As PortControls In ComPorts
                                If tmpSp.Name = port_name Then
                                    i = ComPorts.IndexOf(tmpSp)
                                    Exit For
                                End If
                            Next
                            ' A port that failed to open has no entries to tear down.
                            If i < 0 Then Continue For
                            Try
                                ' Close is tried first, and Dispose is called only when Close
                                ' throws.
                                If CType(ComPorts(i), PortControls).SerialPort.IsOpen Then
                                    CType(ComPorts(i), PortControls).SerialPort.Close()
                                End If
                            Catch ex As Exception
                                CType(ComPorts(i), PortControls).SerialPort.Dispose()
                            End Try
                            ' A reader exists only once a transfer was set up; it is closed here
                            ' so the hex file is released.
                            If CType(ComPorts(i), PortControls).ds IsNot Nothing Then CType(ComPorts(i), PortControls).ds.Close()
                            ' Lose the references
                            For Each tmpSt As PortStatus In PortsOpen
                                If tmpSt.Name = port_name Then
                                    i = PortsOpen.IndexOf(tmpSt)
                                    Exit For
                                End If
                            Next
                            ' Both lists shrink at the same index, so the remaining entries stay
                            ' paired.
                            PortsOpen.RemoveAt(i)
                            ComPorts.RemoveAt(i)
                        End If
                    Next
                End If
            End If
            TimerComPortScanning.Enabled = True
        Catch ex As Exception
            ' Any failure is shown with its stack trace, and the timer stays stopped.
            MsgBox(ex.Message + vbNewLine + ex.StackTrace)
        End Try


    End Sub

    ''' <summary>
    ''' Opens the adaptor's COM port and sends the init string; the port enters both lists only when
    ''' this succeeds.
    ''' </summary>
    Private Sub StartReflash(ByVal portname As String)
        ' Same cut as in the scan: "Telratix Adaptor (COM12)" gives "COM12".
        Dim shortName As String = Mid(portname, InStr(portname, "(COM", CompareMethod.Text) + 1).Trim(")")

        Dim tmp As New PortStatus
        tmp.Name = portname
        tmp.ShortName = shortName
        ' The state is set before any reply can be read, so the first reply is taken as the answer
        ' to the init string.
        tmp.CurrentState = ReflashStates.INIT_STRING_SENT
        tmp.RxBuf = ""
        tmp.Progress = 0
        tmp.lock = New Object

        ' Port Controls
        Dim tmpPort As New PortControls
        tmpPort.Name = portname
        ' The other settings stay at the SerialPort defaults.
        tmpPort.SerialPort = New SerialPort(shortName, 115200)
        If tmpPort.SerialPort.IsOpen = False Then
            Try
                tmpPort.SerialPort.Open()
                ' Both lists are added together, after Open succeeds, which keeps their indexes
                ' paired.
                PortsOpen.Add(tmp)
                ComPorts.Add(tmpPort)
                UpdateStatusList(portname, "Com Port Open")
                UpdateStatusList(portname, "Sending Init String")
                ' The reply to this string, OK or ERROR, is what moves the port on to the build
                ' date request.
                Dim initString As String = "ATE0V1%I30=63" + vbCr
                tmpPort.SerialPort.Write(initString)
                Diagnostic_Send(initString, portname)
            Catch ex As Exception
                ' Nothing is added to either list, so no tick ever runs for this port.
                UpdateStatusList(portname, "Error Opening Com Port")
            End Try
        Else
            UpdateStatusList(portname, "Error Opening Com Port - Already Open")
        End If

    End Sub

    ''' <summary>
    ''' Sets the status and progress columns of every row whose text equals name. Progress defaults
    ''' to 0, so a message sent without a value shows 0%. Every exception is swallowed.
    ''' </summary>
    Private Sub UpdateStatusList(ByVal name As String, ByVal msg As String, Optional ByVal Progress As Integer = 0)
        Try
            ' InvokeRequired required compares the thread ID of the
            ' calling thread to the thread ID of the creating thread.
            ' If these threads are different, it returns true.
            If Me.InvokeRequired Then
                ' Calls itself again on the form's thread through Invoke, which waits until the
                ' row has been updated.
                Dim d As New UpdateInvoke(AddressOf UpdateStatusList)
                Me.Invoke(d, New Object() {name, msg, Progress})
            Else
                For i As Integer = 0 To ListViewPortStatus.Items.Count - 1
                    If ListViewPortStatus.Items(i).Text = name Then
                        ListViewPortStatus.Items(i).SubItems(1).Text = msg
                        ListViewPortStatus.Items(i).SubItems(2).Text = Progress.ToString + "%"
                    End If
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Matches UpdateStatusList's parameters so the method can be passed to Invoke.
    ''' </summary>
    Private Delegate Sub UpdateInvoke(ByVal name As String, ByVal msg As String, ByVal Progress As Integer)


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Fills the model tables, opens the trace file, builds FileList and the versions list, then
    ''' starts both timers.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = "IRIS USB Reflasher  " + Application.ProductVersion.Substring(0, Application.ProductVersion.LastIndexOf("."))
        Dim traceFile As String
        Dim i As Integer

        ' Blanks all 79 rows before the table is filled.
        For i = 0 To TARGET_LIST_SIZE
            TARGETS(i, 0) = ""
            TARGETS(i, 1) = ""
        Next

        If (Not System.IO.Directory.Exists(Diagnostic_Directory)) Then
            System.IO.Directory.CreateDirectory(Diagnostic_Directory)
        End If
        ' One trace file per day; later runs on the same day append to it.
        traceFile = "Trace-" + DateTime.Now.ToString("yyyyMMdd") + ".txt"
        traceFile = Path.Combine(Diagnostic_Directory, traceFile)
        Sw = File.AppendText(traceFile)
        Diagnostic_Log("Starting the IRIS USB Reflasher", DateTime.Now.ToString)

        ' Lookups compare column 0 with the whole stripped type for exact equality, and the first
        ' equal row wins.
        i = 0
        TARGETS(i, 0) = "Solo"
        TARGETS(i, 1) = "SOLO"
        i += 1
        TARGETS(i, 0) = "Duo"
        TARGETS(i, 1) = "DUO"
        i += 1
        TARGETS(i, 0) = "200 NG"
        TARGETS(i, 1) = "200NG"
        i += 1
        TARGETS(i, 0) = "220 NG"
        TARGETS(i, 1) = "220NG"
        i += 1
        TARGETS(i, 0) = "240 NG"
        TARGETS(i, 1) = "240NG"
        i += 1
        TARGETS(i, 0) = "400 NG"
        TARGETS(i, 1) = "400NG"
        i += 1
        TARGETS(i, 0) = "420 NG"
        TARGETS(i, 1) = "420NG"
        i += 1
        TARGETS(i, 0) = "440 NG"
        TARGETS(i, 1) = "440NG"
        i += 1
        TARGETS(i, 0) = "600 NG"
        TARGETS(i, 1) = "600NG"
        i += 1
        TARGETS(i, 0) = "620 NG"
        TARGETS(i, 1) = "620NG"
        i += 1
        TARGETS(i, 0) = "640 NG"
        TARGETS(i, 1) = "640NG"
        i += 1
        TARGETS(i, 0) = "TDA1400NG"
        TARGETS(i, 1) = "TDA1400NG"
        i += 1
        TARGETS(i, 0) = "TDA1420NG"
        TARGETS(i, 1) = "TDA1420NG"
        i += 1
        TARGETS(i, 0) = "TDA1440NG"
        TARGETS(i, 1) = "TDA1440NG"
        i += 1
        TARGETS(i, 0) = "TDA7400NG"
        TARGETS(i, 1) = "TDA7400NG"
        i += 1
        TARGETS(i, 0) = "TDA7420NG"
        TARGETS(i, 1) = "TDA7420NG"
        i += 1
        TARGETS(i, 0) = "TDA7440NG"
        TARGETS(i, 1) = "TDA7440NG"
        i += 1
        TARGETS(i, 0) = "GT00-NG"
        TARGETS(i, 1) = "GT00NG"
        i += 1
        TARGETS(i, 0) = "GT20-NG"
        TARGETS(i, 1) = "GT20NG"
        i += 1
        TARGETS(i, 0) = "GT40-NG"
        TARGETS(i, 1) = "GT40NG"
        i += 1
        TARGETS(i, 0) = "100"
        TARGETS(i, 1) = "T100"
        i += 1
        TARGETS(i, 0) = "120"
        TARGETS(i, 1) = "T120"
        i += 1
        TARGETS(i, 0) = "200"
        TARGETS(i, 1) = "T200"
        i += 1
        TARGETS(i, 0) = "220"
        TARGETS(i, 1) = "T220"
        i += 1
        TARGETS(i, 0) = "240"
        TARGETS(i, 1) = "T240"
        i += 1
        TARGETS(i, 0) = "400"
        TARGETS(i, 1) = "T400"
        i += 1
        TARGETS(i, 0) = "420"
        TARGETS(i, 1) = "T420"
        i += 1
        TARGETS(i, 0) = "440"
        TARGETS(i, 1) = "T440"
        i += 1
        TARGETS(i, 0) = "440R"
        TARGETS(i, 1) = "T440R"
        i += 1
        TARGETS(i, 0) = "600"
        TARGETS(i, 1) = "T600"
        i += 1
        TARGETS(i, 0) = "620"
        TARGETS(i, 1) = "T620"
        i += 1
        TARGETS(i, 0) = "640"
        TARGETS(i, 1) = "T640"
        i += 1
        TARGETS(i, 0) = "TDA1400"
        TARGETS(i, 1) = "TDA1400"
        i += 1
        TARGETS(i, 0) = "TDA1420"
        TARGETS(i, 1) = "TDA1420"
        i += 1
        TARGETS(i, 0) = "TDA1440"
        TARGETS(i, 1) = "TDA1440"
        i += 1
        TARGETS(i, 0) = "NX 7400"
        TARGETS(i, 1) = "NX7400"
        i += 1
        TARGETS(i, 0) = "NX 7420"
        TARGETS(i, 1) = "NX7420"
        i += 1
        TARGETS(i, 0) = "NX 7440"
        TARGETS(i, 1) = "NX7440"
        i += 1
        TARGETS(i, 0) = "GT00"
        TARGETS(i, 1) = "GT00"
        i += 1
        TARGETS(i, 0) = "GT20"
        TARGETS(i, 1) = "GT20"
        i += 1
        TARGETS(i, 0) = "GT40"
        TARGETS(i, 1) = "GT40"
        i += 1
        TARGETS(i, 0) = "7400"
        TARGETS(i, 1) = "TDA7400"
        i += 1
        TARGETS(i, 0) = "7420"
        TARGETS(i, 1) = "TDA7420"
        i += 1
        TARGETS(i, 0) = "7440"
        TARGETS(i, 1) = "TDA7440"
        i += 1
        TARGETS(i, 0) = "Home 00"
        TARGETS(i, 1) = "HOME00"
        i += 1
        TARGETS(i, 0) = "Home 20"
        TARGETS(i, 1) = "HOME20"
        i += 1
        TARGETS(i, 0) = "Home 40"
        TARGETS(i, 1) = "HOME40"
        i += 1
        TARGETS(i, 0) = "-4 200"
        TARGETS(i, 1) = "IRIS_4_200"
        i += 1
        TARGETS(i, 0) = "-4 220"
        TARGETS(i, 1) = "IRIS_4_220"
        i += 1
        TARGETS(i, 0) = "-4 240"
        TARGETS(i, 1) = "IRIS_4_240"
        i += 1
        TARGETS(i, 0) = "-4 400"
        TARGETS(i, 1) = "IRIS_4_400"
        i += 1
        TARGETS(i, 0) = "-4 400G"
        TARGETS(i, 1) = "IRIS_4_400G"
        i += 1
        TARGETS(i, 0) = "-4 420"
        TARGETS(i, 1) = "IRIS_4_420"
        i += 1
        TARGETS(i, 0) = "-4 420G"
        TARGETS(i, 1) = "IRIS_4_420G"
        i += 1
        TARGETS(i, 0) = "-4 440"
        TARGETS(i, 1) = "IRIS_4_440"
        i += 1
        TARGETS(i, 0) = "-4 440G"
        TARGETS(i, 1) = "IRIS_4_440G"
        i += 1
        TARGETS(i, 0) = "-4 440GC"
        TARGETS(i, 1) = "IRIS_4_440GC"
        i += 1
        TARGETS(i, 0) = "-4 620"
        TARGETS(i, 1) = "IRIS_4_620"
        i += 1
        TARGETS(i, 0) = "-4 640"
        TARGETS(i, 1) = "IRIS_4_640"
        i += 1
        TARGETS(i, 0) = "-4 160"
        TARGETS(i, 1) = "IRIS_4_160"
        i += 1
        TARGETS(i, 0) = "TDA1400-4"
        TARGETS(i, 1) = "TDA1400_4"
        i += 1
        TARGETS(i, 0) = "TDA1420-4"
        TARGETS(i, 1) = "TDA1420_4"
        i += 1
        TARGETS(i, 0) = "TDA1440-4"
        TARGETS(i, 1) = "TDA1440_4"
        i += 1
        TARGETS(i, 0) = "TDA7400-4"
        TARGETS(i, 1) = "TDA7400_4"
        i += 1
        TARGETS(i, 0) = "TDA7420-4"
        TARGETS(i, 1) = "TDA7420_4"
        i += 1
        TARGETS(i, 0) = "TDA7440-4"
        TARGETS(i, 1) = "TDA7440_4"
        i += 1
        TARGETS(i, 0) = "HON GT20-4"
        TARGETS(i, 1) = "HON_GT20_4"
        i += 1
        TARGETS(i, 0) = "HON GT40-4"
        TARGETS(i, 1) = "HON_GT40_4"
        i += 1
        TARGETS(i, 0) = "HON COMLTE"
        TARGETS(i, 1) = "HON_COMLTE"
        i += 1
        TARGETS(i, 0) = "-4 620D"
        TARGETS(i, 1) = "IRIS_4_620D"
        i += 1
        TARGETS(i, 0) = "-4 640D"
        TARGETS(i, 1) = "IRIS_4_640D"
        i += 1
        TARGETS(i, 0) = "-4 640ARX"
        TARGETS(i, 1) = "IRIS_4_640ARX"
        i += 1
        TARGETS(i, 0) = "-4 240AP"
        TARGETS(i, 1) = "IRIS_4_240AP"
        i += 1
        TARGETS(i, 0) = "Edge DS2220"
        TARGETS(i, 1) = "EDGE_DS2220"
        i += 1
        TARGETS(i, 0) = "Edge DS2320"
        TARGETS(i, 1) = "EDGE_DS2320"
        i += 1
        TARGETS(i, 0) = "Edge DS2300"
        TARGETS(i, 1) = "EDGE_DS2300"
        i += 1
        TARGETS(i, 0) = "Edge VS5000"
        TARGETS(i, 1) = "EDGE_VS5000"
        i += 1
        TARGETS(i, 0) = "Edge VS5100"
        TARGETS(i, 1) = "EDGE_VS5100"
        i += 1
        TARGETS(i, 0) = "Edge VS5300"
        TARGETS(i, 1) = "EDGE_VS5300"
        i += 1

        ' Every .hex file in the Hex folder under the application's base directory; the names are
        ' expected as a model prefix, a space, then a version.
        FileList = IO.Directory.GetFiles(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Hex"), "*.hex")
        Array.Sort(FileList)
        Dim tst1 As String
        Dim tst2 As String
        Dim tst1_stripped As String
        Dim tst2_stripped As String
        ' One pass over neighbouring pairs that share a prefix, so a newer version sorts later.
        ' With T440 v10.1.0.0.hex sorted before T440 v9.5.0.0.hex, 10 > 9 sets swapped and the
        ' pair changes places.
        For i = 0 To FileList.Length - 2
            tst1 = FileList(i)
            tst1 = tst1.Substring(tst1.IndexOf("Hex\") + "Hex\".Length)
            tst1_stripped = tst1.Substring(0, tst1.IndexOf(" "))
            tst2 = FileList(i + 1)
            tst2 = tst2.Substring(tst2.IndexOf("Hex\") + "Hex\".Length)
            tst2_stripped = tst2.Substring(0, tst2.IndexOf(" "))
            If tst1_stripped = tst2_stripped Then
                Dim tst1_split As String() = tst1.Split(" ")(1).Replace("v", "").Replace("V", "").Replace(".hex", "").Split(".")
                Dim tst2_split As String() = tst2.Split(" ")(1).Replace("v", "").Replace("V", "").Replace(".hex", "").Split(".")
                Dim swapped As Boolean = False
                Try
                    If CInt(tst1_split(0)) > CInt(tst2_split(0)) Then
                        swapped = True
                    ElseIf CInt(tst1_split(0)) = CInt(tst2_split(0)) Then
                        If CInt(tst1_split(1)) > CInt(tst2_split(1)) Then
                            swapped = True
                        ElseIf CInt(tst1_split(1)) = CInt(tst2_split(1)) Then
                            If CInt(tst1_split(2)) > CInt(tst2_split(2)) Then
                                swapped = True
                            ElseIf CInt(tst1_split(2)) = CInt(tst2_split(2)) Then
                                If CInt(tst1_split(3)) > CInt(tst2_split(3)) Then
                                    swapped = True
                                End If
                            End If
                        End If
                    End If
                Catch
                    swapped = True
                End Try
                If swapped Then
                    Dim hold As String = FileList(i)
                    FileList(i) = FileList(i + 1)
                    FileList(i + 1) = hold
                End If
            End If

        Next
        ' Every entry whose next neighbour has the same prefix is blanked, leaving only the last,
        ' newest file for each model; a blank entry contains no model text, so no search ever
        ' picks it.
        For i = 0 To FileList.Length - 2
            tst1 = FileList(i)
            tst1 = tst1.Substring(tst1.IndexOf("Hex\") + "Hex\".Length)
            tst1 = tst1.Substring(0, tst1.IndexOf(" "))
            tst2 = FileList(i + 1)
            tst2 = tst2.Substring(tst2.IndexOf("Hex\") + "Hex\".Length)
            tst2 = tst2.Substring(0, tst2.IndexOf(" "))
            If tst1 = tst2 Then
                FileList(i) = ""

            End If
        Next

        ' Each row pairs a family label with a file name fragment whose version stands for the
        ' family in ListViewVersions.
        TYPES(0, 0) = "T1xx, T2xx, T4xx, T6xx, Homexx, GTxx, TDA14xx"
        TYPES(0, 1) = "T100"
        TYPES(1, 0) = "NX74xx"
        TYPES(1, 1) = "NX74"
        TYPES(2, 0) = "TDA74xx"
        TYPES(2, 1) = "TDA74"

        TYPES(3, 0) = "Connect, T2xx, T4xx, T6xx, GTxx, TDA14xx NG"
        TYPES(3, 1) = "440NG"
        TYPES(4, 0) = "TDA74xx NG"
        TYPES(4, 1) = "TDA7440NG"
        TYPES(5, 0) = "EDGE VS50xx"
        TYPES(5, 1) = "EDGE_VS5000"
        TYPES(6, 0) = "EDGE VS53xx"
        TYPES(6, 1) = "EDGE_VS5300"
        TYPES(7, 0) = "EDGE DS2220/IRIS-4 50"
        TYPES(7, 1) = "EDGE_DS2220"
        TYPES(8, 0) = "EDGE DS23xx, IRIS-4 55"
        TYPES(8, 1) = "EDGE_DS2300"
        TYPES(9, 0) = "IRIS-4 440GC"
        TYPES(9, 1) = "IRIS_4_440GC"
        TYPES(10, 0) = "HON GTxx-4"
        TYPES(10, 1) = "HON_GT20_4"
        TYPES(11, 0) = "IRIS-4 1xx, 2xx, 4xx, 6xx"
        TYPES(11, 1) = "IRIS_4_160"
        TYPES(12, 0) = "TDA14xx-4"
        TYPES(12, 1) = "TDA1400_4"
        TYPES(13, 0) = "TDA7400_4"
        TYPES(13, 1) = "TDA7400_4"

        ' Each TYPES row takes the first file in FileList containing its fragment and is skipped
        ' when none does.
        For type = 0 To TYPE_LIST_SIZE
            For Each f As String In FileList
                If f.Contains(TYPES(type, 1)) Then
                    Dim version As String
                    Try
                        ' The upper-cased path is split on " V" and the text after it kept; for
                        ' ...\HEX\T100 V5.3.2.HEX the next line trims it to 5.3.2.
                        version = f.ToUpper.Split(New String() {" V"}, StringSplitOptions.None)(1).Trim()
                    Catch
                        version = f.Split(New String() {" v"}, StringSplitOptions.None)(1).Trim()
                    End Try
                    version = version.Split(" ")(0).ToUpper().Replace(".HEX", "")
                    ' At most one row per TYPES entry, with the version in the second column.
                    ListViewVersions.Items.Add(TYPES(type, 0)).SubItems.Add(version)
                    Exit For
                End If

            Next
        Next

        ' Both timers start only after the tables and FileList are ready, since every tick reads
        ' them.
        TimerComPortScanning.Start()
        SystemTimer.Start()
    End Sub

    ''' <summary>
    ''' Runs one step of the dialogue for each open port in turn, with the timer stopped while it
    ''' works.
    ''' </summary>
    Private Sub SystemTimer_Tick(sender As Object, e As EventArgs) Handles SystemTimer.Tick
        SystemTimer.Enabled = False
        ' The bound is taken once, so the loop covers the ports present when the tick began.
        For i = 0 To PortsOpen.Count - 1
            ProcessPortTick(PortsOpen(i))
        Next
        SystemTimer.Enabled = True
    End Sub

    Dim lock As New Object
    ''' <summary>
    ''' Takes one port one step: it sends the next hex block when transferring, then handles any
    ''' waiting reply according to the current state, and stores both structures back. A failure
    ''' anywhere drops every change made in this tick.
    ''' </summary>
    Private Sub ProcessPortTick(ByVal entry As PortStatus)
        Dim ps As PortStatus = entry
        Dim id_slot As Integer = 0


        ' Enter a lock here
        SyncLock lock
            ' Loads this port's PortControls into TmpPortControls under the lock, so Output and
            ' the logging helpers act on this port.
            For Each tmpP As PortControls In ComPorts
                If tmpP.Name = ps.Name Then
                    id_slot = ComPorts.IndexOf(tmpP)
                    TmpPortControls = ComPorts(id_slot)
                End If
            Next
        End SyncLock


        Try

            ' Sending comes before reading, so a tick that sends the last block also handles any
            ' reply that is already waiting as the answer to the burn.
            If TmpPortControls.SerialPort.IsOpen AndAlso ps.CurrentState = ReflashStates.SENDING_HEX Then
                ' 0 ms for most ports, 20 ms for NG types without fast memory.
                System.Threading.Thread.Sleep(TmpPortControls.throttle)
                Dim toread As Integer
                ' Full blocks go out while more than BufferSize chars remain, then the exact
                ' remainder.
                ' FileSizeLeftToSend counts bytes and ReadBlock counts chars, and the two agree
                ' only for single-byte text.
                If TmpPortControls.FileSizeLeftToSend > TmpPortControls.BufferSize Then
                    toread = TmpPortControls.BufferSize
                Else
                    toread = TmpPortControls.FileSizeLeftToSend
                End If
                Dim block As Char()
                ' ReDim takes an upper bound, so block holds toread chars.
                ReDim block(toread - 1)
                ' r can be less than toread when the reader reaches the end of the file.
                Dim r As Integer = TmpPortControls.ds.ReadBlock(block, 0, block.Length)
                TmpPortControls.FileSizeLeftToSend = TmpPortControls.FileSizeLeftToSend - r
                Dim csTotal As UInt32 = ps.CheckSum
                'add the new bytes to the running check sum
                'r contains the number of bytes actually read
                'therefore just go through the char array 
                For q As Integer = 0 To r - 1
                    ' Each char adds its Asc value: a sum of 0xFFF0 plus ':' (58) gives 0x1002A,
                    ' and the mask leaves 0x002A.
                    Dim val As Byte = Asc(block(q))
                    csTotal += val
                    csTotal = csTotal And &HFFFF 'check sum is limited to 16 bits
                Next
                ps.CheckSum = csTotal
                ' Once the file is exhausted, the checksum command goes out in the same write as
                ' the last data.
                If TmpPortControls.ds.EndOfStream Then
                    UpdateStatusList(entry.Name, "Sending Checksum")
                    ps.CurrentState = ReflashStates.BURN_SENT
                    ' New String(block) includes the unused tail of the array; Substring(0, r)
                    ' keeps only the chars read.
                    Dim lastData As String = New String(block).Substring(0, r)
                    ' A checksum of 0x002A gives "B002A" followed by a carriage return, always
                    ' four hex digits.
                    Dim tosend As String = "B" + ps.CheckSum.ToString("X4") + vbCr
                    block = (lastData + tosend).ToCharArray
                    r += tosend.Length
                End If
                ' Sends r chars, which includes the checksum command when it was appended above.
                TmpPortControls.SerialPort.Write(block, 0, r)
                Diagnostic_Send(block, TmpPortControls.Name)
                ' Maps the reader's base stream position onto 10 to 100: halfway through a
                ' 10000-byte file gives 0.5 * 90 + 10 = 55.
                ps.Progress = ((TmpPortControls.ds.BaseStream.Position / TmpPortControls.ds.BaseStream.Length) * 90) + 10

            End If

            ' Whatever has arrived is read as one chunk, so a reply split across two ticks is
            ' handled as two replies.
            If TmpPortControls.SerialPort.IsOpen AndAlso TmpPortControls.SerialPort.BytesToRead > 0 Then
                Dim resp As String = TmpPortControls.SerialPort.ReadExisting()
                Diagnostic_Receive(resp)
                Select Case ps.CurrentState
                    ' Either answer moves on, so a unit that rejects the init string is still
                    ' asked for its build date.
                    Case ReflashStates.INIT_STRING_SENT
                        If (resp.Contains("OK") Or resp.Contains("ERROR")) Then
                            ps.BuildDate = ""
                            UpdateStatusList(entry.Name, "Requesting Build Date")
                            Output("ATI5" + vbCr)
                            ps.CurrentState = ReflashStates.WAIT_BUILD_DATE
                        End If

                    Case ReflashStates.WAIT_BUILD_DATE
                        ' The whole reply, carriage returns removed, is shown and kept as the
                        ' build date.
                        If (resp.Contains("OK")) Then
                            UpdateStatusList(entry.Name, resp.Replace(vbCr, ""))
                            ps.BuildDate = resp.Replace(vbCr, "")
                            UpdateStatusList(entry.Name, "Requesting ID")
                            Output("ATI3" + vbCr)
                            ps.CurrentState = ReflashStates.WAITING_IDENTIFICATION
                        End If

                    ' A reply with OK and that fragment means slow memory, any other OK reply
                    ' means fast, and no OK means Unknown. The ATI3 request then runs the
                    ' identification again, and because MemChip is now set the query is not
                    ' repeated.
                    Case ReflashStates.WAITING_MEMIDENTIFICATION
                        If (resp.Contains("OK")) Then
                            If (resp.Contains("BF 25 4A")) Then
                                TmpPortControls.MemChip = "Slow"
                            Else
                                TmpPortControls.MemChip = "Fast"
                            End If
                        Else
                            TmpPortControls.MemChip = "Unknown"
                        End If
                        UpdateStatusList(entry.Name, "Requesting ID")
                        Output("ATI3" + vbCr)
                        ps.CurrentState = ReflashStates.WAITING_IDENTIFICATION

                    Case ReflashStates.WAITING_IDENTIFICATION
                        ' Stores whatever chunk arrived, complete or not, with this port. It is read
                        ' back when the build number arrives.
                        ps.IdentificationString = resp
                        ' Asks for the build number, which is handled together with the stored
                        ' identification.
                        Output("ATI9" + vbCr)
                        ps.CurrentState = ReflashStates.WAITING_BUILD_NUMBER

                    ' A reply that is not a number after CRLF and OK are removed gives build
                    ' number 0.
                    Case ReflashStates.WAITING_BUILD_NUMBER
                        resp = resp.Replace(vbCrLf, "").Trim
                        resp = resp.Replace("OK", "")
                        If IsNumeric(resp) Then
                            BuildNumber = resp
                        Else
                            BuildNumber = "0"
                        End If
                        ' Select an action
                        resp = ps.IdentificationString
                        ' Identification with none of these fragments does nothing and leaves the
                        ' state unchanged, so the next reply is again taken as a build number.
                        If (resp.Contains("IRIS") Or resp.Contains("Edge") Or resp.Contains("74") Or resp.Contains("GT") Or resp.Contains("HON") Or resp.Contains("TDA")) Then
                            UpdateStatusList(entry.Name, resp.Replace(vbCr, ""))

                            ' Set the buffer size
                            TmpPortControls.BufferSize = 200



                            ' look up the type
                            resp = resp.Replace("/IRIS-4 50", "").Trim()
                            ' Both /IRIS-4 suffixes go before IRIS itself is removed; otherwise
                            ' "Edge DS2220/IRIS-4 50" would keep "/-4 50" and match no TARGETS
                            ' row.
                            resp = resp.Replace("/IRIS-4 55", "").Trim()
                            resp = resp.Replace("ATS", "").Trim()
                            resp = resp.Replace("IRIS", "").Trim()
                            resp = resp.Replace("Touch", "").Trim()
                            resp = resp.Replace("Connect", "").Trim()
                            resp = resp.Replace(vbCrLf, "").Trim
                            resp = resp.Replace("OK", "").Trim()
                            ' For "IRIS Touch 440 v19.20" with build number 5, the removals leave
                            ' "440 v19.20" and this line gives "440 v19.20.5".
                            resp = resp + "." + BuildNumber
                            ' The type is the text before the first lower-case v, e.g. "440".
                            Dim type = resp.Split("v")(0).Trim
                            ' "-4 440 4G" becomes "-4 440", the text held in TARGETS.
                            If type.EndsWith(" 4G") Then
                                type = type.Substring(0, type.Length - " 4G".Length)
                            End If
                            ' The version runs from the first v up to any "/", e.g. "19.20.5"; a
                            ' "/" cuts off the build number added above.
                            Dim version = resp.Split("v")(1).Trim
                            version = version.Split("/")(0).Trim
                            Dim vp As String() = version.Split(".")
                            ' Pads with "0": "19.20.5" gives 19, 20, 5, 0, and a two-part version
                            ' gets a third part.
                            If vp.Count = 2 Then
                                Array.Resize(vp, 3)
                                vp(2) = "0"
                            ElseIf vp.Count = 3 Then
                                Array.Resize(vp, 4)
                                vp(3) = "0"
                            End If
                            ' Until a MemID reply has set MemChip, these types query the memory
                            ' first and leave the rest of this case for the repeat pass.
                            If (type.Contains("NG") Or type.Contains("Duo") Or type.Contains("Solo")) And TmpPortControls.MemChip = "" Then
                                'need to test for memory technology
                                UpdateStatusList(entry.Name, "Requesting MemID")
                                Output("AT&T188" + vbCr)
                                ps.CurrentState = ReflashStates.WAITING_MEMIDENTIFICATION
                                Exit Select
                            End If
                            ' 74xx models need a smaller buffer size
                            If type.StartsWith("74") Then
                                TmpPortControls.BufferSize = 100
                            End If

                            ' Every port starts from the form-wide throttle before the slow-memory
                            ' rule below.
                            TmpPortControls.throttle = throttling
                            If TmpPortControls.MemChip <> "Fast" And type.Contains("NG") Then
                                ' slow memory in the T400NG and some other of the later units can"t cope with 
                                ' storing the firmware quickly enough
                                TmpPortControls.throttle = 20

                            End If
                            ' A type with no TARGETS row searches FileList for this text instead.
                            Dim match As String = "Rubbish"
                            For i = 0 To TARGET_LIST_SIZE
                                If TARGETS(i, 0) = type Then
                                    match = TARGETS(i, 1)
                                    Exit For
                                End If
                            Next

                            Dim chosen_file As String = ""
                            ' The first path in FileList containing the fragment is chosen, e.g.
                            ' "T440" for type "440".
                            For Each f As String In FileList
                                If f.Contains(match) Then
                                    chosen_file = f
                                    Exit For
                                End If
                            Next

                            Dim wrong_version As Boolean = False
                            If chosen_file <> "" Then
                                Dim forceFile As String() = New String() {}
                                Try
                                    ' A Force folder under the user's documents folder; when it is
                                    ' absent the exception is swallowed and no file is forced.
                                    forceFile = System.IO.Directory.GetFiles(Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\USB Reflasher\Force", "*.hex")
                                Catch ex1 As Exception

                                End Try
                                ' Exactly one .hex file there replaces the chosen file.
                                If forceFile.Length = 1 Then
                                    chosen_file = forceFile(0)
                                    Diagnostic_Log("Use 'Force' file", TmpPortControls.Name)
                                End If
                                Diagnostic_Log("File " + chosen_file, TmpPortControls.Name)
                                Dim new_version As String
                                Try
                                    ' Same parse as in Form1_Load: "...\HEX\T440 V19.21.HEX" gives
                                    ' "19.21", split into 19 and 21.
                                    new_version = chosen_file.ToUpper.Split(New String() {" V"}, StringSplitOptions.None)(1).Trim()
                                Catch
                                    new_version = chosen_file.Split(New String() {" v"}, StringSplitOptions.None)(1).Trim()
                                End Try
                                new_version = new_version.Split(" ")(0)
                                new_version = new_version.ToLower
                                new_version = new_version.Replace(".hex", "")
                                Dim np As String() = new_version.Split(".")
                                Dim new_version_1 As Integer = 0
                                Dim new_version_2 As Integer = 0
                                Dim new_version_3 As Integer = 0
                                Dim new_version_4 As Integer = 0
                                ' Converted implicitly to Integer; later parts stay 0 when the
                                ' file name has fewer.
                                new_version_1 = np(0)
                                If np.Count > 1 Then
                                    Try
                                        ' A second part that is not a number becomes 99.
                                        new_version_2 = np(1)
                                    Catch
                                        new_version_2 = 99
                                    End Try
                                End If
                                ' The third and fourth parts count only when the installed version
                                ' also has them; a non-numeric installed part forces a reflash.
                                If np.Count > 2 And vp.Count > 2 Then
                                    If IsNumeric(vp(2)) Then
                                        new_version_3 = np(2)
                                    Else
                                        wrong_version = True
                                    End If
                                End If


                                If np.Count > 3 And vp.Count > 3 Then
                                    If IsNumeric(vp(3)) Then
                                        new_version_4 = np(3)
                                    Else
                                        wrong_version = True
                                    End If
                                End If

                                ' These stay 0 when the installed minor part is not numeric or a
                                ' reflash was already decided.
                                Dim existing_version_1 As Integer
                                Dim existing_version_2 As Integer
                                Dim existing_version_4 As Integer
                                If IsNumeric(vp(1)) And wrong_version = False Then
                                    existing_version_1 = vp(0)
                                    existing_version_2 = vp(1)
                                    Dim existing_version_3 As Integer = 0
                                    If vp.Count > 2 Then
                                        existing_version_3 = vp(2)
                                        If vp.Count > 3 Then
                                            existing_version_4 = vp(3)
                                        End If
                                    End If

                                    If forceFile.Length <> 1 Then
                                        If existing_version_1 < new_version_1 Then
                                            wrong_version = True
                                        ElseIf existing_version_1 = new_version_1 Then
                                            If existing_version_2 < new_version_2 Then
                                                wrong_version = True
                                            ElseIf existing_version_2 = new_version_2 Then
                                                If existing_version_3 < new_version_3 Then
                                                    wrong_version = True
                                                ElseIf existing_version_3 = new_version_3 Then
                                                    If existing_version_4 < new_version_4 Then
                                                        wrong_version = True
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' There is a force file then force the reflash regardless of the version
                                        If existing_version_1 <> new_version_1 Or existing_version_2 <> new_version_2 Or existing_version_3 <> new_version_3 Or existing_version_4 <> new_version_4 Or chosen_file.Contains(match) = False Then
                                            ' With a forced file, any differing part, older or
                                            ' newer, or a forced file lacking the model text,
                                            ' means a reflash; only an identical version is left
                                            ' alone.
                                            wrong_version = True
                                        Else
                                            wrong_version = False
                                        End If
                                    End If
                                Else
                                    ' An installed version whose second part is not numeric is
                                    ' always reflashed.
                                    wrong_version = True

                                End If


                                ' Depends on the installed version: 4.10 gives 4 and 10 > 9, so
                                ' 50000 chars per block; 4.9 keeps the size chosen above.
                                If existing_version_1 > 4 Or (existing_version_1 = 4 And existing_version_2 > 9) Then
                                    TmpPortControls.BufferSize = 50000
                                End If

                                ' True means the unit needs the file sent.
                                If wrong_version Then
                                    If type.Contains("NG") Then
                                        Output("AT&T156" + vbCr)
                                        ' The 15 s sleep blocks the thread running the tick, so
                                        ' every other port's tick waits with it.
                                        System.Threading.Thread.Sleep(15000)
                                    End If
                                    ' Home types, and types starting with 2, on a version
                                    ' containing 19.13 or 19.14 get the fix command first. Its OK
                                    ' restarts the dialogue at ATI3, and on the next pass homeFix
                                    ' skips this branch.
                                    If (type.ToUpper.StartsWith("HOME") And (version.Contains("19.13") Or version.Contains("19.14"))) Or ((type.StartsWith("2")) And (version.Contains("19.13") Or version.Contains("19.14"))) Then
                                        ' IT7390 need to be fudged, phone should respond with 07018084 but actually gives 09004005
                                        'dow 13 00 02 06 09 1A D8 84 04 05 00 00   should give  dow 13 00 0C 0A 21 43 00 00 02 60 80 70 01 18 00 02 00 02 06 09 1A D8 84 04 05 00 00
                                        If ps.homeFix = False Then
                                            Output("AT&T10A04005087=02" + vbCr)
                                            ps.CurrentState = ReflashStates.AWAITING_HOME_FIX_RESPONSE
                                            Exit Select
                                        End If

                                    End If
                                    ' Opening the file here throws when it cannot be read, which
                                    ' ends the tick before any state is stored.
                                    Dim fs As New FileStream(chosen_file, FileMode.Open, FileAccess.Read, FileShare.Read)
                                    ' The title shows the chosen file's name after the last
                                    ' backslash.
                                    Me.Text = "IRIS USB Reflasher  " + Application.ProductVersion.Substring(0, Application.ProductVersion.LastIndexOf(".")) + " - " + chosen_file.Substring(chosen_file.LastIndexOf("\") + 1)
                                    fs.Close()

                                    ' The reader stays open in TmpPortControls for the whole
                                    ' transfer and is closed when the burn reply arrives, a Nak
                                    ' stops the sending or the adaptor goes.
                                    TmpPortControls.ds = New StreamReader(File.Open(chosen_file, FileMode.Open, FileAccess.Read, FileShare.Read))

                                    ' The count of bytes left starts at the file's full length on
                                    ' disk.
                                    Dim fi As New FileInfo(chosen_file)
                                    TmpPortControls.FileSizeLeftToSend = fi.Length

                                    ' The unit is asked to clear its storage; its CONNECT replies
                                    ' are handled in the next state.
                                    Output("ATDF" + vbCr)
                                    ps.CurrentState = ReflashStates.AWAITING_STORGAGE_CLEARED
                                    Exit Select
                                Else
                                    Diagnostic_Log("Software up to date", TmpPortControls.Name)
                                    ' With the box ticked, an up-to-date unit is reset to
                                    ' defaults; otherwise it is reported done at 100%.
                                    If (CheckBoxDefault.Checked) Then
                                        UpdateStatusList(entry.Name, "Software Up To Date, Defaulting Settings")
                                        Output("AT&F9" + vbCr)
                                        ps.CurrentState = ReflashStates.AWIATING_DEFAULT_RESPONSE
                                    Else
                                        UpdateStatusList(entry.Name, "Reflash Completed - v" + version, 100)
                                    End If

                                End If
                            Else
                                ' A recognised family with no matching hex file is reported here,
                                ' with the stripped identification.
                                UpdateStatusList(entry.Name, "Unknown Model - It is not possible to upgrade this model - " + resp)
                                Diagnostic_Log("Unknown model", TmpPortControls.Name)
                            End If
                        End If

                    Case ReflashStates.AWAITING_STORGAGE_CLEARED
                        ' REFLASH CONNECTED is tested before CONNECT because it contains CONNECT;
                        ' the other order would never start sending.
                        If resp.ToUpper.Contains("REFLASH CONNECTED") Then
                            ps.Progress = 10
                            UpdateStatusList(entry.Name, "Storage Cleared", ps.Progress)
                            ps.CurrentState = ReflashStates.SENDING_HEX
                        ElseIf resp.Contains("FLASH error") Then
                            UpdateStatusList(entry.Name, "Unable to upgrade this device")

                        ElseIf resp.Contains("CONNECT") Then
                            UpdateStatusList(entry.Name, "Clearing Storage")
                        End If

                    Case ReflashStates.SENDING_HEX
                        ' A reply that arrives before progress has moved is discarded unread.
                        If ps.LastProgress = ps.Progress Then

                        Else
                            UpdateStatusList(entry.Name, resp.Replace(vbCr, ","), ps.Progress)
                            ps.LastProgress = ps.Progress
                            ' A Nak ends the transfer: the state leaves SENDING_HEX, so no further
                            ' block is sent.
                            If resp.Contains("Nak") Then
                                ' kill the process
                                ps.CurrentState = ReflashStates.FAILED
                                TmpPortControls.ds.Close()
                            End If
                        End If
                    ' Any reply after the checksum is shown at 100%, and the reader is closed,
                    ' releasing the file.
                    Case ReflashStates.BURN_SENT
                        UpdateStatusList(entry.Name, resp.Replace(vbCr, ""), 100)
                        TmpPortControls.ds.Close()

                    ' Only an OK reply reports success; anything else leaves the port waiting.
                    Case ReflashStates.AWIATING_DEFAULT_RESPONSE
                        If resp.Contains("OK") Then
                            UpdateStatusList(entry.Name, "Default Successful - Reflash Completed", 100)
                        End If

                    ' After OK the dialogue starts again from ATI3, now with homeFix set.
                    Case ReflashStates.AWAITING_HOME_FIX_RESPONSE
                        If resp.Contains("OK") Then
                            ps.homeFix = True
                            UpdateStatusList(entry.Name, "Requesting ID")
                            Output("ATI3" + vbCr)
                            ps.CurrentState = ReflashStates.WAITING_IDENTIFICATION
                        End If
                End Select
            End If
            ' PortStatus is a Structure, so ps is a copy and nothing changed in this tick takes
            ' effect until it is stored back here. IndexOf finds the slot by comparing every field
            ' against entry, the copy taken at the start of the tick and never changed.
            PortsOpen(PortsOpen.IndexOf(entry)) = ps
            ' Enter a lock here
            SyncLock lock
                ' The PortControls copy is stored back only when its port is still listed.
                Dim fnd As Boolean = False
                For Each tmpP As PortControls In ComPorts
                    If tmpP.Name = ps.Name Then
                        id_slot = ComPorts.IndexOf(tmpP)
                        fnd = True
                    End If
                Next
                If fnd = True Then ComPorts(id_slot) = TmpPortControls
            End SyncLock

        Catch ex As System.IO.IOException
            ' Finds the slot but stores nothing, so all changes from this tick to both structures
            ' are dropped.
            Try
                SyncLock lock
                    For Each tmpP As PortControls In ComPorts
                        If tmpP.Name = ps.Name Then
                            id_slot = ComPorts.IndexOf(tmpP)
                        End If
                    Next
                End SyncLock

            Catch ex2 As Exception
            End Try
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Logs a reply under the port currently loaded in TmpPortControls.
    ''' </summary>
    Private Sub Diagnostic_Receive(Text As String)
        Diagnostic_Log("RECEIVED: " + Text, TmpPortControls.Name)
    End Sub
    ''' <summary>
    ''' Writes to the port currently loaded in TmpPortControls, so it is meant to run only inside
    ''' that port's tick.
    ''' </summary>
    Private Sub Output(Text As String)
        TmpPortControls.SerialPort.Write(Text)
        Diagnostic_Send(Text, TmpPortControls.Name)
    End Sub
    ''' <summary>
    ''' Logs outgoing text under the given port name.
    ''' </summary>
    Private Sub Diagnostic_Send(Text As String, Port As String)
        Diagnostic_Log("SENT: " + Text, Port)
    End Sub

    ''' <summary>
    ''' Writes one line as port name, time, then text; any write failure is shown in the status
    ''' column of the loaded port.
    ''' </summary>
    Private Sub Diagnostic_Log(Text As String, Port As String)
        Try
            Sw.WriteLine(Port + " " + DateTime.Now.ToString + " " + Text)
        Catch ex As Exception
            UpdateStatusList(TmpPortControls.Name, "Log file error")
        End Try

    End Sub

    ''' <summary>
    ''' Both label handlers have empty bodies, so clicking the label does nothing.
    ''' </summary>
    Private Sub LabelVersions_Click(sender As Object, e As EventArgs) Handles LabelVersions.Click

    End Sub

    Private Sub LabelVersions_DoubleClick(sender As Object, e As EventArgs) Handles LabelVersions.DoubleClick

    End Sub

End Class
