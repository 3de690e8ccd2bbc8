' Displays the groups, app spaces and commands assigned to one user, whose ID is read from the row
' in DataContext when the control loads. Each list is bound to its own grid and collapsed when it
' is empty. The add and remove buttons open ucSelectionWindow with a type code and the user ID. On
' confirmation they assign or unassign each ticked group, then reload all three lists.
Imports System.Data
Imports System.Windows

Public Class ucTORRANORUserRowDetails

    ''' <summary>
    ''' Set only in the Loaded handler, and every loader and button handler uses it.
    ''' </summary>
    Private m_UserID As Integer

    Private Sub LoadAssignedGroups()
        Dim dvGroups As DataView = DBLayerDOX.SelectDOXGroupsFromUserID(m_UserID).DefaultView
        dgGroups.ItemsSource = dvGroups
        If dvGroups.Count > 0 Then
            dgGroups.Visibility = Windows.Visibility.Visible
        Else
            dgGroups.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    Private Sub LoadAssignedAppSpaces()
        Dim dvAppSpaces As DataView = DBLayerDOX.SelectAppSpacesFromUserID(m_UserID).DefaultView
        dgAppSpaces.ItemsSource = dvAppSpaces
        If dvAppSpaces.Count > 0 Then
            dgAppSpaces.Visibility = Windows.Visibility.Visible
        Else
            dgAppSpaces.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    Private Sub LoadAssignedCommands()
        Dim dvCommands As DataView = DBLayerDOX.SelectCommandsFromUserID(m_UserID).DefaultView
        dgCommands.ItemsSource = dvCommands
        If dvCommands.Count > 0 Then
            dgCommands.Visibility = Windows.Visibility.Visible
        Else
            dgCommands.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    Private Sub cmdAddGroups_Click(sender As Object, e As RoutedEventArgs)
        AddTORRANORGroup2User()
    End Sub

    Private Sub cmdDelGroups_Click(sender As Object, e As RoutedEventArgs)
        DelTORRANORGroup2User()
    End Sub

    Private Sub AddTORRANORGroup2User()
        ' The app-space UID and key are empty, so the selection window only collects the ticked
        ' rows and skips its node-writing branch.
        Dim ucSelW As New ucSelectionWindow("ADOXGr2Us", m_UserID, False, "", "")
        ucSelW.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        ucSelW.Title = "Benutzer """ & DirectCast(DataContext, DataRowView)("name") & """ Gruppen zuweisen"

        ' Columns must be added before ShowDialog, because the modal call blocks until the dialog
        ' closes.
        ucSelW.DataGrid.AddColumn("ID", "ID", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        ucSelW.DataGrid.AddColumn("Name", "NAME", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        ucSelW.DataGrid.AddColumn("Gruppentyp", "GROUPTYPE", ucDataGrid.ColumnType.ComboBox, True, "", "", "ID", "")
        ucSelW.DataGrid.AddColumn("Beschreibung", "DESCRIPTION", ucDataGrid.ColumnType.Text, True, "", "", "", "")

        ' ShowDialog returns a nullable Boolean, so comparing it with True treats a window closed
        ' without saving like a cancel, and nothing changes.
        If ucSelW.ShowDialog = True Then

            ' Elements holds only the rows ticked in the dialog, and each one's ID column names a
            ' group.
            For Each dr As DataRow In ucSelW.Elements
                DBLayerDOX.AssignUser2DOXGroup(m_UserID, CInt(dr("ID")))
            Next

            LoadAssigns()
        End If
    End Sub

    Private Sub DelTORRANORGroup2User()
        ' Uses a different type code than the add path but the same four columns.
        Dim ucSelW As New ucSelectionWindow("DDOXGr2Us", m_UserID, False, "", "")
        ucSelW.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        ucSelW.Title = "Benutzer """ & DirectCast(DataContext, DataRowView)("name") & """ Gruppen entfernen"

        ucSelW.DataGrid.AddColumn("ID", "ID", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        ucSelW.DataGrid.AddColumn("Name", "NAME", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        ucSelW.DataGrid.AddColumn("Gruppentyp", "GROUPTYPE", ucDataGrid.ColumnType.ComboBox, True, "", "", "ID", "")
        ucSelW.DataGrid.AddColumn("Beschreibung", "DESCRIPTION", ucDataGrid.ColumnType.Text, True, "", "", "", "")

        If ucSelW.ShowDialog = True Then
            For Each dr As DataRow In ucSelW.Elements
                DBLayerDOX.UnAssignUser2DOXGroup(m_UserID, CInt(dr("ID")))
            Next
            ' Reloads all three lists, not just the groups.
            LoadAssigns()
        End If
    End Sub

    Private Sub ucTORRANORUserRowDetails_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Assumes DataContext is a DataRowView whose ID column converts to Integer.
        m_UserID = DirectCast(DataContext, DataRowView)("ID")
        LoadAssigns()
    End Sub

    Private Sub LoadAssigns()
        LoadAssignedGroups()
        LoadAssignedAppSpaces()
        LoadAssignedCommands()
    End Sub

End Class
