' Stand-in for the ScintillaNET editor control (jacobslusser.ScintillaNET), which NuGet does not
' serve here and which needs the Windows Scintilla DLL. It holds only the members that SyvoTor
' calls and does their work on a RichTextBox: style colours are painted on the text, indicators
' are shown as an underline (squiggle) or a background (box), margin 0 shows the line numbers,
' and styling and indicators never move the caret or the selection.
Namespace ScintillaNET

    Public Enum Lexer
        Container = 0
        Null = 1
    End Enum

    Public Enum IndicatorStyle
        Plain = 0
        Squiggle = 1
        StraightBox = 8
    End Enum

    Public Class Style
        Public Const [Default] As Integer = 32
        Public Const LineNumber As Integer = 33

        Friend Owner As Scintilla
        Friend Index As Integer
        Private strFont As String = "Courier New"
        Private sngSize As Single = 10
        Public ForeColor As Color = Color.Black

        Public Property Font As String
            Get
                Return strFont
            End Get
            Set(value As String)
                strFont = value
                Owner.StyleChanged(Me)
            End Set
        End Property

        Public Property Size As Single
            Get
                Return sngSize
            End Get
            Set(value As Single)
                sngSize = value
                Owner.StyleChanged(Me)
            End Set
        End Property

        Friend Function GetFont() As Font
            Return New Font(strFont, sngSize)
        End Function
    End Class

    Public Class Indicator
        Public Style As IndicatorStyle = IndicatorStyle.Plain
        Public Under As Boolean
        Public ForeColor As Color = Color.Green
        Public OutlineAlpha As Integer = 255
        Public Alpha As Integer = 30
    End Class

    Public Class Margin
        Friend Owner As Scintilla
        Private intWidth As Integer

        Public Property Width As Integer
            Get
                Return intWidth
            End Get
            Set(value As Integer)
                intWidth = value
                Owner.MarginChanged()
            End Set
        End Property
    End Class

    Public Class Line
        Public ReadOnly Position As Integer
        Public ReadOnly Text As String

        Friend Sub New(intPosition As Integer, strText As String)
            Position = intPosition
            Text = strText
        End Sub

        ''' <summary>The line's length with its line end, as Text holds it.</summary>
        Public ReadOnly Property Length As Integer
            Get
                Return Text.Length
            End Get
        End Property
    End Class

    Public Class LineCollection
        Private ReadOnly objOwner As Scintilla

        Friend Sub New(objScintilla As Scintilla)
            objOwner = objScintilla
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return objOwner.Text.Split(ChrW(10)).Length
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Line
            Get
                Dim arrLines = objOwner.Text.Split(ChrW(10))
                Dim intPosition = 0
                For i = 0 To index - 1
                    intPosition += arrLines(i).Length + 1
                Next
                Return New Line(intPosition, arrLines(index) & If(index < arrLines.Length - 1, vbLf, ""))
            End Get
        End Property
    End Class

    Public Class Scintilla
        Inherits RichTextBox

        Private ReadOnly arrStyles As New Dictionary(Of Integer, Style)
        Private ReadOnly arrIndicators As New Dictionary(Of Integer, Indicator)
        Private ReadOnly arrMargins As New Dictionary(Of Integer, Margin)
        Private ReadOnly pnlMargin As New Panel With {.Dock = DockStyle.Left, .Width = 0, .BackColor = SystemColors.Control}
        Private intStylingPosition As Integer
        Private ReadOnly arrHiddenFormats As New List(Of KeyValuePair(Of String, Action))

        ''' <summary>
        ''' Lexer is only kept; no StyleNeeded event comes of it, whereas Scintilla with
        ''' Lexer.Container asks the program to style text as it comes into view.
        ''' </summary>
        Public Lexer As Lexer = Lexer.Container
        ''' <summary>
        ''' UseTabs is only kept; Tab always types a tab here, whereas Scintilla with UseTabs False
        ''' indents with spaces.
        ''' </summary>
        Public UseTabs As Boolean = True
        Public IndicatorCurrent As Integer

        Public Sub New()
            Multiline = True
            WordWrap = False
            DetectUrls = False
            HideSelection = False
            AcceptsTab = True
            ' A colour of its own keeps the background white while disabled, as Scintilla's is.
            BackColor = SystemColors.Window
            AddHandler pnlMargin.Paint, AddressOf pnlMargin_Paint
        End Sub

        Public Property HScrollBar As Boolean
            Get
                Return ScrollBars = RichTextBoxScrollBars.Both
            End Get
            Set(value As Boolean)
                ScrollBars = If(value, RichTextBoxScrollBars.Both, RichTextBoxScrollBars.Vertical)
            End Set
        End Property

        Public ReadOnly Property Styles As Dictionary(Of Integer, Style)
            Get
                ' Only styles 0 to 5, Default and LineNumber exist; any other index throws
                ' KeyNotFoundException, whereas ScintillaNET gives every style from 0 to 255.
                For Each intIndex In {0, 1, 2, 3, 4, 5, Style.Default, Style.LineNumber}
                    If Not arrStyles.ContainsKey(intIndex) Then arrStyles(intIndex) = New Style With {.Owner = Me, .Index = intIndex}
                Next
                Return arrStyles
            End Get
        End Property

        Public ReadOnly Property Indicators(index As Integer) As Indicator
            Get
                If Not arrIndicators.ContainsKey(index) Then arrIndicators(index) = New Indicator
                Return arrIndicators(index)
            End Get
        End Property

        Public ReadOnly Property Margins(index As Integer) As Margin
            Get
                If Not arrMargins.ContainsKey(index) Then arrMargins(index) = New Margin With {.Owner = Me}
                Return arrMargins(index)
            End Get
        End Property

        Public Shadows ReadOnly Property Lines As LineCollection
            Get
                Return New LineCollection(Me)
            End Get
        End Property

        Public ReadOnly Property CurrentPosition As Integer
            Get
                ' The caret is taken as SelectionStart, whereas Scintilla's CurrentPosition is the
                ' caret, which is the selection's end after selecting forwards.
                Return SelectionStart
            End Get
        End Property

        Public ReadOnly Property CurrentLine As Integer
            Get
                Return LineFromPosition(SelectionStart)
            End Get
        End Property

        Public Property SelectionEnd As Integer
            Get
                ' Mono's SelectionLength counts a line end twice; the selected text does not.
                Return SelectionStart + SelectedText.Length
            End Get
            Set(value As Integer)
                If value < SelectionStart Then SelectionStart = value
                SelectionLength = value - SelectionStart
            End Set
        End Property

        Public Function LineFromPosition(position As Integer) As Integer
            Return Text.Substring(0, Math.Min(Math.Max(position, 0), TextLength)).Split(ChrW(10)).Length - 1
        End Function

        Public Function GetColumn(position As Integer) As Integer
            ' Columns count characters here; Scintilla's GetColumn counts a tab as reaching the
            ' next tab stop.
            Return position - Lines(LineFromPosition(position)).Position
        End Function

        Public Sub ScrollCaret()
            ScrollToCaret()
        End Sub

        Public Function TextWidth(style As Integer, text As String) As Integer
            Return TextRenderer.MeasureText(text, Styles(style).GetFont()).Width
        End Function

        Public Sub InsertText(position As Integer, text As String)
            Dim intStart = SelectionStart, intLength = SelectedText.Length
            [Select](position, 0)
            SelectedText = text
            If intStart >= position Then intStart += text.Length Else If intStart + intLength > position Then intLength += text.Length
            [Select](intStart, intLength)
        End Sub

        Public Sub DeleteRange(position As Integer, length As Integer)
            Dim intStart = SelectionStart, intEnd = SelectionEnd
            [Select](position, length)
            SelectedText = String.Empty
            If intStart > position Then intStart = Math.Max(position, intStart - length)
            If intEnd > position Then intEnd = Math.Max(position, intEnd - length)
            [Select](intStart, intEnd - intStart)
        End Sub

        Public Sub StartStyling(position As Integer)
            intStylingPosition = position
        End Sub

        Public Sub SetStyling(length As Integer, style As Integer)
            ' Only ForeColor is painted; Font and Size act only through Style.Default, which sets
            ' the whole control's font, whereas each Scintilla style has its own.
            Dim objColour = Styles(style).ForeColor
            OnRange(intStylingPosition, length, "colour", Sub() SelectionColor = objColour)
            intStylingPosition += length
        End Sub

        Public Sub IndicatorFillRange(position As Integer, length As Integer)
            ShowIndicator(position, length, True)
        End Sub

        Public Sub IndicatorClearRange(position As Integer, length As Integer)
            ShowIndicator(position, length, False)
        End Sub

        Private Sub ShowIndicator(position As Integer, length As Integer, booShown As Boolean)
            Dim objIndicator = Indicators(IndicatorCurrent)
            ' A squiggle becomes a plain underline in the text colour, whereas Scintilla draws a
            ' wavy line in the indicator's ForeColor.
            If objIndicator.Style = IndicatorStyle.Squiggle Then
                Dim objFont = New Font(Font, If(booShown, FontStyle.Underline, FontStyle.Regular))
                OnRange(position, length, "font", Sub() SelectionFont = objFont)
            Else
                ' Every other style, even Plain, which Scintilla draws as an underline, becomes a
                ' blended background with no outline; Under and OutlineAlpha change nothing.
                Dim objBack = If(booShown, Blend(objIndicator.ForeColor, BackColor, objIndicator.Alpha), Color.Empty)
                OnRange(position, length, "back", Sub() FormatSelectionBackColor(objBack))
            End If
        End Sub

        Private Shared Function Blend(objFore As Color, objBack As Color, intAlpha As Integer) As Color
            Return Color.FromArgb((objFore.R * intAlpha + objBack.R * (255 - intAlpha)) \ 255, (objFore.G * intAlpha + objBack.G * (255 - intAlpha)) \ 255, (objFore.B * intAlpha + objBack.B * (255 - intAlpha)) \ 255)
        End Function

        ''' <summary>
        ''' Mono's SelectionBackColor only keeps the colour and paints nothing, so the selection's
        ''' background is set in Mono's document as its own SelectionColor sets the foreground.
        ''' </summary>
        Private Sub FormatSelectionBackColor(objColour As Color)
            Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
            Dim objDocument As Object = GetType(TextBoxBase).GetField("document", Flags).GetValue(Me)
            Dim fncMarker = Function(strMarker As String, strField As String)
                                Dim objMarker As Object = objDocument.GetType.GetField(strMarker, Flags).GetValue(objDocument)
                                Return objMarker.GetType.GetField(strField, Flags).GetValue(objMarker)
                            End Function
            Dim objFormatText As MethodInfo = objDocument.GetType.GetMethod("FormatText", Flags)
            ' Its positions count from 1, and 2 is the back colour among the formats it sets.
            objFormatText.Invoke(objDocument, {fncMarker("selection_start", "line"), CInt(fncMarker("selection_start", "pos")) + 1, fncMarker("selection_end", "line"), CInt(fncMarker("selection_end", "pos")) + 1, Nothing, Color.Empty, objColour, [Enum].ToObject(objFormatText.GetParameters(7).ParameterType, 2)})
            Invalidate()
        End Sub

        ''' <summary>Applies a selection format to a range and gives the selection back as it was.</summary>
        Private Sub OnRange(position As Integer, length As Integer, strAttribute As String, actFormat As Action)
            position = Math.Max(0, Math.Min(position, TextLength))
            length = Math.Min(length, TextLength - position)
            ' A line end takes no format (Mono's box carries it on to the next line).
            If length > 0 AndAlso Text(position + length - 1) = ChrW(10) Then length -= 1
            If length <= 0 Then Exit Sub
            ' A hidden RichTextBox drops formats; they are put on when it shows. A later format of
            ' the same range and attribute covers an earlier one, which is dropped.
            If Not Visible Then
                Dim strKey As String = String.Format("{0} {1} {2}", position, length, strAttribute)
                arrHiddenFormats.RemoveAll(Function(objFormat) objFormat.Key = strKey)
                arrHiddenFormats.Add(New KeyValuePair(Of String, Action)(strKey, Sub() OnRange(position, length, strAttribute, actFormat)))
                Exit Sub
            End If
            Dim intStart = SelectionStart, intLength = SelectedText.Length
            [Select](position, length)
            actFormat()
            [Select](intStart, intLength)
        End Sub

        Friend Sub StyleChanged(objStyle As Style)
            If objStyle.Index = Style.Default Then Font = objStyle.GetFont()
            MarginChanged()
        End Sub

        Friend Sub MarginChanged()
            ' Only margin 0 takes room here; widths set on other margins are kept but nothing is
            ' drawn, unlike Scintilla.
            pnlMargin.Width = Margins(0).Width
            pnlMargin.Invalidate()
        End Sub

        ''' <summary>
        ''' The margin stands beside the editor in its parent, docked just before it, so that it
        ''' takes its strip of the editor's room.
        ''' </summary>
        Protected Overrides Sub OnParentChanged(e As EventArgs)
            MyBase.OnParentChanged(e)
            If Parent IsNot Nothing Then
                Parent.Controls.Add(pnlMargin)
                Parent.Controls.SetChildIndex(pnlMargin, Parent.Controls.GetChildIndex(Me) + 1)
            End If
        End Sub

        ''' <summary>
        ''' Mono's disabled RichTextBox keeps the focus and takes typing; a disabled editor gives the
        ''' focus to its form, as a disabled control does on Windows.
        ''' </summary>
        Protected Overrides Sub OnEnabledChanged(e As EventArgs)
            MyBase.OnEnabledChanged(e)
            If Not Enabled AndAlso Focused Then FindForm().Focus()
        End Sub

        Protected Overrides Sub OnVisibleChanged(e As EventArgs)
            MyBase.OnVisibleChanged(e)
            If Visible Then
                Dim arrFormats = arrHiddenFormats.ToArray()
                arrHiddenFormats.Clear()
                For Each objFormat In arrFormats
                    objFormat.Value.Invoke()
                Next
            End If
        End Sub

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            ' Formats kept for showing belong to the text that was replaced.
            arrHiddenFormats.Clear()
            MyBase.OnTextChanged(e)
            pnlMargin.Invalidate()
        End Sub

        Protected Overrides Sub OnVScroll(e As EventArgs)
            MyBase.OnVScroll(e)
            pnlMargin.Invalidate()
        End Sub

        Private Sub pnlMargin_Paint(sender As Object, e As PaintEventArgs)
            ' Numbers are drawn gray in the Default style's font, so Style.LineNumber changes
            ' nothing here, whereas Scintilla draws this margin in that style.
            Dim objFont = Styles(Style.Default).GetFont()
            Dim intLineHeight = Math.Max(1, objFont.Height)
            Dim intTop = GetPositionFromCharIndex(0).Y + Top - pnlMargin.Top
            For intLine = 0 To Lines.Count - 1
                Dim intY = intTop + intLine * intLineHeight
                If intY > pnlMargin.Height Then Exit For
                If intY > -intLineHeight Then TextRenderer.DrawText(e.Graphics, CStr(intLine + 1), objFont, New Rectangle(0, intY, pnlMargin.Width - 2, intLineHeight), Color.Gray, TextFormatFlags.Right)
            Next
        End Sub

    End Class

End Namespace
