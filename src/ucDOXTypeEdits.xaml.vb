' Forwards the save, new and delete buttons to a DOXTypeEditsViewModel assigned as DataContext in
' the constructor, and enables save and delete only while an edit is selected. Double-clicking an
' error row selects that error's edit and scrolls both editors to its line.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class ucDOXTypeEdits
    ''' <summary>
    ''' Der Constructor weist ein neues DOXTypeEditsViewModel als Datacontext zu
    ''' </summary>
    Public Sub New()

        ' In design mode the constructor returns early, so components are not initialized and no
        ' view model is created.
        If ComponentModel.DesignerProperties.GetIsInDesignMode(Me) Then Return
        InitializeComponent()
        DataContext = New DOXTypeEditsViewModel
        System.ComponentModel.DesignerProperties.SetIsInDesignMode(canPreviewSplit, True)
    End Sub

    Private Sub cmdSave_Click(sender As Object, e As RoutedEventArgs) Handles cmdSave.Click
        ' Each handler casts DataContext to DOXTypeEditsViewModel and relies on the constructor
        ' having set it.
        CType(DataContext, DOXTypeEditsViewModel).OnSave()
    End Sub

    Private Sub cmdNew_Click(sender As Object, e As RoutedEventArgs) Handles cmdNew.Click
        CType(DataContext, DOXTypeEditsViewModel).OnNew()
    End Sub

    Private Sub cmdDelete_Click(sender As Object, e As RoutedEventArgs) Handles cmdDelete.Click
        ' OnDelete runs only when the user answers Yes.
        If MsgBox("Wollen Sie diese Bearbeitungsmaske wirklich löschen?",
                  vbYesNo Or vbQuestion, "Adminstudio") = MsgBoxResult.Yes Then
            CType(DataContext, DOXTypeEditsViewModel).OnDelete()
        End If
    End Sub

    Private Sub cmbEdits_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbEdits.SelectionChanged
        cmdDelete.IsEnabled = cmbEdits.SelectedItem IsNot Nothing
        cmdSave.IsEnabled = cmbEdits.SelectedItem IsNot Nothing
    End Sub

    Private Sub dgErrors_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        If dgErrors.SelectedItem Is Nothing Then Return
        ' Rows of dgErrors are expected to be EditError items.
        Dim rowview As DataRowView = CType(dgErrors.SelectedItem, EditError).Edit
        Dim line As Integer = CType(dgErrors.SelectedItem, EditError).Line
        CType(DataContext, DOXTypeEditsViewModel).SelectedTypeEdit = rowview

        'Scroll to error line
        exedSplit.ScrollTo(line, 0)
        exedSource.ScrollTo(line, 0)
    End Sub
End Class
