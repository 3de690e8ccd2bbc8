' Sets a flag when the cancel button is clicked, which callers read through Cancel.
Imports System.Windows

Class StatusWindow
    Private m_Cancel As Boolean = False
    ReadOnly Property Cancel()
        Get
            Return m_Cancel
        End Get
    End Property
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        ' Nothing here resets the flag, so one click stays in effect afterwards.
        m_Cancel = True
    End Sub
End Class
