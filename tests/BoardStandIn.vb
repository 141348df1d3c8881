Imports System.Threading

''' <summary>
''' Attaches the board's stand-in (stubs/board/attach) on /dev/ttyACM0 for the tests that play,
''' and plays sequences on the program's default form as a user does (F1, then the timer).
''' </summary>
Friend Module BoardStandIn

    Public ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    Public ReadOnly InputsPath As String = Path.Combine(Folder, "board-inputs.txt")
    Public ReadOnly LogPath As String = Path.Combine(Folder, "board.log")
    Private strAttached As String = String.Empty

    Public Sub RunAndWait(strFile As String, strArguments As String)
        Using objProcess As Process = Process.Start(New ProcessStartInfo(strFile, strArguments) With {.UseShellExecute = False})
            objProcess.WaitForExit()
        End Using
    End Sub

    ''' <summary>Attaches a board of that firmware version, or none when strVersion is Nothing.</summary>
    Public Sub Attach(Optional strVersion As String = "1.3", Optional strBoard As String = "Uno")
        Directory.CreateDirectory(Folder)
        If strAttached <> strBoard & " " & strVersion Then
            RunAndWait("pkill", "-f stubs/board/attach")
            RunAndWait("pkill", "-f Board.exe")
            Dim datEnd As Date = Now.AddSeconds(5)
            Do While File.Exists("/dev/ttyACM0") And Now < datEnd
                Thread.Sleep(50)
            Loop
            strAttached = strBoard & " " & strVersion
            If strVersion IsNot Nothing Then Process.Start(New ProcessStartInfo(Path.Combine(Root, "stubs", "board", "attach"), String.Join(" ", strBoard, strVersion, InputsPath, LogPath)) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        End If
        Dim datReady As Date = Now.AddSeconds(10)
        Do While strVersion IsNot Nothing And Not File.Exists("/dev/ttyACM0") And Now < datReady
            Thread.Sleep(50)
        Loop
    End Sub

    Public Sub SetInputs(ParamArray arrInputs As String())
        File.WriteAllText(InputsPath, String.Join(vbLf, arrInputs))
    End Sub

    Public Function BoardLog() As String
        Return File.ReadAllText(LogPath)
    End Function

    ''' <summary>
    ''' The commands the board took after the connection's VER, in order, with their replies
    ''' ("AR 0 -> 700") but not the state each left.
    ''' </summary>
    Public Function BoardCommands() As String()
        Return BoardLog().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(strLine) strLine.Split("|"c)(0).Trim.Replace(" -> -", "")).Where(Function(strLine) Not strLine.StartsWith("VER")).ToArray()
    End Function

    ''' <summary>A fresh form holding the sequence, on a fresh board with the inputs given.</summary>
    Public Function Prepare(arrLines As String(), ParamArray arrInputs As String()) As Form
        Attach()
        SetInputs(arrInputs)
        Dim objForm As Form = NewMainForm(String.Join(vbLf, arrLines))
        File.WriteAllText(LogPath, "")
        Return objForm
    End Function

    Public Function State(objForm As Form) As SyvoTor.frmMain.enuProgramState
        Return CType(Member(objForm, "intProgramState"), SyvoTor.frmMain.enuProgramState)
    End Function

    ''' <summary>Presses the key on the editor and lets the program play until it is editing again.</summary>
    Public Sub PlayWith(objForm As Form, enuKey As Keys, Optional intSeconds As Integer = 20)
        PressKey(Editor(objForm), enuKey)
        Pump(Function() State(objForm) <> SyvoTor.frmMain.enuProgramState.Editing)
        Pump(Function() State(objForm) = SyvoTor.frmMain.enuProgramState.Editing, intSeconds)
    End Sub

    Public Function Play(ParamArray arrLines As String()) As Form
        Dim objForm As Form = Prepare(arrLines)
        PlayWith(objForm, Keys.F1)
        Return objForm
    End Function

    Public Function Variables(objForm As Form) As Dictionary(Of String, Decimal)
        Return CType(Member(objForm, "arrVariablesValue"), Dictionary(Of String, Decimal))
    End Function

    ''' <summary>Starts SyvoTor.exe as a user starts it, with the board's stand-in attached.</summary>
    Public Function StartProgram(strArguments As String) As Process
        Return Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" {1}", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SyvoTor.exe"), strArguments)) With {.UseShellExecute = False})
    End Function

    ''' <summary>Runs SyvoTor.exe as StartProgram does and gives its exit code.</summary>
    Public Function RunProgram(strArguments As String, Optional intSeconds As Integer = 30) As Integer
        Using objProcess As Process = StartProgram(strArguments)
            If Not objProcess.WaitForExit(intSeconds * 1000) Then
                objProcess.Kill()
                Return -1
            End If
            Return objProcess.ExitCode
        End Using
    End Function

End Module
