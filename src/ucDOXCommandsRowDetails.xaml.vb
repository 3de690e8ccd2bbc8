' Row-details panel for one command row that shows the groups and users assigned to that command
' and lets the user add or remove group assignments. On Loaded it reads the command ID from the
' DataContext row into m_CommandID, which every loader and dialog then uses. Each add or remove
' opens a selection dialog, writes one assignment per chosen row, then reloads both grids.
Imports System.Windows
Imports System.Windows.Controls
Public Class ucDOXCommandsRowDetails
    ''' <summary>
    ''' Set only in the Loaded handler. Before that it is 0, so the loaders and dialogs rely on
    ''' Loaded having run first.
    ''' </summary>
    Private m_CommandID As Integer

    Private Sub LoadAssignedGroups()
        Dim mGroups = DBLayerDOX.SelectDOXGroupsFromCommandID(m_CommandID).DefaultView
        dgGroups.ItemsSource = mGroups
        ' An empty result collapses the grid, so a command with no groups shows no empty table.
        If mGroups.Count > 0 Then
            dgGroups.Visibility = Visibility.Visible
        Else
            dgGroups.Visibility = Visibility.Collapsed
        End If
    End Sub

    Private Sub LoadAssignedUsers()
        Dim mUser = DBLayerDOX.SelectUsersFromCommandID(m_CommandID).DefaultView
        dgUser.ItemsSource = mUser
        If mUser.Count > 0 Then
            dgUser.Visibility = Visibility.Visible
        Else
            dgUser.Visibility = Visibility.Collapsed
        End If
    End Sub
    Private Sub cmdAddGroups_Click(sender As Object, e As RoutedEventArgs)
        AddDOXGroup2Command()
    End Sub
    Private Sub cmdDelGroups_Click(sender As Object, e As RoutedEventArgs)
        DelDOXGroup2Command()
    End Sub


    Private Sub AddDOXGroup2Command()
        ' The first string argument is the only one that differs between the add and remove
        ' dialogs.
        Dim SelectionWin As New ucSelectionWindow("ADOXGr2Cm", m_CommandID, False, "", "")
        SelectionWin.WindowStartupLocation = WindowStartupLocation.CenterScreen
        ' The DataContext row must have a NAME column, or this line throws.
        SelectionWin.Title = "Befehl """ & DirectCast(Me.DataContext, DataRowView).Item("NAME") & """ Gruppen zuweisen"
        SelectionWin.DataGrid.AddColumn("ID", "ID", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelectionWin.DataGrid.AddColumn("Name", "NAME", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelectionWin.DataGrid.AddColumn("Gruppentyp", "GROUPTYPE", ucDataGrid.ColumnType.ComboBox, True, "", "", "ID", "")
        SelectionWin.DataGrid.AddColumn("Beschreibung", "DESCRIPTION", ucDataGrid.ColumnType.Text, True, "", "", "", "")

        If SelectionWin.ShowDialog Then
            For Each row As DataRow In SelectionWin.Elements
                ' Each selected row becomes its own insert call, keyed by the command ID and that
                ' row's ID as strings.
                DBLayerDOX.InsertAssignment(2, m_CommandID.ToString, row.Item("ID").ToString)
            Next
            ' Reloads both the group and user grids, not just groups.
            LoadAssigns()
        End If

    End Sub

    Private Sub DelDOXGroup2Command()
        Dim SelectionWin As New ucSelectionWindow("DDOXGr2Cm", m_CommandID, False, "", "")
        SelectionWin.WindowStartupLocation = WindowStartupLocation.CenterScreen
        SelectionWin.Title = "Befehl """ & DirectCast(Me.DataContext, DataRowView).Item("NAME") & """ Gruppen entfernen"
        SelectionWin.DataGrid.AddColumn("ID", "ID", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelectionWin.DataGrid.AddColumn("Name", "NAME", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelectionWin.DataGrid.AddColumn("Gruppentyp", "GROUPTYPE", ucDataGrid.ColumnType.ComboBox, True, "", "", "ID", "")
        SelectionWin.DataGrid.AddColumn("Beschreibung", "DESCRIPTION", ucDataGrid.ColumnType.Text, True, "", "", "", "")

        If SelectionWin.ShowDialog Then
            For Each row As DataRow In SelectionWin.Elements
                DBLayerDOX.DeleteAssignment(2, m_CommandID.ToString, row.Item("ID").ToString)
            Next
            LoadAssigns()
        End If
    End Sub

    Private Sub ucDOXAppSpacesRowDetails_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The DataContext must be a DataRowView whose ID converts to Integer, or the cast throws.
        m_CommandID = CInt(DirectCast(Me.DataContext, DataRowView).Item("ID"))
        LoadAssigns()
    End Sub

    Private Sub LoadAssigns()
        LoadAssignedGroups()
        LoadAssignedUsers()
    End Sub

End Class
