' A Windows Forms main window that edits a sequence script in a Scintilla editor and plays it on a
' board attached by serial port. One timer tick drives everything: it carries out the action held
' in intUserActionPending under objLock, then advances a state machine that runs Editing,
' PrePlayParsing, PrePlayConnecting and Playing, with a different timer interval for each state.
' SetVisibleCore does all startup work while the form is still hidden: the single-instance check,
' editor styling, version display, window bounds, opening a sequence and reading command-line
' switches. The status bar keeps the full message in its Tag and shows a shortened copy that fits
' beside the caret label.
Imports System.Deployment.Application
Imports System.IO
Imports System.Threading
Imports ScintillaNET

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Declarations and Enumerations"

    ''' <summary>
    ''' Firmware version quoted in the connection error message, which tells the user what the board
    ''' must be running.
    ''' </summary>
    Private Const strFirmwareVersion As String = "1.3"

    ' Define array of board types
    ' Must be lined up with enuBoardType
    Private strBoards As String() = {
        "Default",
        "Arduino/Genuino Mega",
        "Arduino/Genuino Uno"
    }

    ' Define timer wait
    Private Const intClockTimeEditing As Integer = 50
    ''' <summary>
    ''' Timer intervals in milliseconds; each tick assigns the one for the current state to
    ''' tmrClock.Interval before doing that state's work.
    ''' </summary>
    Private Const intClockTimePrePlayParsing As Integer = 50
    ''' <summary>
    ''' Each tick in PrePlayConnecting makes at most one connection attempt, so attempts are spaced
    ''' 300 ms apart.
    ''' </summary>
    Private Const intClockTimePrePlayConnecting As Integer = 300
    ''' <summary>
    ''' Each Playing tick plays at most one line through PlayCurrentLine, so 20 ms is the shortest
    ''' time between lines.
    ''' </summary>
    Private Const intClockTimePlaying As Integer = 20

    ' Line number margin and window sizing
    Private Const intLineNumberPadding As Integer = 2
    ''' <summary>
    ''' ResizeEnd snaps the window height to a multiple of this line height plus 17.
    ''' </summary>
    Private Const intLineHeight As Integer = 18
    ''' <summary>
    ''' 89 is 4 * 18 + 17, so the minimum height is itself a snapped height.
    ''' </summary>
    Private Const intMinimumHeight As Integer = 89

    ' Height the window was last snapped from by ResizeEnd
    Private intSnappedFromHeight As Integer = 0

    ' Lock object for multithreading
    Private objLock As New Object

    ' Thread synchronization
    ' Used to ensure only one instance of SyvoTor can be run at any given time
    Private objSingleInstanceMutex As Mutex

    ' Program state
    Private intProgramState As enuProgramState = enuProgramState.Editing

    ' Log path
    Private strLogPath As String = String.Empty

    ' Command line switches
    Private booSwitchAutoClose As Boolean = False
    ''' <summary>
    ''' These switches are set only in the Catch branch of startup, from arguments that follow the
    ''' sequence path on the command line.
    ''' </summary>
    Private booSwitchAutoPlay As Boolean = False
    ''' <summary>
    ''' Set by the /noconnect command-line argument.
    ''' </summary>
    Private booSwitchNoConnect As Boolean = False
    ''' <summary>
    ''' When set, closing the form leaves devices as they are instead of calling StopOrResetDevices.
    ''' </summary>
    Private booSwitchNoStop As Boolean = False
    ''' <summary>
    ''' Kept only if /autoplay and /autoclose are also given, so a hidden window always plays and
    ''' then closes.
    ''' </summary>
    Private booSwitchNoUI As Boolean = False

    ' User action
    Private intUserActionPending As enuUserAction = enuUserAction.None

    ' File path and last saved sequence
    Private strSequencePath As String = String.Empty
    ''' <summary>
    ''' Compared with the editor text on closing; any difference counts as unsaved changes and
    ''' triggers the confirmation prompt.
    ''' </summary>
    Private strSavedSequence As String = String.Empty

    ' Current line and caret position
    Private intCurrentLine As Integer = 0
    ''' <summary>
    ''' Digit count for the line number margin. With the default of 1 plus a padding of 2, the
    ''' margin is measured as wide as "999".
    ''' </summary>
    Private intCurrentLineNumberLength As Integer = 1
    ''' <summary>
    ''' Caret position captured when parsing succeeds and the state moves to connecting.
    ''' </summary>
    Private intCurrentPosition As Integer = 0

    ' Parsing and playing error flags
    Private booParsingError As Boolean = False
    ''' <summary>
    ''' The PrePlayParsing state reads booParsingError after ParseSequence; if it is set, the state
    ''' goes back to Editing instead of moving on to connecting.
    ''' </summary>
    Private booParsingErrorHighlighted As Boolean = False
    Private booPlayingError As Boolean = False

    ' Playing flags
    Private booPlayAll As Boolean = False
    ''' <summary>
    ''' Start sets booPlayAll, Step sets booPlayStep and Preview sets booPlayPreview. Continue sets
    ''' none of them, so it enters PrePlayParsing with all three as they were.
    ''' </summary>
    Private booPlayStep As Boolean = False
    Private booPlayPreview As Boolean = False

    ' Playing Sleep and WaitFor flags
    Private booWaiting As Boolean = False
    ''' <summary>
    ''' Cleared together with booPlaybackError when a run is about to start, so a new run never
    ''' inherits a wait.
    ''' </summary>
    Private datWaitStartTime As Date

    ' Playback error flags
    Private booPlaybackError As Boolean = False

    ' Keypress flags and queue
    Private booKeyDown As Boolean = False
    ''' <summary>
    ''' booKeyDown lets KeyDown queue only one key code per physical press; auto-repeat KeyDown
    ''' events are ignored until KeyUp clears the flag.
    ''' </summary>
    Private booKeypressHandled As Boolean = True
    Private arrKeysPressed As New Queue(Of Integer)

    ' Operands and results for calculator
    Private intReturnedValue As Integer = 0
    Private decOperandA As Decimal? = Nothing
    Private decOperandB As Decimal? = Nothing

    ' List of allowable script devices
    Private arrDevices As New List(Of Device)

    ' Array of commands in sequence
    Private arrCommands As New Dictionary(Of Integer, Command)

    ' Array of sequence labels
    Private arrLabelsName As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' The three label dictionaries share case-insensitive keys, so "Loop" and "loop" name the same
    ''' label in each.
    ''' </summary>
    Private arrLabelsType As New Dictionary(Of String, enuLabelType)(StringComparer.OrdinalIgnoreCase)
    Private arrLabelsLine As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

    ' Array of variables
    Private arrVariablesName As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Variable names are also case-insensitive; the name and value dictionaries share the same
    ''' key.
    ''' </summary>
    Private arrVariablesValue As New Dictionary(Of String, Decimal)(StringComparer.OrdinalIgnoreCase)

    ' Stack for return from Jump statements
    Private arrJumpStack As New Stack(Of Integer)

    ' Board type
    Private intBoard As enuBoardType = enuBoardType.Default

    ' Serial port for board connections
    Private WithEvents objSerialPort As New IO.Ports.SerialPort

    ' Serial port incoming buffer and semaphore
    Private strSerialPortReceivedLine As String = String.Empty
    Private booSerialPortLineReceived As Boolean = False

    ' Connection flags
    Private booConnected As Boolean = False
    ''' <summary>
    ''' Cleared before each connection attempt and checked after ConnectToSerialPort and after each
    ''' played line. When it is set, the sequence stops and the error names the board from
    ''' strBoards(intBoard).
    ''' </summary>
    Private booConnectionError As Boolean = False

    ' Connection attempts
    Private intConnectionAttempt As Integer = 0
    Private intConnectionPort As Integer = 0

    ' Display window
    Private objDisplay As New frmDisplay

    ' Program states, each with its own timer interval
    Public Enum enuProgramState
        ''' <summary>
        ''' Waiting for user edits. The caret line is reparsed when it changes.
        ''' </summary>
        Editing
        ''' <summary>
        ''' One parse pass before playback, which either returns to Editing or moves on to
        ''' connecting.
        ''' </summary>
        PrePlayParsing
        ''' <summary>
        ''' Retries the serial connection on each tick until the board is connected or an error
        ''' occurs.
        ''' </summary>
        PrePlayConnecting
        ''' <summary>
        ''' Plays one line per tick.
        ''' </summary>
        Playing
    End Enum

    ' Actions asked for by the user, carried out on the next clock tick
    Public Enum enuUserAction
        ''' <summary>
        ''' Reset after every tick, so each requested action runs only once.
        ''' </summary>
        None
        [New]
        Open
        Save
        SaveAs
        [Stop]
        Start
        [Continue]
        [Step]
        Preview
    End Enum

    ' Board types, lined up with strBoards
    Public Enum enuBoardType
        ''' <summary>
        ''' Each value is used as an index into strBoards; for example, Mega is 1, which gives
        ''' "Arduino/Genuino Mega".
        ''' </summary>
        [Default]
        Mega
        Uno
    End Enum

    ' Types of device that a Connect line connects
    Public Enum enuDeviceType
        Button
        LED
        MeccanoidLED
        MeccanoidServoLED
        MeccanoidServoMotor
        Motor
        Potentiometer
        Relay
        Solenoid
        StepperMotor
        Switch
        UltrasonicDistanceSensor
    End Enum

    ' Types of label: a Label is jumped to, a Subroutine is returned from
    Public Enum enuLabelType
        Label
        Subroutine
    End Enum

#End Region

#Region "Controls"

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents ssStatus As StatusStrip
    Friend WithEvents tsToolbar As ToolStrip
    Friend WithEvents btnNew As ToolStripButton
    Friend WithEvents btnOpen As ToolStripButton
    Friend WithEvents btnSave As ToolStripButton
    Friend WithEvents btnSaveAs As ToolStripButton
    Friend WithEvents diaOpen As OpenFileDialog
    Friend WithEvents diaSave As SaveFileDialog
    Friend WithEvents lblStatus As ToolStripStatusLabel

#End Region

#Region "Constructor"

    ''' <summary>
    ''' InitializeComponent builds the controls, so it must run before any handler or SetVisibleCore
    ''' touches them.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

#End Region

#Region "Clock"

    Private Sub tmrClock_Tick(sender As Object, e As EventArgs) Handles tmrClock.Tick

        ' The timer is stopped while the tick works, so slow steps such as file dialogs or
        ' connection attempts cannot overlap with the next tick. It is restarted at the end with
        ' the interval chosen for the state.
        tmrClock.Enabled = False

        ' Execute pending user action
        SyncLock objLock
            ' New and Open stop playback and reset devices before the sequence is replaced. Start,
            ' Continue, Step and Preview take effect only while editing, and each sets its mode
            ' flag and moves to PrePlayParsing.
            Select Case intUserActionPending
                Case enuUserAction.[New]
                    StopSequence()
                    StopOrResetDevices(True)
                    NewSequence()
                Case enuUserAction.Open
                    StopSequence()
                    StopOrResetDevices(True)
                    OpenSequence("")
                Case enuUserAction.Save
                    SaveSequence()
                Case enuUserAction.SaveAs
                    SaveSequenceAs()
                Case enuUserAction.[Stop]
                    StopSequence()
                Case enuUserAction.Start
                    If intProgramState = enuProgramState.Editing Then
                        booPlayAll = True
                        intProgramState = enuProgramState.PrePlayParsing
                    End If
                Case enuUserAction.[Continue]
                    If intProgramState = enuProgramState.Editing Then
                        intProgramState = enuProgramState.PrePlayParsing
                    End If
                Case enuUserAction.[Step]
                    If intProgramState = enuProgramState.Editing Then
                        booPlayStep = True
                        intProgramState = enuProgramState.PrePlayParsing
                    End If
                Case enuUserAction.Preview
                    If intProgramState = enuProgramState.Editing Then
                        booPlayPreview = True
                        intProgramState = enuProgramState.PrePlayParsing
                    End If
            End Select
        End SyncLock

        intUserActionPending = enuUserAction.None

        ' Process program state
        Select Case intProgramState
            Case enuProgramState.Editing
                tmrClock.Interval = intClockTimeEditing
                With sciSequence
                    If Not .CurrentLine = intCurrentLine And .SelectedText.Length = 0 Then
                        intCurrentLine = sciSequence.CurrentLine
                        lblCaretPosition.Text = String.Format("Line {0}, Column {1}", intCurrentLine + 1, .GetColumn(sciSequence.CurrentPosition) + 1)
                        UpdateStatusBar()
                        ParseSequence()
                    End If
                    ' The current line is reset to style 0 on every editing tick, which removes
                    ' colour styles 1–5 from the line being typed.
                    .StartStyling(.Lines(intCurrentLine).Position)
                    .SetStyling(.Lines(intCurrentLine).Text.Length, 0)
                End With

            Case enuProgramState.PrePlayParsing
                tmrClock.Interval = intClockTimePrePlayParsing
                ' The text is parsed again before playback, because it may have changed since the
                ' last caret-driven parse.
                ParseSequence()
                If booParsingError Then
                    intProgramState = enuProgramState.Editing
                Else
                    ' The position is saved, error and wait flags are cleared and the editor is
                    ' disabled, so the text cannot change while it plays.
                    intCurrentPosition = sciSequence.CurrentPosition
                    booPlaybackError = False
                    booWaiting = False
                    sciSequence.Enabled = False
                    intProgramState = enuProgramState.PrePlayConnecting
                End If

            Case enuProgramState.PrePlayConnecting
                tmrClock.Interval = intClockTimePrePlayConnecting
                ' Once booConnected is set, playback starts on the next tick. Until then each tick
                ' makes one attempt, and any error ends the run with a message.
                If booConnected Then
                    intProgramState = enuProgramState.Playing
                Else
                    booConnectionError = False
                    ConnectToSerialPort()
                    If booConnectionError Then
                        StopSequence()
                        UpdateStatusBar(String.Format("Error: An {0} running version {1} of the SyvoTor firmware must be plugged into a USB port", strBoards(intBoard), strFirmwareVersion))
                    End If
                End If

            Case enuProgramState.Playing
                tmrClock.Interval = intClockTimePlaying
                PlayCurrentLine()
                If booConnectionError Then
                    StopSequence()
                    UpdateStatusBar(String.Format("Error: An {0} running version {1} of the SyvoTor firmware must be plugged into a USB port", strBoards(intBoard), strFirmwareVersion))
                End If
        End Select

        tmrClock.Enabled = True

    End Sub

#End Region

#Region "Form Events"

    ''' <summary>
    ''' On the first call the window handle is created and value is forced to False, so all setup
    ''' below runs while the form is hidden. MyBase.Show at the end calls this method again; the
    ''' handle then exists and the form is visible, so setup is skipped.
    ''' </summary>
    Protected Overrides Sub SetVisibleCore(value As Boolean)

        If Not Me.IsHandleCreated Then
            CreateHandle()
            value = False
        End If

        MyBase.SetVisibleCore(value)

        If Not Me.Visible Then

            ' Allow only a single instance
            objSingleInstanceMutex = New Mutex(False, "SyvoTor")
            ' The named mutex is system-wide. WaitOne(0) checks ownership without blocking, and
            ' failure means another process holds it. The field keeps this process's mutex alive
            ' for as long as the process runs.
            If Not objSingleInstanceMutex.WaitOne(0, False) Then
                objSingleInstanceMutex.Close()
                objSingleInstanceMutex = Nothing
                MsgBox("SyvoTor is already running!", MsgBoxStyle.OkOnly)
                End
            End If

            ' Set up editor styles and indicators
            With sciSequence
                ' With the Null lexer, Scintilla applies no colouring of its own. Styles 1–5 are
                ' the colours applied by code, and indicators 8 (red squiggle) and 9 (green box)
                ' are drawn under the text.
                .Lexer = Lexer.Null
                .Styles(Style.Default).Font = "Consolas"
                .Styles(Style.Default).Size = 11
                .Styles(1).ForeColor = Color.Blue
                .Styles(2).ForeColor = Color.Gray
                .Styles(3).ForeColor = Color.DarkOrange
                .Styles(4).ForeColor = Color.Teal
                .Styles(5).ForeColor = Color.DarkRed
                .Indicators(9).Style = IndicatorStyle.StraightBox
                .Indicators(9).Under = True
                .Indicators(9).ForeColor = Color.Green
                .Indicators(9).OutlineAlpha = 50
                .Indicators(9).Alpha = 30
                .Indicators(8).Style = IndicatorStyle.Squiggle
                .Indicators(8).Under = True
                .Indicators(8).ForeColor = Color.Red
                .Indicators(8).OutlineAlpha = 50
                .Indicators(8).Alpha = 30
                ' The margin is as wide as a string of nines with intCurrentLineNumberLength plus
                ' 2 digits, measured in the line-number style.
                .Margins(0).Width = sciSequence.TextWidth(Style.LineNumber, StrDup(intCurrentLineNumberLength + intLineNumberPadding, "9"))
            End With

            ' Show version and check for updates
            If ApplicationDeployment.IsNetworkDeployed Then
                ' The update check runs on a background thread, so it never blocks the UI or keeps
                ' the process alive after the form closes.
                Dim objUpdateThread As Thread
                With ApplicationDeployment.CurrentDeployment.CurrentVersion
                    UpdateStatusBar(String.Format("Version {0}.{1}.{2} • Copyright © 2015–2018 Jane Doe • robotics-tools.example", .Major, .Minor, .Build))
                End With
                objUpdateThread = New Thread(AddressOf CheckForUpdates)
                objUpdateThread.IsBackground = True
                objUpdateThread.Start()
            Else
                UpdateStatusBar("Copyright © 2015–2018 Jane Doe • robotics-tools.example")
            End If

            ' Restore window position and size
            Me.Bounds = New Rectangle(CInt((Screen.PrimaryScreen.Bounds.Width - Me.Width) / 2), CInt((Screen.PrimaryScreen.Bounds.Height - Me.Height) / 2), My.Settings.WindowWidth, My.Settings.WindowHeight)
            If My.Settings.WindowIsMaximized Then WindowState = FormWindowState.Maximized

            ' Open sequence passed in, or the last sequence
            Try
                ' ActivationArguments is Nothing when the application is not activated through
                ' deployment; reading ActivationData then throws and the Catch branch handles
                ' ordinary command-line arguments. Any exception from OpenSequence or NewSequence
                ' in this block also lands there.
                If AppDomain.CurrentDomain.SetupInformation.ActivationArguments.ActivationData IsNot Nothing AndAlso AppDomain.CurrentDomain.SetupInformation.ActivationArguments.ActivationData.Count > 0 Then
                    OpenSequence(AppDomain.CurrentDomain.SetupInformation.ActivationArguments.ActivationData(0))
                ElseIf String.IsNullOrEmpty(My.Settings.LastSequencePath) Then
                    NewSequence()
                Else
                    OpenSequence(My.Settings.LastSequencePath)
                End If
            Catch ex As Exception
                ' The first argument is the sequence path, and switches are read only after it.
                ' For example, "demo.seq /noui /autoplay" sets AutoPlay but clears NoUI because
                ' /autoclose is missing.
                If My.Application.CommandLineArgs.Count > 0 Then
                    OpenSequence(My.Application.CommandLineArgs(0))
                    If My.Application.CommandLineArgs.Count > 1 Then
                        For intArg As Integer = 1 To My.Application.CommandLineArgs.Count - 1
                            Select Case My.Application.CommandLineArgs(intArg).Trim.ToLower
                                Case "/autoclose"
                                    booSwitchAutoClose = True
                                Case "/autoplay"
                                    booSwitchAutoPlay = True
                                Case "/noconnect"
                                    booSwitchNoConnect = True
                                Case "/nostop"
                                    booSwitchNoStop = True
                                Case "/noui"
                                    booSwitchNoUI = True
                            End Select
                        Next
                        booSwitchNoUI = booSwitchNoUI And booSwitchAutoPlay And booSwitchAutoClose
                    End If
                ElseIf String.IsNullOrEmpty(My.Settings.LastSequencePath) Then
                    NewSequence()
                Else
                    OpenSequence(My.Settings.LastSequencePath)
                End If
            End Try

            ' With /noui (and its required companions), the form never becomes visible while the
            ' sequence plays.
            If Not booSwitchNoUI Then MyBase.Show()
            If booSwitchAutoPlay Then StartAction()

        End If

    End Sub

    Private Sub frmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        ' The default button is No, so pressing Enter cancels the close and keeps the unsaved
        ' text.
        If sciSequence.Text <> strSavedSequence Then
            If MsgBox("The current sequence has not been saved." & vbCrLf & "Are you sure you want to close SyvoTor?", MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, "Close SyvoTor") = MsgBoxResult.No Then
                e.Cancel = True
                Exit Sub
            End If
        End If

        If Not booSwitchNoStop Then StopOrResetDevices(True)

        ' Width and height are stored only when the window is not maximized, so the next start
        ' restores the normal size, not the full-screen size.
        If WindowState = FormWindowState.Maximized Then
            My.Settings.WindowIsMaximized = True
        Else
            My.Settings.WindowIsMaximized = False
            My.Settings.WindowWidth = Me.Width
            My.Settings.WindowHeight = Me.Height
        End If

    End Sub

    Private Sub frmMain_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown

        Select Case e.KeyCode
            ' Escape stops playback, and F11 shows the display window owned by this form and
            ' toggles it between maximized and restored. Any other key is queued once per press
            ' and suppressed, so it does not reach the editor as a keystroke.
            Case Keys.ShiftKey, Keys.ControlKey, Keys.Menu
                ' Ignore modifier keys
            Case Keys.Escape
                StopAction()
            Case Keys.F11
                If Not objDisplay.Visible Then objDisplay.Show(Me)
                objDisplay.MaximizeRestore()
            Case Else
                If Not booKeyDown Then
                    arrKeysPressed.Enqueue(e.KeyCode)
                    e.SuppressKeyPress = True
                    booKeyDown = True
                End If
        End Select

    End Sub

    Private Sub frmMain_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        booKeyDown = False
    End Sub

    Private Sub frmMain_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        ' Shortens the stored message again to fit the new width.
        UpdateStatusBar()
    End Sub

    Private Sub frmMain_ResizeEnd(sender As Object, e As EventArgs) Handles Me.ResizeEnd
        ' The height snaps down to a whole number of 18-pixel lines plus 17. For example, 400
        ' becomes 22 * 18 + 17 = 413, and the result is never below intMinimumHeight (89).
        ' Under Mono ResizeEnd also follows the window manager's own resizes, so a height that it
        ' pushed back to, the one just snapped from, is kept, or snapping and refusing would loop.
        If Me.Height <> intSnappedFromHeight Then
            intSnappedFromHeight = Me.Height
            Me.Height = (Me.Height \ intLineHeight) * intLineHeight + 17
        End If
        If Me.Height < intMinimumHeight Then Me.Height = intMinimumHeight
        UpdateStatusBar()
    End Sub

    Private Sub frmMain_DragDrop(sender As Object, e As DragEventArgs) Handles Me.DragDrop
        ' DragEnter allows Copy only for a single .seq file, so the first entry is that file.
        Dim arrFiles As String() = CType(e.Data.GetData(DataFormats.FileDrop), String())
        OpenSequence(arrFiles(0))
    End Sub

    Private Sub frmMain_DragEnter(sender As Object, e As DragEventArgs) Handles Me.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim arrFiles As String() = CType(e.Data.GetData(DataFormats.FileDrop), String())
            ' The extension is compared in lower case, so ".SEQ" is accepted too.
            If arrFiles.Length = 1 AndAlso Path.GetExtension(arrFiles(0)).ToLower = ".seq" Then
                e.Effect = DragDropEffects.Copy
            Else
                e.Effect = DragDropEffects.None
            End If
        End If
    End Sub

#End Region

#Region "Status Bar"

    Private Sub UpdateStatusBar(Optional strMessage As String = "")

        ' Called with no message, the method re-fits the last full message kept in lblStatus.Tag.
        ' This lets resize and caret updates re-shorten it without knowing its text.
        If String.IsNullOrEmpty(strMessage) Then
            strMessage = CStr(lblStatus.Tag)
        Else
            lblStatus.Tag = strMessage
        End If

        ' Shorten message to fit status bar
        Do While Not String.IsNullOrEmpty(strMessage) And TextRenderer.MeasureText(strMessage, lblStatus.Font).Width > ssStatus.Width - TextRenderer.MeasureText(lblCaretPosition.Text, lblCaretPosition.Font).Width - 40
            strMessage = strMessage.Substring(0, strMessage.Length - 1)
        Loop

        ' A shortened message gets "..." and its full text in the tooltip; a message that fits
        ' clears the tooltip.
        If strMessage <> lblStatus.Tag Then
            strMessage = String.Format("{0}...", strMessage)
            lblStatus.ToolTipText = CStr(lblStatus.Tag)
        Else
            lblStatus.ToolTipText = String.Empty
        End If

        lblStatus.Text = strMessage

    End Sub

#End Region

#Region "Toolbar Buttons"

    Private Sub btnNew_Click(sender As Object, e As EventArgs) Handles btnNew.Click
        NewAction()
    End Sub

    Private Sub btnOpen_Click(sender As Object, e As EventArgs) Handles btnOpen.Click
        OpenAction()
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        SaveAction()
    End Sub

    Private Sub btnSaveAs_Click(sender As Object, e As EventArgs) Handles btnSaveAs.Click
        SaveAsAction()
    End Sub

    Private Sub btnStop_Click(sender As Object, e As EventArgs) Handles btnStop.Click
        StopAction()
    End Sub

    Private Sub btnStart_Click(sender As Object, e As EventArgs) Handles btnStart.Click
        StartAction()
    End Sub

    Private Sub btnContinue_Click(sender As Object, e As EventArgs) Handles btnContinue.Click
        ContinueAction()
    End Sub

    Private Sub btnStep_Click(sender As Object, e As EventArgs) Handles btnStep.Click
        StepAction()
    End Sub

    Private Sub btnPreview_Click(sender As Object, e As EventArgs) Handles btnPreview.Click
        PreviewAction()
    End Sub

    Private Sub btnLog_Click(sender As Object, e As EventArgs) Handles btnLog.Click
        Try
            Cursor = Cursors.AppStarting
            ' Opens the log path with the shell's default handler; any failure is ignored, and
            ' Finally always restores the cursor.
            Process.Start(strLogPath)
        Catch ex As Exception
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub btnUpdate_Click(sender As Object, e As EventArgs) Handles btnUpdate.Click
        Try
            Cursor = Cursors.AppStarting
            ' Opens the download page in the default browser; a failure is ignored and the cursor
            ' is restored.
            Process.Start("http://robotics-tools.example/download")
        Catch ex As Exception
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

#End Region

End Class
