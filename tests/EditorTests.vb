''' <summary>
''' Checks the main form's editing side: new, open, drag-and-drop, save and save-as of sequence
''' files, commenting lines, the display window, the log, resizing and closing. Each test builds its
''' own form with NewMainForm and reaches the form's members by name through Member, SetMember and
''' Invoke, so renaming those fields or methods breaks these tests at run time rather than at
''' compile time. Files are written under Folder, and where an action raises a dialog it is run
''' inside Answer, whose returned caption is asserted.
''' </summary>
Public Class EditorTests

    ''' <summary>
    ''' Writes the text to a file under Folder, overwriting any file of that name, and returns the
    ''' full path so the test can open, drop or check that exact file.
    ''' </summary>
    Private Function SequenceFile(strName As String, strText As String) As String
        Dim strPath As String = Path.Combine(Folder, strName)
        File.WriteAllText(strPath, strText)
        Return strPath
    End Function

    <Fact>
    Public Sub NewClearsTheSequenceAfterTheQuestion()
        Dim objForm As Form = NewMainForm("Wait 1 seconds")
        ' The editor text now differs from the loaded sequence, so Ctrl+N has a change to ask
        ' about; the question's caption is checked, and Yes lets the clearing go ahead.
        Editor(objForm).Text = "Wait 2 seconds"
        Dim strCaption As String = Answer("Yes", Sub() PressKey(Editor(objForm), Keys.Control Or Keys.N))
        Assert.Equal("Create New Sequence", strCaption)
        ' Pump waits until the title reads New Sequence, so the editor is only checked after that.
        Pump(Function() objForm.Text = "New Sequence - SyvoTor")
        Assert.Equal("", Editor(objForm).Text)
    End Sub

    <Fact>
    Public Sub OpenReadsTheFileAndNamesIt()
        Dim objForm As Form = NewMainForm()
        ' The expected title uses the file name without its .seq extension, and the opened path is
        ' expected in the LastSequencePath setting.
        Dim strPath As String = SequenceFile("lamp.seq", "Connect LED lamp to pin 13" & vbLf & "Activate lamp")
        Invoke(objForm, "OpenSequence", strPath)
        Assert.Equal("lamp - SyvoTor", objForm.Text)
        Assert.Equal("Connect LED lamp to pin 13" & vbLf & "Activate lamp", Editor(objForm).Text)
        Assert.Equal(strPath, Setting("LastSequencePath"))
    End Sub

    <Fact>
    Public Sub OpenOfAnUnreadableFileGivesItsMessage()
        Dim objForm As Form = NewMainForm()
        ' missing.seq is never written, so opening it fails; a dialog captioned Open Sequence is
        ' expected, and the title must stay the plain program name.
        Assert.Equal("Open Sequence", Answer("OK", Sub() Invoke(objForm, "OpenSequence", Path.Combine(Folder, "missing.seq"))))
        Assert.Equal("SyvoTor", objForm.Text)
    End Sub

    <Fact>
    Public Sub DropAcceptsOneSequenceFileOnly()
        Dim objForm As Form = NewMainForm()
        Dim strPath As String = SequenceFile("dropped.seq", "Wait 1 seconds")
        ' Builds a file-drop DragEventArgs holding the given paths, with allowed effects All and
        ' current effect None, runs the form's OnDragEnter on it and returns it so the chosen
        ' Effect can be read.
        Dim fncEnter = Function(arrFiles As String())
                           Dim objArgs As New DragEventArgs(New DataObject(DataFormats.FileDrop, arrFiles), 0, 0, 0, DragDropEffects.All, DragDropEffects.None)
                           Invoke(objForm, "OnDragEnter", objArgs)
                           Return objArgs
                       End Function
        ' A file that is not .seq is refused, and so are two files, even the same file twice; only
        ' a single .seq file gets Copy.
        Assert.Equal(DragDropEffects.None, fncEnter({Path.Combine(Folder, "notes.txt")}).Effect)
        Assert.Equal(DragDropEffects.None, fncEnter({strPath, strPath}).Effect)
        Dim objDrop As DragEventArgs = fncEnter({strPath})
        Assert.Equal(DragDropEffects.Copy, objDrop.Effect)
        ' The very args that were accepted are passed on to OnDragDrop, and the title shows the
        ' dropped file was opened.
        Invoke(objForm, "OnDragDrop", objDrop)
        Assert.Equal("dropped - SyvoTor", objForm.Text)
    End Sub

    <Fact>
    Public Sub SaveWritesTheFileAndRemembersIt()
        Dim objForm As Form = NewMainForm()
        Dim strPath As String = Path.Combine(Folder, "saved.seq")
        ' strSequencePath is set beforehand, and no dialog is answered in this test, so Ctrl+S has
        ' to save straight to that path.
        SetMember(objForm, "strSequencePath", strPath)
        Editor(objForm).Text = "Wait 3 seconds"
        PressKey(Editor(objForm), Keys.Control Or Keys.S)
        Pump(Function() Status(objForm) = "Sequence saved")
        Assert.Equal("Wait 3 seconds", File.ReadAllText(strPath))
        Assert.Equal(strPath, Setting("LastSequencePath"))
    End Sub

    <Fact>
    Public Sub SaveThatFailsGivesItsMessage()
        Dim objForm As Form = NewMainForm()
        ' That folder does not exist, so the write fails; after the Save Sequence message the path
        ' is expected to be emptied.
        SetMember(objForm, "strSequencePath", Path.Combine(Folder, "no such folder", "x.seq"))
        Editor(objForm).Text = "Wait 3 seconds"
        Assert.Equal("Save Sequence", Answer("OK", Sub() Invoke(objForm, "SaveSequence")))
        Assert.Equal("", Member(objForm, "strSequencePath"))
    End Sub

    <Fact>
    Public Sub SaveAsTakesTheNewPath()
        Dim objForm As Form = NewMainForm()
        Dim strPath As String = Path.Combine(Folder, "renamed.seq")
        ' Deleted first, so the file checks below can only pass because of this save.
        File.Delete(strPath)
        Editor(objForm).Text = "Wait 4 seconds"
        ' Ctrl+Shift+S is answered with Save, and strPath is handed to Answer along with it as the
        ' file to save to.
        Answer("Save", Sub() PressKey(Editor(objForm), Keys.Control Or Keys.Shift Or Keys.S), strPath)
        Pump(Function() Status(objForm) = "Sequence saved")
        Assert.Equal("Wait 4 seconds", File.ReadAllText(strPath))
        Assert.Equal("renamed - SyvoTor", objForm.Text)
        Assert.Equal(strPath, Setting("LastSequencePath"))
    End Sub

    <Fact>
    Public Sub CtrlMinusCommentsAndUncommentsTheSelectedLines()
        Dim objForm As Form = NewMainForm("Wait 1 seconds" & vbLf & "Wait 2 seconds" & vbLf & "--Wait 3 seconds")
        Dim objEditor = Editor(objForm)
        objEditor.SelectionStart = 0
        ' The selection ends at the first character of the third line, and that line is left out
        ' of the toggle: after each press it stays commented exactly once, never doubled to '----'
        ' nor uncommented.
        objEditor.SelectionEnd = objEditor.Lines(2).Position
        PressKey(objEditor, Keys.Control Or Keys.OemMinus)
        Assert.Equal("--Wait 1 seconds" & vbLf & "--Wait 2 seconds" & vbLf & "--Wait 3 seconds", objEditor.Text)
        ' The selection still ends at the start of the third line, which stays commented.
        PressKey(objEditor, Keys.Control Or Keys.OemMinus)
        Assert.Equal("Wait 1 seconds" & vbLf & "Wait 2 seconds" & vbLf & "--Wait 3 seconds", objEditor.Text)
    End Sub

    <Fact>
    Public Sub TheCloseButtonAndF11HideAndMaximizeTheDisplayWindow()
        Dim objForm As Form = NewMainForm()
        ' The display window is shown owned by the main form and its place recorded, to check
        ' below that it stops following the pointer once hidden.
        Dim objDisplay As Form = CType(Member(objForm, "objDisplay"), Form)
        objDisplay.Show(objForm)
        Dim pntLocation As Point = objDisplay.Location
        ' A click in the close button's corner hides the window, which then lets go of the pointer:
        ' a later move of the pointer leaves it where it was.
        MovePointer(New Point(100, 100))
        ' Clicks at the close picture's left edge, 3 pixels from the top.
        Click(objDisplay, CType(Member(objDisplay, "picClose"), Control).Left, 3)
        Assert.False(objDisplay.Visible)
        MovePointer(New Point(200, 200))
        Assert.Equal(pntLocation, objDisplay.Location)
        ' F11 in the editor has to bring the hidden window back.
        PressKey(Editor(objForm), Keys.F11)
        Assert.True(objDisplay.Visible)
        ' Mono keeps reporting a borderless window as Normal once the window manager has
        ' maximized it, so the window's bounds show the maximizing.
        Pump(Function() objDisplay.Bounds.Contains(Screen.PrimaryScreen.Bounds))
    End Sub

    <Fact>
    Public Sub CtrlLWritesTheLogUnderTheDocumentsFolder()
        Dim objForm As Form = NewMainForm()
        PressKey(Editor(objForm), Keys.Control Or Keys.L)
        ' Ctrl+L turns logging on: the path it chose is read back, the log button must become
        ' available, and a Stop action must reach that file.
        Dim strLogPath As String = CStr(Member(objForm, "strLogPath"))
        Assert.True(CType(Member(objForm, "btnLog"), ToolStripButton).Available)
        Invoke(objForm, "StopAction")
        Assert.Contains("Action: Stop", File.ReadAllText(strLogPath))
        ' The backslashes are turned to slashes so GetFileName finds the name on Linux, where only
        ' '/' separates folders.
        Assert.True(File.Exists(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "SyvoTor Logs", Path.GetFileName(strLogPath.Replace("\", "/")))))
        ' A second Ctrl+L turns logging off, which empties strLogPath.
        PressKey(Editor(objForm), Keys.Control Or Keys.L)
        Assert.Equal("", Member(objForm, "strLogPath"))
    End Sub

    <Fact>
    Public Sub AResizeSnapsTheHeightToWholeLinesOnce()
        Dim objForm As Form = NewMainForm()
        objForm.Height = 400
        ' From 400 the height is expected to snap to 413, a whole number of editor lines.
        Invoke(objForm, "OnResizeEnd", EventArgs.Empty)
        Assert.Equal(413, objForm.Height)
        ' The window manager pushes the height back, and Mono raises ResizeEnd again.
        objForm.Height = 400
        Invoke(objForm, "OnResizeEnd", EventArgs.Empty)
        ' The second ResizeEnd at the same 400 must leave the height alone, so the snapping
        ' happens once and is not repeated on every ResizeEnd.
        Assert.Equal(400, objForm.Height)
    End Sub

    <Fact>
    Public Sub ClosingAsksAboutChangesAndKeepsTheWindowSize()
        Dim objForm As Form = NewMainForm()
        objForm.Size = New Size(700, 431)
        Editor(objForm).Text = "Wait 5 seconds"
        ' No keeps the form open despite the unsaved change; Yes lets it close.
        Assert.Equal("Close SyvoTor", Answer("No", Sub() objForm.Close()))
        Assert.False(objForm.IsDisposed)
        Answer("Yes", Sub() objForm.Close())
        ' The size set before closing must be in the settings, with WindowIsMaximized False
        ' because the window was never maximized.
        Assert.Equal(700, Setting("WindowWidth"))
        Assert.Equal(431, Setting("WindowHeight"))
        Assert.False(Setting("WindowIsMaximized"))
    End Sub

End Class
