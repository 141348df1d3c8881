Imports SyvoTor

Public Class PlayingTests

    <Fact>
    Public Sub MotorsRunWithSpeedAndDirection()
        Play("Use board Uno",
             "Connect motor fan to pins 9, 7 and 8",
             "Connect motor pump to pin 4",
             "Run fan counterclockwise at 60%",
             "Run pump at 30%")
        Dim arrCommands As String() = BoardCommands()
        ' 60% of 255 is 153, the analogue write on pin 9; counterclockwise writes 0 and 1 to
        ' direction pins 7 and 8, while the one-pin pump is only switched on. Every pin is made an
        ' output before any write.
        Assert.Equal({"DPM 9 O", "DPM 7 O", "DPM 8 O", "DPM 4 O", "DW 7 0", "DW 8 1", "AW 9 153 0", "DW 4 1"}, arrCommands.Take(8))
    End Sub

    <Fact>
    Public Sub OutputsSwitchAndLight()
        Dim objForm As Form = Prepare({
            "Use board Uno",
            "Connect LED rgb to pins 9, 10 and 11",
            "Connect LED sink to pin 13 current sink",
            "Connect relay horn to pin 7",
            "Connect Meccanoid LED eye to pin 2",
            "Activate horn",
            "Light rgb violet at 100%",
            "Light sink",
            "Light eye red at 50%"}, "M2")
        PlayWith(objForm, Keys.F1)
        Dim strLog As String = BoardLog()
        ' The current-sink LED is lit by writing 0. Each command is sought at a line start and
        ' followed by ' ->', and vbLf is put before the log as well, so the first line can match
        ' and no command matches inside a longer one.
        For Each strCommand In {"DW 7 1", "AW 9 127 0", "AW 10 0 0", "AW 11 255 0", "DW 13 0", "MNSLC 2 4 0 0 0"}
            Assert.Contains(vbLf & strCommand & " ->", vbLf & strLog)
        Next
        ' This part is checked in the raw log because BoardCommands drops everything after '|'.
        Assert.Contains("leds 2=rgb 4,0,0 shift 0", strLog)
    End Sub

    <Fact>
    Public Sub ServosAndSteppersMove()
        Dim objForm As Form = Prepare({
            "Connect Meccanoid servo motor head to pin 2 at position 1",
            "Connect stepper motor arm to pins 4, 5, 6 and 7",
            "Move head to 30 degrees clockwise",
            "Move head by 45 degrees counterclockwise",
            "Move arm 20 steps in 1 seconds",
            "Let done = 1"}, "M2")
        PlayWith(objForm, Keys.F1)
        ' Only Meccanoid and stepper commands are compared, in order: the relative move first
        ' reads the servo's position back as 93 before setting the next one.
        Assert.Equal({"MNI 2 -> Found", "MNSSMP 2 0 93 0", "MNGSMP 2 0 -> 93", "MNSSMP 2 0 145 0", "SMS 4 5 6 7 20 50 -> Done"},
                     BoardCommands().Where(Function(strLine) strLine.StartsWith("MN") Or strLine.StartsWith("SMS")).Take(5).ToArray())
        ' done being set shows playing went on past the moves to the last line.
        Assert.Equal(1D, Variables(objForm)("done"))
    End Sub

    <Fact>
    Public Sub AMeccanoidChainThatIsNotFoundStopsPlaying()
        Dim objForm As Form = Play("Connect Meccanoid LED eye to pin 3", "Let after = 1")
        Assert.Equal("Error on line 1: The Meccanoid device 'eye' could not be initialised", Status(objForm))
        Assert.False(Variables(objForm).ContainsKey("after"))
    End Sub

    <Fact>
    Public Sub InputsAreWaitedForJumpedOnAndRead()
        Dim objForm As Form = Prepare({
            "Connect button go to pin 4",
            "Connect potentiometer knob to analogue pin 0",
            "Connect ultrasonic distance sensor eye to pin 12",
            "Wait until go is pressed",
            "Jump to far if knob > 60",
            "Let skipped = 1",
            "Label far",
            "Let distance = eye"}, "A0 700", "U12 35")
        ' F1 is pressed without PlayWith so the test can act during playing: once pin 4 has been
        ' read Low the program must still be waiting, and rewriting the inputs with D4 High lets
        ' it go on.
        PressKey(Editor(objForm), Keys.F1)
        Pump(Function() BoardLog().Contains("DR 4 -> Low"))
        Assert.Equal(frmMain.enuProgramState.Playing, State(objForm))
        SetInputs("D4 High", "A0 700", "U12 35")
        Pump(Function() State(objForm) = frmMain.enuProgramState.Editing)
        ' The knob's input makes the jump to far taken, so 'Let skipped = 1' never runs, and eye's
        ' 35 lands in distance.
        Assert.False(Variables(objForm).ContainsKey("skipped"))
        Assert.Equal(35D, Variables(objForm)("distance"))
    End Sub

    <Fact>
    Public Sub MathsErrorsStopPlayingWithTheirMessage()
        ' Each Play gives a fresh form, so every sequence starts without the previous one's
        ' variables; an error stops playing at its line, so b is never set.
        Dim objForm As Form = Play("Let zero = 0", "Let a = 1 / zero", "Let b = 1")
        Assert.Equal("Error on line 2: Division by zero is impossible", Status(objForm))
        Assert.False(Variables(objForm).ContainsKey("b"))
        objForm = Play("Let a = -4", "Let b = square root of a")
        Assert.Equal("Error on line 2: Taking the square root of a negative number is impossible", Status(objForm))
        ' The trailing space after 'a * 3' must not matter.
        objForm = Play("Let a = 7", "Let b = a * 3 ", "Let c = sine of 30", "Let d = round of 2.5")
        Assert.Equal(21D, Variables(objForm)("b"))
        ' Sine of 30 giving 0.5 means the angle is in degrees; the result is rounded to 6 places
        ' because it is not exactly 0.5.
        Assert.Equal(0.5D, Math.Round(Variables(objForm)("c"), 6))
        Assert.Equal(3D, Variables(objForm)("d"))
    End Sub

    <Fact>
    Public Sub SubroutinesReturnToTheLineAfterTheJump()
        Dim objForm As Form = Play("Jump to setup", "Let after = x", "Stop", "Subroutine setup", "Let x = 5", "Return")
        Assert.Equal(5D, Variables(objForm)("after"))
    End Sub

    <Fact>
    Public Sub TheDisplayWindowDrawsWhatItIsTold()
        ' 'Clear line at 0, 0' removes the drawn line, leaving the writing and the rectangle; n
        ' was never set, so it is written as '?'.
        Dim objForm As Form = Play(
            "Use stroke colour red",
            "Draw line from 0, 0 to 50, 50",
            "Write ""Hi "" n at 10, 10",
            "Clear line at 0, 0",
            "Use fill colour #0000FF",
            "Draw rectangle at -20, 20 with width 10 and height 10")
        Dim objDisplay As frmDisplay = CType(Member(objForm, "objDisplay"), frmDisplay)
        Assert.True(objDisplay.Visible)
        Assert.Equal(New frmDisplay.enuObjectType() {frmDisplay.enuObjectType.Writing, frmDisplay.enuObjectType.Rectangle}, objDisplay.DisplayObjects.Select(Function(objObject) objObject.Type).ToArray())
        Assert.Equal("Hi ?", objDisplay.DisplayObjects(0).Text)
        ' The rectangle takes the red stroke set at the start and the blue fill set just before
        ' it.
        Assert.Equal(Color.Blue.ToArgb, objDisplay.DisplayObjects(1).FillColour.ToArgb)
        Assert.Equal(Color.Red.ToArgb, objDisplay.DisplayObjects(1).StrokeColour.ToArgb)
    End Sub

    <Fact>
    Public Sub StopAndResetPutsOutputsOff()
        Play("Connect LED lamp to pin 13", "Activate lamp", "Stop and reset", "Let never = 1")
        ' Skip(2) leaves out the first two logged commands; after them only the lamp going on and
        ' reset switching it off may appear, so the last line is never played.
        Assert.Equal({"DW 13 1", "DW 13 0"}, BoardCommands().Skip(2).ToArray())
    End Sub

    <Fact>
    Public Sub StopAndThenEscClearVariablesAndDisplay()
        Dim objForm As Form = Prepare({"Let x = 1", "Draw circle at 0, 0 with radius 5", "Wait 30 seconds"})
        PressKey(Editor(objForm), Keys.F1)
        Pump(Function() Status(objForm).StartsWith("Playing line 3 (continuing in"))
        CType(Member(objForm, "btnStop"), ToolStripButton).PerformClick()
        Pump(Function() State(objForm) = frmMain.enuProgramState.Editing)
        Dim objDisplay As frmDisplay = CType(Member(objForm, "objDisplay"), frmDisplay)
        ' Stop keeps the variable and the circle; only Esc clears both.
        Assert.Equal(1D, Variables(objForm)("x"))
        Assert.Single(objDisplay.DisplayObjects)
        PressKey(Editor(objForm), Keys.Escape)
        Pump(Function() Variables(objForm).Count = 0)
        Assert.Empty(objDisplay.DisplayObjects)
    End Sub

    <Fact>
    Public Sub StepMovesToTheNextLinePreviewStaysAndContinuePlaysFromTheCaret()
        Dim objForm As Form = Prepare({"Let a = 1", "", "Let b = 2", "Let c = 3"})
        PlayWith(objForm, Keys.F3)
        Assert.Equal(1D, Variables(objForm)("a"))
        Assert.Equal(2, Editor(objForm).CurrentLine)
        ' F4 plays the caret's line but leaves the caret there, so c is not yet set; F2 then
        ' continues from the caret.
        PlayWith(objForm, Keys.F4)
        Assert.Equal(2D, Variables(objForm)("b"))
        Assert.Equal(2, Editor(objForm).CurrentLine)
        Assert.False(Variables(objForm).ContainsKey("c"))
        PlayWith(objForm, Keys.F2)
        Assert.Equal(3D, Variables(objForm)("c"))
    End Sub

    <Fact>
    Public Sub WithoutTheRightBoardPlayingEndsInTheConnectionError()
        Try
            Attach(Nothing)
            Dim objForm As Form = NewMainForm("Let a = 1")
            PlayWith(objForm, Keys.F1)
            Assert.Equal("Error: An Default running version 1.3 of the SyvoTor firmware must be plugged into a USB port", Status(objForm))
            Attach("1.2")
            objForm = NewMainForm("Use board Uno" & vbLf & "Let a = 1")
            PlayWith(objForm, Keys.F1)
            Assert.Equal("Error: An Arduino/Genuino Uno running version 1.3 of the SyvoTor firmware must be plugged into a USB port", Status(objForm))
            Attach("1.3", "Mega")
            objForm = NewMainForm("Use board Uno" & vbLf & "Let a = 1")
            PlayWith(objForm, Keys.F1)
            Assert.StartsWith("Error: An Arduino/Genuino Uno", Status(objForm))
        Finally
            ' Reattaches the default Uno with 1.3, so the tests after this one find the board they
            ' expect even when an assertion failed.
            Attach()
        End Try
    End Sub

End Class
