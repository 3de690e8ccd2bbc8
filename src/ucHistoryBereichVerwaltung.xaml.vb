' A WPF control for assigning database tables to named groups (Bereiche) and removing them again.
' The full table list is loaded once and the groups are bound to the combo box. Choosing a group
' splits the cached list into two parts: the tables assigned to that group, queried from the
' database, and the remaining unassigned tables. Both parts are sorted DataViews bound to two
' grids and share one text filter. The add and remove handlers write each change to the database
' first, then move rows between the local views instead of reloading.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports ISH

Public Class ucHistoryBereichVerwaltung

    ''' <summary>
    ''' Cached once. LoadTables reads it, so it must be filled before any group's tables are loaded,
    ''' which is why the constructor calls LoadAllTables first.
    ''' </summary>
    Private m_AllTables As DataTable
    ''' <summary>
    ''' Stays Nothing until a group has been loaded, so FilterTables checks it before use.
    ''' </summary>
    Private m_UnassignedTables As DataView
    Private m_AssignedTables As DataView

    Sub New()

        InitializeComponent()

        LoadAllTables()
        LoadBereiche()

    End Sub

    Public Sub LoadAllTables()
        m_AllTables = Database.SelectAllTables
    End Sub

    Public Sub LoadBereiche()

        Dim bereiche = Database.SelectAllBereiche

        cmbGruppen.ItemsSource = bereiche.DefaultView
        cmbGruppen.SelectedIndex = 0

    End Sub

    Private Sub LoadTables(bereichId As Integer)

        ' Works on a copy, so deleting assigned tables here never shrinks the cache used for the
        ' next group.
        Dim unassignedTables As DataTable = m_AllTables.Copy()
        Dim assignedTables As DataTable = Database.SelectHistoryTables(bereichId)

        For Each assignedTable As DataRow In assignedTables.Rows
            For Each unassignedTable As DataRow In unassignedTables.Rows
                ' Skips rows already marked Deleted in this pass, whose values can no longer be
                ' read. Exit For removes only the first unassigned row with a matching FullName
                ' for each assigned row.
                If unassignedTable.RowState = DataRowState.Unchanged AndAlso unassignedTable("FullName").ToString = assignedTable("FullName").ToString Then
                    unassignedTable.Delete()
                    Exit For
                End If
            Next
        Next

        ' Commits the deletions, so the removed rows leave the copied table entirely.
        unassignedTables.AcceptChanges()

        m_UnassignedTables = unassignedTables.DefaultView
        m_AssignedTables = assignedTables.DefaultView

        m_UnassignedTables.Sort = "FullName"
        m_AssignedTables.Sort = "FullName"

        dgUnassignedTables.ItemsSource = m_UnassignedTables
        dgAssignedTables.ItemsSource = m_AssignedTables

        ' Reapplies the current filter text to the freshly built views.
        FilterTables()

    End Sub

    Private Sub FilterTables()
        If m_UnassignedTables Is Nothing OrElse m_AssignedTables Is Nothing Then Return
        ' An empty filter box clears the RowFilter on both views.
        If tbFilter.Text <> "" Then
            Dim filterText As String = EscapeFilterValue(tbFilter.Text)
            m_UnassignedTables.RowFilter = "FULLNAME LIKE '%" & filterText & "%'"
            m_AssignedTables.RowFilter = "FULLNAME LIKE '%" & filterText & "%'"
        Else
            m_UnassignedTables.RowFilter = ""
            m_AssignedTables.RowFilter = ""
        End If
    End Sub

    ''' <summary>
    ''' Makes user text literal inside a RowFilter LIKE pattern. The wildcards and brackets are
    ''' wrapped in brackets, and a single quote is doubled so it stays inside the string literal.
    ''' For example, a%b' becomes a[%]b''.
    ''' </summary>
    Private Function EscapeFilterValue(value As String) As String
        Dim sb As New System.Text.StringBuilder()
        For Each c As Char In value
            Select Case c
                Case "*"c, "%"c, "["c, "]"c
                    sb.Append("[").Append(c).Append("]")
                Case "'"c
                    sb.Append("''")
                Case Else
                    sb.Append(c)
            End Select
        Next
        Return sb.ToString()
    End Function

    Private Sub bNewGroup_Click(sender As Object, e As RoutedEventArgs)

        Try
            ' Creates a group from the typed combo text if the name is not taken, reloads the
            ' groups, selects the new ID and loads its tables, which leaves every table
            ' unassigned.
            If cmbGruppen.Text <> "" Then

                Dim bereichId As Integer

                If Not Database.IsHistoryBerichNameUses(cmbGruppen.Text) Then
                    bereichId = Database.InsertHistoryBereich(cmbGruppen.Text)

                    LoadBereiche()

                    cmbGruppen.SelectedValue = bereichId
                    LoadTables(bereichId)
                Else
                    MsgBox("Es existiert bereits eine Gruppe mit diesem Namen!", vbOKOnly + vbExclamation)
                End If

            Else
                MsgBox("Es wurde kein Name angegeben!", vbOKOnly + vbExclamation)
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(ucHistoryBereichVerwaltung), ex.Message, ex)
        End Try
    End Sub

    Private Sub tbFilter_TextChanged(sender As Object, e As TextChangedEventArgs) Handles tbFilter.TextChanged
        FilterTables()
    End Sub

    ''' <summary>
    ''' Clearing the sort and then setting it again makes the views re-sort rows added through
    ''' AddNew, using the same FullName order as LoadTables.
    ''' </summary>
    Private Sub ResetSorting()
        m_UnassignedTables.Sort = ""
        m_AssignedTables.Sort = ""

        m_UnassignedTables.Sort = "FullName asc"
        m_AssignedTables.Sort = "FullName asc"
    End Sub

    Private Sub cmdRemove_MouseDown(sender As Object, e As MouseButtonEventArgs)
        Try
            ' Rows are removed only after the loop, so the SelectedItems collection being
            ' enumerated does not change while the loop is still running.
            Dim rowsToDelete As New List(Of DataRowView)

            Dim row As DataRowView
            For Each row In dgAssignedTables.SelectedItems

                ' Each row's database record is deleted by the ID stored when it was assigned.
                Database.DeleteHistoryTable(CType(row("ID"), Integer))

                ' Tabelle wieder den unzugewiesenen Tabellen hinzufügen
                Dim newRow As DataRowView = m_UnassignedTables.AddNew
                newRow("FullName") = row("FullName")
                newRow("TableName") = row("TableName")
                newRow("Schema") = row("Schema")

                rowsToDelete.Add(row)
            Next

            For Each row In rowsToDelete
                row.Delete()
            Next

            ' View aktualisieren
            m_UnassignedTables.Table.AcceptChanges()
            ' Commits the AddNew rows and the deletions in both underlying tables.
            m_AssignedTables.Table.AcceptChanges()

            ' Sortierung neu setzen, da diese verloren geht
            ResetSorting()
        Catch ex As Exception
            LogHandler.ShowError(GetType(ucHistoryBereichVerwaltung), "Fehler beim Entfernen der Tabelle!", ex)
        End Try
    End Sub

    Private Sub cmdAdd_MouseDown(sender As Object, e As MouseButtonEventArgs)
        Try
            Dim rowsToDelete As New List(Of DataRowView)

            Dim row As DataRowView
            For Each row In dgUnassignedTables.SelectedItems
                ' The returned ID is stored in the new assigned row so that the remove handler can
                ' delete the record later.
                Dim tableId As Integer = Database.InsertHistoryTable(CType(cmbGruppen.SelectedValue, Integer), CStr(row("TableName")), CStr(row("Schema")))

                ' Tabelle den zugewiesenen Tabellen hinzufügen
                Dim newRow As DataRowView = m_AssignedTables.AddNew
                newRow("FullName") = row("FullName")
                newRow("TableName") = row("TableName")
                newRow("Schema") = row("Schema")
                newRow("ID") = tableId

                rowsToDelete.Add(row)
            Next

            For Each row In rowsToDelete
                row.Delete()
            Next

            ' View aktualisieren
            m_UnassignedTables.Table.AcceptChanges()
            m_AssignedTables.Table.AcceptChanges()

            ' Sortierung neu setzen, da diese verloren geht
            ResetSorting()
        Catch ex As Exception
            LogHandler.ShowError(GetType(ucHistoryBereichVerwaltung), "Fehler beim Hinzufügen der Tabelle!", ex)
        End Try
    End Sub

    Private Sub cmbGruppen_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' No group is loaded while nothing is selected, for example right after the list is
        ' cleared.
        If cmbGruppen.SelectedValue IsNot Nothing Then
            LoadTables(CType(cmbGruppen.SelectedValue, Integer))
        End If
    End Sub

    Private Sub dgUnassignedTables_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Add and Remove are enabled only while their source grid has a selection.
        If dgUnassignedTables.SelectedItems.Count > 0 Then
            cmdAdd.IsEnabled = True
        Else
            cmdAdd.IsEnabled = False
        End If
    End Sub

    Private Sub dgAssignedTables_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If dgAssignedTables.SelectedItems.Count > 0 Then
            cmdRemove.IsEnabled = True
        Else
            cmdRemove.IsEnabled = False
        End If
    End Sub

    Private Sub cmdDeleteGroup_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' The confirmation appears only when the selected value is above zero, because AndAlso
            ' short-circuits. After deleting, LoadBereiche selects the first group again.
            If cmbGruppen.SelectedValue > 0 AndAlso MsgBox($"Soll die Gruppe ""{cmbGruppen.Text}"" wirklich gelöscht werden?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Gruppe löschen...") = MsgBoxResult.Yes Then

                Database.DeleteHistoryBereich(CInt(cmbGruppen.SelectedValue))

                LoadBereiche()
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(ucHistoryBereichVerwaltung), ex.Message, ex)
        End Try
    End Sub
End Class
