Imports System.Globalization

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ' Words that may follow "key" in a Jump, in the spelling PlayCurrentLine compares with
    Private Shared ReadOnly strKeyNames As String() = {"Any", "No", "Apostrophe", "Asterisk", "Backslash", "Backspace", "Comma", "Delete", "Down", "End", "Enter", "Equals", "FullStop", "GraveAccent", "Hash", "Home", "Hyphen", "Insert", "Left", "LeftSquareBracket", "Minus", "PageDown", "PageUp", "Period", "Plus", "Pound", "Return", "Right", "RightSquareBracket", "Semicolon", "Slash", "Space", "Tab", "Up"}
    ' Functions of Let, and the comparisons of Jump and Wait
    Private Shared ReadOnly strFunctionNames As String() = {"Absolute", "Arccosine", "Arcsine", "Arctangent", "Ceiling", "Cosine", "Floor", "Round", "Sine", "Tangent"}
    Private Shared ReadOnly strOperators As String() = {"<", "<=", "=", ">=", ">", "<>"}

    ''' <summary>
    ''' One word, number, quoted text, symbol or comment of a line, with the style it is coloured in.
    ''' </summary>
    Private Class SequenceToken
        Public Text As String
        Public Position As Integer
        Public Length As Integer
        Public IsWord As Boolean
        Public IsNumber As Boolean
        Public IsText As Boolean
        Public IsComment As Boolean
        Public Value As Decimal
        Public Style As Integer = 0
    End Class

    ' Raised for a faulty line, with the message the status bar shows
    Private Class ParsingException
        Inherits Exception

        Public Sub New(strMessage As String)
            MyBase.New(strMessage)
        End Sub
    End Class

    ' The line being parsed: its tokens without the comment, the next one, its command and text
    Private arrParseTokens As List(Of SequenceToken)
    Private intParseToken As Integer
    Private objParseCommand As Command
    Private strParseLine As String
    Private intParseLinePosition As Integer

    ''' <summary>
    ''' Reads every line of the sequence into arrCommands, arrDevices, the labels, the variable
    ''' names and intBoard, colours it and reports each faulty line. Declarations (Connect, Label,
    ''' Subroutine, Use board) are read first, so that they may be used above the line that
    ''' declares them.
    ''' </summary>
    Private Sub ParseSequence()
        ' Start from nothing: no commands, devices, labels, variables or board
        arrCommands.Clear()
        arrDevices.Clear()
        arrLabelsName.Clear()
        arrLabelsType.Clear()
        arrLabelsLine.Clear()
        arrVariablesName.Clear()
        intBoard = enuBoardType.Default
        ' Clear the red squiggles of the last parse
        With sciSequence
            .IndicatorCurrent = 8
            .IndicatorClearRange(0, .TextLength)
        End With
        booParsingError = False
        booParsingErrorHighlighted = False

        ' Split every line into tokens once, keeping its text and its position in the editor
        Dim intLineCount As Integer = sciSequence.Lines.Count
        Dim arrLineTokens As New List(Of List(Of SequenceToken))
        Dim arrLineTexts As New List(Of String)
        Dim arrLinePositions As New List(Of Integer)
        Dim arrErrors As New Dictionary(Of Integer, String)
        For intLine As Integer = 0 To intLineCount - 1
            Dim objLine = sciSequence.Lines(intLine)
            arrLineTexts.Add(objLine.Text.TrimEnd(ControlChars.Cr, ControlChars.Lf))
            arrLinePositions.Add(objLine.Position)
            arrLineTokens.Add(TokenizeLine(arrLineTexts(intLine), objLine.Position))
        Next

        ' Declarations are parsed in the first pass, every other line in the second
        For Each booDeclarations As Boolean In {True, False}
            For intLine As Integer = 0 To intLineCount - 1
                arrParseTokens = arrLineTokens(intLine).FindAll(Function(objToken) Not objToken.IsComment)
                If arrParseTokens.Count = 0 Then Continue For
                Dim booIsDeclaration As Boolean = arrParseTokens(0).IsWord AndAlso ({"connect", "label", "subroutine"}.Contains(arrParseTokens(0).Text.ToLower) OrElse (arrParseTokens(0).Text.ToLower = "use" AndAlso arrParseTokens.Count > 1 AndAlso arrParseTokens(1).Text.ToLower = "board"))
                If booIsDeclaration <> booDeclarations Then Continue For
                ' Each line starts at its first token
                intParseToken = 0
                strParseLine = arrLineTexts(intLine)
                intParseLinePosition = arrLinePositions(intLine)
                Try
                    ParseLine(intLine)
                Catch ex As ParsingException
                    arrErrors(intLine) = ex.Message
                    arrCommands.Remove(intLine)
                End Try
            Next
        Next

        ' Colour every line, then report its error, if it has one
        For intLine As Integer = 0 To intLineCount - 1
            With sciSequence
                .StartStyling(arrLinePositions(intLine))
                .SetStyling(arrLineTexts(intLine).Length, 0)
                For Each objToken As SequenceToken In arrLineTokens(intLine)
                    If objToken.Style <> 0 Then
                        .StartStyling(objToken.Position)
                        .SetStyling(objToken.Length, objToken.Style)
                    End If
                Next
            End With
            If arrErrors.ContainsKey(intLine) Then
                RaiseParsingError(intLine, arrErrors(intLine))
                ' With /autoclose the first error has closed the window.
                If booSwitchAutoClose Then Exit Sub
            End If
        Next
    End Sub

    ' Splits a line into words, numbers, quoted text, symbols and a trailing comment
    Private Function TokenizeLine(strLine As String, intLinePosition As Integer) As List(Of SequenceToken)
        Dim arrTokens As New List(Of SequenceToken)
        Dim intIndex As Integer = 0
        Do While intIndex < strLine.Length
            Dim chrNow As Char = strLine(intIndex)
            Dim chrNext As Char = If(intIndex + 1 < strLine.Length, strLine(intIndex + 1), ControlChars.NullChar)
            Dim intStart As Integer = intIndex
            Dim objToken As New SequenceToken With {.Position = intLinePosition + intIndex}
            ' Spaces only separate tokens
            If Char.IsWhiteSpace(chrNow) Then
                intIndex += 1
                Continue Do
            ' A comment runs to the end of the line
            ElseIf chrNow = "-"c And chrNext = "-"c Then
                objToken.IsComment = True
                objToken.Style = 2
                intIndex = strLine.Length
            ' A word, a name or a #RRGGBB colour
            ElseIf Char.IsLetter(chrNow) Or (chrNow = "#"c And Char.IsLetterOrDigit(chrNext)) Then
                objToken.IsWord = True
                intIndex += 1
                Do While intIndex < strLine.Length AndAlso (Char.IsLetterOrDigit(strLine(intIndex)) Or strLine(intIndex) = "_"c)
                    intIndex += 1
                Loop
            ' A number, possibly negative or starting with a full stop
            ElseIf Char.IsDigit(chrNow) Or ((chrNow = "-"c Or chrNow = "."c) And Char.IsDigit(chrNext)) Then
                objToken.IsNumber = True
                intIndex += 1
                Do While intIndex < strLine.Length AndAlso (Char.IsDigit(strLine(intIndex)) Or strLine(intIndex) = "."c)
                    intIndex += 1
                Loop
                If Not Decimal.TryParse(strLine.Substring(intStart, intIndex - intStart), NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, objToken.Value) Then
                    objToken.IsNumber = False
                End If
                ' A percent sign straight after a number is allowed and ignored.
                If intIndex < strLine.Length AndAlso strLine(intIndex) = "%"c Then intIndex += 1
            ' Quoted text runs to the closing quote, or to the end of the line without one
            ElseIf chrNow = ChrW(34) Then
                objToken.IsText = True
                intIndex = strLine.IndexOf(ChrW(34), intIndex + 1) + 1
                If intIndex = 0 Then intIndex = strLine.Length
            ' Two-character comparisons
            ElseIf (chrNow = "<"c And (chrNext = "="c Or chrNext = ">"c)) Or (chrNow = ">"c And chrNext = "="c) Then
                intIndex += 2
            ' Any other single character is a symbol
            Else
                intIndex += 1
            End If
            ' The token's text, without a trailing percent sign
            objToken.Length = intIndex - intStart
            objToken.Text = strLine.Substring(intStart, objToken.Length)
            If objToken.IsNumber And objToken.Text.EndsWith("%") Then objToken.Text = objToken.Text.TrimEnd("%"c)
            arrTokens.Add(objToken)
        Loop
        Return arrTokens
    End Function

#Region "Parsing helpers"

    ' The token about to be read, or Nothing at the end of the line
    Private Function NextToken() As SequenceToken
        If intParseToken < arrParseTokens.Count Then Return arrParseTokens(intParseToken)
        Return Nothing
    End Function

    ' Whether the next token is one of the words, in any case
    Private Function IsNextWord(ParamArray arrWords As String()) As Boolean
        Dim objToken As SequenceToken = NextToken()
        If objToken Is Nothing OrElse Not objToken.IsWord Then Return False
        Return arrWords.Any(Function(strWord) String.Equals(objToken.Text, strWord, StringComparison.OrdinalIgnoreCase))
    End Function

    ' Whether the next token is the symbol
    Private Function IsNextSymbol(strSymbol As String) As Boolean
        Dim objToken As SequenceToken = NextToken()
        Return objToken IsNot Nothing AndAlso Not objToken.IsWord AndAlso objToken.Text = strSymbol
    End Function

    ' The end of an error message: what was found instead
    Private Function Found() As String
        If NextToken() Is Nothing Then Return " at the end of the line"
        Return String.Format(" but found '{0}'", NextToken().Text)
    End Function

    ''' <summary>Takes one of the words, coloured as a keyword, and gives it in the spelling listed.</summary>
    Private Function TakeKeyword(ParamArray arrWords As String()) As String
        For Each strWord As String In arrWords
            If IsNextWord(strWord) Then
                NextToken().Style = 1
                intParseToken += 1
                Return strWord
            End If
        Next
        Throw New ParsingException(String.Format("Expected '{0}'{1}", String.Join("' or '", arrWords), Found()))
    End Function

    ' Takes one of the words when it is next, and tells whether it did
    Private Function TakeOptionalKeyword(ParamArray arrWords As String()) As Boolean
        If Not IsNextWord(arrWords) Then Return False
        TakeKeyword(arrWords)
        Return True
    End Function

    ' Takes the symbol or throws
    Private Sub TakeSymbol(strSymbol As String)
        If Not IsNextSymbol(strSymbol) Then Throw New ParsingException(String.Format("Expected '{0}'{1}", strSymbol, Found()))
        intParseToken += 1
    End Sub

    ' Takes a name: a word that starts with a letter, coloured in the style given
    Private Function TakeName(strExpected As String, intStyle As Integer) As String
        Dim objToken As SequenceToken = NextToken()
        If objToken Is Nothing OrElse Not objToken.IsWord OrElse Not Char.IsLetter(objToken.Text(0)) Then Throw New ParsingException(String.Format("Expected {0}{1}", strExpected, Found()))
        objToken.Style = intStyle
        intParseToken += 1
        Return objToken.Text
    End Function

    ' Takes a literal number within the bounds, coloured as a number
    Private Function TakeNumber(strExpected As String, decLowest As Decimal, decHighest As Decimal) As Decimal
        Dim objToken As SequenceToken = NextToken()
        If objToken Is Nothing OrElse Not objToken.IsNumber OrElse objToken.Value < decLowest OrElse objToken.Value > decHighest Then Throw New ParsingException(String.Format("Expected {0}{1}", strExpected, Found()))
        objToken.Style = 3
        intParseToken += 1
        Return objToken.Value
    End Function

    ' Takes a pin number from 0 to the highest pin
    Private Function TakePin(intHighest As Integer) As Integer
        Return CInt(TakeNumber(String.Format("a pin from 0 to {0}", intHighest), 0, intHighest))
    End Function

    ''' <summary>
    ''' Takes a number into strKey, or a variable's name into strNameKey (strKey & "Name" unless
    ''' given). A literal number outside the bounds is an error.
    ''' </summary>
    Private Sub TakeValue(strKey As String, Optional strNameKey As String = Nothing, Optional decLowest As Decimal = Decimal.MinValue, Optional decHighest As Decimal = Decimal.MaxValue)
        Dim objToken As SequenceToken = NextToken()
        If objToken IsNot Nothing AndAlso objToken.IsNumber Then
            If objToken.Value < decLowest Or objToken.Value > decHighest Then Throw New ParsingException(String.Format("Expected a number from {0} to {1}{2}", decLowest, decHighest, Found()))
            objToken.Style = 3
            intParseToken += 1
            objParseCommand.Parameters(strKey) = objToken.Value
        ElseIf objToken IsNot Nothing AndAlso objToken.IsWord AndAlso Char.IsLetter(objToken.Text(0)) AndAlso FindDevice(objToken.Text) Is Nothing Then
            objToken.Style = 5
            intParseToken += 1
            objParseCommand.Parameters(If(strNameKey, strKey & "Name")) = objToken.Text
        Else
            Throw New ParsingException(String.Format("Expected a number or a variable{0}", Found()))
        End If
    End Sub

    ' Takes a time followed by 'seconds'
    Private Sub TakeSeconds(strKey As String)
        TakeValue(strKey)
        TakeKeyword("seconds")
    End Sub

    ' Takes a point as x, y into the prefix's X and Y keys
    Private Sub TakePoint(strPrefix As String)
        TakeValue(strPrefix & "X")
        TakeSymbol(",")
        TakeValue(strPrefix & "Y")
    End Sub

    ' Takes an optional direction
    Private Sub TakeDirection()
        If IsNextWord("clockwise", "counterclockwise") Then objParseCommand.Parameters("Direction") = TakeKeyword("Clockwise", "Counterclockwise")
    End Sub

    ' Takes a colour name into the key, as ParseColourName gives it
    Private Sub TakeColour(strKey As String)
        Dim objToken As SequenceToken = NextToken()
        If objToken Is Nothing OrElse Not objToken.IsWord OrElse ParseColourName(objToken.Text) = String.Empty Then Throw New ParsingException(String.Format("Expected a colour{0}", Found()))
        objParseCommand.Parameters(strKey) = ParseColourName(objToken.Text)
        intParseToken += 1
    End Sub

    ''' <summary>Takes a colour, or one of the device's own actions in the device's spelling.</summary>
    Private Sub TakeAction(objDevice As Device, ParamArray arrActions As String())
        Dim objToken As SequenceToken = NextToken()
        If objToken IsNot Nothing AndAlso objToken.IsWord Then
            ' The device's own actions are matched as well as the ones given
            For Each strAction As String In arrActions.Concat(objDevice.Actions)
                If String.Equals(objToken.Text, strAction, StringComparison.OrdinalIgnoreCase) Then
                    objParseCommand.Parameters("Action") = strAction
                    intParseToken += 1
                    Exit Sub
                End If
            Next
            ' A colour is allowed where no actions are given
            If arrActions.Length = 0 And ParseColourName(objToken.Text) <> String.Empty Then
                TakeColour("Action")
                Exit Sub
            End If
        End If
        Throw New ParsingException(String.Format("Expected {0} or an action of '{1}'{2}", If(arrActions.Length = 0, "a colour", String.Join(", ", arrActions)), objDevice.Name, Found()))
    End Sub

    ' The connected device of that name, in any case, or Nothing
    Private Function FindDevice(strName As String) As Device
        Return arrDevices.Find(Function(objDevice) String.Equals(objDevice.Name, strName, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>Takes the name of a connected device of one of the types (of any type when none is given).</summary>
    Private Function TakeDevice(ParamArray arrTypes As enuDeviceType()) As Device
        Dim strExpected As String = If(arrTypes.Length = 0, "a device", "a " & String.Join(" or ", arrTypes))
        Dim objToken As SequenceToken = NextToken()
        If objToken Is Nothing OrElse Not objToken.IsWord Then Throw New ParsingException(String.Format("Expected {0}{1}", strExpected, Found()))
        Dim objDevice As Device = FindDevice(objToken.Text)
        If objDevice Is Nothing Then Throw New ParsingException(String.Format("Unknown device '{0}': no Connect line connects it", objToken.Text))
        If arrTypes.Length > 0 AndAlso Not arrTypes.Contains(objDevice.Type) Then Throw New ParsingException(String.Format("Expected {0}, but '{1}' is a {2}", strExpected, objToken.Text, objDevice.Type))
        objToken.Style = 4
        intParseToken += 1
        Return objDevice
    End Function

    ' Takes a comparison into the Operator key
    Private Sub TakeOperator()
        Dim objToken As SequenceToken = NextToken()
        If objToken Is Nothing OrElse Not strOperators.Contains(objToken.Text) Then Throw New ParsingException(String.Format("Expected one of {0}{1}", String.Join(" ", strOperators), Found()))
        objParseCommand.Parameters("Operator") = objToken.Text
        intParseToken += 1
    End Sub

    ''' <summary>
    ''' A condition of Jump (booJump) or Wait: a key (Jump only), a variable (Jump only) or a
    ''' device compared with a value or in an action.
    ''' </summary>
    Private Sub TakeCondition(booJump As Boolean)
        ' A key, in the spelling PlayCurrentLine compares with, or one letter or digit
        If booJump AndAlso TakeOptionalKeyword("key") Then
            Dim objToken As SequenceToken = NextToken()
            Dim strKey As String = If(objToken Is Nothing, String.Empty, objToken.Text)
            Dim strKeyName As String = strKeyNames.FirstOrDefault(Function(strName) String.Equals(strName, strKey, StringComparison.OrdinalIgnoreCase))
            If strKeyName IsNot Nothing Then
                objParseCommand.Parameters("Key") = strKeyName
            ElseIf strKey.Length = 1 AndAlso Char.IsLetterOrDigit(strKey(0)) Then
                objParseCommand.Parameters("Key") = strKey.ToUpper
            Else
                Throw New ParsingException(String.Format("Expected a key{0}", Found()))
            End If
            intParseToken += 1
            Exit Sub
        End If
        ' A word that is no device and is not followed by 'is' is a variable
        Dim objNameToken As SequenceToken = NextToken()
        If booJump AndAlso objNameToken IsNot Nothing AndAlso objNameToken.IsWord AndAlso FindDevice(objNameToken.Text) Is Nothing AndAlso Not (intParseToken + 1 < arrParseTokens.Count AndAlso arrParseTokens(intParseToken + 1).Text.ToLower = "is") Then
            objParseCommand.Parameters("VariableNameA") = TakeName("a variable", 5)
            TakeOperator()
            TakeValue("Number", "VariableNameB")
            Exit Sub
        End If
        ' Otherwise a device: a button or switch in an action, or a reading compared with a value
        Dim objDevice As Device = TakeDevice(enuDeviceType.Button, enuDeviceType.Switch, enuDeviceType.Potentiometer, enuDeviceType.MeccanoidServoMotor, enuDeviceType.UltrasonicDistanceSensor)
        objParseCommand.DeviceA = objDevice
        If objDevice.Type = enuDeviceType.Button Or objDevice.Type = enuDeviceType.Switch Then
            TakeKeyword("is")
            TakeAction(objDevice, "On", "Off", "High", "Low", "Pressed", "Released")
        Else
            TakeOperator()
            TakeValue("Number", If(booJump, "VariableNameB", "VariableName"))
        End If
    End Sub

    ''' <summary>An operand of Let: a number, a variable, or a device's reading (suffix A or B).</summary>
    Private Sub TakeOperand(strSuffix As String)
        Dim objToken As SequenceToken = NextToken()
        ' A device's reading
        If objToken IsNot Nothing AndAlso objToken.IsWord AndAlso FindDevice(objToken.Text) IsNot Nothing Then
            Dim objDevice As Device = TakeDevice(enuDeviceType.Potentiometer, enuDeviceType.MeccanoidServoMotor, enuDeviceType.UltrasonicDistanceSensor)
            objParseCommand.Parameters("Property" & strSuffix) = "Reading"
            If strSuffix = "A" Then objParseCommand.DeviceA = objDevice Else objParseCommand.DeviceB = objDevice
        ' Otherwise a number or a variable
        Else
            TakeValue("Number" & strSuffix, "VariableName" & strSuffix)
        End If
    End Sub

#End Region

    ''' <summary>Parses the line's tokens into arrCommands or the declarations; throws ParsingException.</summary>
    Private Sub ParseLine(intLine As Integer)
        ' The command words in the spelling PlayCurrentLine compares with
        Dim strCommands As String() = {"Use", "Label", "Subroutine", "Connect", "Run", "Accelerate", "Decelerate", "Stop", "Activate", "Deactivate", "Light", "Fade", "Move", "Disable", "Jump", "Return", "Let", "Wait", "Clear", "Draw", "Write"}
        If Not IsNextWord(strCommands) Then Throw New ParsingException(String.Format("Unknown command '{0}'", NextToken().Text))
        ' The line is stored as its command; declarations remove it again
        objParseCommand = New Command With {.Name = TakeKeyword(strCommands)}
        arrCommands(intLine) = objParseCommand
        With objParseCommand.Parameters
            Select Case objParseCommand.Name
                ' A label or subroutine is declared once, at its line
                Case "Label", "Subroutine"
                    arrCommands.Remove(intLine)
                    Dim strLabel As String = TakeName("a label name", 5)
                    If arrLabelsName.ContainsKey(strLabel) Then Throw New ParsingException(String.Format("The label '{0}' is declared twice", strLabel))
                    arrLabelsName(strLabel) = strLabel
                    arrLabelsType(strLabel) = If(objParseCommand.Name = "Label", enuLabelType.Label, enuLabelType.Subroutine)
                    arrLabelsLine(strLabel) = intLine
                ' A device is added to arrDevices
                Case "Connect"
                    objParseCommand.DeviceA = ParseConnect()
                ' Motors, with a direction, a speed and for a ramp its time
                Case "Run", "Accelerate", "Decelerate"
                    objParseCommand.DeviceA = TakeDevice(enuDeviceType.Motor)
                    .Item("Direction") = "Clockwise"
                    TakeDirection()
                    If objParseCommand.Name = "Run" Then
                        If TakeOptionalKeyword("at") Then TakeValue("Speed", , 0, 100)
                    Else
                        TakeKeyword("to")
                        TakeValue("Speed", , 0, 100)
                        If TakeOptionalKeyword("in") Then TakeSeconds("Time")
                    End If
                ' Stop alone or Stop and reset, else Stop a device
                Case "Stop"
                    If NextToken() Is Nothing Or IsNextWord("and") Then
                        objParseCommand.DeviceA = New Device
                        .Item("Reset") = TakeOptionalKeyword("and")
                        If .Item("Reset") Then TakeKeyword("reset")
                    Else
                        objParseCommand.DeviceA = TakeDevice()
                        If TakeOptionalKeyword("in") Then TakeSeconds("Time")
                    End If
                ' Outputs that switch on and off
                Case "Activate", "Deactivate"
                    objParseCommand.DeviceA = TakeDevice(enuDeviceType.Relay, enuDeviceType.Solenoid, enuDeviceType.LED)
                ' LEDs, with a colour or action, a brightness and for Fade its time
                Case "Light", "Fade"
                    objParseCommand.DeviceA = TakeDevice(enuDeviceType.LED, enuDeviceType.MeccanoidLED, enuDeviceType.MeccanoidServoLED)
                    If objParseCommand.Name = "Fade" Then
                        If TakeOptionalKeyword("to") Then TakeAction(objParseCommand.DeviceA)
                    ElseIf NextToken() IsNot Nothing AndAlso Not IsNextWord("at") Then
                        TakeAction(objParseCommand.DeviceA)
                    End If
                    If TakeOptionalKeyword("at") Then TakeValue("Brightness", , 0, 100)
                    If objParseCommand.Name = "Fade" AndAlso TakeOptionalKeyword("in") Then TakeSeconds("Time")
                ' A servo moves to or by degrees or to its centre, a stepper by steps
                Case "Move"
                    objParseCommand.DeviceA = TakeDevice(enuDeviceType.MeccanoidServoMotor, enuDeviceType.StepperMotor)
                    .Item("Direction") = "Clockwise"
                    If objParseCommand.DeviceA.Type = enuDeviceType.MeccanoidServoMotor Then
                        .Item("Variant") = TakeKeyword("To", "By")
                        If .Item("Variant") = "To" AndAlso TakeOptionalKeyword("centre") Then
                            .Item("ToCentre") = True
                        Else
                            TakeValue("Number", "VariableName")
                            TakeKeyword("degrees")
                            TakeDirection()
                        End If
                        If TakeOptionalKeyword("in") Then TakeSeconds("Time")
                    Else
                        TakeValue("Number", "VariableName")
                        TakeKeyword("steps")
                        TakeDirection()
                        If TakeOptionalKeyword("in") Then
                            TakeSeconds("Time")
                        ElseIf TakeOptionalKeyword("at") Then
                            TakeValue("Speed")
                            TakeKeyword("steps")
                            TakeKeyword("per")
                            TakeKeyword("second")
                        End If
                    End If
                ' Servos and steppers let go
                Case "Disable"
                    objParseCommand.DeviceA = TakeDevice(enuDeviceType.MeccanoidServoMotor, enuDeviceType.StepperMotor)
                ' Jump to a declared label, with an optional condition
                Case "Jump"
                    TakeKeyword("to")
                    Dim strLabel As String = TakeName("a label", 5)
                    If Not arrLabelsLine.ContainsKey(strLabel) Then Throw New ParsingException(String.Format("Unknown label '{0}': no Label or Subroutine line declares it", strLabel))
                    .Item("Line") = arrLabelsLine(strLabel)
                    .Item("Type") = arrLabelsType(strLabel)
                    If IsNextWord("if", "until") Then
                        .Item("Variant") = TakeKeyword("If", "Until")
                        TakeCondition(True)
                    End If
                ' Return takes no parameters
                Case "Return"
                ' A variable gets an operand, an operation on two, or a function of one
                Case "Let"
                    .Item("Name") = TakeName("a variable", 5)
                    If FindDevice(CStr(.Item("Name"))) IsNot Nothing Then Throw New ParsingException(String.Format("Expected a variable, but '{0}' is a device", .Item("Name")))
                    arrVariablesName(CStr(.Item("Name"))) = CStr(.Item("Name"))
                    TakeSymbol("=")
                    Dim booFunction As Boolean = intParseToken + 1 < arrParseTokens.Count AndAlso ((IsNextWord(strFunctionNames) AndAlso arrParseTokens(intParseToken + 1).Text.ToLower = "of") OrElse (IsNextWord("square") AndAlso arrParseTokens(intParseToken + 1).Text.ToLower = "root"))
                    If booFunction Then
                        .Item("Variant") = "Function"
                        If TakeOptionalKeyword("square") Then
                            TakeKeyword("root")
                            .Item("Function") = "Square Root"
                        Else
                            .Item("Function") = TakeKeyword(strFunctionNames)
                        End If
                        TakeKeyword("of")
                        TakeOperand("A")
                    Else
                        .Item("Variant") = "Operator"
                        TakeOperand("A")
                        If NextToken() IsNot Nothing Then
                            ' "a -3" reads as a minus and 3.
                            If NextToken().IsNumber AndAlso NextToken().Text.StartsWith("-") Then
                                .Item("Operator") = "-"
                                NextToken().Value = -NextToken().Value
                            ElseIf {"+", "-", "*", "/"}.Contains(NextToken().Text) Then
                                .Item("Operator") = NextToken().Text
                                intParseToken += 1
                            Else
                                Throw New ParsingException(String.Format("Expected + - * or /{0}", Found()))
                            End If
                            TakeOperand("B")
                        End If
                    End If
                ' Wait for a keypress, for a device, or for a time
                Case "Wait"
                    If TakeOptionalKeyword("for") Then
                        TakeKeyword("keypress")
                        .Item("Variant") = "Keypress"
                        If TakeOptionalKeyword("or") Then
                            TakeSeconds("Time")
                            .Item("Variant") = "KeypressAndTime"
                        End If
                    ElseIf TakeOptionalKeyword("until") Then
                        TakeCondition(False)
                        .Item("Variant") = "Device"
                        If TakeOptionalKeyword("or") Then
                            TakeSeconds("Time")
                            .Item("Variant") = "DeviceAndTime"
                        End If
                    Else
                        TakeSeconds("Time")
                        .Item("Variant") = "Time"
                    End If
                ' The board, or the display's stroke, fill and font
                Case "Use"
                    If TakeOptionalKeyword("board") Then
                        arrCommands.Remove(intLine)
                        intBoard = If(TakeKeyword("Uno", "Mega") = "Uno", enuBoardType.Uno, enuBoardType.Mega)
                    ElseIf TakeOptionalKeyword("stroke") Then
                        If TakeOptionalKeyword("thickness") Then
                            TakeValue("StrokeThickness")
                        Else
                            TakeKeyword("colour")
                            TakeColour("StrokeColour")
                        End If
                    ElseIf TakeOptionalKeyword("fill") Then
                        TakeKeyword("colour")
                        TakeColour("FillColour")
                    Else
                        TakeKeyword("font", "board", "stroke", "fill")
                        If TakeOptionalKeyword("colour") Then
                            TakeColour("FontColour")
                        ElseIf TakeOptionalKeyword("size") Then
                            Dim decSize As Decimal = TakeNumber("a whole font size", 1, 1000)
                            If decSize <> Decimal.Truncate(decSize) Then Throw New ParsingException("Expected a whole font size")
                            .Item("FontSize") = CInt(decSize)
                        ElseIf NextToken() IsNot Nothing Then
                            ' The font's name is the rest of the line.
                            Dim intStart As Integer = NextToken().Position - intParseLinePosition
                            Dim objLast As SequenceToken = arrParseTokens(arrParseTokens.Count - 1)
                            .Item("FontName") = strParseLine.Substring(intStart, objLast.Position + objLast.Length - intParseLinePosition - intStart).Trim
                            intParseToken = arrParseTokens.Count
                        Else
                            Throw New ParsingException("Expected 'colour', 'size' or a font's name at the end of the line")
                        End If
                    End If
                ' Clear the whole display, or the object at a point
                Case "Clear"
                    If TakeOptionalKeyword("display") Then
                        .Item("Variant") = "Display"
                        If TakeOptionalKeyword("to") Then TakeColour("BackgroundColour")
                    Else
                        .Item("Variant") = "Object"
                        .Item("Type") = TakeKeyword("Display", "Circle", "Line", "Rectangle", "Writing")
                        TakeKeyword("at")
                        TakePoint("Point1")
                    End If
                ' A line between two points, or a circle or rectangle at a point
                Case "Draw"
                    .Item("Type") = TakeKeyword("Circle", "Line", "Rectangle")
                    If .Item("Type") = "Line" Then
                        TakeKeyword("from")
                        TakePoint("Point1")
                        TakeKeyword("to")
                        TakePoint("Point2")
                    Else
                        TakeKeyword("at")
                        TakePoint("Point1")
                        TakeKeyword("with")
                        If .Item("Type") = "Circle" Then
                            TakeKeyword("radius")
                            TakeValue("Radius")
                        Else
                            TakeKeyword("width")
                            TakeValue("Width")
                            TakeKeyword("and")
                            TakeKeyword("height")
                            TakeValue("Height")
                        End If
                        If TakeOptionalKeyword("centred") Then .Item("Centred") = True
                    End If
                ' Text and variables written at a point
                Case "Write"
                    Dim lstElements As New List(Of String)
                    Do While NextToken() IsNot Nothing AndAlso Not IsNextWord("at")
                        If NextToken().IsText Then
                            ' The leading quote marks the element as text; the closing one is dropped.
                            NextToken().Style = 3
                            lstElements.Add(NextToken().Text.Substring(0, NextToken().Text.Length - If(NextToken().Text.Length > 1 AndAlso NextToken().Text.EndsWith(ChrW(34)), 1, 0)))
                            intParseToken += 1
                        Else
                            lstElements.Add(TakeName("text in double quotes or a variable", 5))
                        End If
                    Loop
                    If lstElements.Count = 0 Then Throw New ParsingException(String.Format("Expected text in double quotes or a variable{0}", Found()))
                    .Item("Elements") = lstElements
                    TakeKeyword("at")
                    TakePoint("Point1")
                    If TakeOptionalKeyword("centred") Then .Item("Centred") = True
            End Select
        End With
        ' Anything left over is an error
        If NextToken() IsNot Nothing Then Throw New ParsingException(String.Format("Unexpected '{0}'", NextToken().Text))
    End Sub

    ''' <summary>Reads a Connect line after its command word and adds the device to arrDevices.</summary>
    Private Function ParseConnect() As Device
        Dim objDevice As New Device
        With objDevice
            ' The device's type, from one, two or three words
            If TakeOptionalKeyword("Meccanoid") Then
                If TakeOptionalKeyword("servo") Then
                    .Type = If(TakeKeyword("motor", "LED") = "motor", enuDeviceType.MeccanoidServoMotor, enuDeviceType.MeccanoidServoLED)
                Else
                    TakeKeyword("LED", "servo")
                    .Type = enuDeviceType.MeccanoidLED
                End If
            ElseIf TakeOptionalKeyword("stepper") Then
                TakeKeyword("motor")
                .Type = enuDeviceType.StepperMotor
            ElseIf TakeOptionalKeyword("ultrasonic") Then
                TakeKeyword("distance")
                TakeKeyword("sensor")
                .Type = enuDeviceType.UltrasonicDistanceSensor
            Else
                Select Case TakeKeyword("LED", "motor", "relay", "solenoid", "button", "switch", "potentiometer", "stepper", "ultrasonic", "Meccanoid")
                    Case "LED" : .Type = enuDeviceType.LED
                    Case "motor" : .Type = enuDeviceType.Motor
                    Case "relay" : .Type = enuDeviceType.Relay
                    Case "solenoid" : .Type = enuDeviceType.Solenoid
                    Case "button" : .Type = enuDeviceType.Button
                    Case "switch" : .Type = enuDeviceType.Switch
                    Case "potentiometer" : .Type = enuDeviceType.Potentiometer
                End Select
            End If
            ' Its name, unused by any other device
            .Name = TakeName("the device's name", 4)
            If FindDevice(.Name) IsNot Nothing Then Throw New ParsingException(String.Format("The device '{0}' is connected twice", .Name))
            TakeKeyword("to")
            ' Its pins, and the actions of buttons, switches and two-pin LEDs
            Select Case .Type
                ' Buttons and switches on any pin, potentiometers on an analogue pin
                Case enuDeviceType.Button, enuDeviceType.Switch, enuDeviceType.Potentiometer
                    If .Type = enuDeviceType.Potentiometer OrElse IsNextWord("analogue") Then
                        TakeKeyword("analogue")
                        TakeKeyword("pin")
                        .AnaloguePin = TakePin(15)
                    Else
                        TakeKeyword("pin")
                        .DigitalPin1 = TakePin(69)
                    End If
                    If .Type <> enuDeviceType.Potentiometer AndAlso TakeOptionalKeyword("as") Then
                        .Actions.Add(TakeName("an action", 0))
                        TakeKeyword("and")
                        .Actions.Add(TakeName("an action", 0))
                    End If
                ' LEDs and motors on one pin, or on three; an LED on two pins has an action for each
                Case enuDeviceType.LED, enuDeviceType.Motor
                    If TakeOptionalKeyword("pins") Then
                        .DigitalPin1 = TakePin(69)
                        If .Type = enuDeviceType.Motor OrElse IsNextSymbol(",") Then
                            TakeSymbol(",")
                            .DigitalPin2 = TakePin(69)
                            TakeKeyword("and")
                            .DigitalPin3 = TakePin(69)
                        Else
                            TakeKeyword("and")
                            .DigitalPin2 = TakePin(69)
                            TakeKeyword("as")
                            .Actions.Add(TakeName("an action", 0))
                            TakeKeyword("and")
                            .Actions.Add(TakeName("an action", 0))
                        End If
                    Else
                        TakeKeyword("pin", "pins")
                        .DigitalPin1 = TakePin(69)
                    End If
                ' Steppers on four pins
                Case enuDeviceType.StepperMotor
                    TakeKeyword("pins")
                    .DigitalPin1 = TakePin(69)
                    TakeSymbol(",")
                    .DigitalPin2 = TakePin(69)
                    TakeSymbol(",")
                    .DigitalPin3 = TakePin(69)
                    TakeKeyword("and")
                    .DigitalPin4 = TakePin(69)
                ' Other devices on one pin, a Meccanoid servo motor or LED at a chain position
                Case Else
                    TakeKeyword("pin")
                    .DigitalPin1 = TakePin(69)
                    If .Type = enuDeviceType.MeccanoidServoMotor Or .Type = enuDeviceType.MeccanoidServoLED Then
                        TakeKeyword("at")
                        TakeKeyword("position")
                        .ChainPosition = CInt(TakeNumber("a chain position from 1 to 4", 1, 4))
                    End If
            End Select
            ' Outputs may be wired as a current sink
            If .Type = enuDeviceType.LED Or .Type = enuDeviceType.Relay Or .Type = enuDeviceType.Solenoid Then
                If TakeOptionalKeyword("current") Then
                    TakeKeyword("sink")
                    .CurrentSink = True
                End If
            End If
        End With
        ' The device is added for the lines after it
        arrDevices.Add(objDevice)
        Return objDevice
    End Function

End Class
