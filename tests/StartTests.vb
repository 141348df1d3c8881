''' <summary>SyvoTor.exe started as its users start it, with the board's stand-in attached.</summary>
Public Class StartTests

    ''' <summary>
    ''' Each test calls this first: NewMainForm gives a fresh default form, closing the board port
    ''' first if it is open, before Attach and SetInputs run. The file at LogPath is emptied before
    ''' any program starts. The lines are joined with vbLf, so the file ends with no trailing
    ''' newline.
    ''' </summary>
    Private Function SequenceFile(ParamArray arrLines As String()) As String
        NewMainForm()
        Attach()
        SetInputs()
        File.WriteAllText(LogPath, "")
        Dim strPath As String = Path.Combine(Folder, "started.seq")
        File.WriteAllText(strPath, String.Join(vbLf, arrLines))
        Return strPath
    End Function

    <Fact>
    Public Sub StartOpensTheFileGivenInACentredWindow()
        Dim strPath As String = SequenceFile("Wait 1 seconds")
        Using objProgram As Process = StartProgram(String.Format("""{0}""", strPath))
            Try
                ' timeout stops xdotool after 20 seconds. --sync makes the search wait for a
                ' window titled exactly "started - SyvoTor", which matches the file name
                ' started.seq. getwindowgeometry --shell then prints KEY=value lines.
                Dim objSearch As Process = Process.Start(New ProcessStartInfo("timeout", "20 xdotool search --sync --name ""^started - SyvoTor$"" getwindowgeometry --shell") With {.UseShellExecute = False, .RedirectStandardOutput = True})
                Dim strGeometry As String = objSearch.StandardOutput.ReadToEnd()
                objSearch.WaitForExit()
                ' Only lines that split into two parts are kept, so "X=660" becomes key X with
                ' value 660. CInt throws on a value that is not a number.
                Dim arrValues = strGeometry.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(strLine) strLine.Split("="c)).Where(Function(arrPair) arrPair.Length = 2).ToDictionary(Function(arrPair) arrPair(0), Function(arrPair) CInt(arrPair(1)))
                Assert.True(arrValues.ContainsKey("X"), "The window did not open: " & strGeometry)
                ' The window's centre, X + WIDTH \ 2, must lie within 40 pixels of the screen's
                ' centre. For example, on a 1920-wide screen, X=660 and WIDTH=600 give 960, inside
                ' 920..1000.
                Assert.InRange(arrValues("X") + arrValues("WIDTH") \ 2, Screen.PrimaryScreen.Bounds.Width \ 2 - 40, Screen.PrimaryScreen.Bounds.Width \ 2 + 40)
            Finally
                ' The program is killed even when an assert fails, so its window does not outlive
                ' the test.
                objProgram.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub KeysTypedWhilePlayingEndAWaitAreJumpedOnAndStop()
        ' Only the key a jumps to "pressed", which activates the lamp on pin 13. The 30-second
        ' wait that follows keeps the sequence playing while the Escape keys arrive.
        Dim strPath As String = SequenceFile("Connect LED lamp to pin 13", "Draw circle at 0, 0 with radius 5", "Wait for keypress", "Jump to pressed if key a", "Stop", "Label pressed", "Activate lamp", "Wait 30 seconds")
        Using objProgram As Process = StartProgram(String.Format("""{0}"" /autoplay", strPath))
            Try
                ' The keys go to whichever window and control hold the focus once the display window shows.
                RunAndWait("timeout", "20 xdotool search --sync --onlyvisible --name ^Display$")
                Threading.Thread.Sleep(500)
                RunAndWait("xdotool", "key a")
                ' "DW 13 1" reaching the board shows that the jump on a was taken.
                Pump(Function() BoardCommands().Contains("DW 13 1"))
                ' Esc stops the wait that follows, and a second Esc resets the devices.
                RunAndWait("xdotool", "key Escape")
                Threading.Thread.Sleep(500)
                RunAndWait("xdotool", "key Escape")
                Pump(Function() BoardCommands().Contains("DW 13 0"))
                ' Nothing was typed into the editor, so closing asks nothing.
                RunAndWait("xdotool", "search --name ""^started - SyvoTor$"" windowactivate --sync key alt+F4")
                ' WaitForExit returns False if the program is still open after 10 seconds.
                Assert.True(objProgram.WaitForExit(10000), "Closing asked about unsaved changes")
            Finally
                If Not objProgram.HasExited Then objProgram.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub AutoplayAutocloseAndNouiPlayTheFileAndClose()
        Dim strPath As String = SequenceFile("Connect LED lamp to pin 13", "Activate lamp")
        Assert.Equal(0, RunProgram(String.Format("""{0}"" /autoplay /autoclose /noui", strPath)))
        Assert.Contains("DW 13 1", BoardCommands())
    End Sub

    <Fact>
    Public Sub AutocloseClosesOnAnError()
        Dim strPath As String = SequenceFile("Connect LED lamp to pin 13", "Activate lamp", "Frobnicate")
        ' "Frobnicate" is no sequence command. The run must still exit with 0, and no "DW 13 1"
        ' may be sent, although Activate lamp comes before the bad line.
        Assert.Equal(0, RunProgram(String.Format("""{0}"" /autoplay /autoclose", strPath)))
        Assert.DoesNotContain("DW 13 1", BoardCommands())
    End Sub

    <Fact>
    Public Sub NoconnectSendsNoPinModes()
        Dim strPath As String = SequenceFile("Connect LED lamp to pin 13", "Activate lamp")
        Assert.Equal(0, RunProgram(String.Format("""{0}"" /autoplay /autoclose /noconnect", strPath)))
        Assert.Contains("DW 13 1", BoardCommands())
        ' With /noconnect no command starting "DPM" is sent, yet the lamp is still switched on.
        Assert.DoesNotContain(BoardCommands(), Function(strCommand) strCommand.StartsWith("DPM"))
    End Sub

    <Fact>
    Public Sub NostopLeavesTheDevicesOnClosing()
        Dim strPath As String = SequenceFile("Connect LED lamp to pin 13", "Activate lamp")
        Assert.Equal(0, RunProgram(String.Format("""{0}"" /autoplay /autoclose /nostop", strPath)))
        ' With /nostop the lamp's "DW 13 1" is the last command sent. The second run, without
        ' /nostop, must end with "DW 13 0" instead.
        Assert.Equal("DW 13 1", BoardCommands().Last)
        File.WriteAllText(LogPath, "")
        Assert.Equal(0, RunProgram(String.Format("""{0}"" /autoplay /autoclose", strPath)))
        Assert.Equal("DW 13 0", BoardCommands().Last)
    End Sub

End Class
