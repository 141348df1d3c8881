Imports System.IO.Ports
Imports System.Threading

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ' Calls given to a board to answer VER after its port opens (an Arduino restarts on opening)
    Private Const intConnectionAttempts As Integer = 10

    ''' <summary>
    ''' Called every intClockTimePrePlayConnecting ms while connecting. Each call takes one step
    ''' on one port: the first opens it and asks for the firmware, later ones read the answer and
    ''' ask again, and a port that gives no fitting answer is closed for the next one. When every
    ''' port has been tried, booConnectionError is set.
    ''' </summary>
    Private Sub ConnectToSerialPort()
        Dim arrPortNames As String() = SerialPort.GetPortNames()
        If intConnectionPort >= arrPortNames.Length Then
            intConnectionPort = 0
            intConnectionAttempt = 0
            booConnectionError = True
            Exit Sub
        End If
        Try
            If intConnectionAttempt = 0 Then
                If objSerialPort.IsOpen Then objSerialPort.Close()
                objSerialPort.PortName = arrPortNames(intConnectionPort)
                objSerialPort.BaudRate = 115200
                objSerialPort.NewLine = vbLf
                objSerialPort.ReadTimeout = 200
                objSerialPort.Open()
                Dim objReaderThread As New Thread(AddressOf ReadSerialPort)
                objReaderThread.IsBackground = True
                objReaderThread.Start(objSerialPort)
                Log(String.Format("Status: Connecting on {0}", objSerialPort.PortName))
            ElseIf booSerialPortLineReceived Then
                ' The reply reads "SyvoTor <version> <Uno or Mega>".
                Dim arrReply As String() = strSerialPortReceivedLine.Split(" "c)
                If arrReply.Length = 3 AndAlso arrReply(0) = "SyvoTor" AndAlso arrReply(1) = strFirmwareVersion AndAlso (intBoard = enuBoardType.Default OrElse arrReply(2) = intBoard.ToString) Then
                    booConnected = True
                    intConnectionPort = 0
                    intConnectionAttempt = 0
                    Log(String.Format("Status: Connected to {0}", strSerialPortReceivedLine))
                    Exit Sub
                End If
                intConnectionAttempt = intConnectionAttempts
            End If
            intConnectionAttempt += 1
            If intConnectionAttempt > intConnectionAttempts Then
                objSerialPort.Close()
                intConnectionPort += 1
                intConnectionAttempt = 0
            Else
                SyncLock objLock
                    booSerialPortLineReceived = False
                End SyncLock
                objSerialPort.Write("VER" & vbLf)
            End If
        Catch ex As Exception
            ' A port that cannot be opened or written is passed over.
            Log(String.Format("Error: {0}", ex.Message))
            If objSerialPort.IsOpen Then objSerialPort.Close()
            intConnectionPort += 1
            intConnectionAttempt = 0
        End Try
    End Sub

    ''' <summary>
    ''' Reads the board's replies on a background thread, one line at a time, until the port
    ''' closes (Mono never raises DataReceived). The read timeout lets the thread end with the
    ''' program.
    ''' </summary>
    Private Sub ReadSerialPort(objPort As Object)
        Dim objReadPort As SerialPort = CType(objPort, SerialPort)
        Try
            Do While objReadPort.IsOpen
                Try
                    Dim strLine As String = objReadPort.ReadLine().Trim
                    SyncLock objLock
                        strSerialPortReceivedLine = strLine
                        booSerialPortLineReceived = True
                    End SyncLock
                Catch ex As TimeoutException
                End Try
            Loop
        Catch
        End Try
    End Sub

    Private Sub SendToSerialPort(strCommand As String, intWait As Integer)
        Try
            SyncLock objLock
                booSerialPortLineReceived = False
            End SyncLock
            objSerialPort.Write(strCommand & vbLf)
            Log(String.Format("Sent: {0}", strCommand))
            Thread.Sleep(intWait)
        Catch ex As Exception
            Log(String.Format("Error: {0}", ex.Message))
            booConnectionError = True
            booConnected = False
            Try
                objSerialPort.Close()
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' False stops what moves; True also puts every output device at its off level. Nothing is
    ''' sent without a connection.
    ''' </summary>
    Private Sub StopOrResetDevices(booReset As Boolean)
        If Not booConnected Then Exit Sub
        For Each objDevice As Device In arrDevices
            With objDevice
                Select Case .Type
                    Case enuDeviceType.Motor
                        If IsPWMPin(.DigitalPin1.Value) Then
                            SendToSerialPort(String.Format("AW {0} 0 0", .DigitalPin1), 10)
                        Else
                            SendToSerialPort(String.Format("DW {0} 0", .DigitalPin1), 10)
                        End If
                    Case enuDeviceType.StepperMotor
                        SendToSerialPort(String.Format("SMD {0} {1} {2} {3}", .DigitalPin1, .DigitalPin2, .DigitalPin3, .DigitalPin4), 10)
                    Case enuDeviceType.MeccanoidServoMotor
                        SendToSerialPort(String.Format("MNDSM {0} {1}", .DigitalPin1, .ChainPosition - 1), 70)
                End Select
                If booReset Then
                    Select Case .Type
                        Case enuDeviceType.LED, enuDeviceType.Relay, enuDeviceType.Solenoid
                            For Each intPin As Integer? In { .DigitalPin1, .DigitalPin2, .DigitalPin3}
                                If intPin IsNot Nothing Then SendToSerialPort(String.Format("DW {0} {1}", intPin, If(.CurrentSink, 1, 0)), 10)
                            Next
                        Case enuDeviceType.MeccanoidLED
                            SendToSerialPort(String.Format("MNSLC {0} 0 0 0 0", .DigitalPin1), 70)
                        Case enuDeviceType.MeccanoidServoLED
                            SendToSerialPort(String.Format("MNSSLC {0} {1} 0", .DigitalPin1, .ChainPosition - 1), 70)
                    End Select
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Ends playing and gives the editor back with the caret where playing stopped. When nothing
    ''' is playing, it resets all devices, clears the variables and clears the display window.
    ''' </summary>
    Private Sub StopSequence()
        If intProgramState = enuProgramState.Editing Then
            StopOrResetDevices(True)
            arrVariablesValue.Clear()
            objDisplay.ResetDisplay()
            objDisplay.RefreshDisplay(True)
            Exit Sub
        End If
        intProgramState = enuProgramState.Editing
        booPlayAll = False
        booPlayStep = False
        booPlayPreview = False
        booWaiting = False
        With sciSequence
            .Enabled = True
            .IndicatorCurrent = 9
            .IndicatorClearRange(0, .TextLength)
            .SelectionStart = .Lines(intCurrentLine).Position
            .SelectionEnd = .Lines(intCurrentLine).Position
            .Focus()
        End With
        StopOrResetDevices(False)
        If booSwitchAutoClose Then Me.Close()
    End Sub

End Class
