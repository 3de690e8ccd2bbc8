' Lists the object types in a tree, grouped by type group, and lets the user filter the tree by
' name. The fields of the selected type are shown in an embedded ucDOXTypeFields. The tree is
' built from a freshly initialised ApplicationSpace when the control is created and again on
' reload. Types without a group go into a leading "(Allgemein)" node. Selection changes keep
' m_TypeIDs in step with the selected type nodes and replace the content of ccTypeFields.
' OnRowChanged writes fields through DBLayerDOX, inserts a new row once for each selected type
' node and uses m_IsChanging against re-entry.
Imports System.ComponentModel
Imports System.Data
Imports System.Linq
Imports ISH
Imports ISH.Wpf.Controls.VTreeView
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports ISH.Wpf.Controls
Imports DOX.Framework.Core

Partial Public Class ucDOXTypes
    Dim m_Types As ucDataGrid
    ''' <summary>
    ''' Holds the TypeIds of the currently selected type nodes with no duplicates. It is added to
    ''' and removed from as the selection changes.
    ''' </summary>
    Dim m_TypeIDs As List(Of Guid) = New List(Of Guid)()
    Dim m_IsChanging As Boolean = False

#Region "Constructor"
    Public Sub New()
        ' In the designer, InitializeComponent and the database load are both skipped.
        If DesignerProperties.GetIsInDesignMode(Me) Then
            Return
        End If
        Me.InitializeComponent()

        ' Insert code required on object creation below this point.
        LoadObjectTypeRootGroups()
    End Sub
#End Region

#Region "Event Handlers"
    ''' <summary>
    ''' A failed reload is logged and shown to the user. The load in the constructor has no such
    ''' catch.
    ''' </summary>
    Private Sub cmdReload_Click(sender As Object, e As RoutedEventArgs)
        Try
            LoadObjectTypeRootGroups()
        Catch ex As Exception
            LogHandler.ShowError(GetType(ucDOXTypes), "Fehler beim neuladen der Elementvorlagen.", ex)
        End Try
    End Sub
#End Region

Private Sub LoadObjectTypeRootGroups()
    ' The space is only used to read RootGroups and ObjectTypes, which it exposes once Initialize
    ' has run on the data source.
    Dim appSpace As New ApplicationSpace(Guid.Empty, "", "", "", "", "", Nothing, "", False, Nothing)
    appSpace.Initialize(Database.m_DataSource, AdminStudioDoxInfrastructure.InfrastructureContainer)


    Dim groupNodes As List(Of ObjectTypeGroupNode) = appSpace.RootGroups.Values _
        .Select(Function(group) New ObjectTypeGroupNode(group, False, Nothing)) _
        .OrderBy(Function(groupNode) groupNode.Name) _
        .ToList()
    Dim temp1 = New ObjectTypeGroup(Guid.Empty, "(Allgemein)", "", "", Nothing)

    ' Picks the types with no GroupId, sorted by name, so they enter the "(Allgemein)" group in
    ' alphabetical order.
    Dim list As IOrderedEnumerable(Of ObjectType) = appSpace.ObjectTypes.Values _
    .Select(Function(type) type) _
    .Where(Function(type) Not type.GroupId.HasValue) _
    .OrderBy(Function(type) type.Name)
    For Each t As ObjectType In list
        temp1.Types.Add(t.TypeId, t)

    Next

    Dim temp = New ObjectTypeGroupNode(temp1, False, Nothing)
    ' Inserting at index 0 after the sort keeps the ungrouped node first, whatever its name.
    groupNodes.Insert(0, temp)

    ' Clearing first makes a reload replace the tree instead of appending a second copy.
    trvObjectCreation.Data.ClearAll()
    trvObjectCreation.Data.AddRootItems(groupNodes.ToArray())

End Sub


#Region "Private Methods"

    Private Sub cmdFilter_Click(sender As Object, e As RoutedEventArgs)
        ' Applies the filter text again, e.g. to the tree that a reload has rebuilt.
        txtFilter_TextChanged(sender, Nothing)

    End Sub

    ''' <summary>
    ''' The filter text is lowercased here and Filter lowercases each node name, so matching ignores
    ''' case. e is unused, so cmdFilter_Click can pass Nothing.
    ''' </summary>
    Private Sub txtFilter_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)

        For Each Node In trvObjectCreation.Data.Items
            Filter(Node, txtFilter.Text.ToLower)
        Next

    End Sub

    ''' <summary>
    ''' Returns whether the node ends up visible. For filter "adr", a group "Kunden" is first
    ''' collapsed, but its child "Adresse" matches and returns True, which makes the group visible
    ''' again. An empty filter shows the whole subtree.
    ''' </summary>
    Function Filter(ByVal Node As TreeNode, ByVal FilterText As String) As Boolean

        If FilterText = String.Empty Then
            Node.Visibility = Visibility.Visible
            If Node.Children.Count > 0 Then
                For Each chNode As TreeNode In Node.Children
                    Filter(chNode, FilterText)
                Next
            End If
            Return True
        Else
            If Node.Name.ToLower.Contains(FilterText) Then
                Node.Visibility = Visibility.Visible
            Else
                Node.Visibility = Visibility.Collapsed
            End If

            If Node.Children.Count > 0 Then
                For Each chNode As TreeNode In Node.Children
                    ' Every child is filtered even after one matches, so all descendants get their
                    ' visibility updated.
                    If Filter(chNode, FilterText) Then
                        Node.Visibility = Visibility.Visible
                    End If
                Next
            End If

            Return Node.Visibility = System.Windows.Visibility.Visible

        End If


    End Function

#End Region

    Private Sub trvObjectCreation_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        For Each item In e.AddedItems
            If TypeOf item Is ObjectTypeNode Then
                Dim oTypeNode As ObjectTypeNode = DirectCast(item, ObjectTypeNode)
                If Not m_TypeIDs.Contains(oTypeNode.Type.TypeId) Then
                    m_TypeIDs.Add(oTypeNode.Type.TypeId)
                End If
            End If
        Next

        For Each item As Object In e.RemovedItems
            If TypeOf item Is ObjectTypeNode Then
                Dim oTypeNode As ObjectTypeNode = DirectCast(item, ObjectTypeNode)
                If m_TypeIDs.Contains(oTypeNode.Type.TypeId) Then
                    m_TypeIDs.Remove(oTypeNode.Type.TypeId)
                End If
            End If
        Next

        ' The fields of the selected type are loaded, added, saved and deleted by ucDOXTypeFields. Its
        ' DataContext is a row with the type's TYPE_UID, like a row of the Elementvorlagen.
        Dim selectedType As ObjectTypeNode = TryCast(trvObjectCreation.SelectedItem, ObjectTypeNode)
        ' A new ucDOXTypeFields is created on each change, so its Loaded handler loads the fields
        ' again. With no type node selected, the pane is emptied.
        Dim typeRow As New DataTable
        typeRow.Columns.Add("TYPE_UID", GetType(Guid))
        If selectedType IsNot Nothing Then typeRow.Rows.Add(selectedType.Type.TypeId)
        ccTypeFields.Content = If(selectedType Is Nothing, Nothing, New ucDOXTypeFields With {.DataContext = typeRow.DefaultView(0)})
    End Sub

    ''' <summary>
    ''' Unlike ucDOXTypeFields, the id columns are kept but made read-only.
    ''' </summary>
    Private Sub dgFields_AutoGeneratingColumn(sender As Object, e As ISH.Wpf.Controls.DataGridAutoGeneratingColumnEventArgs)
        If (e.PropertyName = "ID") OrElse (e.PropertyName = "TYPE_ID") OrElse (e.PropertyName = "TYPE_UID") Then
            e.Column.IsReadOnly = True
        End If
    End Sub

    Private Sub OnRowChanged(sender As Object, e As DataRowChangeEventArgs)
        ' Writing TYPE_UID and calling AcceptChanges raise RowChanged again. The flag stops that
        ' from re-entering.
        If Not m_IsChanging Then
            m_IsChanging = True
            Try
            If e.Row IsNot Nothing Then
                If e.Row.RowState = DataRowState.Modified Then
                    'Update
                    DBLayerDOX.UpdateTypeField(e.Row)
                    e.Row.AcceptChanges()
                ElseIf e.Row.RowState = DataRowState.Added Then
                    'Insert
                    For Each item As Object In trvObjectCreation.SelectedItems
                        If TypeOf item Is ObjectTypeNode Then
                            Dim oTypeNode As ObjectTypeNode = DirectCast(item, ObjectTypeNode)
                            e.Row("TYPE_UID") = oTypeNode.Type.TypeId
                            DBLayerDOX.InsertTypeField(e.Row)
                        End If
                    Next
                    e.Row.AcceptChanges()
                    RefreshSelection()
                End If
            End If
            Finally
                m_IsChanging = False
            End Try
        End If
    End Sub

    Private Sub RefreshSelection()
        ' The selection is copied first because clearing SelectedItem changes SelectedItems.
        Dim itemsArray As Array = Array.CreateInstance(GetType(Object), trvObjectCreation.SelectedItems.Count)
        trvObjectCreation.SelectedItems.CopyTo(itemsArray, 0)

        trvObjectCreation.SelectedItem = Nothing

        For Each item As Object In itemsArray
            ' Each item is selected again through its generated container, which raises the
            ' selection events again for the same items.
            Selector.SetIsSelected(trvObjectCreation.ItemContainerGenerator.ContainerFromItem(item), True)
        Next
    End Sub

    Private Sub cmdNewField_Click(sender As Object, e As RoutedEventArgs)
        Dim view = DirectCast(dgFields.ItemsSource, DataView)
        ' AddNew creates a pending row; it joins the table only when its edit is ended.
        Dim newRowView As DataRowView = view.AddNew()
        dgFields.ScrollIntoView(newRowView)
    End Sub
End Class


''' <summary>
''' True gives Collapsed, anything else Visible; ucDOXTypes hides the content of a busy tree node with it.
''' </summary>
Public Class CollapsedIfTrueConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Return If(TypeOf value Is Boolean AndAlso CBool(value), Visibility.Collapsed, Visibility.Visible)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' The converter only works one way: DoNothing leaves the binding source unchanged.
        Return System.Windows.Data.Binding.DoNothing
    End Function
End Class
