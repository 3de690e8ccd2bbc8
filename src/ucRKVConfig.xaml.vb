Public Class ucRKVConfig
    Private m_ViewModel As RKVConfigViewModel

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem Aufruf InitializeComponent() hinzu.
        m_ViewModel = New RKVConfigViewModel
        ' The XAML binds ConfigDefaultView, CommandReload and CommandSave on this view model.
        Me.DataContext = m_ViewModel

    End Sub

End Class
