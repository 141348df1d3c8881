' Keeps a screen-sized off-screen bitmap of drawing objects and shows it in a window. When the
' window is normal, the bitmap is scaled down into a small floating preview that keeps the
' screen's aspect ratio; when maximized, it is painted at full size. Callers fill DisplayObjects
' and call RefreshDisplay. Each object's coordinates are centred on the screen's middle with Y
' pointing up, and they are converted to bitmap pixels only at draw time. Dragging and
' corner-resizing use a global mouse hook that is attached on mouse down and disposed when the
' drag ends.
Imports System.Drawing.Drawing2D
Imports Gma.System.MouseKeyHook

Public Class frmDisplay

    ''' <summary>
    ''' One drawable item. Point1 and Point2 use centred, Y-up coordinates. Size is used unchanged
    ''' for circles and rectangles, so after conversion Point1 is their top-left corner.
    ''' </summary>
    Public Structure DisplayObject
        Dim Type As enuObjectType
        Dim StrokeThickness As Integer
        Dim StrokeColour As Color
        Dim FillColour As Color
        Dim FontColour As Color
        Dim FontSize As Integer
        Dim FontName As String
        Dim Text As String
        Dim ClearPoint As Point
        Dim Point1 As Point
        Dim Point2 As Point
        Dim Size As Size
    End Structure
    Public Enum enuObjectType
        Circle
        Line
        Rectangle
        Writing
    End Enum

    ''' <summary>
    ''' Starting and minimum width of the floating window in pixels. Height comes from the aspect
    ''' ratio, e.g. 400 / (1920/1080 ≈ 1.778) = 225.
    ''' </summary>
    Private Const intInitialWindowWidth As Integer = 400
    Private Const intInitialWindowPositionOffsetX As Integer = 40
    Private Const intInitialWindowPositionOffsetY As Integer = 62
    ''' <summary>
    ''' Side of the square hot spot at the bottom-right corner where a press starts a resize instead
    ''' of a move.
    ''' </summary>
    Private Const intResizeControlTargetWidth As Integer = 10

    ''' <summary>
    ''' Assigned only while a button is held on the window. Assigning Hook.GlobalEvents wires the
    ''' MouseMove handler through WithEvents, so moves keep arriving even outside the form.
    ''' </summary>
    Private WithEvents objGlobalHook As IKeyboardMouseEvents

    ''' <summary>
    ''' Bitmap the size of the full screen that every object is drawn into. objGraphics draws into
    ''' it, and SetupDisplay replaces both together.
    ''' </summary>
    Private objBitmap As Bitmap
    Private objGraphics As Graphics
    Private booPointerShown As Boolean = True
    Private pntPointerPosition As Point
    Private booMouseResizing As Boolean = False
    Private booMouseDown As Boolean = False
    ''' <summary>
    ''' For a move, this is the press position inside the window; for a resize, it is the distance
    ''' from the press to the right and bottom edges.
    ''' </summary>
    Private pntMouseOffset As Point
    ''' <summary>
    ''' Half the screen size, so that (0,0) lands at the bitmap centre; e.g. on 1920x1080, (100, 50)
    ''' maps to (1060, 490).
    ''' </summary>
    Private pntOriginOffset As Point
    ''' <summary>
    ''' Starts at 0x0 so the first SetupDisplay call always sees a change and builds the bitmap.
    ''' </summary>
    Private sizScreenSize As Size = New Size(0, 0)
    Private sngAspectRatio As Single
    Private booFirstTimeVisible As Boolean = True

    Public DisplayObjects As New List(Of DisplayObject)
    Public DisplayBackgroundColour As Color
    Public DisplayStrokeThickness As Integer
    Public DisplayStrokeColour As Color
    Public DisplayFillColour As Color
    Public DisplayFontColour As Color
    Public DisplayFontSize As Integer
    Public DisplayFontName As String

    ''' <summary>
    ''' ResetDisplay must run first, because SetupDisplay ends with a full refresh that reads the
    ''' background colour and the object list.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ResetDisplay()
        SetupDisplay(Screen.PrimaryScreen)
    End Sub

    Private Sub frmDisplay_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        ' Normal state shrinks the full-screen bitmap into the window with bicubic filtering and a
        ' one-pixel frame. Maximized, the window matches the screen, so the bitmap is copied 1:1.
        If Me.WindowState = FormWindowState.Normal Then
            e.Graphics.InterpolationMode = InterpolationMode.HighQualityBicubic
            e.Graphics.DrawImage(objBitmap, New Rectangle(0, 0, Me.Width - 1, Me.Height - 1), 0, 0, sizScreenSize.Width, sizScreenSize.Height, GraphicsUnit.Pixel)
            e.Graphics.DrawRectangle(SystemPens.ControlDark, New Rectangle(0, 0, Me.Width - 1, Me.Height - 1))
        Else
            e.Graphics.DrawImage(objBitmap, 0, 0)
        End If
    End Sub

    Private Sub frmDisplay_VisibleChanged() Handles Me.VisibleChanged
        ' Only the first showing places the window near frmMain's bottom-right corner at 400 wide.
        ' Later shows keep the position the user left it in.
        If booFirstTimeVisible Then
            booFirstTimeVisible = False
            Me.Bounds = New Rectangle(frmMain.Left + frmMain.Width - intInitialWindowWidth - intInitialWindowPositionOffsetX, frmMain.Top + frmMain.Height - (intInitialWindowWidth / sngAspectRatio) - intInitialWindowPositionOffsetY, intInitialWindowWidth, (intInitialWindowWidth / sngAspectRatio))
        End If
    End Sub

    Private Sub frmDisplay_GotFocus(sender As Object, e As EventArgs) Handles Me.GotFocus
        ' Focus goes back to frmMain whenever this window takes it, so keys always reach frmMain.
        frmMain.Focus()
    End Sub

    Private Sub frmDisplay_DoubleClick(sender As Object, e As MouseEventArgs) Handles Me.DoubleClick
        MaximizeRestore()
    End Sub

    Private Sub frmDisplay_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        frmMain.Activate()
        If Me.WindowState = FormWindowState.Normal Then
            ' A press within the last 10 pixels of both width and height counts as the resize
            ' grip. The stored offset keeps the same gap between pointer and corner while
            ' resizing.
            If (e.X > Me.Width - intResizeControlTargetWidth And e.Y > Me.Height - intResizeControlTargetWidth) Then
                booMouseResizing = True
                pntMouseOffset = New Point(Me.Width - e.X, Me.Height - e.Y)
            Else
                booMouseResizing = False
                pntMouseOffset = New Point(e.X, e.Y)
            End If
            booMouseDown = True
            ' The hook lives only while the button is down; each path that ends the drag clears
            ' booMouseDown and disposes it.
            objGlobalHook = Hook.GlobalEvents
        End If
    End Sub

    Private Sub frmDisplay_MouseEnter(sender As Object, e As EventArgs) Handles Me.MouseEnter
        ' If the pointer crosses the window edge mid-drag, the drag ends here, for example when
        ' resize clamping stops the window from following the pointer.
        If booMouseDown Then
            booMouseDown = False
            objGlobalHook.Dispose()
        End If
        picMaximizeRestore.Visible = True
        picClose.Visible = True
    End Sub

    Private Sub frmDisplay_MouseLeave(sender As Object, e As EventArgs) Handles Me.MouseLeave
        If booMouseDown Then
            booMouseDown = False
            objGlobalHook.Dispose()
        End If
        picMaximizeRestore.Visible = False
        picClose.Visible = False
        ' Stops the auto-hide timer so the pointer and buttons are not hidden after the pointer
        ' has gone elsewhere.
        tmrPointer.Enabled = False
    End Sub

    Private Sub frmDisplay_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        If Me.WindowState = FormWindowState.Normal Then
            If Not booMouseDown Then
                ' The cursor shape changes only when no drag is running, so the resize cursor
                ' stays for the whole resize.
                If (e.X > Me.Width - intResizeControlTargetWidth And e.Y > Me.Height - intResizeControlTargetWidth) Then Me.Cursor = Cursors.SizeNWSE Else Me.Cursor = Cursors.Default
            End If
        Else
            ' While maximized, real movement shows the pointer and buttons and restarts the timer
            ' by disabling and then enabling it. They hide again only after the pointer rests for
            ' a full interval, and the equality check ignores repeat events at the same spot.
            If pntPointerPosition <> e.Location Then
                ShowPointer()
                picMaximizeRestore.Visible = True
                picClose.Visible = True
                tmrPointer.Enabled = False
                tmrPointer.Enabled = True
            End If
            pntPointerPosition = e.Location
        End If
    End Sub

    Private Sub frmDisplay_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
        frmMain.Activate()
        ' Anything right of a button's left edge and above its bottom counts as a hit on that
        ' button. Close is tested first, since its area lies inside maximize-restore's area when
        ' it sits to the right.
        If e.X >= picClose.Left And e.Y < picClose.Top + picClose.Height Then
            ShowPointer()
            Me.Hide()
        ElseIf e.X >= picMaximizeRestore.Left And e.Y < picMaximizeRestore.Top + picMaximizeRestore.Height Then
            MaximizeRestore()
        End If
        ' The drag ends with the button's release, over the buttons too.
        If booMouseDown Then
            booMouseDown = False
            objGlobalHook.Dispose()
        End If
    End Sub

    Private Sub objGlobalHook_MouseMove(sender As Object, e As MouseEventArgs) Handles objGlobalHook.MouseMove
        If Me.WindowState = FormWindowState.Normal And booMouseDown Then
            If booMouseResizing Then
                ' New width is the pointer's screen X minus the window's left plus the stored gap,
                ' and height is width divided by the aspect ratio. Width is clamped between 400
                ' and the screen width. Example: left 100, pointer 600, gap 5 gives 505 wide and,
                ' on 16:9, 284 high.
                If e.X - Me.Left + pntMouseOffset.X < intInitialWindowWidth Then
                    If Me.Width > intInitialWindowWidth Then
                        Me.Bounds = New Rectangle(Me.Left, Me.Top, intInitialWindowWidth, (intInitialWindowWidth / sngAspectRatio))
                        Me.Refresh()
                    End If
                ElseIf e.X - Me.Left + pntMouseOffset.X > sizScreenSize.Width Then
                    If Me.Width < sizScreenSize.Width Then
                        Me.Bounds = New Rectangle(Me.Left, Me.Top, sizScreenSize.Width, sizScreenSize.Width / sngAspectRatio)
                        Me.Refresh()
                    End If
                Else
                    Me.Bounds = New Rectangle(Me.Left, Me.Top, e.X - Me.Left + pntMouseOffset.X, (e.X - Me.Left + pntMouseOffset.X) / sngAspectRatio)
                    Me.Refresh()
                End If
            Else
                ' Places the window's top-left at the pointer minus the press offset, so the
                ' grabbed point stays under the pointer.
                Me.Left = e.X - pntMouseOffset.X
                Me.Top = e.Y - pntMouseOffset.Y
            End If
        End If
    End Sub

    ''' <summary>
    ''' booPointerShown keeps Cursor.Show and Cursor.Hide paired. Windows counts these calls, so
    ''' unbalanced ones would leave the pointer hidden.
    ''' </summary>
    Public Sub ShowPointer()
        If Not booPointerShown Then
            booPointerShown = True
            Cursor.Show()
        End If
    End Sub

    Public Sub HidePointer()
        If booPointerShown Then
            booPointerShown = False
            Cursor.Hide()
        End If
    End Sub

    Private Sub tmrPointer_Tick(sender As Object, e As EventArgs) Handles tmrPointer.Tick
        ' Fires once after a still interval. When maximized, it hides the pointer and buttons,
        ' then disables itself until movement restarts it.
        If Me.WindowState = FormWindowState.Maximized Then
            If booPointerShown Then
                booPointerShown = False
                Cursor.Hide()
            End If
            picMaximizeRestore.Visible = False
            picClose.Visible = False
        End If
        tmrPointer.Enabled = False
    End Sub

    ''' <summary>
    ''' Maximizing first rebuilds the bitmap for the screen holding the window, so the 1:1 paint
    ''' fills it. Restoring can leave the normal size larger than that screen, so width and then
    ''' height are capped while keeping the aspect ratio.
    ''' </summary>
    Public Sub MaximizeRestore()
        If Me.WindowState = FormWindowState.Maximized Then
            Me.WindowState = FormWindowState.Normal
            If Me.Width > sizScreenSize.Width Then
                Me.Bounds = New Rectangle(Me.Left, Me.Top, sizScreenSize.Width, sizScreenSize.Width / sngAspectRatio)
                Me.Refresh()
            End If
            If Me.Height > sizScreenSize.Height Then
                Me.Bounds = New Rectangle(Me.Left, Me.Top, sizScreenSize.Height * sngAspectRatio, sizScreenSize.Height)
                Me.Refresh()
            End If
        Else
            SetupDisplay(Screen.FromControl(Me))
            Me.WindowState = FormWindowState.Maximized
        End If
        ' The buttons show only if the pointer is inside the window after the change. Restarting
        ' the timer lets them auto-hide again when maximized.
        If Me.PointToClient(MousePosition).X > 0 And Me.PointToClient(MousePosition).X < Me.Width And Me.PointToClient(MousePosition).Y > 0 And Me.PointToClient(MousePosition).Y < Me.Height Then
            picMaximizeRestore.Visible = True
            picClose.Visible = True
        Else
            picMaximizeRestore.Visible = False
            picClose.Visible = False
        End If
        tmrPointer.Enabled = False
        tmrPointer.Enabled = True
        ShowPointer()
        frmMain.Activate()
        Me.Refresh()
    End Sub

    Private Sub picClose_Click(sender As Object, e As MouseEventArgs) Handles picClose.Click
        ShowPointer()
        Me.Hide()
    End Sub

    Private Sub picMaximizeRestore_Click(sender As Object, e As MouseEventArgs) Handles picMaximizeRestore.Click
        MaximizeRestore()
    End Sub

    Private Sub SetupDisplay(ByVal objScreen As Screen)
        ' Nothing happens when the screen size is unchanged, so re-maximizing on the same monitor
        ' keeps the current bitmap. Otherwise a blank bitmap replaces the old one, the graphics
        ' object is disposed before its bitmap, and every object is redrawn.
        If Not objScreen.Bounds.Width = sizScreenSize.Width Or Not objScreen.Bounds.Height = sizScreenSize.Height Then
            sizScreenSize = New Size(objScreen.Bounds.Width, objScreen.Bounds.Height)
            ' Width over height, e.g. 1920/1080 ≈ 1.778; the window height is matched to it
            ' immediately.
            sngAspectRatio = sizScreenSize.Width / sizScreenSize.Height
            pntOriginOffset = New Point(sizScreenSize.Width / 2, sizScreenSize.Height / 2)
            Me.Height = Me.Width / sngAspectRatio
            If objGraphics IsNot Nothing Then objGraphics.Dispose()
            If objBitmap IsNot Nothing Then objBitmap.Dispose()
            objBitmap = New Bitmap(sizScreenSize.Width, sizScreenSize.Height)
            objGraphics = Graphics.FromImage(objBitmap)
            RefreshDisplay(True)
        End If
    End Sub

    ''' <summary>
    ''' Clears the list and restores the Display defaults without redrawing. RefreshDisplay itself
    ''' reads only DisplayBackgroundColour from these, so a later full refresh is needed to blank
    ''' the bitmap.
    ''' </summary>
    Public Sub ResetDisplay()
        DisplayObjects.Clear()
        DisplayBackgroundColour = Color.White
        DisplayStrokeColour = Color.Black
        DisplayFillColour = Color.Transparent
        DisplayStrokeThickness = 1
        DisplayFontColour = Color.Black
        DisplayFontSize = 15
        DisplayFontName = FontFamily.GenericSansSerif.Name
    End Sub

    Public Sub RefreshDisplay(ByVal FullRefresh As Boolean)
        Dim intStart As Integer
        ' A full refresh paints the background and redraws the whole list. Otherwise only the last
        ' object is drawn over the existing pixels, which suits a call made just after appending
        ' one object.
        If FullRefresh Then
            'clear display and redraw all objects
            BackColor = DisplayBackgroundColour
            Using objBackgroundBrush As New SolidBrush(DisplayBackgroundColour)
                objGraphics.FillRectangle(objBackgroundBrush, New Rectangle(0, 0, objBitmap.Width, objBitmap.Height))
            End Using
            intStart = 0
        Else
            'draw new objects only
            intStart = DisplayObjects.Count - 1
        End If
        Dim intEnd As Integer = DisplayObjects.Count - 1
        ' On an empty list a partial refresh would start at index -1, so drawing is skipped and
        ' only the window repaint runs.
        If intEnd >= 0 Then
            Dim objDO As DisplayObject
            For i As Integer = intStart To intEnd
                objDO = DisplayObjects(i)
                ' DisplayObject is a structure, so objDO is a copy. Converting its points here
                ' leaves the stored coordinates intact, so repeated refreshes do not shift
                ' objects.
                With objDO
                    Dim objPen As New Pen(.StrokeColour, .StrokeThickness)
                    objPen.StartCap = LineCap.Round
                    objPen.EndCap = LineCap.Round
                    Dim objBrush As New SolidBrush(.FillColour)
                    ' X is shifted right by half the screen width, and Y is flipped around half
                    ' the height.
                    .Point1 = New Point(.Point1.X + pntOriginOffset.X, pntOriginOffset.Y - .Point1.Y)
                    .Point2 = New Point(.Point2.X + pntOriginOffset.X, pntOriginOffset.Y - .Point2.Y)
                    Select Case .Type
                        Case enuObjectType.Circle
                            objGraphics.SmoothingMode = SmoothingMode.AntiAlias
                            objPen.Alignment = PenAlignment.Center
                            ' When a stroke thicker than 1 is visible, the fill rectangle is moved
                            ' in by one pixel on each side before the stroke is drawn over it.
                            If Not .FillColour = Color.Transparent Then
                                Dim pnt As Point = .Point1
                                Dim siz As Size = .Size
                                'fix to avoid overlap with stroke
                                If Not .StrokeColour = Color.Transparent And .StrokeThickness > 1 Then
                                    pnt = New Point(pnt.X + 1, pnt.Y + 1)
                                    siz = New Size(siz.Width - 2, siz.Height - 2)
                                End If
                                objGraphics.FillEllipse(objBrush, New Rectangle(pnt, siz))

                                'Fix to avoid white pixel gap when AA and fill = ON but stroke = OFF
                                If .StrokeColour = Color.Transparent Or .StrokeThickness = 0 Then
                                    objPen.Color = objBrush.Color
                                    objPen.Width = 1
                                    objGraphics.DrawEllipse(objPen, New Rectangle(.Point1, .Size))
                                End If
                            End If
                            If Not .StrokeColour = Color.Transparent And .StrokeThickness > 0 Then objGraphics.DrawEllipse(objPen, New Rectangle(.Point1, .Size))
                        Case enuObjectType.Line
                            If Not .StrokeColour = Color.Transparent And .StrokeThickness > 0 Then
                                objGraphics.SmoothingMode = SmoothingMode.AntiAlias
                                objPen.Alignment = PenAlignment.Center
                                objGraphics.DrawLine(objPen, .Point1, .Point2)
                            End If
                        Case enuObjectType.Rectangle
                            objGraphics.SmoothingMode = SmoothingMode.None
                            objPen.Alignment = PenAlignment.Inset
                            If Not .FillColour = Color.Transparent Then objGraphics.FillRectangle(objBrush, New Rectangle(.Point1, .Size))
                            ' With a one-pixel pen, DrawRectangle covers width + 1 pixels, so the
                            ' size is reduced by one to match the fill; a 50x30 fill gets a 49x29
                            ' outline rectangle.
                            If Not .StrokeColour = Color.Transparent And .StrokeThickness = 1 Then .Size = New Size(.Size.Width - 1, .Size.Height - 1)
                            If Not .StrokeColour = Color.Transparent And .StrokeThickness > 0 Then objGraphics.DrawRectangle(objPen, New Rectangle(.Point1, .Size))
                        Case enuObjectType.Writing
                            ' Text is drawn only when the stroke colour is not transparent. Its
                            ' colour comes from FontColour, and Point1 is its top-left corner.
                            If Not .StrokeColour = Color.Transparent Then
                                Using objFont As New Font(.FontName, .FontSize, FontStyle.Regular), objFontBrush As New SolidBrush(.FontColour)
                                    objGraphics.DrawString(.Text, objFont, objFontBrush, .Point1)
                                End Using
                            End If
                    End Select
                    objPen.Dispose()
                    objBrush.Dispose()
                End With
            Next
        End If

        ' Repaints the window so frmDisplay_Paint copies the updated bitmap onto it.
        Me.Refresh()
    End Sub


End Class
