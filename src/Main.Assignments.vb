' Opens a shared selection dialog for linking users, groups, DOX groups and rights, and writes
' each confirmed choice to the database. Each action method follows the same sequence:
' SelWindowCommons prepares m_SelWindow for a key and the id of the current row m_Row, the method
' sets the title and grid columns, and ShowDialog blocks until the dialog closes. GetElements, an
' event handler raised from inside the dialog's grid, gathers the checked rows into m_Elements and
' closes the dialog with a true result. On confirmation each selected row is written one call at a
' time, the two other lists are reloaded and the detail view of m_Row is rebuilt.
' SelWindowClearAll then resets the shared fields, whether the dialog was confirmed or cancelled.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports ISH.Wpf.Controls

Partial Public Class Main
    Inherits System.Windows.Window

    ''' <summary>
    ''' Weist einem User DOX-Gruppen zu 
    ''' </summary>
    ''' <param name="userId"></param>
    Private Sub AddDOXGroup2User(userId As Integer)
        ' Here the key goes only to SelWindowCommons. The write below uses DBLayerDOX with the
        ' userId parameter, not AddOrDelZuweisung with the id from m_Row.
        Dim zuKey = "ADOXGr2Us"
        ' m_Row must be set before the call, because its id and name are read here.
        ' SelWindowClearAll sets m_Row to Nothing at the end, so every call needs the caller to
        ' set the row again.
        SelWindowCommons(zuKey, m_Row.Item.row("id"), False)

        m_SelWindow.Title = "Benutzer """ & m_Row.Item.row("name") & """ DOX-Gruppen zuweisen"

        m_SelWindow.DataGrid.AddColumn("ID", "ID", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("Name", "NAME", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        ' GROUPTYPE is the only combo-box column in this dialog and the only one given "ID" as its
        ' seventh argument.
        m_SelWindow.DataGrid.AddColumn("Gruppentyp", "GROUPTYPE", ucDataGrid.ColumnType.ComboBox, True, "", "", "ID", "")
        m_SelWindow.DataGrid.AddColumn("Beschreibung", "DESCRIPTION", ucDataGrid.ColumnType.Text, True, "", "", "", "")

        ' ShowDialog returns a nullable Boolean. An If treats Nothing the same as False, so a
        ' cancelled or closed dialog skips every write and only the cleanup runs.
        If m_SelWindow.ShowDialog() Then
            For Each row In m_SelWindow.Elements
                ' CInt throws on an ID that is not numeric. The loop then stops, and the
                ' assignments made before it stay written, because nothing here groups them.
                DBLayerDOX.AssignUser2DOXGroup(userId, CInt(row.Item("ID")))
            Next
            ' A user-side change reloads the group and rights lists. The detail pane is then
            ' rebuilt from m_Row and m_DetailElem, so this must run before SelWindowClearAll
            ' clears m_Row.
            m_Groups.Reload()
            m_Rights.Reload()
            UserDetailsLoad(Nothing, New ISH.Wpf.Controls.DataGridRowDetailsEventArgs(m_Row, m_DetailElem))
        End If
        SelWindowClearAll()
    End Sub

    ''' <summary>
    ''' Fügt einem User einen Gruppe hinzu 
    ''' </summary>
    Private Sub AddGroup2User()
        ' Same key string goes to SelWindowCommons and to every AddOrDelZuweisung call below, so
        ' the two stay paired.
        Dim zuKey = "AGr2Us"
        SelWindowCommons(zuKey, m_Row.Item.row("id"), False)

        m_SelWindow.Title = "Benutzer """ & m_Row.Item.row("name") & """ Gruppen zuweisen"

        m_SelWindow.DataGrid.AddColumn("ID", "Id", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("Name", "Name", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("Remark", "Remark", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("LDAPGroup", "LDAPGroup", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("ForceLDAPAssign", "ForceLDAPAssign", ucDataGrid.ColumnType.Text, True, "", "", "", "")

        If m_SelWindow.ShowDialog() Then
            For Each row In m_SelWindow.Elements
                ' The user id from m_Row comes first and the selected group id second. User–group
                ' calls pass "1" as the last argument, and group–right calls pass "9".
                Database.AddOrDelZuweisung(zuKey, m_Row.Item.row("id"), row.Item("id"), "1")
            Next
            m_Groups.Reload()
            m_Rights.Reload()
            UserDetailsLoad(Nothing, New ISH.Wpf.Controls.DataGridRowDetailsEventArgs(m_Row, m_DetailElem))
        End If


        SelWindowClearAll()
    End Sub

    ''' <summary>
    ''' Entfernt einem User eine Gruppe 
    ''' </summary>
    Private Sub DelGroup2User()
        ' Matches AddGroup2User in grid and flow. Only the key and the title differ, and the key
        ' is the only difference in the write call.
        Dim zuKey = "DGr2Us"
        SelWindowCommons(zuKey, m_Row.Item.row("id"), False)

        m_SelWindow.Title = "Benutzer """ & m_Row.Item.row("name") & """ Gruppen entfernen"

        m_SelWindow.DataGrid.AddColumn("ID", "Id", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("Name", "Name", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("Remark", "Remark", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("LDAPGroup", "LDAPGroup", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("ForceLDAPAssign", "ForceLDAPAssign", ucDataGrid.ColumnType.Text, True, "", "", "", "")

        If m_SelWindow.ShowDialog() Then
            For Each row In m_SelWindow.Elements
                Database.AddOrDelZuweisung(zuKey, m_Row.Item.row("id"), row.Item("id"), "1")
            Next
            m_Groups.Reload()
            m_Rights.Reload()
            UserDetailsLoad(Nothing, New ISH.Wpf.Controls.DataGridRowDetailsEventArgs(m_Row, m_DetailElem))
        End If


        SelWindowClearAll()
    End Sub

    ''' <summary>
    ''' Fügt einer Gruppe ein Recht hinzu 
    ''' </summary>
    Private Sub AddRight2Group()
        ' Group-side dialog: m_Row is a group here, and the selected rows are rights.
        Dim zuKey = "ARi2Gr"
        SelWindowCommons(zuKey, m_Row.Item.row("id"), False)

        m_SelWindow.Title = "Gruppe """ & m_Row.Item.row("name") & """ Rechte zuweisen"

        m_SelWindow.DataGrid.AddColumn("ID", "Id", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("Recht", "Description", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("Bereich", "ProvidedName", ucDataGrid.ColumnType.Text, False, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("Lesen", "AllowRead", ucDataGrid.ColumnType.CheckBox, False, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("Schreiben", "AllowWrite", ucDataGrid.ColumnType.CheckBox, False, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("Gruppenlevel", "GroupLevel", ucDataGrid.ColumnType.Text, False, "", "", "", "")
        ' Sized larger than the other dialogs, which keep the default size set elsewhere. This one
        ' has six columns, including two checkboxes.
        m_SelWindow.Width = 1600
        m_SelWindow.Height = 1000


        If m_SelWindow.ShowDialog() Then
            For Each row In m_SelWindow.Elements
                ' The group id from m_Row comes first and the selected right id second.
                ' AddGroup2Right keeps this same group-then-right order from the other side.
                Database.AddOrDelZuweisung(zuKey, m_Row.Item.row("id"), row.Item("id"), "9")
            Next
            ' A group-side change reloads the user and rights lists, then rebuilds the group's
            ' detail pane.
            m_User.Reload()
            m_Rights.Reload()
            GroupDetailsLoad(Nothing, New ISH.Wpf.Controls.DataGridRowDetailsEventArgs(m_Row, m_DetailElem))
        End If


        SelWindowClearAll()
    End Sub

    ''' <summary>
    ''' Entfernt einer Gruppe ein Recht 
    ''' </summary>
    Private Sub DelRight2Group()
        Dim zuKey = "DRi2Gr"
        SelWindowCommons(zuKey, m_Row.Item.row("id"), False)

        m_SelWindow.Title = "Gruppe """ & m_Row.Item.row("name") & """ Rechte entfernen"
        ' Only ID and description columns are shown. The write, the reloads and the cleanup match
        ' AddRight2Group.
        m_SelWindow.DataGrid.AddColumn("ID", "Id", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("Recht", "Description", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        If m_SelWindow.ShowDialog() Then
            For Each row In m_SelWindow.Elements
                Database.AddOrDelZuweisung(zuKey, m_Row.Item.row("id"), row.Item("id"), "9")
            Next
            m_User.Reload()
            m_Rights.Reload()
            GroupDetailsLoad(Nothing, New ISH.Wpf.Controls.DataGridRowDetailsEventArgs(m_Row, m_DetailElem))
        End If

        SelWindowClearAll()
    End Sub

    ''' <summary>
    ''' Fügt einer Gruppe einen User hinzu 
    ''' </summary>
    Private Sub AddUser2Group()
        Dim zuKey = "AUs2Gr"
        ' The third argument is True only here and in DelUser2Group, the two dialogs that list
        ' users.
        SelWindowCommons(zuKey, m_Row.Item.row("id"), True)

        m_SelWindow.Title = "Gruppe """ & m_Row.Item.row("name") & """ User zuweisen"
        m_SelWindow.DataGrid.AddColumn("ID", "Id", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("Name", "Name", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("Dienststelle", "DSTNRZK", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("Loginname", "User", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("Status", "Status", ucDataGrid.ColumnType.ComboBox, False, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("Organisation", "Organisation", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("E-Mail", "Email", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("Lizenz", "LizenzType", ucDataGrid.ColumnType.Text, True, "", "", "", "")


        If m_SelWindow.ShowDialog() Then
            For Each row In m_SelWindow.Elements
                ' The ids are swapped compared with AddGroup2User: the selected user comes first
                ' and the group from m_Row second. Every user–group call thus keeps user before
                ' group.
                Database.AddOrDelZuweisung(zuKey, row.Item("id"), m_Row.Item.row("id"), "1")
            Next
            m_User.Reload()
            m_Rights.Reload()
            GroupDetailsLoad(Nothing, New ISH.Wpf.Controls.DataGridRowDetailsEventArgs(m_Row, m_DetailElem))
        End If


        SelWindowClearAll()
    End Sub

    ''' <summary>
    ''' Entfernt einer Gruppe einen User 
    ''' </summary>
    Private Sub DelUser2Group()
        Dim zuKey = "DUs2Gr"
        SelWindowCommons(zuKey, m_Row.Item.row("id"), True)

        m_SelWindow.Title = "Gruppe """ & m_Row.Item.row("name") & """ User entfernen"
        m_SelWindow.DataGrid.AddColumn("ID", "Id", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("Name", "Name", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("Dienststelle", "DSTNRZK", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("Loginname", "User", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("Status", "Status", ucDataGrid.ColumnType.ComboBox, False, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("Organisation", "Organisation", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("E-Mail", "Email", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        ' LastLogin is shown only in this removal dialog, not in AddUser2Group.
        m_SelWindow.DataGrid.AddColumn("Letzter Login", "LastLogin", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("Lizenz", "LizenzType", ucDataGrid.ColumnType.Text, True, "", "", "", "")

        If m_SelWindow.ShowDialog() Then
            For Each row In m_SelWindow.Elements
                Database.AddOrDelZuweisung(zuKey, row.Item("id"), m_Row.Item.row("id"), "1")
            Next
            m_User.Reload()
            m_Rights.Reload()
            GroupDetailsLoad(Nothing, New ISH.Wpf.Controls.DataGridRowDetailsEventArgs(m_Row, m_DetailElem))
        End If

        SelWindowClearAll()
    End Sub

    ''' <summary>
    ''' Fügt einem Recht eine Gruppe hinzu 
    ''' </summary>
    Private Sub AddGroup2Right()
        Dim zuKey = "AGr2Ri"
        SelWindowCommons(zuKey, m_Row.Item.row("id"), False)

        ' Rights rows are titled by "description", because the user and group dialogs use "name".
        m_SelWindow.Title = "Recht """ & m_Row.Item.row("description") & """ Gruppen zuweisen"

        m_SelWindow.DataGrid.AddColumn("ID", "Id", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("Name", "Name", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("Remark", "Remark", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("LDAPGroup", "LDAPGroup", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("ForceLDAPAssign", "ForceLDAPAssign", ucDataGrid.ColumnType.Text, True, "", "", "", "")


        If m_SelWindow.ShowDialog() Then
            For Each row In m_SelWindow.Elements
                ' The selected group id comes first and the right id from m_Row second. This
                ' matches the group-then-right order of AddRight2Group.
                Database.AddOrDelZuweisung(zuKey, row.Item("id"), m_Row.Item.row("id"), "9")
            Next
            ' A right-side change reloads the user and group lists, then rebuilds the right's
            ' detail pane.
            m_User.Reload()
            m_Groups.Reload()
            RightDetailsLoad(Nothing, New ISH.Wpf.Controls.DataGridRowDetailsEventArgs(m_Row, m_DetailElem))
        End If


        SelWindowClearAll()
    End Sub

    ''' <summary>
    ''' Entfernt eine Gruppe vom Reht 
    ''' </summary>
    Private Sub DelGroup2Right()
        Dim zuKey = "DGr2Ri"
        SelWindowCommons(zuKey, m_Row.Item.row("id"), False)

        m_SelWindow.Title = "Recht """ & m_Row.Item.row("description") & """ Gruppen entfernen"

        m_SelWindow.DataGrid.AddColumn("ID", "Id", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("Name", "Name", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("Remark", "Remark", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("LDAPGroup", "LDAPGroup", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("ForceLDAPAssign", "ForceLDAPAssign", ucDataGrid.ColumnType.Text, True, "", "", "", "")


        If m_SelWindow.ShowDialog() Then
            For Each row In m_SelWindow.Elements
                Database.AddOrDelZuweisung(zuKey, row.Item("id"), m_Row.Item.row("id"), "9")
            Next
            m_User.Reload()
            m_Groups.Reload()
            RightDetailsLoad(Nothing, New ISH.Wpf.Controls.DataGridRowDetailsEventArgs(m_Row, m_DetailElem))
        End If


        SelWindowClearAll()
    End Sub

    ''' <summary>
    ''' Fügt einem Bereich eine Gruppe hinzu 
    ''' </summary>
    Private Sub AddBer2Gr()
        ' Uses the same key and title as AddGroup2Right and makes an identical write call. Only
        ' the grid differs: it shows just the Name column.
        Dim zuKey = "AGr2Ri"
        SelWindowCommons(zuKey, m_Row.Item.row("id"), False)
        m_SelWindow.Title = "Recht """ & m_Row.Item.row("description") & """ Gruppen zuweisen"

        m_SelWindow.DataGrid.AddColumn("Name", "Name", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        If m_SelWindow.ShowDialog() Then
            For Each row In m_SelWindow.Elements
                Database.AddOrDelZuweisung(zuKey, row.Item("id"), m_Row.Item.row("id"), "9")
            Next
            m_User.Reload()
            m_Groups.Reload()
            RightDetailsLoad(Nothing, New ISH.Wpf.Controls.DataGridRowDetailsEventArgs(m_Row, m_DetailElem))
        End If


        SelWindowClearAll()
    End Sub

    ''' <summary>
    ''' Entfernt einen Bereich 
    ''' </summary>
    Private Sub DelBer2Gr()
        ' Uses the same key and title as DelGroup2Right and makes the same write call, with a grid
        ' showing only Name.
        Dim zuKey = "DGr2Ri"
        SelWindowCommons(zuKey, m_Row.Item.row("id"), False)
        m_SelWindow.Title = "Recht """ & m_Row.Item.row("description") & """ Gruppen entfernen"

        m_SelWindow.DataGrid.AddColumn("Name", "Name", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        If m_SelWindow.ShowDialog() Then
            For Each row In m_SelWindow.Elements
                Database.AddOrDelZuweisung(zuKey, row.Item("id"), m_Row.Item.row("id"), "9")
            Next
            m_User.Reload()
            m_Groups.Reload()
            RightDetailsLoad(Nothing, New ISH.Wpf.Controls.DataGridRowDetailsEventArgs(m_Row, m_DetailElem))
        End If


        SelWindowClearAll()
    End Sub

    ''' <summary>
    ''' Setzt die Hilfsvariablen zurück 
    ''' </summary>
    Private Sub SelWindowClearAll()
        ' Dropping the window and row makes the next action build a fresh dialog. Clearing
        ' m_Elements keeps rows checked in one dialog out of the next.
        m_SelWindow = Nothing
        m_Row = Nothing
        m_Elements.Clear()
    End Sub

    ''' <summary>
    ''' Holt alle checked Elements und schliesst das Fenster 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub GetElements(sender As Object, e As RoutedEventArgs)
        ' The late-bound Parent chain needs the sender's grandparent to be a ucDataGrid. Any other
        ' layout makes CType throw InvalidCastException.
        Dim dg = CType(sender.parent.parent, ucDataGrid)
        ' ItemsSource must be a DataView. The loop walks the whole underlying table, so rows that
        ' the view's filter hides are still collected if checked.
        Dim dv = CType(dg.dgDataGrid.ItemsSource, DataView).Table

        For Each dr As DataRow In dv.Rows
            ' Every row needs a Checked value that CBool accepts. A DBNull there throws and the
            ' dialog stays open.
            If CBool(dr("Checked")) Then
                m_Elements.Add(dr)
            End If
        Next
        ' Setting DialogResult to True is what makes the callers' ShowDialog return True, so their
        ' writes run.
        m_SelWindow.DialogResult = True
        m_SelWindow.Close()
    End Sub
End Class
