' Shows the fields of one type in the dgFields grid and writes each edit straight to DBLayerDOX.
' On Loaded, the TYPE_UID of the DataRowView in DataContext selects the field table, which becomes
' the grid's source. The table's RowChanged and RowDeleting events then drive updates, inserts and
' deletes. The Delete key asks for confirmation before it removes the selected row, and that
' removal raises RowDeleting. m_IsChanging stops the RowChanged that AcceptChanges raises inside
' OnRowChanged from writing the row a second time.
Imports System.ComponentModel
Imports System.Data
Imports ISH.Wpf.Controls.VTreeView
Imports System.Windows
Imports System.Windows.Controls
Imports ISH.Wpf.Controls
Imports System.Windows.Input

Partial Public Class ucDOXTypeFields
    ''' <summary>
    ''' Is True only while OnRowChanged writes a row, so the RowChanged that its own AcceptChanges
    ''' raises is ignored.
    ''' </summary>
    Dim m_IsChanging As Boolean = False

#Region "Constructor"
    Public Sub New()
        ' This call is required by the designer.
        Me.InitializeComponent()
        ' Insert code required on object creation below this point.
    End Sub
#End Region

    ''' <summary>
    ''' DataContext must already hold a DataRowView when Loaded fires, or the grid stays empty. Each
    ''' Loaded loads the fields again and hooks the events on the new table.
    ''' </summary>
    Private Sub ucDOXTypesRowDetails_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If (DataContext IsNot Nothing) AndAlso (TypeOf DataContext Is DataRowView) Then
            Dim myIdExpression As Object = (TryCast(DataContext, DataRowView)("TYPE_UID"))
            Dim typeId As Guid = If(Equals(myIdExpression, Nothing), Nothing, DirectCast(myIdExpression, Guid))
            Dim data As DataTable = DBLayerDOX.SelectTypeFields(typeId)
            ' New rows pick up the parent type's id this way, because the TYPE_UID column is never
            ' shown.
            data.Columns("TYPE_UID").DefaultValue = TryCast(DataContext, DataRowView)("TYPE_UID")
            Me.dgFields.ItemsSource = data.DefaultView
            ' The handlers are attached after the table is filled, so the rows loaded from the
            ' database are not written back.
            AddHandler data.RowChanged, New DataRowChangeEventHandler(AddressOf OnRowChanged)
            AddHandler data.RowDeleting, New DataRowChangeEventHandler(AddressOf OnRowDeleting)
        End If
    End Sub


    Private Sub dgFields_AutoGeneratingColumn(sender As Object, e As ISH.Wpf.Controls.DataGridAutoGeneratingColumnEventArgs) Handles dgFields.AutoGeneratingColumn
        ' Cancelling drops the id columns from the grid. TYPE_UID still gets its value through the
        ' column's DefaultValue.
        If (e.PropertyName = "ID") OrElse (e.PropertyName = "TYPE_ID") OrElse (e.PropertyName = "TYPE_UID") Then
            e.Cancel = True
        End If
    End Sub

    Private Sub OnRowChanged(sender As Object, e As DataRowChangeEventArgs)
        If Not m_IsChanging Then
            m_IsChanging = True
            Try
            If e.Row IsNot Nothing Then
                ' Only Modified and Added rows are written. The RowChanged raised by the commit
                ' finds the row Unchanged, and is skipped anyway while the flag is set.
                If (e.Row.RowState = DataRowState.Modified) Then
                    'Update
                    DBLayerDOX.UpdateTypeField(e.Row)
                    ' Marks the row Unchanged. A row inserted once therefore comes back as
                    ' Modified on its next edit and goes to UpdateTypeField, not to a second
                    ' insert.
                    e.Row.AcceptChanges()
                ElseIf (e.Row.RowState = DataRowState.Added) Then
                    'Insert
                    DBLayerDOX.InsertTypeField(e.Row)
                    e.Row.AcceptChanges()
                End If
            End If
            Finally
                m_IsChanging = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' RowDeleting fires before the row is deleted, so its values, including the id, can still be
    ''' read for the database delete.
    ''' </summary>
    Private Sub OnRowDeleting(sender As Object, e As DataRowChangeEventArgs)
        If e.Row IsNot Nothing Then
            DBLayerDOX.DeleteTypeField(e.Row)
        End If
    End Sub

    Private Sub dgFields_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles dgFields.PreviewKeyDown
        ' Only the Delete key with a DataRowView selected is handled. Every other key passes on to
        ' the grid.
        If (Me.dgFields.SelectedItem Is Nothing) OrElse (Not (TypeOf (Me.dgFields.SelectedItem) Is DataRowView)) OrElse (Not (e.Key = [Key].Delete)) Then
            Return
        End If

        If (MsgBox("Möchten Sie das ausgewählte Feld wirklich löschen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "AdminStudio") = MsgBoxResult.Yes) Then
            Dim rowView As DataRowView = TryCast(Me.dgFields.SelectedItem, DataRowView)
            ' Rows.Remove raises RowDeleting, which deletes the field in the database, and then
            ' takes the row out of the table.
            rowView.Row.Table.Rows.Remove(rowView.Row)
            e.Handled = True

        Else
            ' Handled is set on No as well, so the grid's own Delete handling cannot remove the
            ' row without confirmation.
            e.Handled = True
        End If
    End Sub
End Class
