' Stand-in for the old WPF Toolkit Extended (not served by any registry): Microsoft.Windows.Controls.MessageBox, whose
' Show overloads hand on to System.Windows.MessageBox.
Namespace Global.Microsoft.Windows.Controls

    Public NotInheritable Class MessageBox

        Private Sub New()
        End Sub

        Public Shared Function Show(messageText As String, caption As String, button As MessageBoxButton) As MessageBoxResult
            Return System.Windows.MessageBox.Show(messageText, caption, button)
        End Function

        Public Shared Function Show(messageText As String, caption As String, button As MessageBoxButton, icon As MessageBoxImage) As MessageBoxResult
            Return System.Windows.MessageBox.Show(messageText, caption, button, icon)
        End Function
    End Class

End Namespace
