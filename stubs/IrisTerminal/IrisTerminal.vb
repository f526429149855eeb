' Stand-in for an IRIS terminal plugged in through its USB serial adaptor; the device itself is not
' rebuilt. It serves a pseudo-terminal and plugs it in as a link at the path it is given, which
' must start /dev/ttyUSB and hold the adaptor's name (for example "/dev/ttyUSB-Renbelia Adaptor-1").
' It answers the reflasher's AT commands, takes an Intel HEX image after ATDF and checks the
' image's checksum. Stopping it removes the link. Tests create it in-process; as a program:
'   mono IrisTerminal.exe <link path> <identification> <build number> [--memory-id=<id>] [--refuse]

Public Class IrisTerminal
    Private Structure PollFd
        Dim fd As Integer
        Dim events As Short
        Dim revents As Short
    End Structure

    Private Declare Function posix_openpt Lib "libc" (flags As Integer) As Integer
    Private Declare Function grantpt Lib "libc" (fd As Integer) As Integer
    Private Declare Function unlockpt Lib "libc" (fd As Integer) As Integer
    Private Declare Function ptsname Lib "libc" (fd As Integer) As IntPtr
    Private Declare Function open Lib "libc" (path As String, flags As Integer) As Integer
    Private Declare Function close Lib "libc" (fd As Integer) As Integer
    Private Declare Function read Lib "libc" (fd As Integer, buffer As Byte(), count As IntPtr) As IntPtr
    Private Declare Function write Lib "libc" (fd As Integer, buffer As Byte(), count As IntPtr) As IntPtr
    Private Declare Function poll Lib "libc" (ByRef fds As PollFd, count As UInteger, timeout As Integer) As Integer
    Private Declare Function symlink Lib "libc" (target As String, linkPath As String) As Integer

    Private Const O_RDWR As Integer = 2
    Private Const O_NOCTTY As Integer = &H100
    Private Const POLLIN As Short = 1

    Private ReadOnly linkPath As String
    Private ReadOnly identification As String
    Private ReadOnly buildNumber As String
    Private ReadOnly memoryId As String
    Private ReadOnly refuseFlash As Boolean
    Private master As Integer = -1
    Private slave As Integer = -1
    Private running As Boolean
    Private reader As Thread
    Private ReadOnly received As New List(Of String)
    Private pending As String = ""
    Private flashing As Boolean
    Private ReadOnly imageText As New StringBuilder

    ''' <summary>The AT commands received, in order, without their CR.</summary>
    Public ReadOnly Property Commands As String()
        Get
            SyncLock received
                Return received.ToArray()
            End SyncLock
        End Get
    End Property

    ''' <summary>The image received after REFLASH CONNECTED, up to the checksum line.</summary>
    Public ReadOnly Property Image As String
        Get
            SyncLock received
                Return imageText.ToString()
            End SyncLock
        End Get
    End Property

    ''' <summary>The 4 hex digits of the last checksum line, or Nothing before one came.</summary>
    Public Property Checksum As String

    Public Sub New(linkPath As String, identification As String, buildNumber As String, Optional memoryId As String = "", Optional refuseFlash As Boolean = False)
        Me.linkPath = linkPath
        Me.identification = identification
        Me.buildNumber = buildNumber
        Me.memoryId = memoryId
        Me.refuseFlash = refuseFlash
    End Sub

    ''' <summary>Plugs the terminal in: opens the pseudo-terminal and links it at the path.</summary>
    Public Sub Start()
        master = posix_openpt(O_RDWR Or O_NOCTTY)
        If master < 0 OrElse grantpt(master) <> 0 OrElse unlockpt(master) <> 0 Then
            Throw New IOException("No pseudo-terminal for " + linkPath)
        End If
        Dim slavePath As String = Marshal.PtrToStringAnsi(ptsname(master))
        ' Kept open so that the line stays up while the reflasher opens and closes its side.
        slave = open(slavePath, O_RDWR Or O_NOCTTY)
        File.Delete(linkPath)
        If symlink(slavePath, linkPath) <> 0 Then
            Throw New IOException("Cannot link " + slavePath + " as " + linkPath)
        End If
        running = True
        reader = New Thread(AddressOf ReadLoop) With {.IsBackground = True}
        reader.Start()
    End Sub

    ''' <summary>Unplugs the terminal: removes the link and closes the pseudo-terminal.</summary>
    Public Sub [Stop]()
        running = False
        reader.Join()
        File.Delete(linkPath)
        close(slave)
        close(master)
    End Sub

    Private Sub ReadLoop()
        Dim buffer(4095) As Byte
        While running
            Dim request As New PollFd With {.fd = master, .events = POLLIN}
            If poll(request, 1, 100) > 0 Then
                Dim count As Integer = read(master, buffer, New IntPtr(buffer.Length)).ToInt32()
                If count > 0 Then Receive(Encoding.GetEncoding(28591).GetString(buffer, 0, count))
            End If
        End While
    End Sub

    Private Sub Send(text As String)
        Dim bytes As Byte() = Encoding.GetEncoding(28591).GetBytes(text)
        write(master, bytes, New IntPtr(bytes.Length))
    End Sub

    Private Sub Receive(text As String)
        pending += text
        Dim lineEnd As Integer = pending.IndexOf(vbCr)
        While lineEnd >= 0
            Dim line As String = pending.Substring(0, lineEnd)
            pending = pending.Substring(lineEnd + 1)
            If flashing Then
                ImageLine(line)
            Else
                Command(line.Trim())
            End If
            lineEnd = pending.IndexOf(vbCr)
        End While
    End Sub

    Private Sub Command(line As String)
        SyncLock received
            received.Add(line)
        End SyncLock
        Select Case line
            Case "ATE0V1%I30=63", "AT&T156", "AT&T10A04005087=02", "AT&F9"
                Send("OK" + vbCrLf)
            Case "ATI5"
                Send(DateTime.Today.ToString("MMM dd yyyy") + vbCrLf + "OK" + vbCrLf)
            Case "ATI3"
                Send(identification + vbCrLf + "OK" + vbCrLf)
            Case "ATI9"
                Send(buildNumber + vbCrLf + "OK" + vbCrLf)
            Case "AT&T188"
                Send(memoryId + vbCrLf + "OK" + vbCrLf)
            Case "ATDF"
                Send("CONNECT" + vbCrLf)
                Thread.Sleep(200)
                If refuseFlash Then
                    Send("FLASH error" + vbCrLf)
                Else
                    flashing = True
                    Send("REFLASH CONNECTED" + vbCrLf)
                End If
            Case Else
                Send("ERROR" + vbCrLf)
        End Select
    End Sub

    ''' <summary>
    ''' Takes one CR-ended line of the image. A record whose own checksum is wrong is answered Nak;
    ''' "B" and 4 hex digits end the image, checked against the sum of its characters.
    ''' </summary>
    Private Sub ImageLine(line As String)
        Dim record As String = line.Trim()
        If record.Length = 5 AndAlso record.StartsWith("B") Then
            SyncLock received
                imageText.Append(line.Substring(0, line.IndexOf("B")))
            End SyncLock
            Checksum = record.Substring(1)
            flashing = False
            Dim sum As Integer = 0
            For Each c As Char In Image
                sum = (sum + AscW(c)) And &HFFFF
            Next
            If sum = Convert.ToInt32(Checksum, 16) Then
                Send("Checksum OK - re-boot" + vbCrLf)
            Else
                Send("Checksum wrong: " + sum.ToString("X4") + vbCrLf)
            End If
            Return
        End If
        SyncLock received
            imageText.Append(line + vbCr)
        End SyncLock
        If record.StartsWith(":") Then
            Dim total As Integer = 0
            For i As Integer = 1 To record.Length - 2 Step 2
                total += Convert.ToInt32(record.Substring(i, 2), 16)
            Next
            If (total And &HFF) <> 0 Then Send("Nak" + vbCrLf)
        End If
    End Sub

    Public Shared Sub Main(args As String())
        Dim memory As String = ""
        Dim refuse As Boolean = False
        For Each arg As String In args.Skip(3)
            If arg.StartsWith("--memory-id=") Then memory = arg.Substring("--memory-id=".Length)
            If arg = "--refuse" Then refuse = True
        Next
        Dim terminal As New IrisTerminal(args(0), args(1), args(2), memory, refuse)
        terminal.Start()
        Console.WriteLine("Plugged in as " + args(0) + "; press Enter to unplug.")
        Console.ReadLine()
        terminal.Stop()
    End Sub
End Class
