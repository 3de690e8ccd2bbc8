' Hosts an ATVEditViewModel as DataContext, forwards Save, New and Delete clicks to it, swaps in a
' new instance on Reload, and enables Save and Delete only while the combo box has a selection.
Imports System.Windows
Imports System.Windows.Controls
Imports ICSharpCode.AvalonEdit
Imports ISH.Wpf.Controls
Imports System.Windows.Controls.Primitives
Public Class ucATVEdit
    Sub New()
        ' In design mode neither InitializeComponent nor the view model runs.
        If System.ComponentModel.DesignerProperties.GetIsInDesignMode(Me) Then

        Else
            InitializeComponent()
            DataContext = New ATVEditViewModel
        End If
    End Sub

    Private Sub cmdSave_Click(sender As Object, e As RoutedEventArgs) Handles cmdSave.Click
        CType(DataContext, ATVEditViewModel).OnSave()
    End Sub

    Private Sub cmdNew_Click(sender As Object, e As RoutedEventArgs) Handles cmdNew.Click
        CType(DataContext, ATVEditViewModel).OnNew()
    End Sub

    Private Sub cmdDelete_Click(sender As Object, e As RoutedEventArgs) Handles cmdDelete.Click
        ' OnDelete runs only after a Yes answer; any other answer leaves the data untouched.
        If MsgBox("Wollen Sie diese Bearbeitungsmaske wirklich löschen?", vbQuestion + vbYesNo, "Adminstudio") = vbYes Then
            CType(DataContext, ATVEditViewModel).OnDelete()
        End If
    End Sub

    Private Sub cmdReload_Click(sender As Object, e As RoutedEventArgs) Handles cmdReload.Click
        ' Reload discards the current view model state by binding a fresh instance.
        DataContext = New ATVEditViewModel
    End Sub

    Private Sub cmbEdits_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbEdits.SelectionChanged
        cmdDelete.IsEnabled = cmbEdits.SelectedItem IsNot Nothing
        cmdSave.IsEnabled = cmbEdits.SelectedItem IsNot Nothing
    End Sub
End Class
