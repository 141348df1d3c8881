Imports SyvoTor

''' <summary>
''' Checks how the sequence parser turns lines into commands, devices, labels and variables, and how
''' it reports faulty lines. Parse builds a fresh main form from the lines, invokes ParseSequence
''' and returns arrCommands, keyed by zero-based line number; it keeps the form in objForm so a test
''' can then read booParsingError, arrDevices, arrVariablesName or the status. Keys flattens a
''' command's parameters into one string, so each assertion compares all of them, and their order,
''' at once. Error messages, by contrast, count lines from 1.
''' </summary>
Public Class ParserTests

    Private objForm As Form

    ''' <summary>
    ''' objForm is replaced on every call, so each case in the loop of
    ''' FaultyLinesGiveErrorOnTheirLine reads its own form.
    ''' </summary>
    Private Function Parse(ParamArray arrLines As String()) As Dictionary(Of Integer, Command)
        objForm = NewMainForm(String.Join(vbLf, arrLines))
        Invoke(objForm, "ParseSequence")
        Return CType(Member(objForm, "arrCommands"), Dictionary(Of Integer, Command))
    End Function

    ''' <summary>
    ''' Joins the parameters as Key=Value in the order the dictionary enumerates them, so the
    ''' assertions also pin the order the parser adds them. A List(Of String) value is joined with
    ''' '|', as a quoted text and a variable become Elements="Level: |level; other values use the
    ''' invariant culture, so a Decimal prints as 2 or 0.5 under any locale.
    ''' </summary>
    Private Function Keys(objCommand As Command) As String
        Return String.Join(" ", objCommand.Parameters.Select(Function(objPair) objPair.Key & "=" & If(TypeOf objPair.Value Is List(Of String), String.Join("|", CType(objPair.Value, List(Of String))), String.Format(Globalization.CultureInfo.InvariantCulture, "{0}", objPair.Value))))
    End Function

    <Fact>
    Public Sub EveryCommandFormLeavesWhatPlayCurrentLineReads()
        ' One line for each command form; the index into the result is the zero-based line, so
        ' arrCommands(2) is the LED lamp's line.
        Dim arrCommands = Parse(
            "Use board Mega",
            "Connect motor fan to pins 9, 7 and 8",
            "Connect LED lamp to pins 3 and 5 as warm and cold current sink",
            "Connect stepper motor arm to pins 22, 23, 24 and 25",
            "Connect Meccanoid servo motor head to pin 2 at position 2",
            "Connect button go to analogue pin 1 as up and down",
            "Connect potentiometer knob to analogue pin 0",
            "Run fan counterclockwise at 50%",
            "Accelerate fan to 80% in 2 seconds",
            "Stop fan in 1 seconds",
            "Stop and reset",
            "Fade lamp to warm at 40% in 3 seconds",
            "Move head by 30 degrees clockwise in 1 seconds",
            "Move head to centre",
            "Move arm 200 steps counterclockwise at 100 steps per second",
            "Disable arm",
            "Subroutine blink",
            "Jump to blink until knob >= 50",
            "Jump to blink if key space",
            "Let level = square root of knob",
            "Let total = level * 2",
            "Wait until go is up or 5 seconds",
            "Wait for keypress",
            "Use font Liberation Sans -- a comment",
            "Clear writing at 10, -20",
            "Draw rectangle at 0, 0 with width 40 and height 30 centred",
            "Write ""Level: "" level at 0, 100",
            "Return")
        Assert.False(CBool(Member(objForm, "booParsingError")))
        ' Use board Mega sets intBoard, and the six Connect lines give six devices.
        Assert.Equal(SyvoTor.frmMain.enuBoardType.Mega, Member(objForm, "intBoard"))
        Assert.Equal(6, CType(Member(objForm, "arrDevices"), List(Of Device)).Count)
        ' 'pins 3 and 5' puts 5 in the second digital pin, 'as warm and cold' gives the actions,
        ' and 'current sink' sets CurrentSink.
        Dim objLamp As Device = arrCommands(2).DeviceA
        Assert.Equal({"warm", "cold"}, objLamp.Actions)
        Assert.True(objLamp.CurrentSink)
        Assert.Equal(5, objLamp.DigitalPin2)
        Assert.Equal(2, arrCommands(4).DeviceA.ChainPosition)
        Assert.Equal(1, arrCommands(5).DeviceA.AnaloguePin)
        Assert.Equal("Direction=Counterclockwise Speed=50", Keys(arrCommands(7)))
        ' A line naming no direction still gets Clockwise, and a percentage is kept as the bare
        ' number.
        Assert.Equal("Direction=Clockwise Speed=80 Time=2", Keys(arrCommands(8)))
        Assert.Equal("fan", arrCommands(9).DeviceA.Name)
        Assert.Equal("Time=1", Keys(arrCommands(9)))
        ' 'Stop and reset' names no device, yet DeviceA is there with an empty name; Reset=True
        ' tells it apart from 'Stop fan'.
        Assert.Equal("", arrCommands(10).DeviceA.Name)
        Assert.Equal("Reset=True", Keys(arrCommands(10)))
        Assert.Equal("Action=warm Brightness=40 Time=3", Keys(arrCommands(11)))
        Assert.Equal("Direction=Clockwise Variant=By Number=30 Time=1", Keys(arrCommands(12)))
        ' 'to centre' gives ToCentre=True and still a Clockwise direction.
        Assert.Equal("Direction=Clockwise Variant=To ToCentre=True", Keys(arrCommands(13)))
        Assert.Equal("Direction=Counterclockwise Number=200 Speed=100", Keys(arrCommands(14)))
        Assert.Equal("Disable", arrCommands(15).Name)
        ' The Subroutine line leaves no command, so key 16 is absent; the jumps on the next two
        ' lines point at it with Line=16.
        Assert.False(arrCommands.ContainsKey(16))
        Assert.Equal("Line=16 Type=Subroutine Variant=Until Operator=>= Number=50", Keys(arrCommands(17)))
        Assert.Equal("knob", arrCommands(17).DeviceA.Name)
        Assert.Equal("Line=16 Type=Subroutine Variant=If Key=Space", Keys(arrCommands(18)))
        ' Reading a device in an expression puts the device in DeviceA and the property Reading,
        ' not a variable name.
        Assert.Equal("Name=level Variant=Function Function=Square Root PropertyA=Reading", Keys(arrCommands(19)))
        Assert.Equal("knob", arrCommands(19).DeviceA.Name)
        Assert.Equal("Name=total Variant=Operator VariableNameA=level Operator=* NumberB=2", Keys(arrCommands(20)))
        ' Numbers in expressions are stored as Decimal, which Keys prints as 2.
        Assert.IsType(Of Decimal)(arrCommands(20).Parameters("NumberB"))
        ' 'until go is up or 5 seconds' keeps both the action and a Time, as the DeviceAndTime
        ' variant.
        Assert.Equal("Action=up Variant=DeviceAndTime Time=5", Keys(arrCommands(21)))
        Assert.Equal("Variant=Keypress", Keys(arrCommands(22)))
        ' The '--' comment is cut off, and the font name keeps its inner space.
        Assert.Equal("FontName=Liberation Sans", Keys(arrCommands(23)))
        ' A negative coordinate such as -20 is read as a number.
        Assert.Equal("Variant=Object Type=Writing Point1X=10 Point1Y=-20", Keys(arrCommands(24)))
        Assert.Equal("Type=Rectangle Point1X=0 Point1Y=0 Width=40 Height=30 Centred=True", Keys(arrCommands(25)))
        Assert.Equal("Elements=""Level: |level Point1X=0 Point1Y=100", Keys(arrCommands(26)))
        Assert.Equal("Return", arrCommands(27).Name)
    End Sub

    <Fact>
    Public Sub VariablesStandWhereNumbersMayWithNameKeys()
        Dim arrCommands = Parse(
            "Connect motor fan to pin 9",
            "Accelerate fan to speed in ramp seconds",
            "Draw circle at x, 5 with radius r",
            "Jump to done if count <> limit",
            "Label done")
        ' Where a word stands in place of a number, the key gains a Name suffix: SpeedName,
        ' TimeName, Point1XName, RadiusName.
        Assert.Equal("Direction=Clockwise SpeedName=speed TimeName=ramp", Keys(arrCommands(1)))
        Assert.Equal("Type=Circle Point1XName=x Point1Y=5 RadiusName=r", Keys(arrCommands(2)))
        Assert.Equal("Line=4 Type=Label Variant=If VariableNameA=count Operator=<> VariableNameB=limit", Keys(arrCommands(3)))
    End Sub

    <Fact>
    Public Sub LetTakesOperandsAndOperatorsApart()
        Dim arrCommands = Parse(
            "Connect ultrasonic distance sensor eye to pin 12",
            "Let a = b -3",
            "Let c = eye / 2",
            "Let d = 4")
        ' 'b -3' is split into b, the operator - and 3, not read as b followed by the number -3.
        Assert.Equal("Name=a Variant=Operator VariableNameA=b Operator=- NumberB=3", Keys(arrCommands(1)))
        ' A device operand gives PropertyA=Reading in place of VariableNameA.
        Assert.Equal("Name=c Variant=Operator PropertyA=Reading Operator=/ NumberB=2", Keys(arrCommands(2)))
        ' A lone number still takes the Operator variant, with only NumberA.
        Assert.Equal("Name=d Variant=Operator NumberA=4", Keys(arrCommands(3)))
        ' Each Let adds its name to arrVariablesName in line order; b is only read, so it is not
        ' among the keys.
        Assert.Equal({"a", "c", "d"}, CType(Member(objForm, "arrVariablesName"), Dictionary(Of String, String)).Keys)
    End Sub

    <Fact>
    Public Sub LightTakesColoursAndKeysTakeTheirNames()
        Dim arrCommands = Parse(
            "Connect LED rgb to pins 9, 10 and 11",
            "Connect switch flip to pin 4 as left and right",
            "Light rgb pg",
            "Light rgb #00ff7f at 10%",
            "Jump to top if key q",
            "Jump to top until flip is Right",
            "Label top")
        ' 'pg' is expected to be read as PaleGreen; a hex colour comes out upper-cased, and 'at
        ' 10%' gives Brightness.
        Assert.Equal("Action=PaleGreen", Keys(arrCommands(2)))
        Assert.Equal("Action=#00FF7F Brightness=10", Keys(arrCommands(3)))
        ' Key names are stored capitalised, so q becomes Q, while 'Right' is matched to the
        ' spelling 'right' the switch was declared with.
        Assert.Equal("Q", arrCommands(4).Parameters("Key"))
        Assert.Equal("right", arrCommands(5).Parameters("Action"))
    End Sub

    <Fact>
    Public Sub LabelsAndDevicesMayBeUsedAboveTheirLines()
        Dim arrCommands = Parse(
            "Jump to later",
            "Activate horn",
            "Connect relay horn to pin 7",
            "Label later")
        ' A jump to a label and the use of a device above their declaring lines still parse; Line
        ' holds the label's zero-based index 3.
        Assert.False(CBool(Member(objForm, "booParsingError")))
        Assert.Equal(3, arrCommands(0).Parameters("Line"))
        Assert.Equal("horn", arrCommands(1).DeviceA.Name)
    End Sub

    <Fact>
    Public Sub FaultyLinesGiveErrorOnTheirLine()
        ' Each case pairs a sequence with the start of its status message; the lines are joined
        ' with vbLf and split back on ChrW(10).
        Dim arrCases As String()() = {
            New String() {"Frobnicate fan", "Error on line 1: Unknown command 'Frobnicate'"},
            New String() {"Wait 1 seconds" & vbLf & "Run fan", "Error on line 2: Unknown device 'fan'"},
            New String() {"Connect LED lamp to pin 13" & vbLf & "Run lamp", "Error on line 2: Expected a Motor, but 'lamp' is a LED"},
            New String() {"Label top" & vbLf & "Label top", "Error on line 2: The label 'top' is declared twice"},
            New String() {"Jump to nowhere", "Error on line 1: Unknown label 'nowhere'"},
            New String() {"Connect motor fan to pin 9" & vbLf & "Connect relay fan to pin 8", "Error on line 2: The device 'fan' is connected twice"},
            New String() {"Connect motor fan to pin 99", "Error on line 1: Expected a pin from 0 to 69"},
            New String() {"Connect motor fan to pin 9" & vbLf & "Run fan at 150%", "Error on line 2: Expected a number from 0 to 100"},
            New String() {"Wait 2 minutes", "Error on line 1: Expected 'seconds' but found 'minutes'"}}
        For Each arrCase In arrCases
            Parse(arrCase(0).Split(ChrW(10)))
            ' The case's text is the assertion message, so a failure shows which case broke.
            Assert.True(CBool(Member(objForm, "booParsingError")), arrCase(0))
            ' StartsWith lets the status carry more text after the expected message.
            Assert.StartsWith(arrCase(1), Status(objForm))
        Next
    End Sub

End Class
