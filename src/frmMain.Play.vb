' Interprets one line of the sequence script per call of PlayCurrentLine, turning the parsed
' command for that line into serial-port messages, display objects, variable updates or flow
' changes. Form fields carry state between calls: intCurrentLine, booWaiting, the jump stack, the
' variables, the key queue, the Let operands and datWaitStartTime. A command that needs a device
' reply or a timer sends its request, sets booWaiting and keeps the same line, so the next call
' runs it again and reads strSerialPortReceivedLine once booSerialPortLineReceived is set.
' Afterwards the method skips lines without a command, stops at the script's end and pauses when
' stepping or previewing.
Partial Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Runs the command at intCurrentLine and then chooses the next line. Nothing is returned; the
    ''' result shows up in intCurrentLine, booWaiting, the display, the variable dictionary and the
    ''' messages passed to SendToSerialPort. The method is built to be called repeatedly for the
    ''' same line: no branch loops while waiting, so each call checks once and returns.
    ''' </summary>
    Private Sub PlayCurrentLine()

        'Analysing playback mode: whether to play all commands from the start
        If booPlayAll Then

            'Playing all commands, define start state
            intCurrentLine = 0
            ' Playing from the start empties the Jump return stack and every variable, so values
            ' and subroutine returns from an earlier run cannot carry over; a variable read before
            ' its first Let falls back to whatever default each command applies to undeclared
            ' names.
            arrJumpStack.Clear()
            arrVariablesValue.Clear()

            'Clear display
            objDisplay.ResetDisplay()
            objDisplay.RefreshDisplay(True)

            'Set flag to false to prevent interference with temporary use of the flag
            booPlayAll = False

        End If

        ' intNextLine starts equal to intCurrentLine. A branch that does not advance it, such as
        ' one that has just sent a device request and set booWaiting, leaves playback on this same
        ' line, so the next call plays the command again and can pick up the reply.
        Dim intNextLine As Integer = intCurrentLine

        'Select the current line in the Scintilla control
        With sciSequence
            ' Indicator 9 is cleared over the whole text before the current line is filled, so
            ' exactly one line carries the playing highlight however playback moved, including
            ' backwards after a Jump or Return.
            .IndicatorCurrent = 9
            .IndicatorClearRange(0, .TextLength)
            .IndicatorFillRange(.Lines(intCurrentLine).Position, .Lines(intCurrentLine).Length)
            ' Start and end at the same position put the caret at the start of the line without
            ' selecting anything, and ScrollCaret then brings that line into view.
            .SelectionStart = .Lines(intCurrentLine).Position
            .SelectionEnd = .Lines(intCurrentLine).Position
            .ScrollCaret()
        End With

        'If not waiting for a response before continuing
        If Not booWaiting Then

            'Update status bar
            If booPlayPreview Then
                UpdateStatusBar(String.Format("Previewing line {0}", intCurrentLine + 1))
            Else
                UpdateStatusBar(String.Format("Playing line {0}", intCurrentLine + 1))
            End If

        End If

        'Does the command dictionary contain the line being played
        If arrCommands.ContainsKey(intCurrentLine) Then

            'Analysing command names
            With arrCommands(intCurrentLine)
                ' Names are matched as exact strings. Every branch that finishes its work sets
                ' intNextLine; branches that are still waiting, and names not listed here, leave
                ' it at intCurrentLine.
                Select Case .Name
                    ' Move commands work out three values before sending: a time in milliseconds,
                    ' set only for Accelerate and Decelerate so Run always sends 0; a speed on the
                    ' 0 to 255 scale; and a direction, which a negative speed variable reverses.
                    Case "Accelerate", "Decelerate", "Run" 'Move command
                        'Variables used to convert the speed setting of the command into the 0 - 255 value for the serial port
                        Dim bytSerialPortSpeed As Byte = 0
                        Dim strSerialPortDirection As String = ""
                        Dim intSerialPortTime As Integer = 0
                        'Time setting can only be specified on the Accelerate and Decelerate commands
                        If arrCommands(intCurrentLine).Name = "Accelerate" Or arrCommands(intCurrentLine).Name = "Decelerate" Then
                            If arrCommands(intCurrentLine).Parameters.ContainsKey("TimeName") Then 'Get time from variable
                                If arrVariablesValue.ContainsKey(CStr(arrCommands(intCurrentLine).Parameters("TimeName"))) Then
                                    ' A time variable is clamped to 0.1 to 60 seconds and
                                    ' converted to milliseconds: 1.5 gives 1500, 0.05 gives 100
                                    ' and 75 gives 60000. CInt rounds any fraction of a
                                    ' millisecond.
                                    Select Case arrVariablesValue(CStr(arrCommands(intCurrentLine).Parameters("TimeName")))
                                        'Limit the lower value of TimeName to 0.1 to be consistent with the LED devices
                                        Case Is < 0.1D : intSerialPortTime = 100
                                        'Limit the higher value of TimeName to 60 as is required for the movement algorithm to run correctly
                                        Case Is > 60 : intSerialPortTime = 60000
                                        ' Inside the With block .Parameters and
                                        ' arrCommands(intCurrentLine).Parameters are the same
                                        ' dictionary, so the mixed spellings in this method all
                                        ' read the same command's values.
                                        Case Else : intSerialPortTime = CInt(arrVariablesValue(CStr(.Parameters("TimeName"))) * 1000)
                                    End Select
                                Else 'If variable has not been declared, use the default value of 2 seconds
                                    intSerialPortTime = 2000
                                End If
                            ElseIf .Parameters.ContainsKey("Time") Then 'Get time from time value
                                ' A literal Time skips the clamping applied to a variable, so a
                                ' literal 0.05 gives 50 milliseconds rather than 100.
                                intSerialPortTime = CInt(.Parameters("Time") * 1000)
                            Else 'If time value has not been specified, use the default value of 2 seconds
                                intSerialPortTime = 2000
                            End If
                        End If
                        ' Direction is read without a ContainsKey check. It is only used for
                        ' motors that have a second pin, where it selects the pin levels below.
                        strSerialPortDirection = CStr(.Parameters("Direction"))
                        If .Parameters.ContainsKey("SpeedName") Then 'Get speed from variable
                            If arrVariablesValue.ContainsKey(CStr(.Parameters("SpeedName"))) Then
                                ' A percentage maps onto 0 to 255 by multiplying by 2.55 and
                                ' rounding in CByte: 40 gives 102, 33 gives 84 (from 84.15), and
                                ' -40 also gives 102 with the direction swapped. Anything beyond
                                ' 100 either way is capped at 255. The Case order matters: the
                                ' below -100 test comes before below 0, and above 100 before above
                                ' 0.
                                Select Case arrVariablesValue(CStr(.Parameters("SpeedName")))
                                    'If a negative number is specified, the rotation should go in reverse
                                    Case Is < -100
                                        bytSerialPortSpeed = 255
                                        If strSerialPortDirection = "Clockwise" Then
                                            strSerialPortDirection = "Counterclockwise"
                                        Else
                                            strSerialPortDirection = "Clockwise"
                                        End If
                                    Case Is < 0
                                        ' Negating the variable makes the product positive before
                                        ' CByte; a negative product would not fit in a Byte.
                                        bytSerialPortSpeed = CByte(2.55 * -arrVariablesValue(CStr(.Parameters("SpeedName"))))
                                        If strSerialPortDirection = "Clockwise" Then
                                            strSerialPortDirection = "Counterclockwise"
                                        Else
                                            strSerialPortDirection = "Clockwise"
                                        End If
                                    Case 0
                                        bytSerialPortSpeed = 0 'Motor stop
                                    Case Is > 100
                                        bytSerialPortSpeed = 255
                                    Case Is > 0
                                        bytSerialPortSpeed = CByte(2.55 * arrVariablesValue(CStr(.Parameters("SpeedName"))))
                                End Select
                            Else  'If variable has not been declared, use the default value (full speed)
                                bytSerialPortSpeed = 255
                            End If
                        ElseIf .Parameters.ContainsKey("Speed") Then  'Get speed from value
                            ' A literal Speed is scaled the same way but with no range check or
                            ' direction swap, unlike the variable form above.
                            bytSerialPortSpeed = CByte(2.55 * .Parameters("Speed"))
                        Else  'If speed has not been declared, use the default value (full speed)
                            bytSerialPortSpeed = 255
                        End If
                        ' Without a second pin the motor has no direction control, so the computed
                        ' direction is not used and only pin 1 is driven.
                        If .DeviceA.DigitalPin2 Is Nothing Then
                            'Single direction motor
                            If IsPWMPin(.DeviceA.DigitalPin1.Value) Then
                                ' On a PWM pin speed and ramp time go out together in one AW
                                ' message, with intClockTimePlaying as the second argument. On any
                                ' other pin the speed cannot be expressed and the pin is simply
                                ' written with DW 1.
                                SendToSerialPort(String.Format("AW {0} {1} {2}", .DeviceA.DigitalPin1, bytSerialPortSpeed, intSerialPortTime), intClockTimePlaying)
                            Else
                                SendToSerialPort(String.Format("DW {0} 1", .DeviceA.DigitalPin1), 10)
                            End If
                        Else
                            'Variable direction motor
                            'Send command to respective media controller to set direction
                            If strSerialPortDirection = "Clockwise" Then
                                ' Direction is encoded as opposite levels on pins 2 and 3:
                                ' clockwise sets pin 2 to 1 and pin 3 to 0, counterclockwise the
                                ' reverse. Pin 3 is optional, in which case pin 2 alone carries
                                ' the direction. Both direction messages are sent before the speed
                                ' message.
                                SendToSerialPort(String.Format("DW {0} 1", .DeviceA.DigitalPin2), 10)
                                If .DeviceA.DigitalPin3 IsNot Nothing Then
                                    SendToSerialPort(String.Format("DW {0} 0", .DeviceA.DigitalPin3), 10)
                                End If
                            Else
                                SendToSerialPort(String.Format("DW {0} 0", .DeviceA.DigitalPin2), 10)
                                If .DeviceA.DigitalPin3 IsNot Nothing Then
                                    SendToSerialPort(String.Format("DW {0} 1", .DeviceA.DigitalPin3), 10)
                                End If
                            End If
                            'Send command to respective media controller to set speed
                            If IsPWMPin(.DeviceA.DigitalPin1.Value) Then
                                SendToSerialPort(String.Format("AW {0} {1} {2}", .DeviceA.DigitalPin1, bytSerialPortSpeed, intSerialPortTime), intClockTimePlaying)
                            Else
                                SendToSerialPort(String.Format("DW {0} 1", .DeviceA.DigitalPin1), 10)
                            End If
                        End If
                        ' Move commands do not wait for a reply, so playback advances at once; a
                        ' ramp time inside the AW message does not hold this method on the line.
                        intNextLine = intCurrentLine + 1
                    Case "Activate", "Deactivate"
                        ' Activate and Deactivate write opposite levels, and CurrentSink swaps
                        ' both: a current-sinking device is switched on by writing 0 and off by
                        ' writing 1, other devices the other way round.
                        If arrCommands(intCurrentLine).Name = "Activate" Then
                            If arrCommands(intCurrentLine).DeviceA.CurrentSink Then
                                SendToSerialPort(String.Format("DW {0} 0", .DeviceA.DigitalPin1), 10)
                            Else
                                SendToSerialPort(String.Format("DW {0} 1", .DeviceA.DigitalPin1), 10)
                            End If
                        Else
                            If arrCommands(intCurrentLine).DeviceA.CurrentSink Then
                                SendToSerialPort(String.Format("DW {0} 1", .DeviceA.DigitalPin1), 10)
                            Else
                                SendToSerialPort(String.Format("DW {0} 0", .DeviceA.DigitalPin1), 10)
                            End If
                        End If
                        intNextLine = intCurrentLine + 1
                    Case "Clear"
                        ' The Display variant empties the whole object list and can change the
                        ' background colour; any other variant removes only objects of the named
                        ' type whose ClearPoint equals the given point.
                        If arrCommands(intCurrentLine).Parameters("Variant") = "Display" Then
                            objDisplay.DisplayObjects.Clear()
                            If arrCommands(intCurrentLine).Parameters.ContainsKey("BackgroundColour") Then
                                ' The background colour is looked up by name through
                                ' ColorFromColourName and changes only when the parameter is
                                ' present.
                                objDisplay.DisplayBackgroundColour = ColorFromColourName(CStr(arrCommands(intCurrentLine).Parameters("BackgroundColour")))
                            End If
                        Else
                            Dim intDisplayObjectIndex As Integer
                            Dim enuClearObjectType As frmDisplay.enuObjectType
                            ' A Type string not listed here leaves enuClearObjectType at the
                            ' enum's zero value.
                            Select Case .Parameters("Type")
                                Case "Circle" : enuClearObjectType = frmDisplay.enuObjectType.Circle
                                Case "Line" : enuClearObjectType = frmDisplay.enuObjectType.Line
                                Case "Rectangle" : enuClearObjectType = frmDisplay.enuObjectType.Rectangle
                                Case "Writing" : enuClearObjectType = frmDisplay.enuObjectType.Writing
                            End Select
                            Dim pntClear As Point
                            ' Coordinates come from a variable, 0 when it is undeclared, or from a
                            ' literal. CInt rounds halves to even, so 12.5 gives 12 and 13.5 gives
                            ' 14, and these rounded values are what is compared with ClearPoint.
                            If .Parameters.ContainsKey("Point1XName") Then
                                If arrVariablesValue.ContainsKey(CStr(.Parameters("Point1XName"))) Then
                                    pntClear.X = CInt(arrVariablesValue(CStr(.Parameters("Point1XName"))))
                                Else
                                    pntClear.X = 0
                                End If
                            Else
                                pntClear.X = CInt(.Parameters("Point1X"))
                            End If
                            If .Parameters.ContainsKey("Point1YName") Then
                                If arrVariablesValue.ContainsKey(CStr(.Parameters("Point1YName"))) Then
                                    pntClear.Y = CInt(arrVariablesValue(CStr(.Parameters("Point1YName"))))
                                Else
                                    pntClear.Y = 0
                                End If
                            Else
                                pntClear.Y = CInt(.Parameters("Point1Y"))
                            End If
                            'Clear objects specified by type and point from the display (all matching objects are removed)
                            intDisplayObjectIndex = objDisplay.DisplayObjects.Count
                            ' Walking from the end means RemoveAt only shifts elements already
                            ' visited; walking forward would skip the element after each removal.
                            ' Every match is removed, not just the first.
                            Do While intDisplayObjectIndex > 0
                                intDisplayObjectIndex -= 1
                                ' ClearPoint is compared rather than Point1 because Draw and Write
                                ' move Point1 for size, stroke and alignment but keep ClearPoint
                                ' as the point the script gave, so the same coordinates find the
                                ' object again.
                                If objDisplay.DisplayObjects(intDisplayObjectIndex).Type = enuClearObjectType And objDisplay.DisplayObjects(intDisplayObjectIndex).ClearPoint = pntClear Then
                                    objDisplay.DisplayObjects.RemoveAt(intDisplayObjectIndex)
                                End If
                            Loop
                        End If
                        'Show output display
                        If Not objDisplay.Visible Then
                            ' Show(Me) makes the main form the owner of the display window;
                            ' Activate then makes the main form active again after the window
                            ' appears.
                            objDisplay.Show(Me)
                            Activate()
                            'Maximise the display view if specified in the command line switch
                            If booSwitchNoUI Then
                                ' MaximizeRestore runs only when the window is first shown under
                                ' the no-UI switch, not on every refresh.
                                objDisplay.MaximizeRestore()
                            End If
                        End If
                        objDisplay.RefreshDisplay(True)
                        intNextLine = intCurrentLine + 1
                    Case "Connect"
                        ' Under the no-connect switch no pin setup is sent and the line advances
                        ' at once; the Meccanoid device types, which would otherwise wait for a
                        ' reply, do not wait either.
                        If booSwitchNoConnect Then
                            intNextLine = intCurrentLine + 1
                        Else
                            With .DeviceA
                                ' Each device type sends its own APM or DPM pin-mode messages, one
                                ' per pin it uses, and most advance at once. A type not listed
                                ' sends nothing and leaves intNextLine on this line.
                                Select Case .Type
                                    Case enuDeviceType.Button
                                        If .AnaloguePin IsNot Nothing Then
                                            ' Buttons may use an analogue pin, a digital pin or
                                            ' both, and each configured pin gets its own pin-mode
                                            ' message.
                                            SendToSerialPort(String.Format("APM {0} LI", .AnaloguePin), 10)
                                        End If
                                        If .DigitalPin1 IsNot Nothing Then
                                            SendToSerialPort(String.Format("DPM {0} LI", .DigitalPin1), 10)
                                        End If
                                        ' Buttons advance immediately; their state is read later
                                        ' by Jump or Wait.
                                        intNextLine = intCurrentLine + 1
                                    Case enuDeviceType.LED
                                        If .DigitalPin1 IsNot Nothing Then
                                            SendToSerialPort(String.Format("DPM {0} O", .DigitalPin1), 10)
                                            ' Each LED output pin is written to its off level
                                            ' right after its mode is set: 1 for a current-sinking
                                            ' device, 0 otherwise, the same levels Deactivate
                                            ' writes.
                                            If .CurrentSink Then
                                                SendToSerialPort(String.Format("DW {0} 1", .DigitalPin1), 10)
                                            Else
                                                SendToSerialPort(String.Format("DW {0} 0", .DigitalPin1), 10)
                                            End If
                                        End If
                                        If .DigitalPin2 IsNot Nothing Then
                                            SendToSerialPort(String.Format("DPM {0} O", .DigitalPin2), 10)
                                            If .CurrentSink Then
                                                SendToSerialPort(String.Format("DW {0} 1", .DigitalPin2), 10)
                                            Else
                                                SendToSerialPort(String.Format("DW {0} 0", .DigitalPin2), 10)
                                            End If
                                        End If
                                        If .DigitalPin3 IsNot Nothing Then
                                            SendToSerialPort(String.Format("DPM {0} O", .DigitalPin3), 10)
                                            If .CurrentSink Then
                                                SendToSerialPort(String.Format("DW {0} 1", .DigitalPin3), 10)
                                            Else
                                                SendToSerialPort(String.Format("DW {0} 0", .DigitalPin3), 10)
                                            End If
                                        End If
                                        intNextLine = intCurrentLine + 1
                                    Case enuDeviceType.Motor
                                        ' Pin 1 is configured unconditionally. When pin 2 is set,
                                        ' pin 3 is configured along with it in the same block.
                                        SendToSerialPort(String.Format("DPM {0} O", .DigitalPin1), 10)
                                        If .DigitalPin2 IsNot Nothing Then
                                            SendToSerialPort(String.Format("DPM {0} O", .DigitalPin2), 10)
                                            SendToSerialPort(String.Format("DPM {0} O", .DigitalPin3), 10)
                                        End If
                                        intNextLine = intCurrentLine + 1
                                    Case enuDeviceType.MeccanoidLED, enuDeviceType.MeccanoidServoLED, enuDeviceType.MeccanoidServoMotor
                                        ' The Meccanoid types need a handshake spread over calls:
                                        ' the first call sends MNI and sets booWaiting without
                                        ' advancing; later calls only update the status bar until
                                        ' a reply line arrives. A "Timed out" reply raises a
                                        ' playback error, but in every case the flag is cleared
                                        ' and intNextLine advances, leaving any stop to the
                                        ' booPlaybackError check at the end of the method.
                                        If booWaiting Then
                                            'Device is being initialised
                                            If booSerialPortLineReceived Then
                                                If strSerialPortReceivedLine = "Timed out" Then
                                                    RaisePlaybackError(intCurrentLine, String.Format("The Meccanoid device '{0}' could not be initialised", .Name))
                                                End If
                                                'Play next line
                                                booWaiting = False
                                                intNextLine = intCurrentLine + 1
                                            Else
                                                'Device is being initialised
                                                UpdateStatusBar(String.Format("Playing line {0} (initialising Meccanoid device...)", intCurrentLine + 1))
                                            End If
                                        Else 'Meccanoid device needs to be initialised
                                            SendToSerialPort(String.Format("MNI {0}", .DigitalPin1), Nothing)
                                            booWaiting = True
                                        End If
                                    Case enuDeviceType.Potentiometer
                                        ' Potentiometers use only the analogue pin, which Jump,
                                        ' Let and Wait later read with AR.
                                        SendToSerialPort(String.Format("APM {0} I", .AnaloguePin), 10)
                                        intNextLine = intCurrentLine + 1
                                    Case enuDeviceType.Relay, enuDeviceType.Solenoid
                                        ' Relays and solenoids start at their off level, like
                                        ' LEDs, with CurrentSink choosing 1 or 0.
                                        SendToSerialPort(String.Format("DPM {0} O", .DigitalPin1), 10)
                                        If .CurrentSink Then
                                            SendToSerialPort(String.Format("DW {0} 1", .DigitalPin1), 10)
                                        Else
                                            SendToSerialPort(String.Format("DW {0} 0", .DigitalPin1), 10)
                                        End If
                                        intNextLine = intCurrentLine + 1
                                    Case enuDeviceType.StepperMotor
                                        ' Stepper motors set the same DPM mode on all four pins,
                                        ' the pins Move and Disable later list in the same order.
                                        SendToSerialPort(String.Format("DPM {0} O", .DigitalPin1), 10)
                                        SendToSerialPort(String.Format("DPM {0} O", .DigitalPin2), 10)
                                        SendToSerialPort(String.Format("DPM {0} O", .DigitalPin3), 10)
                                        SendToSerialPort(String.Format("DPM {0} O", .DigitalPin4), 10)
                                        intNextLine = intCurrentLine + 1
                                    Case enuDeviceType.Switch
                                        If .AnaloguePin IsNot Nothing Then
                                            SendToSerialPort(String.Format("APM {0} I", .AnaloguePin), 10)
                                        End If
                                        If .DigitalPin1 IsNot Nothing Then
                                            SendToSerialPort(String.Format("DPM {0} I", .DigitalPin1), 10)
                                        End If
                                        intNextLine = intCurrentLine + 1
                                    Case enuDeviceType.UltrasonicDistanceSensor
                                        ' The distance sensor is configured on pin 1 only; later
                                        ' reads send UDSGD on that same pin.
                                        SendToSerialPort(String.Format("DPM {0} I", .DigitalPin1), 10)
                                        intNextLine = intCurrentLine + 1
                                End Select
                            End With
                        End If
                    Case "Disable"
                        With arrCommands(intCurrentLine).DeviceA
                            Select Case .Type
                                Case enuDeviceType.MeccanoidServoMotor
                                    ' Disable acts only on MeccanoidServoMotor and StepperMotor
                                    ' devices; any other type sends nothing but still advances.
                                    ' The chain position is sent one lower, so position 1 goes out
                                    ' as 0.
                                    SendToSerialPort(String.Format("MNDSM {0} {1}", .DigitalPin1, .ChainPosition - 1), 70)
                                Case enuDeviceType.StepperMotor
                                    SendToSerialPort(String.Format("SMD {0} {1} {2} {3}", .DigitalPin1, .DigitalPin2, .DigitalPin3, .DigitalPin4), 10)
                            End Select
                        End With
                        intNextLine = intCurrentLine + 1
                    Case "Draw"
                        ' Each new object copies the display's current stroke colour, fill colour
                        ' and thickness, so a later Use changes only objects drawn after it.
                        Dim udtDrawObject As New frmDisplay.DisplayObject
                        udtDrawObject.StrokeColour = objDisplay.DisplayStrokeColour
                        udtDrawObject.FillColour = objDisplay.DisplayFillColour
                        udtDrawObject.StrokeThickness = objDisplay.DisplayStrokeThickness
                        If .Parameters.ContainsKey("Point1XName") Then
                            If arrVariablesValue.ContainsKey(CStr(.Parameters("Point1XName"))) Then
                                udtDrawObject.Point1.X = CInt(arrVariablesValue(CStr(.Parameters("Point1XName"))))
                            Else
                                udtDrawObject.Point1.X = 0
                            End If
                        Else
                            udtDrawObject.Point1.X = CInt(.Parameters("Point1X"))
                        End If
                        If .Parameters.ContainsKey("Point1YName") Then
                            If arrVariablesValue.ContainsKey(CStr(.Parameters("Point1YName"))) Then
                                udtDrawObject.Point1.Y = CInt(arrVariablesValue(CStr(.Parameters("Point1YName"))))
                            Else
                                udtDrawObject.Point1.Y = 0
                            End If
                        Else
                            udtDrawObject.Point1.Y = CInt(.Parameters("Point1Y"))
                        End If
                        ' ClearPoint is taken before the centring, stroke and height adjustments
                        ' below move Point1, so it keeps the coordinates exactly as the script
                        ' gave them.
                        udtDrawObject.ClearPoint = udtDrawObject.Point1 'Used for clearing the object later
                        Select Case .Parameters("Type")
                            Case "Circle"
                                udtDrawObject.Type = frmDisplay.enuObjectType.Circle
                                If .Parameters.ContainsKey("RadiusName") Then
                                    If arrVariablesValue.ContainsKey(CStr(.Parameters("RadiusName"))) Then
                                        ' Size holds the diameter, twice the radius: radius 10
                                        ' gives 20 by 20, radius 2.5 gives 5 by 5. An undeclared
                                        ' radius variable gives an empty 0 by 0 circle.
                                        udtDrawObject.Size = New Size(CInt(arrVariablesValue(CStr(.Parameters("RadiusName"))) * 2), CInt(arrVariablesValue(CStr(.Parameters("RadiusName"))) * 2))
                                    Else
                                        udtDrawObject.Size = New Size(0, 0)
                                    End If
                                Else
                                    udtDrawObject.Size = New Size(CInt(.Parameters("Radius") * 2), CInt(.Parameters("Radius") * 2))
                                End If
                                If .Parameters.ContainsKey("Centred") Then
                                    ' Centred circles move Point1 by half the diameter: centre
                                    ' (50, 50) with diameter 20 gives Point1 (40, 60). Otherwise Y
                                    ' grows by the height less 1 and both sides lose 1, so (50,
                                    ' 50) with diameter 20 becomes (50, 69) and 19 by 19.
                                    udtDrawObject.Point1 = New Point(udtDrawObject.Point1.X - udtDrawObject.Size.Width \ 2, udtDrawObject.Point1.Y + udtDrawObject.Size.Height \ 2)
                                Else
                                    udtDrawObject.Point1.Y = udtDrawObject.Point1.Y + (udtDrawObject.Size.Height - 1)
                                    udtDrawObject.Size = New Size(udtDrawObject.Size.Width - 1, udtDrawObject.Size.Height - 1)
                                End If
                                'Reduce the size of the circle if the stroke thickness is greater than 1
                                If (udtDrawObject.StrokeColour <> Color.Transparent) And (udtDrawObject.StrokeThickness > 1) Then
                                    ' A visible stroke thicker than 1 pulls the shape inwards by
                                    ' the thickness, moving X by half of it and Y by half less 2.
                                    ' With thickness 4, Point1 (40, 60) and 20 by 20 become (42,
                                    ' 60) and 16 by 16. A transparent stroke or thickness 1 leaves
                                    ' the shape as computed.
                                    udtDrawObject.Point1 = New Point(udtDrawObject.Point1.X + udtDrawObject.StrokeThickness \ 2, udtDrawObject.Point1.Y + (udtDrawObject.StrokeThickness \ 2) - 2)
                                    udtDrawObject.Size = New Size(udtDrawObject.Size.Width - udtDrawObject.StrokeThickness, udtDrawObject.Size.Height - udtDrawObject.StrokeThickness)
                                End If
                            Case "Line"
                                udtDrawObject.Type = frmDisplay.enuObjectType.Line
                                ' A line's second point is read exactly like the first: from a
                                ' variable, 0 if undeclared, or a literal. ClearPoint stays the
                                ' first point, so Clear finds a line by its start.
                                If .Parameters.ContainsKey("Point2XName") Then
                                    If arrVariablesValue.ContainsKey(CStr(.Parameters("Point2XName"))) Then
                                        udtDrawObject.Point2.X = CInt(arrVariablesValue(CStr(.Parameters("Point2XName"))))
                                    Else
                                        udtDrawObject.Point2.X = 0
                                    End If
                                Else
                                    udtDrawObject.Point2.X = CInt(.Parameters("Point2X"))
                                End If
                                If .Parameters.ContainsKey("Point2YName") Then
                                    If arrVariablesValue.ContainsKey(CStr(.Parameters("Point2YName"))) Then
                                        udtDrawObject.Point2.Y = CInt(arrVariablesValue(CStr(.Parameters("Point2YName"))))
                                    Else
                                        udtDrawObject.Point2.Y = 0
                                    End If
                                Else
                                    udtDrawObject.Point2.Y = CInt(.Parameters("Point2Y"))
                                End If
                            Case "Rectangle"
                                udtDrawObject.Type = frmDisplay.enuObjectType.Rectangle
                                If .Parameters.ContainsKey("WidthName") Then
                                    If arrVariablesValue.ContainsKey(CStr(.Parameters("WidthName"))) Then
                                        ' Width and height come from variables, 0 if undeclared,
                                        ' or from literals; no minimum or maximum is applied.
                                        udtDrawObject.Size.Width = CInt(arrVariablesValue(CStr(.Parameters("WidthName"))))
                                    Else
                                        udtDrawObject.Size.Width = 0
                                    End If
                                Else
                                    udtDrawObject.Size.Width = CInt(.Parameters("Width"))
                                End If
                                If .Parameters.ContainsKey("HeightName") Then
                                    If arrVariablesValue.ContainsKey(CStr(.Parameters("HeightName"))) Then
                                        udtDrawObject.Size.Height = CInt(arrVariablesValue(CStr(.Parameters("HeightName"))))
                                    Else
                                        udtDrawObject.Size.Height = 0
                                    End If
                                Else
                                    udtDrawObject.Size.Height = CInt(.Parameters("Height"))
                                End If
                                If .Parameters.ContainsKey("Centred") Then
                                    ' Centred rectangles shift like centred circles: centre (100,
                                    ' 100) with 40 by 20 gives Point1 (80, 110). Otherwise only Y
                                    ' moves, by the height less 1, so (10, 10) with height 30
                                    ' gives Y 39; unlike circles, the size is not reduced.
                                    udtDrawObject.Point1 = New Point(udtDrawObject.Point1.X - udtDrawObject.Size.Width \ 2, udtDrawObject.Point1.Y + udtDrawObject.Size.Height \ 2)
                                Else
                                    udtDrawObject.Point1.Y = udtDrawObject.Point1.Y + udtDrawObject.Size.Height - 1
                                End If
                        End Select
                        'Show output display
                        If Not objDisplay.Visible Then
                            ' Draw shows the display window the same way Clear does before adding
                            ' its object.
                            objDisplay.Show(Me)
                            Activate()
                            If booSwitchNoUI Then
                                objDisplay.MaximizeRestore()
                            End If
                        End If
                        ' The object is appended to DisplayObjects and the refresh is passed
                        ' False, as nothing was removed.
                        objDisplay.DisplayObjects.Add(udtDrawObject)
                        objDisplay.RefreshDisplay(False)
                        intNextLine = intCurrentLine + 1
                    ' Fade and Light share the brightness and colour logic; only Fade sets a time
                    ' for LED devices or a shift for MeccanoidLED devices, so Light always sends
                    ' time 0 and shift 0.
                    Case "Fade", "Light"
                        'Variables used to convert the brightness, colour and time settings into values for the serial port
                        Dim bytSerialPortServoColour As Byte = 0
                        Dim bytSerialPortBrightnessShift As Byte = 0
                        Dim bytSerialPortBrightness As Byte = 0
                        Dim bytSerialPortBrightnessA As Byte = 0
                        Dim bytSerialPortBrightnessB As Byte = 0
                        Dim bytSerialPortBrightnessRed As Byte = 0
                        Dim bytSerialPortBrightnessGreen As Byte = 0
                        Dim bytSerialPortBrightnessBlue As Byte = 0
                        Dim intSerialPortTime As Integer = 0
                        If arrCommands(intCurrentLine).Name = "Fade" Then
                            'Set the fade time for each device type
                            Select Case .DeviceA.Type
                                Case enuDeviceType.LED
                                    ' The LED fade time follows the same rules as the motor time:
                                    ' a variable clamped to 0.1 to 60 seconds, a literal
                                    ' unclamped, and 2 seconds by default.
                                    If arrCommands(intCurrentLine).Parameters.ContainsKey("TimeName") Then 'Get time from variable
                                        If arrVariablesValue.ContainsKey(CStr(arrCommands(intCurrentLine).Parameters("TimeName"))) Then
                                            Select Case arrVariablesValue(CStr(arrCommands(intCurrentLine).Parameters("TimeName")))
                                                'Limit the lower value of TimeName to 0.1 seconds
                                                Case Is < 0.1D : intSerialPortTime = 100
                                                'Limit the higher value of TimeName to 60 seconds
                                                Case Is > 60 : intSerialPortTime = 60000
                                                Case Else : intSerialPortTime = CInt(arrVariablesValue(CStr(.Parameters("TimeName"))) * 1000)
                                            End Select
                                        Else  'If variable has not been declared, use the default value of 2 seconds
                                            intSerialPortTime = 2000
                                        End If
                                    ElseIf .Parameters.ContainsKey("Time") Then
                                        intSerialPortTime = CInt(.Parameters("Time") * 1000)
                                    Else
                                        intSerialPortTime = 2000
                                    End If
                                ' MeccanoidLED devices take a shift from 0 to 7 instead of
                                ' milliseconds. Variable times use exclusive thresholds, so 2
                                ' gives 5 and 2.5 gives 6; zero or a negative time gives 0.
                                Case enuDeviceType.MeccanoidLED
                                    If .Parameters.ContainsKey("TimeName") Then 'Get time from variable
                                        If arrVariablesValue.ContainsKey(CStr(.Parameters("TimeName"))) Then
                                            Select Case arrVariablesValue(CStr(.Parameters("TimeName")))
                                                Case Is > 3 : bytSerialPortBrightnessShift = 7
                                                Case Is > 2 : bytSerialPortBrightnessShift = 6
                                                Case Is > 1 : bytSerialPortBrightnessShift = 5
                                                Case Is > 0.8D : bytSerialPortBrightnessShift = 4
                                                Case Is > 0.5D : bytSerialPortBrightnessShift = 3
                                                Case Is > 0.2D : bytSerialPortBrightnessShift = 2
                                                Case Is > 0 : bytSerialPortBrightnessShift = 1
                                                Case Else : bytSerialPortBrightnessShift = 0
                                            End Select
                                        Else  'If variable has not been declared, use the default value
                                            ' An undeclared time variable and a missing time both
                                            ' give shift 5, the same as a literal 2 seconds.
                                            bytSerialPortBrightnessShift = 5
                                        End If
                                    ElseIf .Parameters.ContainsKey("Time") Then 'Get time from time value
                                        ' Literal times must match exactly: 0.2, 0.5, 0.8, 1, 2, 3
                                        ' and 4 give 1 to 7, the same shifts the variable
                                        ' thresholds give for those values. Any other literal,
                                        ' such as 1.5, leaves the shift at 0.
                                        Select Case .Parameters("Time")
                                            Case 0.2 : bytSerialPortBrightnessShift = 1
                                            Case 0.5 : bytSerialPortBrightnessShift = 2
                                            Case 0.8 : bytSerialPortBrightnessShift = 3
                                            Case 1 : bytSerialPortBrightnessShift = 4
                                            Case 2 : bytSerialPortBrightnessShift = 5
                                            Case 3 : bytSerialPortBrightnessShift = 6
                                            Case 4 : bytSerialPortBrightnessShift = 7
                                        End Select
                                    Else
                                        bytSerialPortBrightnessShift = 5
                                    End If
                            End Select
                        End If
                        Select Case .DeviceA.Type
                            Case enuDeviceType.LED
                                'LEDs have 256 levels of brightness
                                If .Parameters.ContainsKey("BrightnessName") Then 'Get brightness from variable
                                    If arrVariablesValue.ContainsKey(CStr(.Parameters("BrightnessName"))) Then
                                        ' Variable brightness is clamped to 0 to 100 and scaled by
                                        ' 2.55 with CByte rounding, so 40 gives 102 and 150 gives
                                        ' 255. A literal Brightness is scaled without clamping.
                                        Select Case arrVariablesValue(CStr(.Parameters("BrightnessName")))
                                            Case Is < 0 : bytSerialPortBrightness = 0
                                            Case Is > 100 : bytSerialPortBrightness = 255
                                            Case Else : bytSerialPortBrightness = CByte(2.55 * arrVariablesValue(CStr(.Parameters("BrightnessName"))))
                                        End Select
                                    Else  'If variable has not been declared, use the default value (full brightness)
                                        bytSerialPortBrightness = 255
                                    End If
                                ElseIf .Parameters.ContainsKey("Brightness") Then 'Get brightness from value
                                    bytSerialPortBrightness = CByte(2.55 * .Parameters("Brightness"))
                                Else  'If brightness has not been declared, use the default value (full brightness)
                                    bytSerialPortBrightness = 255
                                End If
                                'Set the individual LED brightness values
                                bytSerialPortBrightnessA = bytSerialPortBrightness
                                ' All channels start at the same brightness; the action checks
                                ' below then turn individual channels off or down to make colours.
                                bytSerialPortBrightnessB = bytSerialPortBrightness
                                bytSerialPortBrightnessRed = bytSerialPortBrightness
                                bytSerialPortBrightnessGreen = bytSerialPortBrightness
                                bytSerialPortBrightnessBlue = bytSerialPortBrightness
                                'Single-pin LED
                                If .DeviceA.DigitalPin2 Is Nothing And .DeviceA.DigitalPin3 Is Nothing Then
                                    ' A single-pin LED has no colours, so the only action that
                                    ' changes it is Black, which turns it off.
                                    If .Parameters.ContainsKey("Action") AndAlso .Parameters("Action") = "Black" Then
                                        bytSerialPortBrightness = 0
                                    End If
                                End If
                                'Two-pin LED
                                If .DeviceA.DigitalPin2 IsNot Nothing And .DeviceA.DigitalPin3 Is Nothing Then
                                    ' For a two-pin LED the device's first action name lights pin
                                    ' 1 by zeroing pin 2, its second name lights pin 2 by zeroing
                                    ' pin 1, and Black zeroes both. An action matching neither
                                    ' name leaves both pins lit.
                                    If .Parameters.ContainsKey("Action") Then
                                        'Turn off the LED that does not match the action
                                        If (.DeviceA.Actions.Count > 0 AndAlso CBool(.DeviceA.Actions(0) = .Parameters("Action"))) Or .Parameters("Action") = "Black" Then
                                            bytSerialPortBrightnessB = 0
                                        End If
                                        If (.DeviceA.Actions.Count > 1 AndAlso CBool(.DeviceA.Actions(1) = .Parameters("Action"))) Or .Parameters("Action") = "Black" Then
                                            bytSerialPortBrightnessA = 0
                                        End If
                                    End If
                                End If
                                'Full colour LED
                                If .DeviceA.DigitalPin2 IsNot Nothing And .DeviceA.DigitalPin3 IsNot Nothing Then
                                    If .Parameters.ContainsKey("Action") Then
                                        ' Colours are mixed from the three channels: primaries
                                        ' keep one channel, the secondaries Cyan, Yellow and
                                        ' Magenta drop one, and the remaining shades set one
                                        ' channel to 127, about half of 255; Orange keeps red
                                        ' full, green at 127 and blue off. An unlisted action
                                        ' keeps all three at full brightness.
                                        Select Case .Parameters("Action")
                                            Case "Black" : bytSerialPortBrightnessRed = 0 : bytSerialPortBrightnessGreen = 0 : bytSerialPortBrightnessBlue = 0
                                            Case "Red" : bytSerialPortBrightnessGreen = 0 : bytSerialPortBrightnessBlue = 0
                                            Case "Green" : bytSerialPortBrightnessRed = 0 : bytSerialPortBrightnessBlue = 0
                                            Case "Blue" : bytSerialPortBrightnessRed = 0 : bytSerialPortBrightnessGreen = 0
                                            Case "Cyan" : bytSerialPortBrightnessRed = 0
                                            Case "Yellow" : bytSerialPortBrightnessBlue = 0
                                            Case "Magenta" : bytSerialPortBrightnessGreen = 0
                                            Case "Violet" : bytSerialPortBrightnessRed = 127 : bytSerialPortBrightnessGreen = 0
                                            Case "PaleGreen" : bytSerialPortBrightnessRed = 127 : bytSerialPortBrightnessBlue = 0
                                            Case "PaleBlue" : bytSerialPortBrightnessGreen = 127 : bytSerialPortBrightnessRed = 0
                                            Case "Orange" : bytSerialPortBrightnessGreen = 127 : bytSerialPortBrightnessBlue = 0
                                            Case "Pink" : bytSerialPortBrightnessBlue = 127 : bytSerialPortBrightnessGreen = 0
                                        End Select
                                    End If
                                End If
                            ' Plain Motor devices get no brightness values here and no messages in
                            ' the send step below; the line still advances.
                            Case enuDeviceType.Motor
                            Case enuDeviceType.MeccanoidLED
                                'Meccanoid LEDs have 8 levels of brightness
                                If .Parameters.ContainsKey("BrightnessName") Then
                                    If arrVariablesValue.ContainsKey(CStr(.Parameters("BrightnessName"))) Then
                                        ' Variable brightness maps onto levels 0 and 2 to 7 with
                                        ' exclusive thresholds, so level 1 is never produced: 45
                                        ' gives 4, 50 also gives 4 and 51 gives 5. Literal values
                                        ' 0, 20, 40, 50, 60 and 80 give the same levels as those
                                        ' thresholds; any other literal gives 7.
                                        Select Case arrVariablesValue(CStr(.Parameters("BrightnessName")))
                                            Case Is > 80 : bytSerialPortBrightness = 7
                                            Case Is > 60 : bytSerialPortBrightness = 6
                                            Case Is > 50 : bytSerialPortBrightness = 5
                                            Case Is > 40 : bytSerialPortBrightness = 4
                                            Case Is > 20 : bytSerialPortBrightness = 3
                                            Case Is > 0 : bytSerialPortBrightness = 2
                                            Case Else : bytSerialPortBrightness = 0
                                        End Select
                                    Else  'If variable has not been declared, use the default (full brightness)
                                        bytSerialPortBrightness = 7
                                    End If
                                ElseIf .Parameters.ContainsKey("Brightness") Then
                                    Select Case .Parameters("Brightness")
                                        Case 0 : bytSerialPortBrightness = 0
                                        Case 20 : bytSerialPortBrightness = 2
                                        Case 40 : bytSerialPortBrightness = 3
                                        Case 50 : bytSerialPortBrightness = 4
                                        Case 60 : bytSerialPortBrightness = 5
                                        Case 80 : bytSerialPortBrightness = 6
                                        Case Else : bytSerialPortBrightness = 7
                                    End Select
                                Else
                                    bytSerialPortBrightness = 7
                                End If
                                'Set the individual LED brightness values
                                bytSerialPortBrightnessRed = bytSerialPortBrightness
                                ' The colour channels carry the 0 to 7 level rather than 0 to 255,
                                ' and the actions below only zero whole channels; the
                                ' half-strength shades exist only for full colour LEDs.
                                bytSerialPortBrightnessGreen = bytSerialPortBrightness
                                bytSerialPortBrightnessBlue = bytSerialPortBrightness
                                If .Parameters.ContainsKey("Action") Then
                                    Select Case .Parameters("Action")
                                        Case "Black" : bytSerialPortBrightnessRed = 0 : bytSerialPortBrightnessGreen = 0 : bytSerialPortBrightnessBlue = 0
                                        Case "Red" : bytSerialPortBrightnessGreen = 0 : bytSerialPortBrightnessBlue = 0
                                        Case "Green" : bytSerialPortBrightnessRed = 0 : bytSerialPortBrightnessBlue = 0
                                        Case "Blue" : bytSerialPortBrightnessRed = 0 : bytSerialPortBrightnessGreen = 0
                                        Case "Cyan" : bytSerialPortBrightnessRed = 0
                                        Case "Yellow" : bytSerialPortBrightnessBlue = 0
                                        Case "Magenta" : bytSerialPortBrightnessGreen = 0
                                    End Select
                                End If
                            Case enuDeviceType.MeccanoidServoLED
                                'Always assume white colour is sent to the LED
                                bytSerialPortServoColour = 7
                                If .Parameters.ContainsKey("Action") Then
                                    Select Case .Parameters("Action")
                                        Case "Black" : bytSerialPortServoColour = 0
                                        Case "Red" : bytSerialPortServoColour = 1
                                        Case "Green" : bytSerialPortServoColour = 2
                                        Case "Blue" : bytSerialPortServoColour = 4
                                        Case "Cyan" : bytSerialPortServoColour = 6
                                        Case "Yellow" : bytSerialPortServoColour = 3
                                        Case "Magenta" : bytSerialPortServoColour = 5
                                    End Select
                                End If
                        End Select
                        'Send commands for each device type
                        Select Case .DeviceA.Type
                            Case enuDeviceType.LED
                                'Single-pin LED
                                If .DeviceA.DigitalPin2 Is Nothing And .DeviceA.DigitalPin3 Is Nothing Then
                                    ' A PWM pin receives the brightness as an AW level together
                                    ' with the fade time; any other pin can only be switched, and
                                    ' any brightness above 0 counts as on. CurrentSink inverts
                                    ' both forms: AW sends 255 minus the level, so full brightness
                                    ' sends 0, and DW swaps 1 and 0.
                                    If IsPWMPin(.DeviceA.DigitalPin1.Value) Then
                                        If .DeviceA.CurrentSink Then
                                            SendToSerialPort(String.Format("AW {0} {1} {2}", .DeviceA.DigitalPin1, 255 - bytSerialPortBrightness, intSerialPortTime), intClockTimePlaying)
                                        Else
                                            SendToSerialPort(String.Format("AW {0} {1} {2}", .DeviceA.DigitalPin1, bytSerialPortBrightness, intSerialPortTime), intClockTimePlaying)
                                        End If
                                    Else
                                        If .DeviceA.CurrentSink Then
                                            If bytSerialPortBrightness = 0 Then
                                                SendToSerialPort(String.Format("DW {0} 1", .DeviceA.DigitalPin1), 10)
                                            Else
                                                SendToSerialPort(String.Format("DW {0} 0", .DeviceA.DigitalPin1), 10)
                                            End If
                                        Else
                                            If bytSerialPortBrightness = 0 Then
                                                SendToSerialPort(String.Format("DW {0} 0", .DeviceA.DigitalPin1), 10)
                                            Else
                                                SendToSerialPort(String.Format("DW {0} 1", .DeviceA.DigitalPin1), 10)
                                            End If
                                        End If
                                    End If
                                End If
                                'Two-pin LED
                                If .DeviceA.DigitalPin2 IsNot Nothing And .DeviceA.DigitalPin3 Is Nothing Then
                                    ' AW is used only when both pins support PWM; if either does
                                    ' not, both pins fall back to on or off with DW, so the two
                                    ' pins never mix the two forms.
                                    If IsPWMPin(.DeviceA.DigitalPin1.Value) And IsPWMPin(.DeviceA.DigitalPin2.Value) Then
                                        If .DeviceA.CurrentSink Then
                                            ' With CurrentSink each pin receives 255 minus its
                                            ' level, so a zeroed pin receives 255.
                                            SendToSerialPort(String.Format("AW {0} {1} {2}", .DeviceA.DigitalPin1, 255 - bytSerialPortBrightnessA, intSerialPortTime), intClockTimePlaying)
                                            SendToSerialPort(String.Format("AW {0} {1} {2}", .DeviceA.DigitalPin2, 255 - bytSerialPortBrightnessB, intSerialPortTime), intClockTimePlaying)
                                        Else
                                            SendToSerialPort(String.Format("AW {0} {1} {2}", .DeviceA.DigitalPin1, bytSerialPortBrightnessA, intSerialPortTime), intClockTimePlaying)
                                            SendToSerialPort(String.Format("AW {0} {1} {2}", .DeviceA.DigitalPin2, bytSerialPortBrightnessB, intSerialPortTime), intClockTimePlaying)
                                        End If
                                    Else
                                        If .DeviceA.CurrentSink Then
                                            If bytSerialPortBrightnessA = 0 Then
                                                SendToSerialPort(String.Format("DW {0} 1", .DeviceA.DigitalPin1), 10)
                                            Else
                                                SendToSerialPort(String.Format("DW {0} 0", .DeviceA.DigitalPin1), 10)
                                            End If
                                            If bytSerialPortBrightnessB = 0 Then
                                                SendToSerialPort(String.Format("DW {0} 1", .DeviceA.DigitalPin2), 10)
                                            Else
                                                SendToSerialPort(String.Format("DW {0} 0", .DeviceA.DigitalPin2), 10)
                                            End If
                                        Else
                                            If bytSerialPortBrightnessA = 0 Then
                                                SendToSerialPort(String.Format("DW {0} 0", .DeviceA.DigitalPin1), 10)
                                            Else
                                                SendToSerialPort(String.Format("DW {0} 1", .DeviceA.DigitalPin1), 10)
                                            End If
                                            If bytSerialPortBrightnessB = 0 Then
                                                SendToSerialPort(String.Format("DW {0} 0", .DeviceA.DigitalPin2), 10)
                                            Else
                                                SendToSerialPort(String.Format("DW {0} 1", .DeviceA.DigitalPin2), 10)
                                            End If
                                        End If
                                    End If
                                End If
                                'RGB LED
                                If .DeviceA.DigitalPin2 IsNot Nothing And .DeviceA.DigitalPin3 IsNot Nothing Then
                                    ' All three colour pins must support PWM for AW to be used;
                                    ' otherwise each channel is switched on whenever its level is
                                    ' above 0, so the 127 channel of a mixed shade becomes fully
                                    ' on.
                                    If IsPWMPin(.DeviceA.DigitalPin1.Value) And IsPWMPin(.DeviceA.DigitalPin2.Value) And IsPWMPin(.DeviceA.DigitalPin3.Value) Then
                                        If .DeviceA.CurrentSink Then
                                            SendToSerialPort(String.Format("AW {0} {1} {2}", .DeviceA.DigitalPin1, 255 - bytSerialPortBrightnessRed, intSerialPortTime), intClockTimePlaying)
                                            SendToSerialPort(String.Format("AW {0} {1} {2}", .DeviceA.DigitalPin2, 255 - bytSerialPortBrightnessGreen, intSerialPortTime), intClockTimePlaying)
                                            SendToSerialPort(String.Format("AW {0} {1} {2}", .DeviceA.DigitalPin3, 255 - bytSerialPortBrightnessBlue, intSerialPortTime), intClockTimePlaying)
                                        Else
                                            SendToSerialPort(String.Format("AW {0} {1} {2}", .DeviceA.DigitalPin1, bytSerialPortBrightnessRed, intSerialPortTime), intClockTimePlaying)
                                            SendToSerialPort(String.Format("AW {0} {1} {2}", .DeviceA.DigitalPin2, bytSerialPortBrightnessGreen, intSerialPortTime), intClockTimePlaying)
                                            SendToSerialPort(String.Format("AW {0} {1} {2}", .DeviceA.DigitalPin3, bytSerialPortBrightnessBlue, intSerialPortTime), intClockTimePlaying)
                                        End If
                                    Else
                                        If .DeviceA.CurrentSink Then
                                            If bytSerialPortBrightnessRed = 0 Then
                                                SendToSerialPort(String.Format("DW {0} 1", .DeviceA.DigitalPin1), 10)
                                            Else
                                                SendToSerialPort(String.Format("DW {0} 0", .DeviceA.DigitalPin1), 10)
                                            End If
                                            If bytSerialPortBrightnessGreen = 0 Then
                                                SendToSerialPort(String.Format("DW {0} 1", .DeviceA.DigitalPin2), 10)
                                            Else
                                                SendToSerialPort(String.Format("DW {0} 0", .DeviceA.DigitalPin2), 10)
                                            End If
                                            If bytSerialPortBrightnessBlue = 0 Then
                                                SendToSerialPort(String.Format("DW {0} 1", .DeviceA.DigitalPin3), 10)
                                            Else
                                                SendToSerialPort(String.Format("DW {0} 0", .DeviceA.DigitalPin3), 10)
                                            End If
                                        Else
                                            If bytSerialPortBrightnessRed = 0 Then
                                                SendToSerialPort(String.Format("DW {0} 0", .DeviceA.DigitalPin1), 10)
                                            Else
                                                SendToSerialPort(String.Format("DW {0} 1", .DeviceA.DigitalPin1), 10)
                                            End If
                                            If bytSerialPortBrightnessGreen = 0 Then
                                                SendToSerialPort(String.Format("DW {0} 0", .DeviceA.DigitalPin2), 10)
                                            Else
                                                SendToSerialPort(String.Format("DW {0} 1", .DeviceA.DigitalPin2), 10)
                                            End If
                                            If bytSerialPortBrightnessBlue = 0 Then
                                                SendToSerialPort(String.Format("DW {0} 0", .DeviceA.DigitalPin3), 10)
                                            Else
                                                SendToSerialPort(String.Format("DW {0} 1", .DeviceA.DigitalPin3), 10)
                                            End If
                                        End If
                                    End If
                                End If
                            Case enuDeviceType.Motor
                            Case enuDeviceType.MeccanoidLED
                                ' One MNSLC message carries the pin, the three 0 to 7 channel
                                ' levels and the fade shift, so a MeccanoidLED changes colour and
                                ' brightness together.
                                SendToSerialPort(String.Format("MNSLC {0} {1} {2} {3} {4}", .DeviceA.DigitalPin1, bytSerialPortBrightnessRed, bytSerialPortBrightnessGreen, bytSerialPortBrightnessBlue, bytSerialPortBrightnessShift), 70)
                            Case enuDeviceType.MeccanoidServoLED
                                ' MeccanoidServoLED devices receive only the colour code and their
                                ' chain position, sent one lower; brightness and time do not apply
                                ' to them.
                                SendToSerialPort(String.Format("MNSSLC {0} {1} {2}", .DeviceA.DigitalPin1, .DeviceA.ChainPosition - 1, bytSerialPortServoColour), 70)
                        End Select
                        intNextLine = intCurrentLine + 1
                    Case "Jump"
                        'Pending result of expression; true passes program flow onto next line
                        Dim booExpressionResult As Boolean = False
                        If .Parameters.ContainsKey("Variant") Then 'With comparison operator
                            ' This decOperandB is a local that hides the form-level operand used
                            ' by Let. It holds the right-hand side for variable and device
                            ' comparisons and stays 0 when the named variable is undeclared.
                            Dim decOperandB As Decimal
                            If .Parameters.ContainsKey("Number") Then
                                ' A literal Number is checked first, so it wins over VariableNameB
                                ' when both are present.
                                decOperandB = CDec(.Parameters("Number"))
                            ElseIf .Parameters.ContainsKey("VariableNameB") Then
                                If arrVariablesValue.ContainsKey(CStr(.Parameters("VariableNameB"))) Then
                                    decOperandB = arrVariablesValue(CStr(.Parameters("VariableNameB")))
                                End If
                            End If
                            If .Parameters.ContainsKey("Key") Then 'Pressed key operand
                                ' With nothing in the queue only the No key name can succeed;
                                ' every other name yields False before the If inversion, and no
                                ' key is dequeued.
                                If arrKeysPressed.Count = 0 Then 'No key pressed yet
                                    'Allow a jump to continue if the No key is specified before any key has been pressed
                                    If .Parameters("Key") = "No" Then
                                        booExpressionResult = True
                                    End If
                                    If .Parameters("Variant") = "If" Then
                                        booExpressionResult = Not booExpressionResult
                                    End If
                                Else
                                    'Compare last key pressed to expression
                                    Select Case .Parameters("Key")
                                        ' Peek tests the oldest queued key without removing it.
                                        ' Names that share a code match the same key: Enter and
                                        ' Return, FullStop and Period, Hash and Pound. Slash also
                                        ' accepts the keypad's Divide key.
                                        Case "Any" : booExpressionResult = True
                                        Case "Apostrophe" : booExpressionResult = (arrKeysPressed.Peek = Keys.Oem3)
                                        Case "Asterisk" : booExpressionResult = (arrKeysPressed.Peek = Keys.Multiply)
                                        Case "Backslash" : booExpressionResult = (arrKeysPressed.Peek = Keys.Oem5)
                                        Case "Backspace" : booExpressionResult = (arrKeysPressed.Peek = Keys.Back)
                                        Case "Comma" : booExpressionResult = (arrKeysPressed.Peek = Keys.Oemcomma)
                                        Case "Delete" : booExpressionResult = (arrKeysPressed.Peek = Keys.Delete)
                                        Case "Down" : booExpressionResult = (arrKeysPressed.Peek = Keys.Down)
                                        Case "End" : booExpressionResult = (arrKeysPressed.Peek = Keys.End)
                                        Case "Enter" : booExpressionResult = (arrKeysPressed.Peek = Keys.Enter)
                                        Case "Equals" : booExpressionResult = (arrKeysPressed.Peek = Keys.Oemplus)
                                        Case "FullStop" : booExpressionResult = (arrKeysPressed.Peek = Keys.OemPeriod)
                                        Case "GraveAccent" : booExpressionResult = (arrKeysPressed.Peek = Keys.Oem8)
                                        Case "Hash" : booExpressionResult = (arrKeysPressed.Peek = Keys.Oem7)
                                        Case "Home" : booExpressionResult = (arrKeysPressed.Peek = Keys.Home)
                                        Case "Hyphen" : booExpressionResult = (arrKeysPressed.Peek = Keys.OemMinus)
                                        Case "Insert" : booExpressionResult = (arrKeysPressed.Peek = Keys.Insert)
                                        Case "Left" : booExpressionResult = (arrKeysPressed.Peek = Keys.Left)
                                        Case "LeftSquareBracket" : booExpressionResult = (arrKeysPressed.Peek = Keys.Oem4)
                                        Case "Minus" : booExpressionResult = (arrKeysPressed.Peek = Keys.Subtract)
                                        Case "PageDown" : booExpressionResult = (arrKeysPressed.Peek = Keys.PageDown)
                                        Case "PageUp" : booExpressionResult = (arrKeysPressed.Peek = Keys.PageUp)
                                        Case "Period" : booExpressionResult = (arrKeysPressed.Peek = Keys.OemPeriod)
                                        Case "Plus" : booExpressionResult = (arrKeysPressed.Peek = Keys.Add)
                                        Case "Pound" : booExpressionResult = (arrKeysPressed.Peek = Keys.Oem7)
                                        Case "Return" : booExpressionResult = (arrKeysPressed.Peek = Keys.Return)
                                        Case "Right" : booExpressionResult = (arrKeysPressed.Peek = Keys.Right)
                                        Case "RightSquareBracket" : booExpressionResult = (arrKeysPressed.Peek = Keys.Oem6)
                                        Case "Semicolon" : booExpressionResult = (arrKeysPressed.Peek = Keys.Oem1)
                                        Case "Slash" : booExpressionResult = ((arrKeysPressed.Peek = Keys.Oem2) Or (arrKeysPressed.Peek = Keys.Divide))
                                        Case "Space" : booExpressionResult = (arrKeysPressed.Peek = Keys.Space)
                                        Case "Tab" : booExpressionResult = (arrKeysPressed.Peek = Keys.Tab)
                                        Case "Up" : booExpressionResult = (arrKeysPressed.Peek = Keys.Up)
                                        ' Any other name is a single character compared by its
                                        ' character code, e.g. "A" gives 65, the value of Keys.A,
                                        ' and "5" gives 53, the value of Keys.D5.
                                        Case Else : booExpressionResult = (arrKeysPressed.Peek = Asc(.Parameters("Key"))) 'Key specifed as (single) character
                                    End Select
                                    If .Parameters("Variant") = "If" Then
                                        booExpressionResult = Not booExpressionResult
                                    End If
                                    'Remove the key when jumping (so that multiple matches aren't made on multiple Jumps) and indicate that a key has been handled
                                    If Not booExpressionResult Then
                                        ' A True result leaves the key in the queue, so a later
                                        ' Jump or Wait can still test it. Setting
                                        ' booKeypressHandled stops the next keypress Wait from
                                        ' discarding another key on its first pass, since one has
                                        ' just been removed here.
                                        arrKeysPressed.Dequeue()
                                        booKeypressHandled = True
                                    End If
                                End If
                            ' If VariableNameA is undeclared the result stays False and is not
                            ' inverted, so for either variant the jump is taken.
                            ElseIf .Parameters.ContainsKey("VariableNameA") Then 'Variable operand
                                If arrVariablesValue.ContainsKey(CStr(.Parameters("VariableNameA"))) Then
                                    Select Case .Parameters("Operator")
                                        ' Comparisons use Decimal values, so = is exact: 0.1 plus
                                        ' 0.2 computed by Let equals a literal 0.3.
                                        Case "<" : booExpressionResult = (arrVariablesValue(CStr(.Parameters("VariableNameA"))) < decOperandB)
                                        Case "<=" : booExpressionResult = (arrVariablesValue(CStr(.Parameters("VariableNameA"))) <= decOperandB)
                                        Case "=" : booExpressionResult = (arrVariablesValue(CStr(.Parameters("VariableNameA"))) = decOperandB)
                                        Case ">=" : booExpressionResult = (arrVariablesValue(CStr(.Parameters("VariableNameA"))) >= decOperandB)
                                        Case ">" : booExpressionResult = (arrVariablesValue(CStr(.Parameters("VariableNameA"))) > decOperandB)
                                        Case "<>" : booExpressionResult = (arrVariablesValue(CStr(.Parameters("VariableNameA"))) <> decOperandB)
                                    End Select
                                    If .Parameters("Variant") = "If" Then
                                        booExpressionResult = Not booExpressionResult
                                    End If
                                End If
                            Else 'Device operand
                                ' Device comparisons take two calls: the first sends a read
                                ' request and sets booWaiting, which also holds back the jump
                                ' below; a later call with a received line evaluates it, clears
                                ' booWaiting and applies the If inversion. Until a line arrives
                                ' nothing changes and the line is repeated.
                                If booWaiting Then 'Accept input before jumping/continuing
                                    If booSerialPortLineReceived Then
                                        Select Case arrCommands(intCurrentLine).DeviceA.Type
                                            Case enuDeviceType.Button, enuDeviceType.Switch
                                                If .DeviceA.DigitalPin1 Is Nothing Then 'Analogue input
                                                    Select Case .Parameters("Action")
                                                        Case "On", "High", "Pressed"
                                                            ' Analogue button and switch readings count as high
                                                            ' above 255 and low below 255; exactly 255 matches
                                                            ' neither, and a non-numeric reply gives False.
                                                            If IsNumeric(strSerialPortReceivedLine) AndAlso CInt(strSerialPortReceivedLine) > 255 Then
                                                                booExpressionResult = True
                                                            End If
                                                        Case "Off", "Low", "Released"
                                                            If IsNumeric(strSerialPortReceivedLine) AndAlso CInt(strSerialPortReceivedLine) < 255 Then
                                                                booExpressionResult = True
                                                            End If
                                                        Case Else
                                                            ' Device-specific action names go through the
                                                            ' device's Actions list: the first name stands for
                                                            ' high, the second for low, and a name matching
                                                            ' neither gives False.
                                                            If (.DeviceA.Actions.Count > 0 AndAlso .DeviceA.Actions(0) = .Parameters("Action")) And IsNumeric(strSerialPortReceivedLine) AndAlso CInt(strSerialPortReceivedLine) > 255 Then
                                                                booExpressionResult = True
                                                            End If
                                                            If (.DeviceA.Actions.Count > 1 AndAlso .DeviceA.Actions(1) = .Parameters("Action")) And IsNumeric(strSerialPortReceivedLine) AndAlso CInt(strSerialPortReceivedLine) < 255 Then
                                                                booExpressionResult = True
                                                            End If
                                                    End Select
                                                Else 'Digital input
                                                    Select Case .Parameters("Action")
                                                        Case "On", "High", "Pressed"
                                                            ' A digital reply must be exactly "High" or "Low" to
                                                            ' match.
                                                            If strSerialPortReceivedLine = "High" Then
                                                                booExpressionResult = True
                                                            End If
                                                        Case "Off", "Low", "Released"
                                                            If strSerialPortReceivedLine = "Low" Then
                                                                booExpressionResult = True
                                                            End If
                                                        Case Else
                                                            If (.DeviceA.Actions.Count > 0 AndAlso .DeviceA.Actions(0) = .Parameters("Action")) And strSerialPortReceivedLine = "High" Then
                                                                booExpressionResult = True
                                                            End If
                                                            If (.DeviceA.Actions.Count > 1 AndAlso .DeviceA.Actions(1) = .Parameters("Action")) And strSerialPortReceivedLine = "Low" Then
                                                                booExpressionResult = True
                                                            End If
                                                    End Select
                                                End If
                                                ' booWaiting is cleared here and in each reading
                                                ' branch below; the If inversion after the Select
                                                ' applies whichever branch ran.
                                                booWaiting = False
                                            Case enuDeviceType.MeccanoidServoMotor
                                                Dim decReturnedPosition As Decimal
                                                Dim bytReturnedValue As Byte
                                                ' The reply is parsed as a byte, 0 if parsing fails,
                                                ' clamped to 24 to 232 and mapped linearly onto
                                                ' degrees: 24 gives 90, 128 gives 0 and 232 gives
                                                ' -90. CInt rounds to a whole degree, e.g. 100 gives
                                                ' 90 - 76 × 180 / 208 = 24.23, so 24.
                                                Byte.TryParse(strSerialPortReceivedLine, bytReturnedValue)
                                                intReturnedValue = bytReturnedValue
                                                If intReturnedValue < 24 Then intReturnedValue = 24
                                                If intReturnedValue > 232 Then intReturnedValue = 232
                                                decReturnedPosition = CInt(90 - ((intReturnedValue - 24) * (180 / 208)))
                                                Select Case .Parameters("Operator")
                                                    Case "<" : booExpressionResult = (decReturnedPosition < decOperandB)
                                                    Case "<=" : booExpressionResult = (decReturnedPosition <= decOperandB)
                                                    Case "=" : booExpressionResult = (decReturnedPosition = decOperandB)
                                                    Case ">=" : booExpressionResult = (decReturnedPosition >= decOperandB)
                                                    Case ">" : booExpressionResult = (decReturnedPosition > decOperandB)
                                                    Case "<>" : booExpressionResult = (decReturnedPosition <> decOperandB)
                                                End Select
                                                booWaiting = False
                                            Case enuDeviceType.Potentiometer
                                                Dim decReturnedPosition As Decimal
                                                Integer.TryParse(strSerialPortReceivedLine, intReturnedValue)
                                                ' The 0 to 1023 reading becomes a percentage rounded
                                                ' to one decimal and then to the nearest 0.5: 700
                                                ' gives 68.43, then 68.4, then 136.8 rounded to 137,
                                                ' so 68.5; 1023 gives 100 and 0 gives 0.
                                                decReturnedPosition = CDec(Math.Round(Math.Round(intReturnedValue * (100 / 1023), 1) / 0.5) * 0.5)
                                                Select Case .Parameters("Operator")
                                                    Case "<" : booExpressionResult = (decReturnedPosition < decOperandB)
                                                    Case "<=" : booExpressionResult = (decReturnedPosition <= decOperandB)
                                                    Case "=" : booExpressionResult = (decReturnedPosition = decOperandB)
                                                    Case ">=" : booExpressionResult = (decReturnedPosition >= decOperandB)
                                                    Case ">" : booExpressionResult = (decReturnedPosition > decOperandB)
                                                    Case "<>" : booExpressionResult = (decReturnedPosition <> decOperandB)
                                                End Select
                                                booWaiting = False
                                            Case enuDeviceType.UltrasonicDistanceSensor
                                                Dim decReturnedDistance As Decimal
                                                Integer.TryParse(strSerialPortReceivedLine, intReturnedValue)
                                                ' Distances outside 2 to 400 are clamped, and a
                                                ' reply that fails to parse becomes 0 and so 2.
                                                If intReturnedValue < 2 Then intReturnedValue = 2
                                                If intReturnedValue > 400 Then intReturnedValue = 400
                                                decReturnedDistance = intReturnedValue
                                                Select Case .Parameters("Operator")
                                                    Case "<" : booExpressionResult = (decReturnedDistance < decOperandB)
                                                    Case "<=" : booExpressionResult = (decReturnedDistance <= decOperandB)
                                                    Case "=" : booExpressionResult = (decReturnedDistance = decOperandB)
                                                    Case ">=" : booExpressionResult = (decReturnedDistance >= decOperandB)
                                                    Case ">" : booExpressionResult = (decReturnedDistance > decOperandB)
                                                    Case "<>" : booExpressionResult = (decReturnedDistance <> decOperandB)
                                                End Select
                                                booWaiting = False
                                        End Select
                                        ' The inversion runs only once a line has been received;
                                        ' while still waiting the result stays False but
                                        ' booWaiting holds the jump back.
                                        If .Parameters("Variant") = "If" Then
                                            booExpressionResult = Not booExpressionResult
                                        End If
                                    End If
                                Else 'Request a value from the device
                                    Select Case arrCommands(intCurrentLine).DeviceA.Type
                                        Case enuDeviceType.Button, enuDeviceType.Switch
                                            If .DeviceA.DigitalPin1 Is Nothing Then
                                                ' The read request matches how Connect configured
                                                ' the device: AR on the analogue pin for
                                                ' analogue-only buttons and switches and for
                                                ' potentiometers, DR on pin 1 otherwise, MNGSMP for
                                                ' servo positions and UDSGD for distances.
                                                SendToSerialPort(String.Format("AR {0}", .DeviceA.AnaloguePin), 5)
                                            Else
                                                SendToSerialPort(String.Format("DR {0}", .DeviceA.DigitalPin1), 10)
                                            End If
                                        Case enuDeviceType.MeccanoidServoMotor
                                            SendToSerialPort(String.Format("MNGSMP {0} {1}", .DeviceA.DigitalPin1, .DeviceA.ChainPosition - 1), 70)
                                        Case enuDeviceType.Potentiometer
                                            SendToSerialPort(String.Format("AR {0}", .DeviceA.AnaloguePin), 5)
                                        Case enuDeviceType.UltrasonicDistanceSensor
                                            SendToSerialPort(String.Format("UDSGD {0}", .DeviceA.DigitalPin1), 10)
                                    End Select
                                    ' Setting booWaiting keeps intNextLine on this line and sends
                                    ' the next call into the reading branch above.
                                    booWaiting = True
                                End If
                            End If
                        End If
                        ' With booWaiting set the jump is held back, so a pending read neither
                        ' advances nor jumps.
                        If booExpressionResult Then 'Program flow moves to next line
                            intNextLine = intCurrentLine + 1
                        Else 'Program flow moves to Jump label
                            If Not booWaiting Then
                                ' Only subroutine labels push a return point; jumps to ordinary
                                ' labels leave the stack alone, so a later Return goes back after
                                ' the most recent subroutine call. The target is the label's line
                                ' index stored in the Line parameter.
                                If .Parameters("Type") = enuLabelType.Subroutine Then
                                    arrJumpStack.Push(intCurrentLine + 1) 'Record the line after the Jump as a return point for the Return command
                                End If
                                'Move program flow to the specified Jump label
                                intNextLine = CInt(.Parameters("Line"))
                            End If
                        End If
                    Case "Let"
                        ' Unlike in Jump, decOperandA and decOperandB here are form-level nullable
                        ' decimals, so their values survive between calls while Let waits for a
                        ' device reading; they are cleared only when the assignment completes. A
                        ' literal NumberA or NumberB is applied after the variable lookup and so
                        ' wins if both are present; an undeclared variable operand counts as 0.
                        If .Parameters.ContainsKey("VariableNameA") Then
                            'Analyse operand A value and assign to local variable if it refers to a variable
                            If arrVariablesValue.ContainsKey(CStr(.Parameters("VariableNameA"))) Then
                                decOperandA = arrVariablesValue(CStr(.Parameters("VariableNameA")))
                            Else
                                decOperandA = 0
                            End If
                        End If
                        If .Parameters.ContainsKey("NumberA") Then
                            ' DirectCast to Decimal? unboxes without conversion, so the NumberA
                            ' parameter must hold a Decimal.
                            decOperandA = DirectCast(arrCommands(intCurrentLine).Parameters("NumberA"), Decimal?)
                        End If
                        If .Parameters.ContainsKey("VariableNameB") Then
                            'Analyse operand B value and assign to local variable if it refers to a variable
                            If arrVariablesValue.ContainsKey(CStr(.Parameters("VariableNameB"))) Then
                                decOperandB = arrVariablesValue(CStr(.Parameters("VariableNameB")))
                            Else
                                decOperandB = 0
                            End If
                        End If
                        If .Parameters.ContainsKey("NumberB") Then
                            decOperandB = DirectCast(arrCommands(intCurrentLine).Parameters("NumberB"), Decimal?)
                        End If
                        'Assign the value of the linked property to operand A
                        If .Parameters.ContainsKey("PropertyA") And decOperandA Is Nothing Then
                            If booWaiting Then 'Accept input before setting variable value
                                If booSerialPortLineReceived Then
                                    ' The conversions match those in Jump: servo raw 24 to 232
                                    ' onto 90 to -90 degrees, potentiometer 0 to 1023 onto percent
                                    ' in steps of 0.5, distance clamped to 2 to 400.
                                    Select Case arrCommands(intCurrentLine).DeviceA.Type
                                        Case enuDeviceType.MeccanoidServoMotor
                                            Dim bytReturnedValue As Byte
                                            Byte.TryParse(strSerialPortReceivedLine, bytReturnedValue)
                                            intReturnedValue = bytReturnedValue
                                            If intReturnedValue < 24 Then intReturnedValue = 24
                                            If intReturnedValue > 232 Then intReturnedValue = 232
                                            decOperandA = CInt(90 - ((intReturnedValue - 24) * (180 / 208)))
                                            booWaiting = False
                                        Case enuDeviceType.Potentiometer
                                            Integer.TryParse(strSerialPortReceivedLine, intReturnedValue)
                                            decOperandA = CDec(Math.Round(Math.Round(intReturnedValue * (100 / 1023), 1) / 0.5) * 0.5)
                                            booWaiting = False
                                        Case enuDeviceType.UltrasonicDistanceSensor
                                            Integer.TryParse(strSerialPortReceivedLine, intReturnedValue)
                                            If intReturnedValue < 2 Then intReturnedValue = 2
                                            If intReturnedValue > 400 Then intReturnedValue = 400
                                            decOperandA = intReturnedValue
                                            booWaiting = False
                                    End Select
                                End If
                            Else 'Get value from device
                                Select Case arrCommands(intCurrentLine).DeviceA.Type
                                    Case enuDeviceType.MeccanoidServoMotor
                                        SendToSerialPort(String.Format("MNGSMP {0} {1}", .DeviceA.DigitalPin1, .DeviceA.ChainPosition - 1), 70)
                                    Case enuDeviceType.Potentiometer
                                        SendToSerialPort(String.Format("AR {0}", .DeviceA.AnaloguePin), 5)
                                    Case enuDeviceType.UltrasonicDistanceSensor
                                        SendToSerialPort(String.Format("UDSGD {0}", .DeviceA.DigitalPin1), 10)
                                End Select
                                booWaiting = True
                            End If
                        End If
                        'Assign the value of the linked property to operand B
                        If .Parameters.ContainsKey("PropertyB") And decOperandA IsNot Nothing Then
                            If booWaiting Then 'Accept input before setting variable value
                                If booSerialPortLineReceived Then
                                    ' Operand B is read from DeviceB, not DeviceA, so the two
                                    ' operands can come from different devices.
                                    Select Case arrCommands(intCurrentLine).DeviceB.Type
                                        Case enuDeviceType.MeccanoidServoMotor
                                            Dim bytReturnedValue As Byte
                                            Byte.TryParse(strSerialPortReceivedLine, bytReturnedValue)
                                            intReturnedValue = bytReturnedValue
                                            If intReturnedValue < 24 Then intReturnedValue = 24
                                            If intReturnedValue > 232 Then intReturnedValue = 232
                                            decOperandB = CInt(90 - ((intReturnedValue - 24) * (180 / 208)))
                                            booWaiting = False
                                        Case enuDeviceType.Potentiometer
                                            Integer.TryParse(strSerialPortReceivedLine, intReturnedValue)
                                            decOperandB = CDec(Math.Round(Math.Round(intReturnedValue * (100 / 1023), 1) / 0.5) * 0.5)
                                            booWaiting = False
                                        Case enuDeviceType.UltrasonicDistanceSensor
                                            Integer.TryParse(strSerialPortReceivedLine, intReturnedValue)
                                            If intReturnedValue < 2 Then intReturnedValue = 2
                                            If intReturnedValue > 400 Then intReturnedValue = 400
                                            decOperandB = intReturnedValue
                                            booWaiting = False
                                    End Select
                                End If
                            Else 'Get value from device
                                Select Case arrCommands(intCurrentLine).DeviceB.Type
                                    Case enuDeviceType.MeccanoidServoMotor
                                        SendToSerialPort(String.Format("MNGSMP {0} {1}", .DeviceB.DigitalPin1, .DeviceB.ChainPosition - 1), 70)
                                    Case enuDeviceType.Potentiometer
                                        SendToSerialPort(String.Format("AR {0}", .DeviceB.AnaloguePin), 5)
                                    Case enuDeviceType.UltrasonicDistanceSensor
                                        SendToSerialPort(String.Format("UDSGD {0}", .DeviceB.DigitalPin1), 10)
                                End Select
                                booWaiting = True
                            End If
                        End If
                        ' Nothing is assigned while a reading is pending; the line repeats until
                        ' every operand it needs has a value.
                        If Not booWaiting Then
                            ' In the Operator variant the named variable gets A combined with B,
                            ' e.g. A 7, B 2 and "/" give 3.5; with no Operator it simply takes A.
                            ' Arithmetic is in Decimal, so sums of decimal fractions stay exact.
                            If .Parameters("Variant") = "Operator" Then
                                If .Parameters.ContainsKey("Operator") Then 'Variable operates on operand B
                                    Select Case .Parameters("Operator")
                                        Case "+"
                                            arrVariablesValue(CStr(.Parameters("Name"))) = CDec(decOperandA + decOperandB)
                                        Case "-"
                                            arrVariablesValue(CStr(.Parameters("Name"))) = CDec(decOperandA - decOperandB)
                                        Case "*"
                                            arrVariablesValue(CStr(.Parameters("Name"))) = CDec(decOperandA * decOperandB)
                                        Case "/"
                                            ' On division by zero the error is raised and the
                                            ' variable keeps its old value; the operands are still
                                            ' reset and intNextLine still advances, so any stop
                                            ' comes from the booPlaybackError check at the end.
                                            If decOperandB = 0 Then
                                                RaisePlaybackError(intCurrentLine, "Division by zero is impossible")
                                            Else
                                                arrVariablesValue(CStr(.Parameters("Name"))) = CDec(decOperandA / decOperandB)
                                            End If
                                    End Select
                                Else  'Variable is set to operand A value
                                    arrVariablesValue(CStr(.Parameters("Name"))) = CDec(decOperandA)
                                End If
                            End If
                            If .Parameters("Variant") = "Function" Then
                                ' Trigonometry works in degrees: Sine, Cosine and Tangent divide
                                ' by 180/π before calling Math, and the inverse functions multiply
                                ' the radian result by 180/π. Sine of 30 gives about 0.5, and
                                ' Arctangent of 1 gives 45.
                                Select Case .Parameters("Function")
                                    Case "Absolute"
                                        ' Absolute, Ceiling, Floor and Round stay in Decimal; only
                                        ' the trigonometric functions and Square Root pass through
                                        ' Double, with CDec converting the result back.
                                        arrVariablesValue(CStr(.Parameters("Name"))) = Math.Abs(CDec(decOperandA))
                                    Case "Arccosine"
                                        arrVariablesValue(CStr(.Parameters("Name"))) = CDec(Math.Acos(CDbl(decOperandA)) * (180 / Math.PI))
                                    Case "Arcsine"
                                        arrVariablesValue(CStr(.Parameters("Name"))) = CDec(Math.Asin(CDbl(decOperandA)) * (180 / Math.PI))
                                    Case "Arctangent"
                                        arrVariablesValue(CStr(.Parameters("Name"))) = CDec(Math.Atan(CDbl(decOperandA)) * (180 / Math.PI))
                                    Case "Ceiling"
                                        ' Ceiling of -1.2 is -1 and Floor of -1.2 is -2, since
                                        ' both move along the number line rather than towards
                                        ' zero.
                                        arrVariablesValue(CStr(.Parameters("Name"))) = Math.Ceiling(CDec(decOperandA))
                                    Case "Cosine"
                                        arrVariablesValue(CStr(.Parameters("Name"))) = CDec(Math.Cos(CDbl(decOperandA) / (180 / Math.PI)))
                                    Case "Floor"
                                        arrVariablesValue(CStr(.Parameters("Name"))) = Math.Floor(CDec(decOperandA))
                                    Case "Round"
                                        ' Round sends halves away from zero, so 2.5 gives 3 and
                                        ' -2.5 gives -3, unlike the halves-to-even rounding CInt
                                        ' uses elsewhere in this method.
                                        arrVariablesValue(CStr(.Parameters("Name"))) = Math.Round(CDec(decOperandA), 0, MidpointRounding.AwayFromZero)
                                    Case "Sine"
                                        arrVariablesValue(CStr(.Parameters("Name"))) = CDec(Math.Sin(CDbl(decOperandA) / (180 / Math.PI)))
                                    Case "Square Root"
                                        ' A negative operand raises the error and leaves the
                                        ' variable unchanged; zero is allowed and gives 0.
                                        If decOperandA < 0 Then
                                            RaisePlaybackError(intCurrentLine, "Taking the square root of a negative number is impossible")
                                        Else
                                            ' The root is taken in Double, so results carry double
                                            ' precision, e.g. 2 gives about 1.4142.
                                            arrVariablesValue(CStr(.Parameters("Name"))) = CDec(Math.Sqrt(CDbl(decOperandA)))
                                        End If
                                    Case "Tangent"
                                        arrVariablesValue(CStr(.Parameters("Name"))) = CDec(Math.Tan(CDbl(decOperandA) / (180 / Math.PI)))
                                End Select
                            End If
                            'Reset operands
                            decOperandA = Nothing
                            ' Resetting to Nothing makes the next Let start with operand A unset,
                            ' which is what lets its PropertyA branch request a fresh reading.
                            decOperandB = Nothing
                            intNextLine = intCurrentLine + 1
                        End If
                    Case "Move"
                        ' Move supports two device types: MeccanoidServoMotor gets a target
                        ' position and StepperMotor a signed step count. Any other type sends
                        ' nothing and leaves intNextLine on this line.
                        Select Case arrCommands(intCurrentLine).DeviceA.Type
                            Case enuDeviceType.MeccanoidServoMotor
                                Dim intSerialPortAngle As Integer = 0
                                Dim intSerialPortTime As Integer = 0
                                ' A relative move needs the current position first: one call sends
                                ' MNGSMP and waits, and the next call with a reply adds or
                                ' subtracts the angle in raw units and sends MNSSMP with the new
                                ' target. A variable angle is clamped to ±180 degrees; a literal
                                ' Number is used as given.
                                If .Parameters("Variant") = "By" Then 'In reference to current position
                                    If booWaiting Then
                                        If booSerialPortLineReceived Then
                                            Dim decRotation As Decimal
                                            Dim bytReturnedValue As Byte
                                            Byte.TryParse(strSerialPortReceivedLine, bytReturnedValue)
                                            intReturnedValue = bytReturnedValue
                                            If intReturnedValue < 24 Then intReturnedValue = 24
                                            If intReturnedValue > 232 Then intReturnedValue = 232
                                            If .Parameters.ContainsKey("VariableName") Then
                                                If arrVariablesValue.ContainsKey(CStr(.Parameters("VariableName"))) Then
                                                    decRotation = arrVariablesValue(CStr(.Parameters("VariableName")))
                                                    If decRotation < -180 Then
                                                        intSerialPortAngle = -180
                                                    ElseIf decRotation > 180 Then
                                                        intSerialPortAngle = 180
                                                    Else
                                                        ' Declared angles within ±180 are rounded by CInt,
                                                        ' so 10.5 gives 10.
                                                        intSerialPortAngle = CInt(arrVariablesValue(CStr(.Parameters("VariableName"))))
                                                    End If
                                                Else
                                                    intSerialPortAngle = 0
                                                End If
                                            Else
                                                intSerialPortAngle = CInt(.Parameters("Number"))
                                            End If
                                            If arrCommands(intCurrentLine).Parameters("Direction") = "Clockwise" Then
                                                ' Angles convert at 208/180 raw units per degree,
                                                ' and clockwise lowers the raw value: from raw 128,
                                                ' 90 degrees clockwise gives 128 - 104 = 24. The
                                                ' result is clamped back into 24 to 232, so larger
                                                ' turns stop at the end of the range.
                                                intReturnedValue = CInt(intReturnedValue - Math.Round((208 / 180) * intSerialPortAngle))
                                            Else
                                                intReturnedValue = CInt(intReturnedValue + Math.Round((208 / 180) * intSerialPortAngle))
                                            End If
                                            If intReturnedValue < 24 Then intReturnedValue = 24
                                            If intReturnedValue > 232 Then intReturnedValue = 232
                                            ' Unlike Accelerate, an undeclared time variable or a
                                            ' missing time gives 0 here rather than 2 seconds; the
                                            ' clamping of a declared variable is the same.
                                            If .Parameters.ContainsKey("TimeName") Then 'Get time from variable
                                                If arrVariablesValue.ContainsKey(CStr(.Parameters("TimeName"))) Then
                                                    Select Case arrVariablesValue(CStr(.Parameters("TimeName")))
                                                        'Limit the lower value of TimeName to 0.1 to be consistent with the LED devices
                                                        Case Is < 0.1D : intSerialPortTime = 100
                                                        'Limit the higher value of TimeName to 60 as is required for the movement algorithm to run correctly
                                                        Case Is > 60 : intSerialPortTime = 60000
                                                        Case Else : intSerialPortTime = CInt(arrVariablesValue(CStr(.Parameters("TimeName"))) * 1000)
                                                    End Select
                                                Else  'If variable has not been declared, move without a set time
                                                    intSerialPortTime = 0
                                                End If
                                            ElseIf .Parameters.ContainsKey("Time") Then 'Get time from time value
                                                intSerialPortTime = CInt(.Parameters("Time") * 1000)
                                            Else 'If time value has not been specified, move without a set time
                                                intSerialPortTime = 0
                                            End If
                                            ' The chain position goes out one lower, as in every
                                            ' Meccanoid message here, and booWaiting is cleared
                                            ' only after the new target has been sent.
                                            SendToSerialPort(String.Format("MNSSMP {0} {1} {2} {3}", .DeviceA.DigitalPin1, .DeviceA.ChainPosition - 1, intReturnedValue, intSerialPortTime), 70)
                                            booWaiting = False
                                            intNextLine = intCurrentLine + 1
                                        End If
                                    Else 'Get position from device
                                        ' MNGSMP asks for the servo's current position; the reply
                                        ' arrives in strSerialPortReceivedLine and is handled by
                                        ' the branch above on a later call.
                                        SendToSerialPort(String.Format("MNGSMP {0} {1}", .DeviceA.DigitalPin1, .DeviceA.ChainPosition - 1), 70)
                                        booWaiting = True
                                    End If
                                Else 'Absolute position (including centre)
                                    If .Parameters.ContainsKey("ToCentre") Then
                                        ' 128 is the raw value that the reading conversion maps to
                                        ' 0 degrees, so ToCentre sends 128 with no angle lookup.
                                        intReturnedValue = 128
                                    Else
                                        Dim decSetAngle As Decimal
                                        If .Parameters.ContainsKey("VariableName") Then 'Get angle from variable
                                            If arrVariablesValue.ContainsKey(CStr(.Parameters("VariableName"))) Then
                                                decSetAngle = arrVariablesValue(CStr(.Parameters("VariableName")))
                                                If decSetAngle < -90 Then
                                                    intSerialPortAngle = -90
                                                ElseIf decSetAngle > 90 Then
                                                    intSerialPortAngle = 90
                                                Else
                                                    intSerialPortAngle = CInt(arrVariablesValue(CStr(.Parameters("VariableName"))))
                                                End If
                                            Else
                                                intSerialPortAngle = 0
                                            End If
                                        Else
                                            intSerialPortAngle = CInt(.Parameters("Number"))
                                        End If
                                        If .Parameters("Direction") = "Clockwise" Then
                                            ' Angles are measured from raw 128: 45 degrees
                                            ' clockwise gives 128 - round(52) = 76, and 45
                                            ' counterclockwise gives 180. A variable angle is
                                            ' clamped to ±90 first; the clamp to 24 to 232 also
                                            ' bounds a literal Number beyond 90.
                                            intReturnedValue = CInt(128 - Math.Round((208 / 180) * intSerialPortAngle))
                                        Else
                                            intReturnedValue = CInt(Math.Round((208 / 180) * intSerialPortAngle) + 128)
                                        End If
                                        If intReturnedValue < 24 Then intReturnedValue = 24
                                        If intReturnedValue > 232 Then intReturnedValue = 232
                                    End If
                                    If .Parameters.ContainsKey("TimeName") Then 'Get time from variable
                                        If arrVariablesValue.ContainsKey(CStr(.Parameters("TimeName"))) Then
                                            Select Case arrVariablesValue(CStr(.Parameters("TimeName")))
                                                'Limit the lower value of TimeName to 0.1 to be consistent with the LED devices
                                                Case Is < 0.1D : intSerialPortTime = 100
                                                'Limit the higher value of TimeName to 60 as is required for the movement algorithm to run correctly
                                                Case Is > 60 : intSerialPortTime = 60000
                                                Case Else : intSerialPortTime = CInt(arrVariablesValue(CStr(.Parameters("TimeName"))) * 1000)
                                            End Select
                                        Else  'If variable has not been declared, move without a set time
                                            intSerialPortTime = 0
                                        End If
                                    ElseIf .Parameters.ContainsKey("Time") Then 'Get time from time value
                                        intSerialPortTime = CInt(.Parameters("Time") * 1000)
                                    Else 'If time value has not been specified, move without a set time
                                        intSerialPortTime = 0
                                    End If
                                    ' An absolute move needs no reading, so it is sent and the
                                    ' line advances in a single call.
                                    SendToSerialPort(String.Format("MNSSMP {0} {1} {2} {3}", .DeviceA.DigitalPin1, .DeviceA.ChainPosition - 1, intReturnedValue, intSerialPortTime), 70)
                                    intNextLine = intCurrentLine + 1
                                End If
                            Case enuDeviceType.StepperMotor
                                Dim intSerialPortSteps As Integer = 0
                                Dim intSerialPortSpeed As Integer = 0
                                ' After SMS is sent the command waits for any reply line before
                                ' moving on; the content of the reply is not examined.
                                If booWaiting Then
                                    If booSerialPortLineReceived Then
                                        booWaiting = False
                                        intNextLine = intCurrentLine + 1
                                    End If
                                Else
                                    If .Parameters.ContainsKey("VariableName") Then 'Get steps from variable
                                        If arrVariablesValue.ContainsKey(CStr(.Parameters("VariableName"))) Then
                                            Select Case arrVariablesValue(CStr(.Parameters("VariableName")))
                                                ' Steps from a variable are capped at 30000 from
                                                ' above only; a literal Number is taken as given,
                                                ' and an undeclared variable gives 0 steps.
                                                Case Is > 30000 : intSerialPortSteps = 30000 'Limit number of steps to conform to serial port message limit
                                                Case Else : intSerialPortSteps = CInt(arrVariablesValue(CStr(.Parameters("VariableName"))))
                                            End Select
                                        Else
                                            intSerialPortSteps = 0
                                        End If
                                    Else
                                        intSerialPortSteps = CInt(.Parameters("Number"))
                                    End If
                                    'Determine speed depending on whether time or speed value is used
                                    If .Parameters.ContainsKey("TimeName") Then
                                        ' With a time, the per-step value is the total
                                        ' milliseconds divided by the step count: 2 seconds over
                                        ' 400 steps gives 5. A variable time is clamped to 0.1 to
                                        ' 60 seconds. With zero or negative steps the value stays
                                        ' 0 and is raised to 1 below.
                                        If arrVariablesValue.ContainsKey(CStr(.Parameters("TimeName"))) Then
                                            Select Case arrVariablesValue(CStr(.Parameters("TimeName")))
                                                Case Is < 0.1D
                                                    If intSerialPortSteps > 0 Then
                                                        intSerialPortSpeed = CInt(100 / Math.Abs(intSerialPortSteps))
                                                    End If
                                                Case Is > 60
                                                    If intSerialPortSteps > 0 Then
                                                        intSerialPortSpeed = CInt(60000 / Math.Abs(intSerialPortSteps))
                                                    End If
                                                Case Else
                                                    If intSerialPortSteps > 0 Then
                                                        intSerialPortSpeed = CInt((arrVariablesValue(CStr(.Parameters("TimeName"))) * 1000) / Math.Abs(intSerialPortSteps))
                                                    End If
                                            End Select
                                        Else
                                            ' An undeclared time variable gives a fixed 100
                                            ' whatever the step count.
                                            intSerialPortSpeed = 100
                                        End If
                                    ElseIf .Parameters.ContainsKey("Time") Then
                                        If intSerialPortSteps > 0 Then
                                            intSerialPortSpeed = CInt((CDec(.Parameters("Time")) * 1000) / Math.Abs(intSerialPortSteps))
                                        End If
                                    Else
                                        ' With a speed instead, the per-step value is 1000 divided
                                        ' by it, e.g. 50 gives 20 and 0.5 gives 2000. Variable
                                        ' speeds below 0.1 give 10000 and above 1000 give 1; an
                                        ' undeclared variable or no setting at all gives 100.
                                        If .Parameters.ContainsKey("SpeedName") Then 'Get speed from variable
                                            If arrVariablesValue.ContainsKey(CStr(.Parameters("SpeedName"))) Then
                                                Select Case arrVariablesValue(CStr(.Parameters("SpeedName")))
                                                    Case Is < 0.1D : intSerialPortSpeed = 10000
                                                    Case Is > 1000 : intSerialPortSpeed = 1
                                                    Case Else : intSerialPortSpeed = CInt(1000 / arrVariablesValue(CStr(.Parameters("SpeedName"))))
                                                End Select
                                            Else
                                                intSerialPortSpeed = 100
                                            End If
                                        ElseIf .Parameters.ContainsKey("Speed") Then
                                            intSerialPortSpeed = CInt(1000 / CDec(.Parameters("Speed")))
                                        Else
                                            intSerialPortSpeed = 100
                                        End If
                                    End If
                                    'Limit speed to serial port limitations
                                    If intSerialPortSpeed < 1 Then intSerialPortSpeed = 1
                                    ' Keeping the value within 1 to 30000 bounds every path above:
                                    ' very long times or very low speeds are capped at 30000, and
                                    ' zero or sub-millisecond results rise to 1.
                                    If intSerialPortSpeed > 30000 Then intSerialPortSpeed = 30000
                                    'Create negative steps if direction is counterclockwise
                                    If Not .Parameters("Direction") = "Clockwise" Then
                                        ' The direction travels in the sign of the step count: 200
                                        ' steps counterclockwise go out as -200. Any direction
                                        ' other than Clockwise counts as counterclockwise.
                                        intSerialPortSteps = -intSerialPortSteps
                                    End If
                                    'Only send the command if there are steps to move
                                    If intSerialPortSteps <> 0 Then
                                        ' SMS lists the four pins, then the signed steps and the
                                        ' per-step value; booWaiting then holds the line until a
                                        ' reply arrives.
                                        SendToSerialPort(String.Format("SMS {0} {1} {2} {3} {4} {5}", .DeviceA.DigitalPin1, .DeviceA.DigitalPin2, .DeviceA.DigitalPin3, .DeviceA.DigitalPin4, intSerialPortSteps, intSerialPortSpeed), 10)
                                        booWaiting = True
                                    Else
                                        ' Zero steps send nothing and advance at once, so no reply
                                        ' is awaited.
                                        intNextLine = intCurrentLine + 1
                                    End If
                                End If
                        End Select
                    ' Return uses the top of the stack only while it still points inside the
                    ' script: with 10 lines (indices 0 to 9) a stored 9 is used, but a stored 10
                    ' is refused, the line simply advances and the entry stays on the stack. With
                    ' an empty stack Return just moves on.
                    Case "Return"
                        'Ignore Return commands if there is a Return without a preceding Jump
                        If arrJumpStack.Count > 0 AndAlso (sciSequence.Lines.Count - 1) >= arrJumpStack.Peek() Then
                            'Return program flow to the line on top of the jump stack
                            intNextLine = arrJumpStack.Pop()
                        Else
                            intNextLine = intCurrentLine + 1
                        End If
                    ' A Stop with no device stops the whole sequence, optionally resetting
                    ' devices, and leaves intNextLine on this line. With a device, only a Motor
                    ' receives a message: speed 0 over the given time on a PWM pin, otherwise DW
                    ' 0; other device types send nothing but still advance.
                    Case "Stop"
                        'Stop or Stop All command
                        If String.IsNullOrEmpty(.DeviceA.Name) Then
                            'Stop immediately
                            StopSequence()
                            'Reset if specified in command
                            If CBool(.Parameters("Reset")) Then
                                StopOrResetDevices(True)
                            End If
                        Else
                            ' The stop time follows the motor time rules, except that an
                            ' undeclared variable or a missing time gives 0 and so an immediate
                            ' stop.
                            Dim intSerialPortTime As Integer = 0
                            If .Parameters.ContainsKey("TimeName") Then 'Get time from variable
                                If arrVariablesValue.ContainsKey(CStr(.Parameters("TimeName"))) Then
                                    Select Case arrVariablesValue(CStr(.Parameters("TimeName")))
                                        'Limit the lower value of TimeName to 0.1 to be consistent with the LED devices
                                        Case Is < 0.1D : intSerialPortTime = 100
                                        'Limit the higher value of TimeName to 60 as is required for the movement algorithm to run correctly
                                        Case Is > 60 : intSerialPortTime = 60000
                                        Case Else : intSerialPortTime = CInt(arrVariablesValue(CStr(.Parameters("TimeName"))) * 1000)
                                    End Select
                                Else 'If variable has not been declared, stop immediately
                                    intSerialPortTime = 0
                                End If
                            ElseIf .Parameters.ContainsKey("Time") Then 'Get time from time value
                                intSerialPortTime = CInt(.Parameters("Time") * 1000)
                            Else 'If time value has not been specified, stop immediately
                                intSerialPortTime = 0
                            End If
                            'If device is a motor, set its speed to 0
                            If arrCommands(intCurrentLine).DeviceA.Type = enuDeviceType.Motor Then
                                If IsPWMPin(.DeviceA.DigitalPin1.Value) Then
                                    'Analogue motor
                                    SendToSerialPort(String.Format("AW {0} 0 {1}", .DeviceA.DigitalPin1, intSerialPortTime), intClockTimePlaying)
                                Else
                                    'Digital motor
                                    SendToSerialPort(String.Format("DW {0} 0", .DeviceA.DigitalPin1), 10)
                                End If
                            End If
                            intNextLine = intCurrentLine + 1
                        End If
                    Case "Use"
                        ' Use changes the drawing and font settings held by the display, which
                        ' later Draw and Write commands copy. A variable thickness is clamped to 0
                        ' to 99999, and an undeclared one gives 0; a literal StrokeThickness is
                        ' applied afterwards and so wins if both are present.
                        If arrCommands(intCurrentLine).Parameters.ContainsKey("StrokeThicknessName") Then
                            If arrVariablesValue.ContainsKey(CStr(arrCommands(intCurrentLine).Parameters("StrokeThicknessName"))) Then
                                Select Case arrVariablesValue(CStr(arrCommands(intCurrentLine).Parameters("StrokeThicknessName")))
                                    Case Is < 0 : objDisplay.DisplayStrokeThickness = 0
                                    Case Is > 99999 : objDisplay.DisplayStrokeThickness = 99999
                                    Case Else : objDisplay.DisplayStrokeThickness = CInt(arrVariablesValue(CStr(.Parameters("StrokeThicknessName"))))
                                End Select
                            Else 'If variable has not been declared, use the default value (minimum thickness)
                                objDisplay.DisplayStrokeThickness = 0
                            End If
                        End If
                        If .Parameters.ContainsKey("StrokeThickness") Then 'Get thickness from value
                            objDisplay.DisplayStrokeThickness = CInt(.Parameters("StrokeThickness"))
                        End If
                        If arrCommands(intCurrentLine).Parameters.ContainsKey("StrokeColour") Then
                            ' Each colour and font setting changes only when its parameter is
                            ' present, so a Use that sets the fill leaves the stroke and font as
                            ' they were. Colour names go through ColorFromColourName.
                            objDisplay.DisplayStrokeColour = ColorFromColourName(CStr(arrCommands(intCurrentLine).Parameters("StrokeColour")))
                        End If
                        If arrCommands(intCurrentLine).Parameters.ContainsKey("FillColour") Then
                            objDisplay.DisplayFillColour = ColorFromColourName(CStr(arrCommands(intCurrentLine).Parameters("FillColour")))
                        End If
                        If arrCommands(intCurrentLine).Parameters.ContainsKey("FontColour") Then
                            objDisplay.DisplayFontColour = ColorFromColourName(CStr(arrCommands(intCurrentLine).Parameters("FontColour")))
                        End If
                        If arrCommands(intCurrentLine).Parameters.ContainsKey("FontSize") Then
                            objDisplay.DisplayFontSize = CInt(arrCommands(intCurrentLine).Parameters("FontSize"))
                        End If
                        If arrCommands(intCurrentLine).Parameters.ContainsKey("FontName") Then
                            ' FontName is taken as text and later used by Write to build the Font
                            ' for measuring.
                            objDisplay.DisplayFontName = arrCommands(intCurrentLine).Parameters("FontName").ToString
                        End If
                        intNextLine = intCurrentLine + 1
                    Case "Wait"
                        'Result of the wait condition; true passes program flow onto the next line
                        Dim booExpressionResult As Boolean = False
                        ' Wait runs across calls: the first call, with booWaiting False, requests
                        ' a device value where needed, records datWaitStartTime and sets
                        ' booWaiting; each later call tests, in order, the space key, a keypress,
                        ' a device reply and the elapsed time, and the first one met ends the
                        ' wait.
                        If booWaiting Then
                            'A space keypress interrupts a device or timed wait
                            If (Not booExpressionResult) And ((arrCommands(intCurrentLine).Parameters("Variant") = "Device") Or (arrCommands(intCurrentLine).Parameters("Variant") = "Time") Or (arrCommands(intCurrentLine).Parameters("Variant") = "DeviceAndTime")) Then
                                ' Space ends Device, Time and DeviceAndTime waits early and is
                                ' taken off the queue; booKeypressHandled is set just as after a
                                ' key-testing Jump.
                                If arrKeysPressed.Count > 0 AndAlso arrKeysPressed.Peek = Keys.Space Then
                                    booExpressionResult = True
                                    booWaiting = False
                                    arrKeysPressed.Dequeue()
                                    booKeypressHandled = True
                                    ' The True result makes the keypress, device and time checks
                                    ' below skip this call.
                                    intNextLine = intCurrentLine + 1
                                End If
                            End If
                            'Wait for a keypress
                            If (Not booExpressionResult) And ((arrCommands(intCurrentLine).Parameters("Variant") = "Keypress") Or (arrCommands(intCurrentLine).Parameters("Variant") = "KeypressAndTime")) Then
                                ' While booKeypressHandled is False, one queued key is discarded
                                ' and the flag is set, so that key does not end the wait; after
                                ' that any key in the queue ends it. The ending key stays queued
                                ' and the flag goes back to False, so the next keypress Wait
                                ' discards it on its first pass; a Jump that removed a key sets
                                ' the flag and skips that discard.
                                If Not booKeypressHandled Then
                                    If arrKeysPressed.Count > 0 Then arrKeysPressed.Dequeue() : booKeypressHandled = True
                                End If
                                If arrKeysPressed.Count > 0 Then
                                    booExpressionResult = True
                                    booWaiting = False
                                    booKeypressHandled = False
                                    intNextLine = intCurrentLine + 1
                                End If
                                'Update status bar for keypress command
                                If arrCommands(intCurrentLine).Parameters("Variant") = "Keypress" Then
                                    ' Only the plain Keypress variant shows this text;
                                    ' KeypressAndTime shows the countdown from the timed part
                                    ' instead, when its time exceeds 1 second.
                                    UpdateStatusBar(String.Format("Playing line {0} (waiting for keypress)", intCurrentLine + 1))
                                End If
                            End If
                            'Analyse the value received from the device
                            If (Not booExpressionResult) And booSerialPortLineReceived And ((arrCommands(intCurrentLine).Parameters("Variant") = "Device") Or (arrCommands(intCurrentLine).Parameters("Variant") = "DeviceAndTime")) Then
                                ' The target comes from a literal Number or a variable; an
                                ' undeclared variable leaves it 0. Button and switch readings
                                ' ignore it and use the Action instead.
                                Dim decWaitToValue As Decimal
                                If arrCommands(intCurrentLine).Parameters.ContainsKey("Number") Then
                                    decWaitToValue = CDec(arrCommands(intCurrentLine).Parameters("Number"))
                                ElseIf arrCommands(intCurrentLine).Parameters.ContainsKey("VariableName") Then
                                    If arrVariablesValue.ContainsKey(CStr(arrCommands(intCurrentLine).Parameters("VariableName"))) Then
                                        decWaitToValue = arrVariablesValue(CStr(arrCommands(intCurrentLine).Parameters("VariableName")))
                                    End If
                                End If
                                Select Case arrCommands(intCurrentLine).DeviceA.Type
                                    ' Readings are interpreted exactly as in the device branch of
                                    ' Jump: analogue above or below 255, digital "High" or "Low",
                                    ' servo positions in degrees, potentiometers in steps of 0.5
                                    ' percent and distances clamped to 2 to 400.
                                    Case enuDeviceType.Button, enuDeviceType.Switch
                                        If .DeviceA.DigitalPin1 Is Nothing Then 'Analogue input
                                            Select Case .Parameters("Action")
                                                Case "On", "High", "Pressed"
                                                    If IsNumeric(strSerialPortReceivedLine) AndAlso CInt(strSerialPortReceivedLine) > 255 Then
                                                        booExpressionResult = True
                                                    End If
                                                Case "Off", "Low", "Released"
                                                    If IsNumeric(strSerialPortReceivedLine) AndAlso CInt(strSerialPortReceivedLine) < 255 Then
                                                        booExpressionResult = True
                                                    End If
                                                Case Else
                                                    If (.DeviceA.Actions.Count > 0 AndAlso .DeviceA.Actions(0) = .Parameters("Action")) And IsNumeric(strSerialPortReceivedLine) AndAlso CInt(strSerialPortReceivedLine) > 255 Then
                                                        booExpressionResult = True
                                                    End If
                                                    If (.DeviceA.Actions.Count > 1 AndAlso .DeviceA.Actions(1) = .Parameters("Action")) And IsNumeric(strSerialPortReceivedLine) AndAlso CInt(strSerialPortReceivedLine) < 255 Then
                                                        booExpressionResult = True
                                                    End If
                                            End Select
                                        Else 'Digital input
                                            Select Case .Parameters("Action")
                                                Case "On", "High", "Pressed"
                                                    If strSerialPortReceivedLine = "High" Then
                                                        booExpressionResult = True
                                                    End If
                                                Case "Off", "Low", "Released"
                                                    If strSerialPortReceivedLine = "Low" Then
                                                        booExpressionResult = True
                                                    End If
                                                Case Else
                                                    If (.DeviceA.Actions.Count > 0 AndAlso .DeviceA.Actions(0) = .Parameters("Action")) And strSerialPortReceivedLine = "High" Then
                                                        booExpressionResult = True
                                                    End If
                                                    If (.DeviceA.Actions.Count > 1 AndAlso .DeviceA.Actions(1) = .Parameters("Action")) And strSerialPortReceivedLine = "Low" Then
                                                        booExpressionResult = True
                                                    End If
                                            End Select
                                        End If
                                    Case enuDeviceType.MeccanoidServoMotor
                                        Dim decReturnedPosition As Decimal
                                        Dim bytReturnedValue As Byte
                                        Byte.TryParse(strSerialPortReceivedLine, bytReturnedValue)
                                        intReturnedValue = bytReturnedValue
                                        If intReturnedValue < 24 Then intReturnedValue = 24
                                        If intReturnedValue > 232 Then intReturnedValue = 232
                                        decReturnedPosition = CInt(90 - ((intReturnedValue - 24) * (180 / 208)))
                                        Select Case arrCommands(intCurrentLine).Parameters("Operator")
                                            Case "<" : booExpressionResult = (decReturnedPosition < decWaitToValue)
                                            Case "<=" : booExpressionResult = (decReturnedPosition <= decWaitToValue)
                                            Case "=" : booExpressionResult = (decReturnedPosition = decWaitToValue)
                                            Case ">=" : booExpressionResult = (decReturnedPosition >= decWaitToValue)
                                            Case ">" : booExpressionResult = (decReturnedPosition > decWaitToValue)
                                            Case "<>" : booExpressionResult = (decReturnedPosition <> decWaitToValue)
                                        End Select
                                    Case enuDeviceType.Potentiometer
                                        Dim decReturnedPosition As Decimal
                                        Integer.TryParse(strSerialPortReceivedLine, intReturnedValue)
                                        decReturnedPosition = CDec(Math.Round(Math.Round(intReturnedValue * (100 / 1023), 1) / 0.5) * 0.5)
                                        Select Case arrCommands(intCurrentLine).Parameters("Operator")
                                            Case "<" : booExpressionResult = (decReturnedPosition < decWaitToValue)
                                            Case "<=" : booExpressionResult = (decReturnedPosition <= decWaitToValue)
                                            Case "=" : booExpressionResult = (decReturnedPosition = decWaitToValue)
                                            Case ">=" : booExpressionResult = (decReturnedPosition >= decWaitToValue)
                                            Case ">" : booExpressionResult = (decReturnedPosition > decWaitToValue)
                                            Case "<>" : booExpressionResult = (decReturnedPosition <> decWaitToValue)
                                        End Select
                                    Case enuDeviceType.UltrasonicDistanceSensor
                                        Dim decReturnedDistance As Decimal
                                        Integer.TryParse(strSerialPortReceivedLine, intReturnedValue)
                                        If intReturnedValue < 2 Then intReturnedValue = 2
                                        If intReturnedValue > 400 Then intReturnedValue = 400
                                        decReturnedDistance = intReturnedValue
                                        Select Case arrCommands(intCurrentLine).Parameters("Operator")
                                            Case "<" : booExpressionResult = (decReturnedDistance < decWaitToValue)
                                            Case "<=" : booExpressionResult = (decReturnedDistance <= decWaitToValue)
                                            Case "=" : booExpressionResult = (decReturnedDistance = decWaitToValue)
                                            Case ">=" : booExpressionResult = (decReturnedDistance >= decWaitToValue)
                                            Case ">" : booExpressionResult = (decReturnedDistance > decWaitToValue)
                                            Case "<>" : booExpressionResult = (decReturnedDistance <> decWaitToValue)
                                        End Select
                                End Select
                                ' A reading that misses the condition triggers a fresh request, so
                                ' the device is polled once per reply until the condition holds,
                                ' the space key interrupts, or for DeviceAndTime the time runs
                                ' out.
                                If booExpressionResult Then
                                    booWaiting = False
                                    intNextLine = intCurrentLine + 1
                                ElseIf (arrCommands(intCurrentLine).Parameters("Variant") = "Device") Or (arrCommands(intCurrentLine).Parameters("Variant") = "DeviceAndTime") Then
                                    'Request a new value from the device
                                    Select Case arrCommands(intCurrentLine).DeviceA.Type
                                        Case enuDeviceType.Button, enuDeviceType.Switch
                                            If .DeviceA.DigitalPin1 Is Nothing Then
                                                SendToSerialPort(String.Format("AR {0}", .DeviceA.AnaloguePin), 5)
                                            Else
                                                SendToSerialPort(String.Format("DR {0}", .DeviceA.DigitalPin1), 10)
                                            End If
                                        Case enuDeviceType.MeccanoidServoMotor
                                            SendToSerialPort(String.Format("MNGSMP {0} {1}", .DeviceA.DigitalPin1, .DeviceA.ChainPosition - 1), 70)
                                        Case enuDeviceType.Potentiometer
                                            SendToSerialPort(String.Format("AR {0}", .DeviceA.AnaloguePin), 5)
                                        Case enuDeviceType.UltrasonicDistanceSensor
                                            SendToSerialPort(String.Format("UDSGD {0}", .DeviceA.DigitalPin1), 10)
                                    End Select
                                End If
                            End If
                            'Timed wait
                            If (Not booExpressionResult) And ((arrCommands(intCurrentLine).Parameters("Variant") = "Time") Or (arrCommands(intCurrentLine).Parameters("Variant") = "DeviceAndTime") Or (arrCommands(intCurrentLine).Parameters("Variant") = "KeypressAndTime")) Then
                                Dim decWaitTime As Decimal
                                ' A variable wait time below 0.1 seconds, including the 0 left by
                                ' an undeclared variable, is raised to 0.1; a literal Time is used
                                ' as given.
                                If .Parameters.ContainsKey("TimeName") Then 'Get time from variable
                                    If arrVariablesValue.ContainsKey(CStr(.Parameters("TimeName"))) Then
                                        decWaitTime = arrVariablesValue(CStr(.Parameters("TimeName")))
                                    End If
                                    If decWaitTime < 0.1 Then
                                        decWaitTime = 0.1D
                                    End If
                                Else
                                    decWaitTime = CDec(.Parameters("Time"))
                                End If
                                ' Elapsed time is measured from datWaitStartTime, set when the
                                ' wait began. A countdown shows only for waits longer than 1
                                ' second: a 5 second wait 2.3 seconds in shows 3 seconds, rounded
                                ' up, and with 1 second or less left the singular text appears.
                                If Now.Subtract(datWaitStartTime).TotalMilliseconds >= decWaitTime * 1000 Then
                                    booWaiting = False
                                    intNextLine = intCurrentLine + 1
                                ElseIf decWaitTime > 1 Then
                                    'Update status bar with the remaining time
                                    If decWaitTime - Now.Subtract(datWaitStartTime).TotalSeconds <= 1 Then
                                        UpdateStatusBar(String.Format("Playing line {0} (continuing in 1 second)", intCurrentLine + 1))
                                    Else
                                        UpdateStatusBar(String.Format("Playing line {0} (continuing in {1} seconds)", intCurrentLine + 1, Math.Ceiling(decWaitTime - Now.Subtract(datWaitStartTime).TotalSeconds)))
                                    End If
                                End If
                            End If
                        Else
                            ' Only Device and DeviceAndTime waits need an initial read; Time and
                            ' keypress waits just start the clock.
                            If (arrCommands(intCurrentLine).Parameters("Variant") = "Device") Or (arrCommands(intCurrentLine).Parameters("Variant") = "DeviceAndTime") Then
                                'Request a value from the device
                                Select Case arrCommands(intCurrentLine).DeviceA.Type
                                    Case enuDeviceType.Button, enuDeviceType.Switch
                                        If .DeviceA.DigitalPin1 Is Nothing Then
                                            SendToSerialPort(String.Format("AR {0}", .DeviceA.AnaloguePin), 5)
                                        Else
                                            SendToSerialPort(String.Format("DR {0}", .DeviceA.DigitalPin1), 10)
                                        End If
                                    Case enuDeviceType.MeccanoidServoMotor
                                        SendToSerialPort(String.Format("MNGSMP {0} {1}", .DeviceA.DigitalPin1, .DeviceA.ChainPosition - 1), 70)
                                    Case enuDeviceType.Potentiometer
                                        SendToSerialPort(String.Format("AR {0}", .DeviceA.AnaloguePin), 5)
                                    Case enuDeviceType.UltrasonicDistanceSensor
                                        SendToSerialPort(String.Format("UDSGD {0}", .DeviceA.DigitalPin1), 10)
                                End Select
                            End If
                            ' The start time is taken after the request is sent; every later call
                            ' measures the timed part of the wait from it.
                            datWaitStartTime = Now
                            booWaiting = True
                        End If
                    Case "Write"
                        'Write text on the display
                        Dim udtWriteObject As New frmDisplay.DisplayObject
                        Dim sbWritingObjectText As New System.Text.StringBuilder
                        ' Elements is a list of strings: an element beginning with a quote
                        ' character is literal text with that first character removed, and any
                        ' other element is a variable name, written as its Decimal value or as "?"
                        ' when undeclared. Pieces are joined with no separator.
                        Dim lstTextElements As List(Of String) = CType(arrCommands(intCurrentLine).Parameters("Elements"), List(Of String))
                        ' A 1 by 1 bitmap supplies a Graphics object only for measuring; when
                        ' pixel scanning runs it is replaced by a bitmap of the measured size, and
                        ' whichever pair exists is disposed after use.
                        Dim bmpTextCanvas As New Bitmap(1, 1)
                        Dim gfxTextCanvas As Graphics = Graphics.FromImage(bmpTextCanvas)
                        Dim intElementIndex As Integer
                        'Set the attributes of the writing object
                        With udtWriteObject
                            ' The writing object copies the current font colour, size and name, so
                            ' a later Use affects only text written after it.
                            .Type = frmDisplay.enuObjectType.Writing
                            .FontColour = objDisplay.DisplayFontColour
                            .FontSize = objDisplay.DisplayFontSize
                            .FontName = objDisplay.DisplayFontName
                        End With
                        'Build the text from literal strings and variable values
                        For intElementIndex = 0 To lstTextElements.Count - 1
                            If lstTextElements(intElementIndex).StartsWith(ControlChars.Quote) Then 'Literal string
                                sbWritingObjectText.Append(lstTextElements(intElementIndex).Substring(1))
                            Else 'Variable value
                                If arrVariablesValue.ContainsKey(lstTextElements(intElementIndex)) Then
                                    sbWritingObjectText.Append(arrVariablesValue(lstTextElements(intElementIndex)))
                                Else
                                    sbWritingObjectText.Append("?")
                                End If
                            End If
                        Next intElementIndex
                        udtWriteObject.Text = sbWritingObjectText.ToString()
                        'Get the position of the text
                        If .Parameters.ContainsKey("Point1XName") Then
                            If arrVariablesValue.ContainsKey(CStr(arrCommands(intCurrentLine).Parameters("Point1XName"))) Then
                                udtWriteObject.Point1.X = CInt(arrVariablesValue(CStr(.Parameters("Point1XName"))))
                            Else
                                udtWriteObject.Point1.X = 0
                            End If
                        Else
                            udtWriteObject.Point1.X = CInt(.Parameters("Point1X"))
                        End If
                        If .Parameters.ContainsKey("Point1YName") Then
                            If arrVariablesValue.ContainsKey(CStr(arrCommands(intCurrentLine).Parameters("Point1YName"))) Then
                                udtWriteObject.Point1.Y = CInt(arrVariablesValue(CStr(.Parameters("Point1YName"))))
                            Else
                                udtWriteObject.Point1.Y = 0
                            End If
                        Else
                            udtWriteObject.Point1.Y = CInt(.Parameters("Point1Y"))
                        End If
                        ' ClearPoint is taken before the pixel offset and alignment move Point1,
                        ' so a later Write to the same coordinates finds and replaces this text.
                        udtWriteObject.ClearPoint = udtWriteObject.Point1 'Used for tracking text written to current display image
                        'Find size of text written on image
                        Dim fntWritingObjectFont As New Font(udtWriteObject.FontName, udtWriteObject.FontSize, FontStyle.Regular)
                        ' MeasureString includes some space around the glyphs and ToSize truncates
                        ' to whole pixels; the scan below finds the blank columns on the left and,
                        ' for centred text, on the right.
                        Dim sizTextSize As Size = gfxTextCanvas.MeasureString(udtWriteObject.Text, fntWritingObjectFont).ToSize
                        'Only find the pixel offsets if font size is less than or equal to 100 (prevents problems with excessive memory use) and width and height are greater than 0
                        If udtWriteObject.FontSize <= 100 And sizTextSize.Width > 0 And sizTextSize.Height > 0 Then
                            'Draw the text on a bitmap of the measured size to find the offset of the actual text
                            Dim intLeftPixelPosition As Integer
                            Dim intRightPixelPosition As Integer
                            Dim intPixelX As Integer
                            Dim intPixelY As Integer
                            ' The measuring canvas is disposed and replaced with one exactly the
                            ' measured size, so pixel coordinates in the scan match the text's
                            ' layout box.
                            gfxTextCanvas.Dispose()
                            bmpTextCanvas.Dispose()
                            bmpTextCanvas = New Bitmap(sizTextSize.Width, sizTextSize.Height)
                            gfxTextCanvas = Graphics.FromImage(bmpTextCanvas)
                            ' The new bitmap starts fully transparent black, so after drawing in
                            ' white any pixel with a non-zero colour channel belongs to a glyph.
                            gfxTextCanvas.DrawString(udtWriteObject.Text, fntWritingObjectFont, Brushes.White, 0, 0)
                            'Find first column of pixels containing text (columns start at 0)
                            Dim booFirstPixelFound As Boolean = False
                            ' Columns are scanned left to right, each top to bottom, stopping at
                            ' the first coloured pixel; text with no visible pixel, such as spaces
                            ' only, leaves the offset at 0.
                            For intPixelX = 0 To bmpTextCanvas.Width - 1
                                For intPixelY = 0 To bmpTextCanvas.Height - 1
                                    ' A pixel counts as text when any of red, green or blue is
                                    ' above 0; the alpha value is not checked.
                                    If bmpTextCanvas.GetPixel(intPixelX, intPixelY).R > 0 _
                                        Or bmpTextCanvas.GetPixel(intPixelX, intPixelY).G > 0 _
                                        Or bmpTextCanvas.GetPixel(intPixelX, intPixelY).B > 0 Then
                                        intLeftPixelPosition = intPixelX
                                        booFirstPixelFound = True
                                        Exit For
                                    End If
                                Next intPixelY
                                ' The X shift that follows subtracts the blank columns plus one:
                                ' with 3 blank columns, X 100 becomes 96.
                                If booFirstPixelFound Then Exit For
                            Next intPixelX
                            'Adjust the position by the blank pixels at the start of the text
                            udtWriteObject.Point1.X = udtWriteObject.Point1.X - intLeftPixelPosition - 1
                            'Only find the last column for centred text
                            If .Parameters.ContainsKey("Centred") Then
                                'Find last column of pixels containing text
                                booFirstPixelFound = False
                                ' For centred text the same scan runs from the right, and the
                                ' width becomes the span between the outermost coloured columns,
                                ' e.g. columns 3 and 83 give 80.
                                For intPixelX = bmpTextCanvas.Width - 1 To 0 Step -1
                                    For intPixelY = bmpTextCanvas.Height - 1 To 0 Step -1
                                        If bmpTextCanvas.GetPixel(intPixelX, intPixelY).R > 0 _
                                            Or bmpTextCanvas.GetPixel(intPixelX, intPixelY).G > 0 _
                                            Or bmpTextCanvas.GetPixel(intPixelX, intPixelY).B > 0 Then
                                            intRightPixelPosition = intPixelX
                                            booFirstPixelFound = True
                                            Exit For
                                        End If
                                    Next intPixelY
                                    If booFirstPixelFound Then Exit For
                                Next intPixelX
                                'Set the width to the actual text
                                sizTextSize.Width = intRightPixelPosition - intLeftPixelPosition
                            End If
                        End If
                        ' The font, Graphics and bitmap are disposed on both paths; when the scan
                        ' was skipped they are the original 1 by 1 canvas and its Graphics.
                        fntWritingObjectFont.Dispose()
                        gfxTextCanvas.Dispose()
                        bmpTextCanvas.Dispose()
                        'Adjust the position according to the text alignment
                        If .Parameters.ContainsKey("Centred") Then
                            ' Centred text is placed around the point: (200, 100) with width 80
                            ' and height 30 gives Point1 (160, 115). Otherwise Y grows by the full
                            ' measured height, e.g. 100 becomes 130.
                            udtWriteObject.Point1 = New Point(udtWriteObject.Point1.X - (sizTextSize.Width \ 2), udtWriteObject.Point1.Y + (sizTextSize.Height \ 2))
                        Else
                            udtWriteObject.Point1.Y = udtWriteObject.Point1.Y + sizTextSize.Height
                        End If
                        'Show output display
                        If Not objDisplay.Visible Then
                            ' Write shows the display window the same way as Clear and Draw before
                            ' changing its objects.
                            objDisplay.Show(Me)
                            Activate()
                            If booSwitchNoUI Then
                                objDisplay.MaximizeRestore()
                            End If
                        End If
                        'Remove writing objects at the same position from the display
                        Dim booObjectsRemoved As Boolean = False
                        ' Text at a ClearPoint already in use replaces the earlier text there, so
                        ' rewriting a changing value at the same place does not pile up copies;
                        ' objects of other types at that point stay.
                        intElementIndex = objDisplay.DisplayObjects.Count
                        Do While intElementIndex > 0
                            intElementIndex -= 1
                            If objDisplay.DisplayObjects(intElementIndex).Type = frmDisplay.enuObjectType.Writing And objDisplay.DisplayObjects(intElementIndex).ClearPoint = udtWriteObject.ClearPoint Then
                                objDisplay.DisplayObjects.RemoveAt(intElementIndex)
                                booObjectsRemoved = True
                            End If
                        Loop
                        'Add writing object to display and refresh the image
                        objDisplay.DisplayObjects.Add(udtWriteObject)
                        ' The refresh is passed True only when something was removed, as Clear
                        ' does; a plain addition passes False like Draw.
                        objDisplay.RefreshDisplay(booObjectsRemoved)
                        intNextLine = intCurrentLine + 1
                End Select
            End With
        Else
            ' Lines with no entry in arrCommands do nothing and advance.
            intNextLine = intCurrentLine + 1
        End If

        'Stop playback if an error occurred
        If booPlaybackError Then
            ' On an error playback stops and intCurrentLine is not advanced, so the failing line
            ' stays highlighted.
            StopSequence()
        Else

            'If not previewing, skip all lines without commands
            If Not booPlayPreview Then
                ' Outside preview, intNextLine moves past lines without a command and stops at
                ' Lines.Count when none remain. In preview intCurrentLine is never moved, so the
                ' same line stays current.
                While Not arrCommands.ContainsKey(intNextLine) And intNextLine < sciSequence.Lines.Count
                    intNextLine += 1
                End While
            End If

            'Change the state of the GUI according to the status of the next command
            If intNextLine = sciSequence.Lines.Count Then
                ' Reaching the line count ends the script; the current line is set to the last
                ' line before stopping, so it still indexes a real line.
                intCurrentLine = sciSequence.Lines.Count - 1
                'End of the script reached
                StopSequence()
            Else
                'Move to next line
                If Not booPlayPreview Then intCurrentLine = intNextLine
                'Pause while stepping or previewing unless waiting
                If (booPlayStep Or booPlayPreview) And Not booWaiting Then
                    ' Stepping and previewing stop after one line, but a line that is still
                    ' waiting is not stopped, so later calls can complete it before the pause.
                    StopSequence()
                End If
            End If

        End If
    End Sub

End Class
