' Stand-in for an Arduino Uno or Mega running the SyvoTor firmware (a device, not rebuilt here).
' It reads the serial protocol's commands on standard input and answers on standard output, from
' the board's state (pin modes, levels, PWM values, Meccanoid chains, servos, steppers) and from
' an inputs file read again at each read command. Each command is logged with the state it leaves.
' Arguments: Uno|Mega, firmware version, inputs file, log file.
Imports System.IO

Module Board

    Private strBoard As String
    Private strVersion As String
    Private strInputsPath As String
    Private strLogPath As String

    Private ReadOnly arrDigitalModes As New SortedDictionary(Of Integer, String)
    Private ReadOnly arrAnalogueModes As New SortedDictionary(Of Integer, String)
    Private ReadOnly arrLevels As New SortedDictionary(Of Integer, Integer)
    Private ReadOnly arrPWM As New SortedDictionary(Of Integer, String)
    Private ReadOnly arrChains As New SortedSet(Of Integer)
    Private ReadOnly arrLEDs As New SortedDictionary(Of String, String)
    Private ReadOnly arrServos As New SortedDictionary(Of String, String)
    Private ReadOnly arrSteppers As New SortedDictionary(Of String, String)

    Sub Main(arrArgs As String())
        strBoard = arrArgs(0)
        strVersion = arrArgs(1)
        strInputsPath = arrArgs(2)
        strLogPath = arrArgs(3)
        Dim objOut As New StreamWriter(Console.OpenStandardOutput()) With {.AutoFlush = True, .NewLine = vbLf}
        Dim objIn As New StreamReader(Console.OpenStandardInput())
        Do
            Dim strLine As String = objIn.ReadLine()
            If strLine Is Nothing Then Exit Do
            strLine = strLine.Trim
            If strLine = String.Empty Then Continue Do
            Dim strReply As String = Execute(strLine.Split(" "c))
            If strReply IsNot Nothing Then objOut.WriteLine(strReply)
            File.AppendAllText(strLogPath, String.Format("{0} -> {1} | {2}{3}", strLine, If(strReply, "-"), State(), vbLf))
        Loop
    End Sub

    ''' <summary>Carries out one command and gives its reply, or Nothing for none.</summary>
    Private Function Execute(arrWords As String()) As String
        Dim arrNumbers As Integer() = arrWords.Skip(1).Select(Function(strWord) If(IsNumeric(strWord), CInt(strWord), 0)).ToArray()
        Select Case arrWords(0)
            Case "VER"
                Return String.Format("SyvoTor {0} {1}", strVersion, strBoard)
            Case "DPM"
                arrDigitalModes(arrNumbers(0)) = arrWords(2)
            Case "APM"
                arrAnalogueModes(arrNumbers(0)) = arrWords(2)
            Case "DW"
                arrLevels(arrNumbers(0)) = arrNumbers(1)
                arrPWM.Remove(arrNumbers(0))
            Case "AW"
                arrPWM(arrNumbers(0)) = String.Format("{0}/{1}ms", arrNumbers(1), arrNumbers(2))
                arrLevels.Remove(arrNumbers(0))
            Case "DR"
                Dim strLevel As String = Input("D" & arrNumbers(0))
                If strLevel IsNot Nothing Then Return If(strLevel.ToLower = "high", "High", "Low")
                Return If(arrLevels.ContainsKey(arrNumbers(0)) AndAlso arrLevels(arrNumbers(0)) = 1, "High", "Low")
            Case "AR"
                Return If(Input("A" & arrNumbers(0)), "0")
            Case "UDSGD"
                Return If(Input("U" & arrNumbers(0)), "400")
            Case "MNI"
                If Input("M" & arrNumbers(0)) Is Nothing Then Return "Timed out"
                arrChains.Add(arrNumbers(0))
                Return "Found"
            Case "MNSLC"
                If arrChains.Contains(arrNumbers(0)) Then arrLEDs(CStr(arrNumbers(0))) = String.Format("rgb {0},{1},{2} shift {3}", arrNumbers(1), arrNumbers(2), arrNumbers(3), arrNumbers(4))
            Case "MNSSLC"
                If arrChains.Contains(arrNumbers(0)) Then arrLEDs(arrNumbers(0) & "." & arrNumbers(1)) = String.Format("colour {0}", arrNumbers(2))
            Case "MNSSMP"
                If arrChains.Contains(arrNumbers(0)) Then arrServos(arrNumbers(0) & "." & arrNumbers(1)) = CStr(Math.Max(24, Math.Min(232, arrNumbers(2))))
            Case "MNGSMP"
                Dim strKey As String = arrNumbers(0) & "." & arrNumbers(1)
                ' A servo reads where it was sent, limp or not, its centre (128) before that.
                Return If(arrServos.ContainsKey(strKey), arrServos(strKey).Split(" "c)(0), "128")
            Case "MNDSM"
                Dim strKey As String = arrNumbers(0) & "." & arrNumbers(1)
                If arrChains.Contains(arrNumbers(0)) Then arrServos(strKey) = If(arrServos.ContainsKey(strKey), arrServos(strKey).Split(" "c)(0), "128") & " limp"
            Case "SMS"
                Dim strKey As String = String.Join(",", arrNumbers.Take(4))
                ' A released stepper counts on from where it was.
                Dim intPosition As Integer = If(arrSteppers.ContainsKey(strKey), CInt(arrSteppers(strKey).Split(" "c)(0)), 0)
                Threading.Thread.Sleep(Math.Abs(arrNumbers(4)) * arrNumbers(5))
                arrSteppers(strKey) = CStr(intPosition + arrNumbers(4))
                Return "Done"
            Case "SMD"
                Dim strKey As String = String.Join(",", arrNumbers.Take(4))
                arrSteppers(strKey) = If(arrSteppers.ContainsKey(strKey), arrSteppers(strKey).Split(" "c)(0), "0") & " released"
            Case Else
                Return "Unknown command"
        End Select
        Return Nothing
    End Function

    ''' <summary>The value that the inputs file gives for a pin ("D4", "A0", "U12", "M2"), or Nothing.</summary>
    Private Function Input(strPin As String) As String
        If Not File.Exists(strInputsPath) Then Return Nothing
        For Each strLine As String In File.ReadAllLines(strInputsPath)
            Dim arrWords As String() = strLine.Trim.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            If arrWords.Length > 0 AndAlso arrWords(0).ToUpper = strPin Then Return If(arrWords.Length > 1, arrWords(1), String.Empty)
        Next
        Return Nothing
    End Function

    Private Function State() As String
        Return String.Format("modes {0}; analogue modes {1}; levels {2}; pwm {3}; chains {4}; leds {5}; servos {6}; steppers {7}",
            String.Join(",", arrDigitalModes.Select(Function(p) p.Key & "=" & p.Value)),
            String.Join(",", arrAnalogueModes.Select(Function(p) p.Key & "=" & p.Value)),
            String.Join(",", arrLevels.Select(Function(p) p.Key & "=" & p.Value)),
            String.Join(",", arrPWM.Select(Function(p) p.Key & "=" & p.Value)),
            String.Join(",", arrChains),
            String.Join(",", arrLEDs.Select(Function(p) p.Key & "=" & p.Value)),
            String.Join(",", arrServos.Select(Function(p) p.Key & "=" & p.Value)),
            String.Join(",", arrSteppers.Select(Function(p) p.Key & "=" & p.Value)))
    End Function

End Module
