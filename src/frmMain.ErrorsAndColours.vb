' Reports script errors against the sequence editor and turns colour text into colours. In
' auto-close mode an error closes the form; otherwise the error's line gets indicator 8 and a
' status-bar message. Parsing errors also set flags, so only the first one's message is shown.
' ParseColourName reduces full names, abbreviations and #RRGGBB codes to one canonical name, or to
' an empty string if the name is not recognised, and ColorFromColourName turns that canonical name
' into a Color.
Imports System.Text.RegularExpressions

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Public Sub RaiseParsingError(ByVal intLine As Integer, ByVal strErrorMessage As String)
        If Me.booSwitchAutoClose = True Then
            Me.Close()
        Else
            With Me.sciSequence
                .IndicatorCurrent = 8
                .IndicatorFillRange(.Lines(intLine).Position, .Lines(intLine).Length)
                .StartStyling(.Lines(intLine).Position)
                ' Resets the whole line to style 0, so the indicator shows against plain text.
                .SetStyling(.Lines(intLine).Length, 0)
            End With
            ' booParsingError is set only after this check, so a later parsing error still
            ' highlights its line but leaves the first message on the status bar.
            If Not Me.booParsingError Then
                Me.UpdateStatusBar(String.Format("Error on line {0}: {1}", intLine + 1, strErrorMessage))
            End If
            Me.booParsingErrorHighlighted = True
            Me.booParsingError = True
        End If
    End Sub

    Public Sub RaisePlaybackError(ByVal intLine As Integer, ByVal strErrorMessage As String)
        ' Like a parsing error, auto-close mode closes the form instead of reporting anything.
        If Me.booSwitchAutoClose = True Then
            Me.Close()
        Else
            With Me.sciSequence
                .IndicatorCurrent = 8
                .IndicatorFillRange(.Lines(intLine).Position, .Lines(intLine).Length)
            End With
            Me.UpdateStatusBar(String.Format("Error on line {0}: {1}", intLine + 1, strErrorMessage))
        End If
        ' Set even when the form is closing, unlike the parsing flags.
        Me.booPlaybackError = True
    End Sub

    ''' <summary>
    ''' Turns a name from ParseColourName into a colour. The mixed LED colours are mixed as the LED
    ''' code mixes them, and No is transparent.
    ''' </summary>
    Public Function ColorFromColourName(ByVal ColourName As String) As Color
        Select Case ColourName
            Case "No" : Return Color.Transparent
            Case "Grey" : Return Color.Gray
            ' The mixed colours pair one full channel with one at 127, about half intensity.
            Case "Violet" : Return Color.FromArgb(127, 0, 255)
            Case "PaleGreen" : Return Color.FromArgb(127, 255, 0)
            Case "PaleBlue" : Return Color.FromArgb(0, 127, 255)
            Case "Orange" : Return Color.FromArgb(255, 127, 0)
            Case "Pink" : Return Color.FromArgb(255, 0, 127)
        End Select
        ' Codes from ParseColourName arrive uppercased, for example "#FF8000".
        If ColourName.StartsWith("#") Then
            Return ColorTranslator.FromHtml(ColourName)
        Else
            ' Names such as "Maroon" or "Gray" resolve as known colour names; "Grey" is caught
            ' above.
            Return Color.FromName(ColourName)
        End If
    End Function

    Public Function ParseColourName(ByVal ColourName As String) As String
        ' Matching ignores case, so "r", "Red" and "RED" all give "Red"; "K" gives Black and "I"
        ' gives Pink.
        Select Case ColourName.ToUpper
            Case "BLACK", "BLA", "K", "OFF"
                Return "Black"
            Case "RED", "R"
                Return "Red"
            Case "GREEN", "GRE", "G"
                Return "Green"
            Case "BLUE", "BLU", "B"
                Return "Blue"
            Case "CYAN", "CYA", "C"
                Return "Cyan"
            Case "YELLOW", "YEL", "Y"
                Return "Yellow"
            Case "MAGENTA", "MAG", "M"
                Return "Magenta"
            Case "WHITE", "WHI", "W"
                Return "White"
            Case "VIOLET", "V"
                Return "Violet"
            Case "PALEGREEN", "PG"
                Return "PaleGreen"
            Case "PALEBLUE", "PB"
                Return "PaleBlue"
            Case "ORANGE", "O"
                Return "Orange"
            Case "PINK", "I"
                Return "Pink"
            Case "MAROON", "MA"
                Return "Maroon"
            Case "OLIVE", "OL"
                Return "Olive"
            Case "DARKGREEN", "DG"
                Return "DarkGreen"
            Case "TEAL", "TE"
                Return "Teal"
            Case "DARKBLUE", "DB"
                Return "DarkBlue"
            Case "PURPLE", "PU"
                Return "Purple"
            Case "GREY", "GY"
                Return "Grey"
            Case "GRAY"
                Return "Gray"
            Case "NO"
                Return "No"
        End Select
        ' Needs exactly six hex digits after "#", so "#ff8000" becomes "#FF8000" while "#FFF"
        ' gives an empty string.
        If Regex.Match(ColourName.ToUpper, "\A#[A-F0-9]{6}\Z").Success = True Then
            Return ColourName.ToUpper
        Else
            Return String.Empty
        End If
    End Function

End Class
