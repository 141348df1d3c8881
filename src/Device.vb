''' <summary>
''' A device declared by a Connect line. Pins that the device does not use stay Nothing.
''' </summary>
Public Class Device
    Public Name As String = String.Empty
    Public Type As frmMain.enuDeviceType
    Public DigitalPin1 As Integer?
    Public DigitalPin2 As Integer?
    Public DigitalPin3 As Integer?
    Public DigitalPin4 As Integer?
    Public AnaloguePin As Integer?
    Public CurrentSink As Boolean = False
    Public ChainPosition As Integer = 0
    Public Actions As New List(Of String)
End Class
