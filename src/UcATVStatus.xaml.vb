' Hosts the status editor on a StatusEditViewModel built from Database.m_DataSource; when a combo
' box closes its dropdown, the selected status row's summary text is rewritten.
Imports ISH.Wpf.Common
Imports ISH.Wpf.Controls
Imports System.ComponentModel
Imports System.Windows.Controls

Public Class ucATVStatus
    Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Dim vm As New StatusEditViewModel(Database.m_DataSource, True)
        DataContext = vm
    End Sub

    Private Sub dgStatus_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgStatus.SelectionChanged
        Dim st = dgStatus.SelectedItem
    End Sub

    Private Sub cbDropDownClosed(sender As Object, e As System.EventArgs)
        If TypeOf (sender) Is ComboBox Then
            ' CountBereiche counts the row's Bereiche value, and the formatted text goes into the
            ' same row's cntBereiche column.
            CType(DataContext, StatusEditViewModel).SelectedStatus.Row.Item("cntBereiche") = String.Format("{0} Bereich(e) zugewiesen...", DataContext.CountBereiche(CType(DataContext, StatusEditViewModel).SelectedStatus.Row("Bereiche")))
        End If
    End Sub

    Private Sub cmbATVBereiche_DropDownClosed(sender As Object, e As EventArgs)

    End Sub
End Class
