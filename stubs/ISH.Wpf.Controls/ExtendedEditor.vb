' Stand-in for the ISH.Wpf.Controls library (not served by any registry): ExtendedEditor, a plain-text code editor.
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace ISH.Wpf.Controls

    ''' <summary>
    ''' A multi-line, monospaced TextBox used as source editor. Text is bindable (two-way); SyntaxHighlighting
    ''' names the language of the text and is kept as given (no colouring).
    ''' </summary>
    Public Class ExtendedEditor
        Inherits TextBox

        Public Sub New()
            AcceptsReturn = True
            AcceptsTab = True
            TextWrapping = TextWrapping.NoWrap
            FontFamily = New FontFamily("Consolas, Courier New")
            HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
            VerticalScrollBarVisibility = ScrollBarVisibility.Auto
        End Sub

        Public Property SyntaxHighlighting As String

        ''' <summary>Puts the caret on the given line and column (both 1-based; 0 means the start) and scrolls there.</summary>
        Public Sub ScrollTo(line As Integer, column As Integer)
            Dim content = If(Text, String.Empty)
            Dim offset = 0
            Dim current = 1
            While current < line
                Dim nextBreak = content.IndexOf(ControlChars.Lf, offset)
                If nextBreak < 0 Then Exit While
                offset = nextBreak + 1
                current += 1
            End While
            Dim lineEnd = content.IndexOf(ControlChars.Lf, offset)
            If lineEnd < 0 Then lineEnd = content.Length
            CaretIndex = Math.Min(offset + Math.Max(column - 1, 0), lineEnd)
            ' LineCount is -1 while the box has no layout (e.g. on a hidden tab); then only the caret moves.
            If current - 1 < LineCount Then ScrollToLine(current - 1)
        End Sub

    End Class

End Namespace
