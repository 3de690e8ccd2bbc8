' Stand-in for the Xceed Extended WPF Toolkit (not served by any registry): AutoSelectTextBox, a TextBox that selects
' all its text when it gets the focus.
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace Global.Xceed.Wpf.Toolkit

    Public Class AutoSelectTextBox
        Inherits TextBox

        Protected Overrides Sub OnGotKeyboardFocus(e As KeyboardFocusChangedEventArgs)
            MyBase.OnGotKeyboardFocus(e)
            SelectAll()
        End Sub

        ''' <summary>A click into the unfocused box focuses it and keeps the whole text selected.</summary>
        Protected Overrides Sub OnPreviewMouseLeftButtonDown(e As MouseButtonEventArgs)
            If Not IsKeyboardFocusWithin Then
                Focus()
                e.Handled = True
            End If
            MyBase.OnPreviewMouseLeftButtonDown(e)
        End Sub
    End Class

End Namespace
