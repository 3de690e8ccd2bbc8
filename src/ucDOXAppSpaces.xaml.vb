Imports System.Windows
Imports System.Windows.Controls
Imports System.Xml.XPath
Imports Microsoft.VisualBasic.MsgBoxStyle
Imports Microsoft.VisualBasic.MsgBoxResult
Imports ISH.Wpf.Common
Imports Microsoft.CAL.Forms
Imports Secure.Interface

Public Class ucDOXAppSpaces

    ' View model
    Dim WithEvents m_DOXAppSpacesViewModel As DOXAppSpacesViewModel

    ' sub window for selection
    Private m_SelWindow As ucSelectionWindow


    Public Sub New()

        ' In the designer neither InitializeComponent nor the view model runs, so the model field
        ' stays Nothing there.
        If Not System.ComponentModel.DesignerProperties.GetIsInDesignMode(Me) Then
            ' This call is required by the designer.
            InitializeComponent()

            ' Set the data context
            Me.DataContext = New DOXAppSpacesViewModel
            ' Assigning the WithEvents field is what attaches the PropertyChanged handler below.
            ' It must refer to the same instance as DataContext, or tree reloads would follow a
            ' different model.
            m_DOXAppSpacesViewModel = Me.DataContext
        End If


    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' SelWindowCommons
    '
    ' commons for selwindow
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub SelWindowCommons(type As String, key As String, AppspaceUID As String)
        m_SelWindow = New ucSelectionWindow(type, key, False, AppspaceUID, key)
        m_SelWindow.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
    End Sub

    Private Sub cmdSave_Click(sender As Object, e As RoutedEventArgs) Handles cmdSave.Click
        Dim model As DOXAppSpacesViewModel = Me.DataContext
        model.OnSave()
    End Sub

    Private Sub cmdNew_Click(sender As Object, e As RoutedEventArgs) Handles cmdNew.Click
        Dim model As DOXAppSpacesViewModel = Me.DataContext
        model.OnNew()
    End Sub

    Private Sub cmdReload_Click(sender As Object, e As RoutedEventArgs) Handles cmdReload.Click
        Dim model As DOXAppSpacesViewModel = Me.DataContext
        model.LoadAppSpaces()
    End Sub

    Private Sub cmdDelete_Click(sender As Object, e As RoutedEventArgs) Handles cmdDelete.Click
        Dim model As DOXAppSpacesViewModel = Me.DataContext

        ' The area is deleted only when the user answers Yes.
        Dim Response As MsgBoxResult = MsgBox("Wollen Sie diesen Anwendungsbereich wirklich löschen?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Adminstudio")
        If Response = MsgBoxResult.Yes Then

            model.OnDelete()
        End If
    End Sub

    ''' <summary>
    ''' cmbAppSpaces_SelectionChanged
    ''' in App.sapce changed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub cmbAppSpaces_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbAppSpaces.SelectionChanged
        ' Save and Delete are enabled only while an application area is selected.
        If cmbAppSpaces.SelectedItem Is Nothing Then
            cmdDelete.IsEnabled = False
            cmdSave.IsEnabled = False
        Else
            cmdDelete.IsEnabled = True
            cmdSave.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' m_DOXAppSpacesViewModel_PropertyChanged
    ''' loads the category tree for the selected type
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub m_DOXAppSpacesViewModel_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles m_DOXAppSpacesViewModel.PropertyChanged

        ' The Gruppen tab lists the DOX groups assigned to the selected area; Übertragen needs a type edit.
        If e.PropertyName = "SelectedAppSpace" Then dgGroups.ItemsSource = If(m_DOXAppSpacesViewModel.SelectedAppSpace Is Nothing, Nothing, DBLayerDOX.SelectAppSpacesGroups(m_DOXAppSpacesViewModel.SelectedAppSpace("APPSPACE_UID").ToString).DefaultView)
        If e.PropertyName = "SelectedTypeEdit" Then uebertragen.IsEnabled = m_DOXAppSpacesViewModel.SelectedTypeEdit IsNot Nothing
        ' Without a type edit the tree is emptied, so no node of the previous area or type stays checkable.
        If e.PropertyName = "SelectedTypeEdit" AndAlso m_DOXAppSpacesViewModel.SelectedTypeEdit Is Nothing Then trvf.Data.ClearAll()

        ' Only a change of the edited type reloads the tree. SelectedAppSpace and SelectedTypeEdit
        ' must both be set, or the lookups below fail; the model clears SelectedTypeEdit whenever
        ' the area changes.
        If e.PropertyName = "SelectedTypeEdit" AndAlso m_DOXAppSpacesViewModel.SelectedTypeEdit IsNot Nothing Then
            Dim DOXtable As DataTable
            Dim DoccatsDict As New Dictionary(Of Integer, DocCategorieNode)

            ' get categories and words through the _asg table
            DOXtable = DBLayerDOX.GetDocUserCategories(Database.m_DataSource, m_DOXAppSpacesViewModel.SelectedAppSpace("APPSPACE_UID").ToString, m_DOXAppSpacesViewModel.SelectedTypeEdit("KEY").ToString)

            Dim DOXList As New List(Of String)
            ' The tree is rebuilt from scratch each time, so the previous type's nodes must be
            ' cleared first.
            trvf.Data.ClearAll()

            For Each MyRow As DataRow In DOXtable.Rows
                ' Each row holds one word plus its category. A category node is built only from
                ' the first row of its CategoryID, so that row's name and assigned flag win.
                If Not DoccatsDict.ContainsKey(CInt(MyRow("CategoryID"))) Then
                    ' categoryNode add
                    Dim catNode As New DocCategorieNode(CStr(MyRow("CategoryID")), -1, CStr(MyRow("Category")), CBool(MyRow("CategoryAssigned")), m_DOXAppSpacesViewModel.SelectedAppSpace("APPSPACE_UID").ToString, m_DOXAppSpacesViewModel.SelectedTypeEdit("KEY").ToString, Nothing)
                    DoccatsDict.Add(CInt(catNode.ID), catNode)
                End If

                ' Wordnode add
                Dim wordNode As New DocCategorieNode(CStr(MyRow("CategoryID")), CStr(MyRow("WID")), CStr(MyRow("Word")), CBool(MyRow("WordAssigned")), m_DOXAppSpacesViewModel.SelectedAppSpace("APPSPACE_UID").ToString, m_DOXAppSpacesViewModel.SelectedTypeEdit("KEY").ToString, DoccatsDict.Item(CInt(MyRow("CategoryID"))))
                DoccatsDict.Item(CInt(MyRow("CategoryID"))).Children.Add(wordNode)
            Next
            ' Roots are added only after the loop, so every category already holds all its words
            ' when the tree receives it.
            trvf.Data.AddRootItems(DoccatsDict.Values)


        End If
    End Sub

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Übertragen
    ' Keys bei Typen einfügen
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub btuebertragen_Click(sender As Object, e As RoutedEventArgs)

        Dim type As String = "DocumentViewerKeys"

        ' m_SelWindow is replaced on every call. The type key is passed both as key and as the
        ' last constructor argument.
        SelWindowCommons(type, m_DOXAppSpacesViewModel.SelectedTypeEdit("KEY").ToString, m_DOXAppSpacesViewModel.SelectedAppSpace("APPSPACE_UID").ToString)
        m_SelWindow.Title = "DocumentViewerKeys"
        m_SelWindow.DataGrid.AddColumn("Name", "NAME", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.ShowDialog()

    End Sub
End Class


''' <summary>
''' Rowdetail control
''' for DataGriddDetailRow
''' </summary>
Public Class ucDOXAppSpacesRowDetails

    ' The current Appspace Id for the datarow
    Private m_AppSpaceID As Guid

    ''' <summary>
    ''' Stand alone constructor (used in Window)
    ''' </summary>
    Public Sub New()
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' loadassignedgroups
    ''' for rowdetails
    ''' </summary>
    Private Sub LoadAssignedGroups()

        Dim AssignView As DataView = DBLayerDOX.SelectDOXGroupsFromAppSpaceID(m_AppSpaceID).DefaultView

        Me.dgGroups.ItemsSource = AssignView
        ' An empty result collapses the grid instead of showing an empty header.
        If AssignView.Count > 0 Then
            Me.dgGroups.Visibility = Visibility.Visible
        Else
            Me.dgGroups.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' loadassignedusers
    ''' for rowdetails
    ''' </summary>
    Private Sub LoadAssignedUsers()

        Dim AssignView As DataView = DBLayerDOX.SelectUsersFromAppSpaceID(m_AppSpaceID).DefaultView

        Me.dgUser.ItemsSource = AssignView
        If AssignView.Count > 0 Then
            Me.dgUser.Visibility = Visibility.Visible
        Else
            Me.dgUser.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Hinzufügen von Gruppen
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub cmdAddGroups_Click(sender As Object, e As RoutedEventArgs)
        AddDOXGroup2AppSpace()
    End Sub

    ''' <summary>
    ''' Löschen von Gruppen
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub cmdDelGroups_Click(sender As Object, e As RoutedEventArgs)
        DelDOXGroup2AppSpace()
    End Sub

    ''' <summary>
    ''' addDOXGroup2AppSpace
    ''' adds a doxgroup to an appspace
    ''' </summary>
    Private Sub AddDOXGroup2AppSpace()
        Dim SelWindow As New ucSelectionWindow("ADOXGr2App", m_AppSpaceID.ToString, False, "", "")
        SelWindow.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        ' DataContext must be the row's DataRowView with a NAME column. Chr(34) puts the name in
        ' double quotes.
        SelWindow.Title = "Anwendungsbereich " & Chr(34) & DirectCast(Me.DataContext, System.Data.DataRowView).Item("NAME") & Chr(34) & " Gruppen zuweisen"

        SelWindow.DataGrid.AddColumn("ID", "ID", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Name", "NAME", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Beschreibung", "DESCRIPTION", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Typ", "GROUPTYPE", ucDataGrid.ColumnType.Text, True, "", "", "", "")

        ' ShowDialog returns a nullable Boolean, so both cancel and Nothing skip the inserts.
        If SelWindow.ShowDialog = True Then
            For Each adgrp2app As DataRow In SelWindow.Elements
                DBLayerDOX.InsertAssignment(3, m_AppSpaceID.ToString, adgrp2app.Item("ID").ToString)
            Next
            ' Grids are reloaded once after all selected groups are inserted, not once per row.
            Call LoadAssigns()
        End If

    End Sub

    ''' <summary>
    ''' DelDOXGroup2AppSpace
    ''' Löscht eine DOX-Gruppenzuordnung von einem Appspace
    ''' </summary>
    Private Sub DelDOXGroup2AppSpace()
        Dim SelWindow As New ucSelectionWindow("DDOXGr2App", m_AppSpaceID.ToString, False, "", "")
        SelWindow.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        SelWindow.Title = "Anwendungsbereich " & Chr(34) & DirectCast(Me.DataContext, System.Data.DataRowView).Item("NAME") & Chr(34) & " Gruppen entfernen"

        SelWindow.DataGrid.AddColumn("ID", "ID", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Name", "NAME", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Beschreibung", "DESCRIPTION", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Typ", "GROUPTYPE", ucDataGrid.ColumnType.Text, True, "", "", "", "")

        If SelWindow.ShowDialog = True Then
            For Each adgrp2app As DataRow In SelWindow.Elements
                DBLayerDOX.DeleteAssignment(3, m_AppSpaceID.ToString, adgrp2app.Item("ID").ToString)
            Next
            ' Grids are reloaded once after all selected groups are removed.
            Call LoadAssigns()
        End If
    End Sub

    ''' <summary>
    ''' DOXAppSpacesRowDetails_Loaded
    ''' loads assignments for actual appspace
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub ucDOXAppSpacesRowDetails_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' Set the current appspace id for the datarow
        m_AppSpaceID = DirectCast(Me.DataContext, System.Data.DataRowView).Item("APPSPACE_UID")
        ' The assignment loads query by m_AppSpaceID, so they run only after it has been taken
        ' from the row's APPSPACE_UID. DataContext must be a DataRowView, or the DirectCast
        ' throws.
        LoadAssigns()
    End Sub

    Private Sub LoadAssigns()
        Call LoadAssignedGroups()
        Call LoadAssignedUsers()
    End Sub

End Class
