Public Class StatusEdit

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' The passed view model becomes the DataContext for the status grid bindings.
    ''' </summary>
    Public Sub New(viewModel As StatusEditViewModel)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        DataContext = viewModel

    End Sub

End Class
