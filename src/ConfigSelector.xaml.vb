Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Class WConfigSelector
    ''' <summary>
    ''' The registered default stays if nothing is ever selected.
    ''' </summary>
    Public Shared SelectedConfigProperty As DependencyProperty = DependencyProperty.Register("SelectedConfig", GetType(String), GetType(WConfigSelector), New PropertyMetadata(""))
	Property SelectedConfig As String
		Get
			Return CStr(GetValue(WConfigSelector.SelectedConfigProperty))
		End Get
		Set(value As String)
			Me.SetValue(WConfigSelector.SelectedConfigProperty, value)
		End Set
	End Property

	Sub New(ByVal Configs As Generic.Dictionary(Of String, String))

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        cmbConfigs.ItemsSource = Configs
	End Sub

    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs)
		' No DialogResult is set, so the choice reaches callers only through SelectedConfig.
		Me.Close()
    End Sub

	Private Sub cmbConfigs_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
		' SelectedValuePath is Value, so this holds the dictionary value (the folder or database
		' name the caller uses), not the displayed key.
		SelectedConfig = CStr(cmbConfigs.SelectedValue)
	End Sub

    Private Sub cmbConfigs_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles cmbConfigs.KeyDown
        If e.Key = Input.Key.Enter Then
            ' Enter confirms like OK and keeps whatever selection is current.
            cmdOK_Click(Nothing, New RoutedEventArgs)
        End If
    End Sub

    Private Sub WConfigSelector_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            cmbConfigs.Focus()

        Catch ex As Exception

        End Try
    End Sub
End Class
