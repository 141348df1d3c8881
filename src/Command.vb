''' <summary>
''' A parsed command line: its name, its parameters by key, and the devices it acts on.
''' </summary>
Public Class Command
    Public Name As String = String.Empty
    Public Parameters As New Dictionary(Of String, Object)
    Public DeviceA As Device
    Public DeviceB As Device
End Class
