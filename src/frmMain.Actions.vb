' Handles the main form's commands from the toolbar and keyboard, loading and saving sequence
' files, the update check, optional file logging and a board pin lookup. The xxxAction methods do
' not do the work themselves: each only records a code in intUserActionPending under objLock, for
' other code to act on later. The file methods keep strSavedSequence equal to the text last
' loaded, cleared or written, so comparing it with the editor text tells whether there are unsaved
' changes. Log writes to a file only while ToggleLogging has set strLogPath.
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Deployment.Application
Imports ScintillaNET

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Opens the help page in the default browser. When the app is network deployed, the page name
    ''' carries the deployed major and minor version, so version 2.3 opens "help-2.3". Any error is
    ''' ignored, and the cursor is reset in Finally either way.
    ''' </summary>
    Private Sub btnHelp_Click(sender As System.Object, e As System.EventArgs) Handles btnHelp.Click
        Try
            Me.Cursor = Cursors.AppStarting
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
    ''' Every xxxAction method below writes one code into the shared intUserActionPending slot under
    ''' objLock. A second call before the first is taken overwrites it, so only the latest pending
    ''' action survives.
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

    ''' <summary>
    ''' Resizes the line-number margin only when the digit count of the line total changes, for
    ''' example from 99 to 100 lines. The width is measured as a run of nines, as many as the digits
    ''' plus intLineNumberPadding, in the line-number style.
    ''' </summary>
    Private Sub sciSequence_TextChanged(sender As Object, e As System.EventArgs) Handles sciSequence.TextChanged
        Dim strLineNumber As String
        strLineNumber = sciSequence.Lines.Count.ToString
        If strLineNumber.Length <> intCurrentLineNumberLength Then
            sciSequence.Margins(0).Width = sciSequence.TextWidth(Style.LineNumber, StrDup(strLineNumber.Length + intLineNumberPadding, "9"))
            intCurrentLineNumberLength = strLineNumber.Length
        End If
    End Sub

    ''' <summary>
    ''' Ctrl and Ctrl+Shift shortcuts for file actions go through BeginInvoke, so the action runs
    ''' after this key event has finished. Escape and F1 to F4 set the pending action directly.
    ''' </summary>
    Private Sub sciSequence_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles sciSequence.KeyDown

        If e.Control And e.Shift Then
            Select Case e.KeyCode
                Case Keys.S
                    Me.BeginInvoke(New Action(AddressOf SaveAsAction))  ' Save as
                    e.SuppressKeyPress = True
            End Select
        ElseIf e.Control Then
            Select Case e.KeyCode
                Case Keys.N
                    Me.BeginInvoke(New Action(AddressOf NewAction))     ' New
                    e.SuppressKeyPress = True
                Case Keys.L
                    ToggleLogging()
                    e.SuppressKeyPress = True
                Case Keys.O
                    Me.BeginInvoke(New Action(AddressOf OpenAction))    ' Open
                    e.SuppressKeyPress = True
                ' Setting SuppressKeyPress keeps the editor from also acting on the key, which
                ' blocks its own redo and undo here.
                Case Keys.R     ' Redo unsupported
                    e.SuppressKeyPress = True
                Case Keys.S
                    Me.BeginInvoke(New Action(AddressOf SaveAction))    ' Save
                    e.SuppressKeyPress = True
                Case Keys.Z     ' Undo unsupported
                    e.SuppressKeyPress = True
                ' Ctrl+minus toggles "--" comments. The first selected line decides the direction:
                ' if it is already commented, all selected lines are uncommented, otherwise all
                ' are commented.
                Case Keys.OemMinus
                    Dim intSelectionStart = sciSequence.SelectionStart
                    Dim intSelectionEnd = sciSequence.SelectionEnd
                    Dim startLine = sciSequence.LineFromPosition(intSelectionStart)
                    Dim endLine = sciSequence.LineFromPosition(intSelectionEnd)
                    If sciSequence.Lines(startLine).Text.TrimStart.StartsWith("--") = True Then
                        For intLine = startLine To endLine
                            ' A last line whose start equals the selection end is skipped, unless
                            ' only one line is selected. A selection that ends at column 0 of the
                            ' next line therefore leaves that line alone. intSelectionEnd is moved
                            ' with every edit, so it stays in step with the shifted line
                            ' positions.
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
                                ' Example: commenting three full lines adds 2 characters each, so
                                ' the selection end moves by 6 and the restored selection still
                                ' covers all three lines.
                                sciSequence.InsertText(sciSequence.Lines(intLine).Position, "--")
                                intSelectionEnd += 2
                            End If
                        Next
                        If startLine <> endLine Then
                            sciSequence.SelectionStart = intSelectionStart
                            sciSequence.SelectionEnd = intSelectionEnd
                        End If
                    End If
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
                    ' F11 shows the display window, owned by this form, if it is hidden, then
                    ' toggles it between maximized and restored.
                    If objDisplay.Visible = False Then
                        objDisplay.Show(Me)
                    End If
                    objDisplay.MaximizeRestore()
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Asks for confirmation only when the editor differs from the last saved text, and No is the
    ''' default button. Clearing strSequencePath and LastSequencePath makes the next Save ask for a
    ''' location.
    ''' </summary>
    Private Sub NewSequence()
        If sciSequence.Text <> strSavedSequence Then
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
        ' Recording the empty text as saved means a new, untouched sequence does not count as
        ' changed.
        strSavedSequence = sciSequence.Text
    End Sub

    ''' <summary>
    ''' A non-empty strOpenSequencePath skips the file dialog, and Cancel returns with nothing
    ''' changed.
    ''' </summary>
    Private Sub OpenSequence(Optional strOpenSequencePath As String = "")
        Dim strNewSequencePath As String = String.Empty
        If sciSequence.Text <> strSavedSequence Then
            If MsgBox("The current sequence has not been saved." & vbNewLine & "Are you sure you want to open a sequence?", MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "Open Sequence") = MsgBoxResult.No Then
                Exit Sub
            End If
        End If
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
            ' The path, saved text, setting and window title are updated only after the file has
            ' been read. A failed open goes to the Catch and leaves them as they were.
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

    ''' <summary>
    ''' With no current path, SaveSequenceAs asks for one first. If the user cancels, the path stays
    ''' empty and nothing is written.
    ''' </summary>
    Private Sub SaveSequence()
        If String.IsNullOrEmpty(strSequencePath) Then
            SaveSequenceAs()
        End If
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
                ' Clearing the path after a failed write makes the next Save ask for a new
                ' location.
                strSequencePath = String.Empty
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Sets the path and window title from the chosen file, then writes through SaveSequence.
    ''' </summary>
    Private Sub SaveSequenceAs()
        diaSave.Filter = "Sequence files (*.seq)|*.seq"
        If diaSave.ShowDialog() = DialogResult.OK Then
            strSequencePath = diaSave.FileName
            Me.Text = String.Format("{0} - SyvoTor", Path.GetFileNameWithoutExtension(strSequencePath))
            SaveSequence()
        End If
    End Sub

    ''' <summary>
    ''' Downloads the page and reads two meta tags, a version and a build. The update button is
    ''' shown when either differs from the deployed one. For example, deployed 2.3.145 is compared
    ''' with "2.3" and "145". Any exception, including one from reading the deployment version, is
    ''' only logged, and the button stays as it was.
    ''' </summary>
    Private Sub CheckForUpdates()
        Try
            Dim objWebRequest As WebRequest = WebRequest.Create("http://www.sequencer.example/download")
            Dim objResponseStream As Stream = objWebRequest.GetResponse.GetResponseStream
            Dim objMatch As Match
            ' Closing the reader closes the response stream, and with it the response.
            Using objStreamReader As StreamReader = New StreamReader(objResponseStream)
                objMatch = Regex.Match(objStreamReader.ReadToEnd, "<meta name=""current-software-version"" content=""(?<Version>[.0-9]+)"" />[^<]*?<meta name=""current-software-build"" content=""(?<Build>[.0-9]+)"" />")
            End Using
            If objMatch.Success Then
                Dim objVersion = ApplicationDeployment.CurrentDeployment.CurrentVersion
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
    ''' An empty strLogPath means logging is off. Each switch-on builds a new timestamped file name
    ''' in a folder under Documents. The trailing-backslash check avoids a doubled separator.
    ''' </summary>
    Private Sub ToggleLogging()
        If String.IsNullOrEmpty(strLogPath) Then
            If Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments).EndsWith("\") Then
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

    ''' <summary>
    ''' Every message goes to the debug output. It is appended to the log file only while logging is
    ''' on. The folder is created as needed, and write errors are swallowed so that logging never
    ''' interrupts the caller.
    ''' </summary>
    Private Sub Log(strMessage As String)
        Debug.Print(strMessage) ' Add newest line to the Immediate Window in the IDE
        If Not String.IsNullOrEmpty(strLogPath) Then
            Try
                Directory.CreateDirectory(Path.GetDirectoryName(strLogPath))
                Using objStreamWriter As StreamWriter = File.AppendText(strLogPath)
                    objStreamWriter.WriteLine(strMessage)
                End Using
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' VB's And binds tighter than Or, so this reads as (Mega and a Mega pin) or (Uno and an Uno
    ''' pin), and any other board gives False. Example: pin 9 is True on Uno, while pin 44 is True
    ''' only on Mega.
    ''' </summary>
    Public Function IsPWMPin(Pin As Int32) As Boolean
        Return (intBoard = enuBoardType.Mega) And (Pin <= 13 Or Pin = 44 Or Pin = 45 Or Pin = 46) Or _
                (intBoard = enuBoardType.Uno) And (Pin = 3 Or Pin = 5 Or Pin = 6 Or Pin = 9 Or Pin = 10 Or Pin = 11)
    End Function

End Class
