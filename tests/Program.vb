Imports System.Reflection
Imports ScintillaNET

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Reaches the program's own form, its private members, and the dialogs it opens, as the
''' program joins them: the main form is the default instance that frmDisplay also uses.
''' </summary>
Friend Module Program

    Private Const Flags As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "syvotor-tests")

    Public Function Member(objTarget As Object, strName As String) As Object
        Dim objType As Type = If(TypeOf objTarget Is Type, CType(objTarget, Type), objTarget.GetType)
        Dim objInstance As Object = If(TypeOf objTarget Is Type, Nothing, objTarget)
        Dim objField As FieldInfo = objType.GetField(strName, Flags)
        If objField IsNot Nothing Then Return objField.GetValue(objInstance)
        Return objType.GetProperty(strName, Flags).GetValue(objInstance)
    End Function

    Public Sub SetMember(objTarget As Object, strName As String, objValue As Object)
        Dim objField As FieldInfo = objTarget.GetType.GetField(strName, Flags)
        If objField IsNot Nothing Then
            objField.SetValue(objTarget, objValue)
        Else
            objTarget.GetType.GetProperty(strName, Flags).SetValue(objTarget, objValue)
        End If
    End Sub

    Public Function Invoke(objTarget As Object, strName As String, ParamArray arrArguments As Object()) As Object
        Return objTarget.GetType.GetMethod(strName, Flags).Invoke(objTarget, arrArguments)
    End Function

    ''' <summary>A fresh default instance of frmMain, with its editor holding strText as saved.</summary>
    Public Function NewMainForm(Optional strText As String = "") As Form
        Directory.CreateDirectory(Folder)
        Dim objForms As Object = Member(GetType(SyvoTor.frmMain).Assembly.GetType("SyvoTor.My.MyProject"), "Forms")
        ' The last test's form lets go of the board, which restarts as an Arduino does.
        Dim objPort As IO.Ports.SerialPort = CType(Member(Member(objForms, "frmMain"), "objSerialPort"), IO.Ports.SerialPort)
        If objPort.IsOpen Then
            objPort.Close()
            Threading.Thread.Sleep(500)
        End If
        SetMember(objForms, "frmMain", Nothing)
        Dim objForm As Form = CType(Member(objForms, "frmMain"), Form)
        Invoke(objForm, "CreateHandle")
        Editor(objForm).Text = strText
        SetMember(objForm, "strSavedSequence", strText)
        Return objForm
    End Function

    Public Function Setting(strName As String) As Object
        Return Member(Member(GetType(SyvoTor.frmMain).Assembly.GetType("SyvoTor.My.MySettings"), "Default"), strName)
    End Function

    Public Function Editor(objForm As Form) As Scintilla
        Return CType(Member(objForm, "sciSequence"), Scintilla)
    End Function

    Public Function Status(objForm As Form) As String
        Return If(CStr(CType(Member(objForm, "lblStatus"), ToolStripStatusLabel).Tag), String.Empty)
    End Function

    ''' <summary>Lets the form's timer and queued calls run until the condition holds.</summary>
    Public Sub Pump(fncCondition As Func(Of Boolean), Optional intSeconds As Integer = 15)
        Dim datEnd As Date = Now.AddSeconds(intSeconds)
        Do Until fncCondition() OrElse Now > datEnd
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop
        Assert.True(fncCondition(), "The condition did not come true in time")
    End Sub

    Public Sub PressKey(objControl As Control, enuKey As Keys)
        Dim objArgs As New KeyEventArgs(enuKey)
        objControl.GetType.GetMethod("OnKeyDown", Flags).Invoke(objControl, {objArgs})
        objControl.GetType.GetMethod("OnKeyUp", Flags).Invoke(objControl, {objArgs})
    End Sub

    Public Sub Click(objControl As Control, intX As Integer, intY As Integer)
        Dim objArgs As New MouseEventArgs(MouseButtons.Left, 1, intX, intY, 0)
        objControl.GetType.GetMethod("OnMouseDown", Flags).Invoke(objControl, {objArgs})
        objControl.GetType.GetMethod("OnMouseUp", Flags).Invoke(objControl, {objArgs})
    End Sub

    ''' <summary>Moves the pointer and lets the program's timers run for a moment.</summary>
    Public Sub MovePointer(pntTo As Point)
        Cursor.Position = pntTo
        Dim datEnd As Date = Now.AddMilliseconds(300)
        Pump(Function() Now > datEnd)
    End Sub

    ''' <summary>
    ''' Runs the action, answering the first modal dialog that it opens with the button named
    ''' (after typing the file name, if one is given), and gives that dialog's caption.
    ''' </summary>
    Public Function Answer(strButton As String, actAction As Action, Optional strFileName As String = Nothing) As String
        Dim strCaption As String = Nothing
        Dim tmrAnswer As New Timer With {.Interval = 100}
        AddHandler tmrAnswer.Tick,
            Sub()
                For Each objDialog As Form In Application.OpenForms.Cast(Of Form).ToList()
                    If Not objDialog.Modal Then Continue For
                    tmrAnswer.Stop()
                    strCaption = objDialog.Text
                    Dim arrControls As List(Of Control) = Descendants(objDialog)
                    If strFileName IsNot Nothing Then arrControls.OfType(Of ComboBox).First(Function(objBox) objBox.DropDownStyle = ComboBoxStyle.DropDown).Text = strFileName
                    arrControls.OfType(Of Button).First(Function(objButton) objButton.Text.Replace("&", "") = strButton).PerformClick()
                    Exit For
                Next
            End Sub
        tmrAnswer.Start()
        actAction()
        Pump(Function() strCaption IsNot Nothing)
        tmrAnswer.Dispose()
        Return strCaption
    End Function

    Private Function Descendants(objParent As Control) As List(Of Control)
        Dim arrControls As New List(Of Control)
        For Each objChild As Control In objParent.Controls
            arrControls.Add(objChild)
            arrControls.AddRange(Descendants(objChild))
        Next
        Return arrControls
    End Function

End Module
