Imports ISH.Wpf.Common
Imports ISH.Wpf.Controls
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Public Class ucATVKategorien
    Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        If DataContext IsNot Nothing Then
            ' Detaches the previous view model's Reload so it no longer disables this control's
            ' save button.
            RemoveHandler CType(DataContext, ATVEditKategorieViewModel).Reload, AddressOf DisableBtnSave
        End If
        ' Assigning DataContext raises DataContextChanged, which fills the parent-category combo
        ' column.
        DataContext = New ATVEditKategorieViewModel
        ' Every Reload of the view model disables saving.
        AddHandler CType(DataContext, ATVEditKategorieViewModel).Reload, AddressOf DisableBtnSave
        ' Unsaved changes enable saving again; the row validation disables it for a refused edit.
        AddHandler CType(DataContext, ATVEditKategorieViewModel).PropertyChanged, AddressOf EnableBtnSave
        ValidationOfATKat.btnSave = btnSave
        ValidationOfATKat.dgKat = dgKategorien
    End Sub

    Private Sub TreeViewItem_Selected(sender As TextBlock, e As RoutedEventArgs)
        ' The clicked node's Tag holds the category collection; GetDefaultView returns the same
        ' view each time for the same collection.
        CType(DataContext, ATVEditKategorieViewModel).KategorienView = CollectionViewSource.GetDefaultView(sender.Tag)
    End Sub

    Private Sub Button_Loaded(sender As Object, e As RoutedEventArgs)
        ' Exact type match, so subclasses of Button are skipped.
        If sender.GetType = GetType(Button) Then
            Dim myButton As Button = sender
            ' Runs the colour command on every Loaded, which can fire more than once for the same
            ' button.
            myButton.Command.Execute(myButton.CommandParameter)
        End If
    End Sub

    Private Sub dgKategorien_CellEditEnding(sender As Object, e As ISH.Wpf.Controls.DataGridCellEditEndingEventArgs)
        DataContext.IsDirty = True
    End Sub

    ''' <summary>
    ''' The text cells are text boxes at all times, so typing into them starts no cell edit (and no
    ''' CellEditEnding); the typed text marks the change here.
    ''' </summary>
    Private Sub dgKategorien_PreviewTextInput(sender As Object, e As Input.TextCompositionEventArgs)
        DataContext.IsDirty = True
    End Sub

    Private Sub dgKategorien_BeginningEdit(sender As Object, e As ISH.Wpf.Controls.DataGridBeginningEditEventArgs)

    End Sub

    Private Sub cmbATVBereiche_DropDownClosed(sender As Object, e As EventArgs)

    End Sub

    Private Sub btnDeleteClick(sender As Object, e As RoutedEventArgs)
        ' The category stays in the tree, marked for the save, and leaves the shown list (a view
        ' in an edit takes no new filter, so the edit is committed first).
        dgKategorien.CommitEdit(DataGridEditingUnit.Row, True)
        CType(CType(sender, Button).DataContext, Auftragskategorie).Deleted = True
        Dim vm As ATVEditKategorieViewModel = DataContext
        vm.KategorienView.Filter = Function(kat) Not kat.Deleted
        vm.IsDirty = True
    End Sub

    Private Sub txtZugewOkat_MouseEnter(sender As Object, e As Input.MouseEventArgs)

    End Sub

    Private Sub txtZugewOkat_MouseLeave(sender As Object, e As Input.MouseEventArgs)

    End Sub

    Private Sub dgKategorien_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

    End Sub

    Private Sub ucATVKategorien_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If TypeOf (DataContext) Is ATVEditKategorieViewModel Then
            Dim vm As ATVEditKategorieViewModel = DataContext
            CType(Me.colOKategorie, ISH.Wpf.Controls.DataGridComboBoxColumn).ItemsSource = CType(DataContext, ATVEditKategorieViewModel).OKategorienView
        End If
    End Sub

    Private Sub DisableBtnSave()
        btnSave.IsEnabled = False
    End Sub

    Private Sub EnableBtnSave(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "IsDirty" AndAlso CType(DataContext, ATVEditKategorieViewModel).IsDirty Then btnSave.IsEnabled = True
    End Sub


End Class
