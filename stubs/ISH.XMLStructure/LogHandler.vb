' Stand-in for the logging helper of the ISH library (not served by any registry): writes through log4net and,
' for ShowError, also tells the user in a message box.
Imports log4net

Namespace ISH

    ''' <summary>Logging of errors and notes under the logger of the calling type.</summary>
    Public NotInheritable Class LogHandler

        Private Sub New()
        End Sub

        ''' <summary>Logs the error and shows the message to the user.</summary>
        Public Shared Sub ShowError(type As Type, message As String, ex As Exception)
            LogError(type, message, ex)
            System.Windows.MessageBox.Show(message, "Fehler", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
        End Sub

        Public Shared Sub LogError(type As Type, message As String)
            LogManager.GetLogger(type).Error(message)
        End Sub

        Public Shared Sub LogError(type As Type, message As String, ex As Exception)
            LogManager.GetLogger(type).Error(message, ex)
        End Sub

        Public Shared Sub LogInfo(type As Type, message As String)
            LogManager.GetLogger(type).Info(message)
        End Sub
    End Class
End Namespace
