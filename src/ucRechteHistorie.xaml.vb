' Provides a WPF panel for configuring database change tracking per area and for viewing recorded
' history. Areas are loaded into dgTables, and editing a row's tracking type raises RowChanged.
' That event drops and recreates the triggers of the area's tables through Database and then
' stores the new type. The history grid is filtered by the group chosen in cmbBereich, which is
' mapped to a list of table names. Both loaders are added to Main.ReloadCommands so a global
' reload refreshes them, and closing the area configuration dialog reloads the areas.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports Microsoft.Practices.Prism.Commands
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports log4net
Imports Secure.Interface
Imports ISH.Wpf.Common
Imports System.Windows.Threading
Imports System.Windows.Media.Animation

Partial Public Class ucRechteHistorie

    ''' <summary>
    ''' Suffixes appended to a table name to form the names of its immediate and deferred triggers;
    ''' CreateTrigger drops both forms before creating one, so switching the type does not leave the
    ''' other kind behind.
    ''' </summary>
    Public Const TriggerExtension As String = "_ChangeTracking"
    Public Const DeferredTriggerExtension As String = "_ChangeTrackingDeferred"

    Public Sub New()
        'Die InitializeComponent()-Methode wird vom Designer benötigt.
        InitializeComponent()
        LoadBereiche()
        LoadHistoryBereich()
        ' Pairs each ChangeTrackingType value with its name so the combo box can show names for
        ' the integer values.
        Dim TrackingTypes As New Dictionary(Of Integer, String)
        For Each itemValue As Integer In [Enum].GetValues(GetType(ChangeTrackingType))
            TrackingTypes.Add(itemValue, [Enum].GetName(GetType(ChangeTrackingType), itemValue))
        Next
        cmbTrackingTypes.ItemsSource = TrackingTypes

        ' LoadBereiche builds a fresh table on each call, so each reload attaches the RowChanged
        ' handler to the new table.
        Main.ReloadCommands.Add(New DelegateCommand(AddressOf LoadBereiche))
        Main.ReloadCommands.Add(New DelegateCommand(AddressOf LoadHistory))
    End Sub

    Public Sub LoadBereiche()
        Dim Bereiche As DataTable = Database.SelectAllBereiche()
        ' Any committed row change, such as picking another tracking type, rebuilds the triggers
        ' of every table in that area from the row's ID and ChangeTracking_Type.
        AddHandler Bereiche.RowChanged, (Sub(sender, e)
                                             CreateTrigger(e.Row("ID"), e.Row("ChangeTracking_Type"))
                                         End Sub)
        dgTables.ItemsSource = Bereiche.DefaultView
        dvfTables.DataSource = dgTables.ItemsSource
    End Sub

    Dim m_AllowChanges As Boolean = True

    Private Sub LoadHistory()
        ' Builds a quoted, comma-separated list, e.g. tables A and B give 'A','B' followed by
        ' CrLf; with no tables the filter string stays empty.
        Dim T As List(Of String) = GetStandardTables(CType(cmbBereich.SelectedItem, StandardHistoryGroups))
        Dim SqlStr As String = ""
        If T.Count > 0 Then
            For Each Tab As String In T
                SqlStr &= "'" & Tab & "',"
            Next
            SqlStr = SqlStr.TrimEnd(","c) & ControlChars.CrLf
        End If
        ' At most 5000 rows are requested; a Nothing result leaves the previous grid content in
        ' place.
        Dim HTable As DataTable = Database.SelectTopHistory(5000, SqlStr)
        If Not HTable Is Nothing Then
            Dim dataviewHistory As DataView = HTable.DefaultView
            dgHistory.ItemsSource = dataviewHistory
            dvfHistory.DataSource = dgHistory.ItemsSource
        End If
    End Sub

    Private Sub LoadHistoryBereich()
        cmbBereich.ItemsSource = [Enum].GetValues(GetType(StandardHistoryGroups))
    End Sub

    ''' <summary>
    ''' Adds one child per row, checked when the table already has a trigger, and keeps the DataRow
    ''' in Tag because CreateDropTrigger reads TABLENAME, SCHEMA and ID from it; a Nothing table
    ''' adds no nodes.
    ''' </summary>
    Private Sub CreateTableNodes(dt As DataTable, parentNode As Windows.Forms.TreeNode)
        If dt Is Nothing Then
            Exit Sub
        End If
        For Each dr As DataRow In dt.Rows
            Dim node As New Windows.Forms.TreeNode(CType(dr("FULLNAME"), String))
            node.Checked = dr("HASTRIGGER")
            node.Tag = dr
            parentNode.Nodes.Add(node)
        Next
    End Sub

    ''' <summary>
    ''' Case-insensitive match against the StandardHistoryGroups names, e.g. "rechte" matches
    ''' Rechte; CreateDropTrigger uses it on the parent node's text to tell standard groups from
    ''' user-defined areas.
    ''' </summary>
    Private Function NodeNameInStandardGroups(tableName As String) As Boolean
        Dim nodeNameExists As Boolean = False
        Dim idxDict As New List(Of String)
        For Each etab As String In [Enum].GetNames(GetType(StandardHistoryGroups))
            idxDict.Add(etab.ToLower)
        Next

        If idxDict.Contains(tableName.ToLower) Then
            nodeNameExists = True
        End If

        Return nodeNameExists
    End Function

    ''' <summary>
    ''' For each table of the area, both trigger kinds are dropped and only the requested one is
    ''' created, so any other type leaves the tables without a trigger. The type is saved even when
    ''' the area has no tables. On any exception a message box is shown, and the type is not saved
    ''' if the failure came earlier.
    ''' </summary>
    Private Sub CreateTrigger(bereichId As Integer, triggerType As ChangeTrackingType)
        Try
            Dim ht As DataTable = Database.SelectHistoryTables(bereichId)
            If Not ht Is Nothing AndAlso ht.Rows.Count > 0 Then
                For Each dr As DataRow In ht.Rows
                    Database.DropTrigger(dr("Tablename").ToString, dr("Schema").ToString, TriggerExtension)
                    Database.DropTrigger(dr("Tablename").ToString, dr("Schema").ToString, DeferredTriggerExtension)
                    ' Both trigger kinds were just dropped, so the requested one is created anew,
                    ' also when the table already had it.
                    If triggerType = ChangeTrackingType.Normal Then
                        Database.CreateTrigger(dr("Tablename").ToString)
                    ElseIf triggerType = ChangeTrackingType.Verzoegert Then
                        Database.CreateDeferredTrigger(dr("Schema").ToString, dr("Tablename").ToString)
                    End If
                Next
            End If
            Database.UpdateHistoryBereich(bereichId, CInt(triggerType))
        Catch ex As Exception
            MsgBox("Fehler beim Speichern der Änderungsverfolgung.", MsgBoxStyle.Critical, "Änderungsverfolgung...")
        End Try
    End Sub

    ''' <summary>
    ''' Recurses through the tree. Root nodes (level 0) only pass the action to their children, and
    ''' child nodes carry a table's DataRow in Tag. When creating, the result of CreateTrigger
    ''' becomes Checked, and membership is recorded only for user-defined areas.
    ''' </summary>
    Private Sub CreateDropTrigger(node As Windows.Forms.TreeNode, create As Boolean)
        If node Is Nothing Then
            Exit Sub
        End If
        If node.Level > 0 Then
            If create Then
                node.Checked = Database.CreateTrigger(node.Tag("TABLENAME"))
                If Not NodeNameInStandardGroups(node.Parent.Text) Then
                    Database.UpdateHistoryTables(CInt(CType(node.Tag, DataRow)("ID")), node.Checked)
                End If
            Else
                ' In a user-defined area, the trigger is deleted only when no other area still
                ' uses the table. For standard groups, membership is updated by name and schema
                ' and the trigger is always deleted. Only the immediate-trigger suffix is removed
                ' here.
                Dim deleteTable As Boolean = True
                If Not NodeNameInStandardGroups(node.Parent.Text) Then
                    node.Checked = Not Database.UpdateHistoryTables(CInt(CType(node.Tag, DataRow)("ID")), create)
                    deleteTable = Not Database.IsHistoryTableUsed(node.Tag("TABLENAME"), node.Tag("SCHEMA"))
                Else
                    Database.UpdateHistoryTables(node.Tag("TABLENAME"), node.Tag("SCHEMA"), create)
                End If
                If deleteTable Then
                    Database.DeleteTrigger(node.Tag("TABLENAME") & TriggerExtension, node.Tag("SCHEMA"))
                End If
            End If
        End If
        If Not node.Nodes Is Nothing Then
            For Each xNode As Windows.Forms.TreeNode In node.Nodes
                CreateDropTrigger(xNode, create)
            Next
        End If
    End Sub

    Private Sub bBereichConfig_Click(sender As Object, e As RoutedEventArgs)
        Dim ucHBC As New ucHistoryBereichVerwaltung
        ' The dialog is modal, and its Closing handler reloads the areas so the grid shows edits
        ' made in the configuration.
        Dim x As Window = New Window With {.Content = ucHBC, .WindowStartupLocation = WindowStartupLocation.CenterScreen, .Width = 800, .Height = 600}
        AddHandler x.Closing, AddressOf KonfigClosed
        x.ShowDialog()
    End Sub

    Private Sub bReload_Click(sender As Object, e As RoutedEventArgs)
        LoadBereiche()
    End Sub

    Private Sub KonfigClosed(sender As Object, e As EventArgs)
        bReload_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Inserts one row per standard group at the top in enum order with IDs 0 down to -5, e.g.
    ''' Rechte gets ID -5 at position 5; the table must have ID, Name and Checked columns.
    ''' </summary>
    Private Sub CreateStandardGroups(dt As DataTable)
        AddNewGroupRow(dt, 0, StandardHistoryGroups._Alle.ToString, 0)
        AddNewGroupRow(dt, -1, StandardHistoryGroups.Auftrag.ToString, 1)
        AddNewGroupRow(dt, -2, StandardHistoryGroups.Belegungsplanung.ToString, 2)
        AddNewGroupRow(dt, -3, StandardHistoryGroups.Brandschutz.ToString, 3)
        AddNewGroupRow(dt, -4, StandardHistoryGroups.Schlüssel.ToString, 4)
        AddNewGroupRow(dt, -5, StandardHistoryGroups.Rechte.ToString, 5)
    End Sub

    ''' <summary>
    ''' Inserting at the given index rather than appending keeps the rows in call order at the top;
    ''' Checked is always written as 0.
    ''' </summary>
    Private Function AddNewGroupRow(dt As DataTable, id As Integer, name As String, Optional index As Integer = 0, Optional ByVal [checked] As Boolean = False) As DataRow
        Dim groupRow As DataRow = dt.NewRow
        groupRow("ID") = id
        groupRow("Name") = name
        groupRow("Checked") = 0
        dt.Rows.InsertAt(groupRow, index)
        Return groupRow
    End Function

    ''' <summary>
    ''' Belegungsplanung uses a fixed list, and the other named groups query tables whose names
    ''' match a LIKE pattern. _Alle and any unmatched value give an empty list, which LoadHistory
    ''' sends as an empty filter.
    ''' </summary>
    Private Function GetStandardTables(standardTable As StandardHistoryGroups) As List(Of String)
        Dim historyStandardTables As New List(Of String)
        Select Case standardTable
            Case StandardHistoryGroups.Auftrag
                Dim table As DataTable = Database.SelectTablesLikeTableName("%ATV%")
                If Not table Is Nothing Then
                    For Each lRow As DataRow In table.Rows
                        historyStandardTables.Add(CStr(lRow("TableName")))
                    Next
                End If
            Case StandardHistoryGroups.Belegungsplanung
                historyStandardTables.Add("T_FM_BELEGPERS")
                historyStandardTables.Add("T_FM_BELEGPERS_RAUM")
                historyStandardTables.Add("T_FM_BELEGFLAECHE")
                historyStandardTables.Add("T_FM_ABTEILUNG")
            Case StandardHistoryGroups.Brandschutz
                Dim table As DataTable = Database.SelectTablesLikeTableName("%T_Brandschutz%")
                If Not table Is Nothing Then
                    For Each lRow As DataRow In table.Rows
                        historyStandardTables.Add(CStr(lRow("TableName")))
                    Next
                End If
            Case StandardHistoryGroups.Rechte
                Dim table As DataTable = Database.SelectTablesLikeTableName("%T_RECHTEVERWALTUNG%")
                If Not table Is Nothing Then
                    For Each lRow As DataRow In table.Rows
                        historyStandardTables.Add(CStr(lRow("TableName")))
                    Next
                End If
            Case StandardHistoryGroups.Schlüssel
                Dim table As DataTable = Database.SelectTablesLikeTableName("%T_SCHLM%")
                If Not table Is Nothing Then
                    For Each lRow As DataRow In table.Rows
                        historyStandardTables.Add(CStr(lRow("TableName")))
                    Next
                End If
        End Select
        Return historyStandardTables
    End Function

    Private Sub bReloadHistory_Click(sender As Object, e As RoutedEventArgs)
        LoadHistory()
    End Sub

    ''' <summary>
    ''' Each new group selection reloads the history for that group's tables.
    ''' </summary>
    Private Sub cmbBereich_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbBereich.SelectionChanged
        LoadHistory()
    End Sub
End Class
