''' <summary>One test a job of the reflasher, each through Form1 as the program runs it.</summary>
Public Class JobTests
    ''' <summary>
    ''' The path starts with /dev/ttyUSB and carries an adaptor name;
    ''' Detection_RowPerAdaptorGoesWhenUnplugged expects a row for this path but none for
    ''' "/dev/ttyUSB-Other-1".
    ''' </summary>
    Const Port As String = "/dev/ttyUSB-Renbelia Adaptor-1"
    ''' <summary>
    ''' This is the first command a terminal records, so the tests treat its arrival as the sign
    ''' that the reflasher has opened the port.
    ''' </summary>
    Const Init As String = "ATE0V1%I30=63"

    <Fact>
    Public Sub Start_ListsNewestFirmwarePerFamily()
        ' The trace file is named by today's date, so an earlier run on the same day would already
        ' hold the start line unless the file is deleted first.
        If File.Exists(Reflasher.TraceFile) Then File.Delete(Reflasher.TraceFile)
        Using app As New Reflasher()
            ' Controls must be read on the thread that runs Form1, so OnUI marshals the read; each
            ' row is the item text, " = ", and the first subitem.
            Dim rows As String() = app.OnUI(Function() app.Control(Of ListView)("ListViewVersions").Items.Cast(Of ListViewItem).Select(Function(item) item.Text + " = " + item.SubItems(1).Text).ToArray())
            Assert.Equal({"T1xx, T2xx, T4xx, T6xx, Homexx, GTxx, TDA14xx = 3.10.0.0", "TDA74xx = 4.9.0.0", "EDGE VS53xx = 2.1.0.0"}, rows)
            Assert.Matches("^IRIS USB Reflasher  \d+\.\d+$", app.OnUI(Function() app.Form.Text))
            app.Close()
        End Using
        ' The check comes after Close, because closing the window is what writes the trace out.
        Assert.Contains("Starting the IRIS USB Reflasher", File.ReadAllText(Reflasher.TraceFile))
    End Sub

    <Fact>
    Public Sub Detection_RowPerAdaptorGoesWhenUnplugged()
        Using app As New Reflasher()
            Dim other = app.Plug("/dev/ttyUSB-Other-1", "IRIS Touch 400 v4.9", "0")
            Dim terminal = app.Plug(Port, "IRIS Touch 400 v4.9", "0")
            Assert.True(Reflasher.Eventually(Function() terminal.Commands.Contains(Init), 5))
            Assert.NotNull(app.Row(Port))
            Assert.Null(app.Row("/dev/ttyUSB-Other-1"))
            Assert.Empty(other.Commands)
            ' An adaptor whose port does not open takes no other port with it when it goes.
            Const broken As String = "/dev/ttyUSB-Renbelia Adaptor-9"
            ' An ordinary empty file at an adaptor-named path is not a terminal, so opening it is
            ' expected to fail and the row should show the error at 0%.
            File.WriteAllText(broken, "")
            Dim status As String = app.RowWith(broken, "Error", 5)
            File.Delete(broken)
            Assert.Equal("Error Opening Com Port | 0%", status)
            Assert.True(Reflasher.Eventually(Function() app.Row(broken) Is Nothing, 5))
            app.Unplug(terminal)
            Assert.True(Reflasher.Eventually(Function() app.Row(Port) Is Nothing, 5))
            ' Plugging in again at the same path must be detected afresh, so Init reaches the new
            ' terminal.
            Dim again = app.Plug(Port, "IRIS Touch 400 v4.9", "0")
            Assert.True(Reflasher.Eventually(Function() again.Commands.Contains(Init), 5))
            Assert.NotNull(app.Row(Port))
        End Using
    End Sub

    <Fact>
    Public Sub Identification_NgSlowChipIsAskedAndWaitedFor()
        Using app As New Reflasher()
            ' The memory id is the answer the terminal gives to AT&T188.
            Dim terminal = app.Plug(Port, "IRIS Touch 400 NG v4.8", "5", memoryId:="BF 25 4A")
            Assert.Contains("re-boot", app.RowWith(Port, "re-boot", 60))
            ' ATI3 and ATI9 are asked twice, around AT&T188, and AT&T156 comes before ATDF; the
            ' 60-second limit gives the slow chip time.
            Assert.Equal({Init, "ATI5", "ATI3", "ATI9", "AT&T188", "ATI3", "ATI9", "AT&T156", "ATDF"}, terminal.Commands)
            ' ImageLine adds back the CR after each line and keeps the LF that starts the next
            ' one, so Image equals the file text exactly when it is sent unchanged.
            Assert.Equal(File.ReadAllText(Path.Combine(Reflasher.HexFolder, "400NG v4.9.0.0.hex")), terminal.Image)
        End Using
    End Sub

    <Fact>
    Public Sub Reflash_SendsNewerFileAndItsChecksum()
        Const port74 As String = "/dev/ttyUSB-Telratix Adaptor-74"
        Using app As New Reflasher()
            Dim terminal = app.Plug(Port, "IRIS Touch 400 v4.8", "5")
            Dim row As String = app.RowWith(Port, "re-boot")
            Assert.Contains("re-boot", row)
            Assert.EndsWith(" | 100%", row)
            Assert.Equal(File.ReadAllText(Path.Combine(Reflasher.HexFolder, "T400 v4.9.0.0.hex")), terminal.Image)
            ' The window title ends with the name of the file that was chosen.
            Assert.EndsWith("T400 v4.9.0.0.hex", app.OnUI(Function() app.Form.Text))
            Dim terminal74 = app.Plug(port74, "IRIS 7400 v4.8", "5")
            Assert.Contains("re-boot", app.RowWith(port74, "re-boot"))
            Assert.Equal(File.ReadAllText(Path.Combine(Reflasher.HexFolder, "TDA7400 v4.9.0.0.hex")), terminal74.Image)
            app.Close()
        End Using
        ' A 74xx model takes the file in blocks of at most 100 chars, the last one included.
        Dim blocks = Regex.Matches(File.ReadAllText(Reflasher.TraceFile), Regex.Escape(port74) + " [^\n]* SENT: ([0-9A-F:\r\n]*?)(B[0-9A-F]{4}\r)?\n(?=/dev/|$)")
        ' Group 1 takes the hex, colons, CRs and LFs of each SENT line for this port, without any
        ' closing "B" plus 4 digits plus CR. If no line matches, Max throws, so the test fails
        ' either way.
        Assert.InRange(blocks.Cast(Of Match).Max(Function(block) block.Groups(1).Length), 1, 100)
    End Sub

    <Fact>
    Public Sub UpToDate_CompletesWithoutFlashing()
        Using app As New Reflasher()
            ' This path is spelled "Adapter", and it is still expected to get a row.
            Dim terminal = app.Plug("/dev/ttyUSB-Renbelia Adapter-1", "IRIS Touch 400 v4.9", "0")
            ' The terminal already runs v4.9, the newest T400 file, so no ATDF is sent and the
            ' status shows three version parts.
            Assert.Equal("Reflash Completed - v4.9.0 | 100%", app.RowWith("/dev/ttyUSB-Renbelia Adapter-1", "Reflash Completed"))
            Assert.DoesNotContain("ATDF", terminal.Commands)
        End Using
    End Sub

    <Fact>
    Public Sub DefaultSettings_SentToUpToDateTerminal()
        Using app As New Reflasher()
            ' The box is set on the UI thread before the terminal is plugged in, so it is already
            ' set at the first identification.
            app.Form.Invoke(New MethodInvoker(Sub() app.Control(Of CheckBox)("CheckBoxDefault").Checked = True))
            Dim terminal = app.Plug(Port, "IRIS Touch 400 v4.9", "0")
            Assert.Equal("Default Successful - Reflash Completed | 100%", app.RowWith(Port, "Default Successful"))
            Assert.Equal({Init, "ATI5", "ATI3", "ATI9", "AT&F9"}, terminal.Commands)
        End Using
    End Sub

    <Fact>
    Public Sub ForceFile_ReplacesChosenFileUnlessAlreadyRunningOrNotAlone()
        Dim force As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "USB Reflasher", "Force")
        Dim forceFile As String = Path.Combine(force, "T400 v4.8.0.0.hex")
        Directory.CreateDirectory(force)
        ' It has 50 records against 100 in HexFolder, so the Image comparisons show which file was
        ' sent.
        Reflasher.WriteHex(forceFile, 50)
        Try
            Using app As New Reflasher()
                ' The terminal reports v4.9, newer than the forced v4.8 file, and is still
                ' expected to be flashed with it.
                Dim terminal = app.Plug(Port, "IRIS Touch 400 v4.9", "0")
                Assert.Contains("re-boot", app.RowWith(Port, "re-boot"))
                Assert.Equal(File.ReadAllText(forceFile), terminal.Image)
                app.Unplug(terminal)
                Assert.True(Reflasher.Eventually(Function() app.Row(Port) Is Nothing, 5))
                terminal = app.Plug(Port, "IRIS Touch 400 v4.8", "0")
                Assert.Equal("Reflash Completed - v4.8.0 | 100%", app.RowWith(Port, "Reflash Completed"))
                app.Unplug(terminal)
                Assert.True(Reflasher.Eventually(Function() app.Row(Port) Is Nothing, 5))
                ' A second file in Force is expected to cancel forcing, so the newest file from
                ' HexFolder is sent.
                Reflasher.WriteHex(Path.Combine(force, "T400 v4.7.0.0.hex"), 50)
                terminal = app.Plug(Port, "IRIS Touch 400 v4.8", "0")
                Assert.Contains("re-boot", app.RowWith(Port, "re-boot"))
                Assert.Equal(File.ReadAllText(Path.Combine(Reflasher.HexFolder, "T400 v4.9.0.0.hex")), terminal.Image)
            End Using
        Finally
            ' The Force folder is removed so that later tests get the normal file choice.
            Directory.Delete(force, True)
        End Try
    End Sub

    <Fact>
    Public Sub HomeFix_SentOnceThenIdentifiedAgainAndFlashed()
        Using app As New Reflasher()
            Dim terminal = app.Plug(Port, "IRIS Home 20 v19.13", "2")
            Assert.Contains("re-boot", app.RowWith(Port, "re-boot"))
            ' The fix command is sent once, then ATI3 and ATI9 are asked again before ATDF.
            Assert.Equal({Init, "ATI5", "ATI3", "ATI9", "AT&T10A04005087=02", "ATI3", "ATI9", "ATDF"}, terminal.Commands)
        End Using
    End Sub

    <Fact>
    Public Sub UnknownModel_IsNotFlashed()
        Const knownPort As String = "/dev/ttyUSB-Renbelia Adaptor-2"
        Using app As New Reflasher()
            ' Plugged in together, so both are identified in the same rounds.
            app.Plug(knownPort, "IRIS Touch 400 v4.8", "5")
            Dim terminal = app.Plug(Port, "IRIS Touch 999 v1.0", "0")
            Assert.StartsWith("Unknown Model - It is not possible to upgrade this model - ", app.RowWith(Port, "Unknown Model"))
            Assert.DoesNotContain("ATDF", terminal.Commands)
            Assert.Contains("re-boot", app.RowWith(knownPort, "re-boot"))
        End Using
    End Sub

    <Fact>
    Public Sub Refusals_FlashErrorAndNakStopTheReflash()
        Const nakPort As String = "/dev/ttyUSB-Telratix Adaptor-2"
        Using app As New Reflasher()
            ' With refuse set, the terminal answers CONNECT and then FLASH error instead of
            ' REFLASH CONNECTED.
            app.Plug(Port, "IRIS Touch 400 v4.8", "5", refuse:=True)
            Assert.Equal("Unable to upgrade this device | 0%", app.RowWith(Port, "Unable"))
            ' WriteHex makes each record's bytes total 0 mod 256; the T200 file's first check byte
            ' is one higher, so the total is 1 and ImageLine answers Nak.
            Dim terminal = app.Plug(nakPort, "IRIS Touch 200 v4.8", "5")
            Assert.Contains("Nak", app.RowWith(nakPort, "Nak"))
            ' If Checksum stays Nothing for 2 seconds, no closing checksum line came after the
            ' Nak.
            Assert.False(Reflasher.Eventually(Function() terminal.Checksum IsNot Nothing, 2))
        End Using
    End Sub

    <Fact>
    Public Sub Trace_HoldsPortTrafficAndDecisions()
        Const tracePort As String = "/dev/ttyUSB-Telratix Adaptor-3"
        Using app As New Reflasher()
            app.Plug(tracePort, "IRIS Touch 400 v4.9", "0")
            ' Waiting for completion before Close means the trace also holds the up-to-date
            ' decision.
            app.RowWith(tracePort, "Reflash Completed")
            app.Close()
        End Using
        Dim trace As String = File.ReadAllText(Reflasher.TraceFile)
        For Each entry As String In {"SENT: ATI3", "RECEIVED: OK", "File .*T400 v4\.9\.0\.0\.hex", "Software up to date"}
            ' A dot does not match a newline here, so the port path and each entry must be on the
            ' same trace line.
            Assert.Matches(Regex.Escape(tracePort) + " .* " + entry, trace)
        Next
    End Sub
End Class
