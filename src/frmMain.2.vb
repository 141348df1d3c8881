Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text.RegularExpressions
Imports System.Deployment.Application
Imports System.ComponentModel
Imports ScintillaNET
Imports System.Timers

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private Sub btnHelp_Click(sender As System.Object, e As System.EventArgs) Handles btnHelp.Click
        Try
            Me.Cursor = Cursors.AppStarting
            ' Only ClickOnce installs get the versioned help page, for example help-2.3. Any
            ' failure to launch is ignored, and the cursor is always reset.
            If ApplicationDeployment.IsNetworkDeployed Then
                Dim objVersion = ApplicationDeployment.CurrentDeployment.CurrentVersion
                Process.Start(String.Format("http://www.sequencer.example/help-{0}.{1}", objVersion.Major, objVersion.Minor))
            Else
                Process.Start("http://www.sequencer.example/help")
            End If
        Catch
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Each action only records a request under objLock for other code to carry out. A newer
    ''' request overwrites one that has not been taken yet.
    ''' </summary>
    Private Sub NewAction()
        Log("Action: New")
        SyncLock objLock
            intUserActionPending = enuUserAction.New
        End SyncLock
    End Sub

    Private Sub OpenAction()
        Log("Action: Open")
        SyncLock objLock
            intUserActionPending = enuUserAction.Open
        End SyncLock
    End Sub

    Private Sub SaveAction()
        Log("Action: Save")
        SyncLock objLock
            intUserActionPending = enuUserAction.Save
        End SyncLock
    End Sub

    Private Sub SaveAsAction()
        Log("Action: SaveAs")
        SyncLock objLock
            intUserActionPending = enuUserAction.SaveAs
        End SyncLock
    End Sub

    Private Sub StopAction()
        Log("Action: Stop")
        SyncLock objLock
            intUserActionPending = enuUserAction.Stop
        End SyncLock
    End Sub

    Private Sub StartAction()
        Log("Action: Start")
        SyncLock objLock
            intUserActionPending = enuUserAction.Start
        End SyncLock
    End Sub

    Private Sub ContinueAction()
        Log("Action: Continue")
        SyncLock objLock
            intUserActionPending = enuUserAction.Continue
        End SyncLock
    End Sub

    Private Sub StepAction()
        Log("Action: Step")
        SyncLock objLock
            intUserActionPending = enuUserAction.Step
        End SyncLock
    End Sub

    Private Sub PreviewAction()
        Log("Action: Preview")
        SyncLock objLock
            intUserActionPending = enuUserAction.Preview
        End SyncLock
    End Sub

    Private Sub sciSequence_TextChanged(sender As Object, e As System.EventArgs) Handles sciSequence.TextChanged
        Dim strLineNumber As String
        strLineNumber = sciSequence.Lines.Count.ToString
        If strLineNumber.Length <> intCurrentLineNumberLength Then
            sciSequence.Margins(0).Width = sciSequence.TextWidth(Style.LineNumber, StrDup(strLineNumber.Length + intLineNumberPadding, "9"))
            intCurrentLineNumberLength = strLineNumber.Length
        End If
    End Sub

    Private Sub sciSequence_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles sciSequence.KeyDown

        ' Ctrl+Shift is tested first, because Ctrl alone is also true then and Ctrl+Shift+S would
        ' otherwise run Save.
        If e.Control And e.Shift Then
            Select Case e.KeyCode
                Case Keys.S
                    ' BeginInvoke runs the action only after this key handler has returned.
                    Me.BeginInvoke(New Action(AddressOf SaveAsAction))  ' Save as
                    e.SuppressKeyPress = True
            End Select
        ElseIf e.Control Then
            Select Case e.KeyCode
                Case Keys.N
                    Me.BeginInvoke(New Action(AddressOf NewAction))     ' New
                    e.SuppressKeyPress = True
                Case Keys.L
                    StartLogging()
                    e.SuppressKeyPress = True
                Case Keys.O
                    Me.BeginInvoke(New Action(AddressOf OpenAction))    ' Open
                    e.SuppressKeyPress = True
                Case Keys.R     ' Redo unsupported
                    e.SuppressKeyPress = True
                Case Keys.S
                    Me.BeginInvoke(New Action(AddressOf SaveAction))    ' Save
                    e.SuppressKeyPress = True
                Case Keys.Z     ' Undo unsupported
                    e.SuppressKeyPress = True
                Case Keys.OemMinus
                    Dim intSelectionStart = sciSequence.SelectionStart
                    Dim intSelectionEnd = sciSequence.SelectionEnd
                    Dim startLine = sciSequence.LineFromPosition(intSelectionStart)
                    Dim endLine = sciSequence.LineFromPosition(intSelectionEnd)
                    ' Only the first line decides the toggle. If it is commented, every commented
                    ' line in the range is uncommented. Otherwise every line gets "--", even lines
                    ' that already have it.
                    If sciSequence.Lines(startLine).Text.TrimStart.StartsWith("--") = True Then
                        For intLine = startLine To endLine
                            ' A selection that ends at column 0 of a line does not include that
                            ' line. A single-line selection or a bare caret always counts.
                            If sciSequence.Lines(intLine).Position <> intSelectionEnd Or startLine = endLine Then
                                If sciSequence.Lines(intLine).Text.TrimStart.StartsWith("--") = True Then
                                    ' The length is IndexOf("-") + 2, so any leading indentation
                                    ' goes along with the "--". For example, "  --x" has IndexOf
                                    ' 2, so 4 characters are deleted and "x" is left. The
                                    ' selection end moves back by as many.
                                    Dim intCommentLength As Integer = sciSequence.Lines(intLine).Text.IndexOf("-") + 2
                                    intSelectionEnd -= intCommentLength
                                    sciSequence.DeleteRange(sciSequence.Lines(intLine).Position, intCommentLength)
                                End If
                            End If
                        Next
                    Else
                        For intLine = startLine To endLine
                            If sciSequence.Lines(intLine).Position <> intSelectionEnd Or startLine = endLine Then
                                sciSequence.InsertText(sciSequence.Lines(intLine).Position, "--")
                                ' Each insert moves the selection end 2 characters further on.
                                ' Tracking that keeps the end-line check above matching the end
                                ' line's start.
                                intSelectionEnd += 2
                            End If
                        Next
                        ' The selection is restored only for multi-line commenting. Uncommenting
                        ' never restores it.
                        If startLine <> endLine Then
                            sciSequence.SelectionStart = intSelectionStart
                            sciSequence.SelectionEnd = intSelectionEnd
                        End If
                    End If
                ' Ctrl+Return is suppressed, so it inserts no newline.
                Case Keys.Return
                    e.SuppressKeyPress = True
            End Select
        Else
            Select Case e.KeyCode
                Case Keys.Escape
                    StopAction()    ' Stop
                Case Keys.F1
                    StartAction()   ' Start
                Case Keys.F2
                    ContinueAction()    ' Continue
                Case Keys.F3
                    StepAction()    ' Step
                Case Keys.F4
                    PreviewAction() ' Preview
                Case Keys.F11
                    If objDisplay.Visible = False Then
                        objDisplay.Show(Me)
                    End If
                    objDisplay.MaximizeRestore()
            End Select
        End If

    End Sub

    Private Sub NewSequence()
        If sciSequence.Text <> strSavedSequence Then
            ' DefaultButton2 makes No the default, so pressing Enter does not discard changes.
            If MsgBox("The current sequence has not been saved." & vbNewLine & "Are you sure you want to create a new sequence?", MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "Create New Sequence") = MsgBoxResult.No Then
                Exit Sub
            End If
        End If
        strSequencePath = String.Empty
        Me.Text = "New Sequence - SyvoTor"
        intCurrentLine = 0
        My.Settings.LastSequencePath = String.Empty
        With sciSequence
            .Enabled = False
            .Text = String.Empty
            .Enabled = True
            .Focus()
        End With
        ' The snapshot is taken after clearing, so an empty new sequence counts as saved.
        strSavedSequence = sciSequence.Text
    End Sub

    Private Sub OpenSequence(Optional strOpenSequencePath As String = "")
        Dim strNewSequencePath As String = String.Empty
        If sciSequence.Text <> strSavedSequence Then
            If MsgBox("The current sequence has not been saved." & vbNewLine & "Are you sure you want to open a sequence?", MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "Open Sequence") = MsgBoxResult.No Then
                Exit Sub
            End If
        End If
        ' An empty path shows the dialog. A given path skips it.
        If String.IsNullOrEmpty(strOpenSequencePath) Then
            diaOpen.Filter = "Sequence files (*.seq)|*.seq"
            If diaOpen.ShowDialog() = DialogResult.OK Then
                strNewSequencePath = diaOpen.FileName
            Else
                Exit Sub    ' User pressed Cancel
            End If
        Else
            strNewSequencePath = strOpenSequencePath
        End If
        Try
            Using objStreamReader As New StreamReader(strNewSequencePath)
                With sciSequence
                    .Enabled = False
                    .Text = objStreamReader.ReadToEnd()
                    .Enabled = True
                    .Focus()
                End With
            End Using
            ' The path and saved snapshot change only after the whole file has been read.
            strSavedSequence = sciSequence.Text
            strSequencePath = strNewSequencePath
            My.Settings.LastSequencePath = strNewSequencePath
            Me.Text = String.Format("{0} - SyvoTor", Path.GetFileNameWithoutExtension(strSequencePath))
            intCurrentLine = 0
            ParseSequence()
        Catch
            MsgBox(String.Format("The sequence file '{0}' could not be opened.", strNewSequencePath), MsgBoxStyle.Exclamation, "Open Sequence")
        End Try
    End Sub

    Private Sub SaveSequence()
        If String.IsNullOrEmpty(strSequencePath) Then
            SaveSequenceAs()
        End If
        ' The path is checked again because the dialog may have been cancelled. The Catch also
        ' clears the path, so the next Save asks for a new one.
        If Not String.IsNullOrEmpty(strSequencePath) Then
            Try
                Using objStreamWriter As New StreamWriter(strSequencePath)
                    objStreamWriter.Write(sciSequence.Text)
                End Using
                UpdateStatusBar("Sequence saved")
                strSavedSequence = sciSequence.Text
                My.Settings.LastSequencePath = strSequencePath
            Catch
                MsgBox(String.Format("The sequence file '{0}' could not be saved.", strSequencePath), MsgBoxStyle.Exclamation, "Save Sequence")
                strSequencePath = String.Empty
            End Try
        End If
    End Sub

    Private Sub SaveSequenceAs()
        diaSave.Filter = "Sequence files (*.seq)|*.seq"
        If diaSave.ShowDialog() = DialogResult.OK Then
            strSequencePath = diaSave.FileName
            Me.Text = String.Format("{0} - SyvoTor", Path.GetFileNameWithoutExtension(strSequencePath))
            SaveSequence()
        End If
    End Sub

    Private Sub CheckForUpdates()
        Try
            Dim objWebRequest As WebRequest = WebRequest.Create("http://www.sequencer.example/download")
            Dim objResponseStream As Stream = objWebRequest.GetResponse.GetResponseStream
            Dim objMatch As Match
            ' Closing the reader closes the response stream, and with it the response.
            Using objStreamReader As StreamReader = New StreamReader(objResponseStream)
                ' Both meta tags must appear in this order, with no "<" between them.
                objMatch = Regex.Match(objStreamReader.ReadToEnd, "<meta name=""current-software-version"" content=""(?<Version>[.0-9]+)"" />[^<]*?<meta name=""current-software-build"" content=""(?<Build>[.0-9]+)"" />")
            End Using
            If objMatch.Success Then
                ' CurrentDeployment throws when the app is not network deployed. The Catch below
                ' logs that as a failed check.
                Dim objVersion = ApplicationDeployment.CurrentDeployment.CurrentVersion
                ' Strings are compared, not numbers, so any difference shows the button, including
                ' a lower version. For example, deployed 2.3 build 41 matches only "2.3" and "41".
                If objMatch.Groups("Version").Value <> String.Format("{0}.{1}", objVersion.Major, objVersion.Minor) Or _
                    objMatch.Groups("Build").Value <> objVersion.Build.ToString Then
                    btnUpdate.Visible = True
                End If
            End If
            Log("Status: Check for updates complete")
        Catch
            Log("Error: Check for updates failed")
        End Try

    End Sub

    ''' <summary>
    ''' This toggles logging. Each start picks a new timestamped file, and stopping clears the path.
    ''' </summary>
    Private Sub StartLogging()
        If String.IsNullOrEmpty(strLogPath) Then
            ' The separator is added only when the Documents path lacks a trailing backslash.
            If Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments).EndsWith("\") Then
                ' The time format uses dashes because colons are not allowed in file names.
                strLogPath = String.Format("{0}SyvoTor Logs\SyvoTor Log {1:yy-MM-dd HH-mm-ss}.txt", Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), Now)
            Else
                strLogPath = String.Format("{0}\SyvoTor Logs\SyvoTor Log {1:yy-MM-dd HH-mm-ss}.txt", Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), Now)
            End If
            btnLog.ToolTipText = String.Format("View the log file ({0})", strLogPath)
            btnLog.Visible = True
        Else
            strLogPath = String.Empty
            btnLog.Visible = False
        End If
    End Sub

    Private Sub Log(strMessage As String)
        ' Debug.Print only runs in debug builds.
        Debug.Print(strMessage) ' Add newest line to the Immediate Window in the IDE
        If Not String.IsNullOrEmpty(strLogPath) Then
            Try
                ' The folder is created on every write, so it comes back if it is deleted. Errors
                ' are swallowed so logging never interrupts the caller.
                Directory.CreateDirectory(Path.GetDirectoryName(strLogPath))
                Using objStreamWriter As StreamWriter = File.AppendText(strLogPath)
                    objStreamWriter.WriteLine(strMessage)
                End Using
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' And binds tighter than Or, so this reads as (Mega and Mega pins) Or (Uno and Uno pins). On
    ''' Mega, that is any pin up to 13 plus 44 to 46. Any other board type always gives False.
    ''' </summary>
    Public Function IsPWMPin(Pin As Int32) As Boolean
        Return (intBoard = enuBoardType.Mega) And (Pin <= 13 Or Pin = 44 Or Pin = 45 Or Pin = 46) Or _
                (intBoard = enuBoardType.Uno) And (Pin = 3 Or Pin = 5 Or Pin = 6 Or Pin = 9 Or Pin = 10 Or Pin = 11)
    End Function

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.ssStatus = New System.Windows.Forms.StatusStrip()
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblCaretPosition = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsToolbar = New System.Windows.Forms.ToolStrip()
        Me.btnNew = New System.Windows.Forms.ToolStripButton()
        Me.btnOpen = New System.Windows.Forms.ToolStripButton()
        Me.btnSave = New System.Windows.Forms.ToolStripButton()
        Me.btnSaveAs = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnStop = New System.Windows.Forms.ToolStripButton()
        Me.btnStart = New System.Windows.Forms.ToolStripButton()
        Me.btnContinue = New System.Windows.Forms.ToolStripButton()
        Me.btnStep = New System.Windows.Forms.ToolStripButton()
        Me.btnPreview = New System.Windows.Forms.ToolStripButton()
        Me.btnHelp = New System.Windows.Forms.ToolStripButton()
        Me.btnUpdate = New System.Windows.Forms.ToolStripButton()
        Me.btnLog = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.diaOpen = New System.Windows.Forms.OpenFileDialog()
        Me.diaSave = New System.Windows.Forms.SaveFileDialog()
        Me.tmrClock = New System.Windows.Forms.Timer(Me.components)
        Me.sciSequence = New ScintillaNET.Scintilla()
        Me.ssStatus.SuspendLayout()
        Me.tsToolbar.SuspendLayout()
        Me.SuspendLayout()
        '
        'ssStatus
        '
        Me.ssStatus.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatus, Me.lblCaretPosition})
        Me.ssStatus.Location = New System.Drawing.Point(0, 569)
        Me.ssStatus.Name = "ssStatus"
        Me.ssStatus.ShowItemToolTips = True
        Me.ssStatus.Size = New System.Drawing.Size(1008, 22)
        Me.ssStatus.TabIndex = 0
        Me.ssStatus.Text = "StatusStrip1"
        '
        'lblStatus
        '
        Me.lblStatus.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(0, 17)
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblCaretPosition
        '
        Me.lblCaretPosition.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.lblCaretPosition.Name = "lblCaretPosition"
        Me.lblCaretPosition.Size = New System.Drawing.Size(993, 17)
        Me.lblCaretPosition.Spring = True
        Me.lblCaretPosition.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'tsToolbar
        '
        Me.tsToolbar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnNew, Me.btnOpen, Me.btnSave, Me.btnSaveAs, Me.ToolStripSeparator1, Me.btnStop, Me.btnStart, Me.btnContinue, Me.btnStep, Me.btnPreview, Me.btnHelp, Me.btnUpdate, Me.btnLog, Me.ToolStripSeparator2})
        Me.tsToolbar.Location = New System.Drawing.Point(0, 0)
        Me.tsToolbar.Name = "tsToolbar"
        Me.tsToolbar.Size = New System.Drawing.Size(1008, 25)
        Me.tsToolbar.TabIndex = 1
        '
        'btnNew
        '
        Me.btnNew.Image = CType(resources.GetObject("btnNew.Image"), System.Drawing.Image)
        Me.btnNew.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnNew.Name = "btnNew"
        Me.btnNew.Size = New System.Drawing.Size(51, 22)
        Me.btnNew.Text = "New"
        Me.btnNew.ToolTipText = "Create a new sequence (Ctrl +N)"
        '
        'btnOpen
        '
        Me.btnOpen.Image = CType(resources.GetObject("btnOpen.Image"), System.Drawing.Image)
        Me.btnOpen.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnOpen.Name = "btnOpen"
        Me.btnOpen.Size = New System.Drawing.Size(56, 22)
        Me.btnOpen.Text = "Open"
        Me.btnOpen.ToolTipText = "Open an existing sequence (Ctrl + O)"
        '
        'btnSave
        '
        Me.btnSave.Image = CType(resources.GetObject("btnSave.Image"), System.Drawing.Image)
        Me.btnSave.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(51, 22)
        Me.btnSave.Text = "Save"
        Me.btnSave.ToolTipText = "Save this sequence (Ctrl + S)"
        '
        'btnSaveAs
        '
        Me.btnSaveAs.Image = CType(resources.GetObject("btnSaveAs.Image"), System.Drawing.Image)
        Me.btnSaveAs.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnSaveAs.Name = "btnSaveAs"
        Me.btnSaveAs.Size = New System.Drawing.Size(67, 22)
        Me.btnSaveAs.Text = "Save As"
        Me.btnSaveAs.ToolTipText = "Save this sequence with a new filename (Ctrl + Shift + S)"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 25)
        '
        'btnStop
        '
        Me.btnStop.Image = CType(resources.GetObject("btnStop.Image"), System.Drawing.Image)
        Me.btnStop.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnStop.Name = "btnStop"
        Me.btnStop.Size = New System.Drawing.Size(51, 22)
        Me.btnStop.Text = "Stop"
        Me.btnStop.ToolTipText = "Stop this sequence (Esc) / Reset all devices, clear all variables, and clear the " &
    "display window (Esc, Esc)"
        '
        'btnStart
        '
        Me.btnStart.Image = CType(resources.GetObject("btnStart.Image"), System.Drawing.Image)
        Me.btnStart.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnStart.Name = "btnStart"
        Me.btnStart.Size = New System.Drawing.Size(51, 22)
        Me.btnStart.Text = "Start"
        Me.btnStart.ToolTipText = "Play this sequence from line 1 (F1)"
        '
        'btnContinue
        '
        Me.btnContinue.Image = CType(resources.GetObject("btnContinue.Image"), System.Drawing.Image)
        Me.btnContinue.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnContinue.Name = "btnContinue"
        Me.btnContinue.Size = New System.Drawing.Size(76, 22)
        Me.btnContinue.Text = "Continue"
        Me.btnContinue.ToolTipText = "Play this sequence from the current line (F2)"
        '
        'btnStep
        '
        Me.btnStep.Image = CType(resources.GetObject("btnStep.Image"), System.Drawing.Image)
        Me.btnStep.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnStep.Name = "btnStep"
        Me.btnStep.Size = New System.Drawing.Size(50, 22)
        Me.btnStep.Text = "Step"
        Me.btnStep.ToolTipText = "Play the current line only and move to the next line (F3)"
        '
        'btnPreview
        '
        Me.btnPreview.Image = CType(resources.GetObject("btnPreview.Image"), System.Drawing.Image)
        Me.btnPreview.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnPreview.Name = "btnPreview"
        Me.btnPreview.Size = New System.Drawing.Size(68, 22)
        Me.btnPreview.Text = "Preview"
        Me.btnPreview.ToolTipText = "Play the current line only (F4)"
        '
        'btnHelp
        '
        Me.btnHelp.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.btnHelp.Image = CType(resources.GetObject("btnHelp.Image"), System.Drawing.Image)
        Me.btnHelp.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New System.Drawing.Size(52, 22)
        Me.btnHelp.Text = "Help"
        Me.btnHelp.ToolTipText = "Get help from the SyvoTor website"
        '
        'btnUpdate
        '
        Me.btnUpdate.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.btnUpdate.Image = CType(resources.GetObject("btnUpdate.Image"), System.Drawing.Image)
        Me.btnUpdate.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(116, 22)
        Me.btnUpdate.Text = "Update Available"
        Me.btnUpdate.ToolTipText = "Download the latest version of SyvoTor"
        Me.btnUpdate.Visible = False
        '
        'btnLog
        '
        Me.btnLog.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.btnLog.Image = CType(resources.GetObject("btnLog.Image"), System.Drawing.Image)
        Me.btnLog.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnLog.Name = "btnLog"
        Me.btnLog.Size = New System.Drawing.Size(47, 22)
        Me.btnLog.Text = "Log"
        Me.btnLog.Visible = False
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 25)
        '
        'tmrClock
        '
        Me.tmrClock.Enabled = True
        Me.tmrClock.Interval = 50
        '
        'sciSequence
        '
        Me.sciSequence.Dock = System.Windows.Forms.DockStyle.Fill
        Me.sciSequence.HScrollBar = False
        Me.sciSequence.Location = New System.Drawing.Point(0, 25)
        Me.sciSequence.Name = "sciSequence"
        Me.sciSequence.Size = New System.Drawing.Size(1008, 544)
        Me.sciSequence.TabIndex = 3
        Me.sciSequence.UseTabs = False
        '
        'frmMain
        '
        Me.AllowDrop = True
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1008, 591)
        Me.Controls.Add(Me.sciSequence)
        Me.Controls.Add(Me.tsToolbar)
        Me.Controls.Add(Me.ssStatus)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "SyvoTor"
        Me.ssStatus.ResumeLayout(False)
        Me.ssStatus.PerformLayout()
        Me.tsToolbar.ResumeLayout(False)
        Me.tsToolbar.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
