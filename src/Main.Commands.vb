' Code-behind for the main window's commands and window events. It copies assignments between
' groups picked in a selection dialog, splits "dox" groups into a new group, and sets license type
' and password expiry on the selected user rows. It also builds context menus from enums, saves
' window settings, handles zoom, reports and LDAP member clearing, sizes the docks, deletes
' duplicate assignments and triggers shared reloads. Selections in the m_User, m_Groups and
' m_Rights grids drive calls to Database or DBLayerDOX, after which the grids are reloaded. Menu
' items carry an enum's integer as CommandParameter, and the handlers turn that integer back into
' a stored value.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports ISH.BLL
Imports ISH.Wpf.Controls
Imports System.Windows.Media
Imports Microsoft.Practices.Prism
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Partial Public Class Main
    Inherits Window

#Region " Class Variables "








#End Region

#Region " Commands"
    ''' <summary>
    ''' Passes the selected group's ID as the first argument and each chosen group's ID as the
    ''' second to the copy calls, so the layer to call is chosen by the selected group's type.
    ''' </summary>
    Private Sub OnCopyFromGroupAssigns(ByVal param As Object)
        ' A group row must be selected. With no selection, SelectedItem is Nothing and there is
        ' nothing to copy from.
        If m_Groups.dgDataGrid.SelectedItem Is Nothing Then Exit Sub
        ' Gruppe is the lowercased TypeName of the selected row, so "IX" and "ix" behave alike.
        ' Any type other than "ix" or "dox" leaves the filter empty and copies nothing per row,
        ' but the grids are still reloaded when the dialog is confirmed.
        Dim Gruppe As String = CStr(m_Groups.dgDataGrid.SelectedItem("TypeName").ToLower)
        Dim sFilter As String = ""
        Dim Key As String = "SelectGruppen"
        ' Prepares m_SelWindow for this key and the selected group's ID before columns are added;
        ' SelWindowClearAll at the end runs whether or not the dialog was confirmed.
        SelWindowCommons(Key, CStr(m_Groups.dgDataGrid.SelectedItem("Id")), False)

        m_SelWindow.Title = "Gruppe auswählen"


        ' The first argument is the column header and the second the bound field, e.g. header
        ' "Name" shows field "NAME".
        m_SelWindow.DataGrid.AddColumn("ID", "ID", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("Typ", "Typ", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("Name", "NAME", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("Bezeichnung", "Remark", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("LDAPGroup", "LDAPGroup", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_SelWindow.DataGrid.AddColumn("Dateisystemrechte immer zuweisen", "ForceLDAPAssign", ucDataGrid.ColumnType.CheckBox, True, "", "", "", "")

        m_SelWindow.DataGrid.AddColumn("Gruppentyp", "GROUPTYPE", ucDataGrid.ColumnType.ComboBox, True, "", "", "ID", "")

        ' Really, really dirty...
        If Gruppe = "ix" Then
            ' Both branches build the same filter, limiting the choices to the selected group's
            ' own type, e.g. "TypeName = 'dox'".
            sFilter = "TypeName = '" & Gruppe & "'"
        ElseIf Gruppe = "dox" Then
            sFilter = "TypeName = '" & Gruppe & "'"
        End If
        If sFilter <> "" Then
            Dim dv As DataView = m_SelWindow.DataGrid.Table.DefaultView
            dv.RowFilter = sFilter
            m_SelWindow.DataGrid.Table = dv.Table
        End If

        ' ShowDialog returns a nullable Boolean, so both a cancel and a closed window (Nothing)
        ' skip the copy; Elements holds the rows the user picked.
        If m_SelWindow.ShowDialog Then
            For Each row As DataRow In m_SelWindow.Elements
                If Gruppe = "ix" Then
                    Database.CopyUsers2Group(CInt(m_Groups.dgDataGrid.SelectedItem("ID")), CInt(row("ID")))
                    ' Users are always copied for "ix", but rights only when the chosen row's Typ
                    ' is neither "sg" nor "lg" in any letter case.
                    If row("Typ").ToLower <> "sg" AndAlso row("Typ").ToLower <> "lg" Then
                        Database.CopyRights2Group(CInt(m_Groups.dgDataGrid.SelectedItem("ID")), CInt(row("ID")))
                    End If
                ElseIf Gruppe = "dox" Then
                    ' For "dox" four separate copies run per chosen row: users, commands,
                    ' appspaces and HID assignments.
                    DBLayerDOX.CopyDOXUsers2Group(CInt(m_Groups.dgDataGrid.SelectedItem("ID")), CInt(row("ID")))
                    DBLayerDOX.CopyDOXCommands2Group(CInt(m_Groups.dgDataGrid.SelectedItem("ID")), CInt(row("ID")))
                    DBLayerDOX.CopyDOXAppspaces2Group(CInt(m_Groups.dgDataGrid.SelectedItem("ID")), CInt(row("ID")))
                    DBLayerDOX.CopyDOXHIDAssigns2Group(CInt(m_Groups.dgDataGrid.SelectedItem("ID")), CInt(row("ID")))
                End If
            Next
            ' All three grids are reloaded because the copies change users, groups and rights
            ' alike.
            m_User.Reload()
            m_Groups.Reload()
            m_Rights.Reload()
        End If
        SelWindowClearAll()
    End Sub

    ''' <summary>
    ''' The command is always enabled; OnCopyFromGroupAssigns itself exits when no group is
    ''' selected.
    ''' </summary>
    Private Function OnCanCopyFromGroupAssigns(ByVal param As Object) As Boolean
        Return True
    End Function

    Public ReadOnly Property CommandSeperateGroupAssigns As Commands.DelegateCommand(Of Object)
        Get
            Return m_CommandSeperateGroupAssigns
        End Get
    End Property

    ''' <summary>
    ''' Creates a new "dox" group, copies appspaces, commands and users from each selected "dox"
    ''' group into it, removes the commands from those source groups and updates their group type.
    ''' </summary>
    Private Sub OnSeperateGroupAssigns(ByVal param As Object)
        Try
            Dim aAllowedGroups As New List(Of String)
            Dim newGroupname As String
            Dim oItem As Object

            ' Only selected rows whose TypeName is "dox" are collected. If none are, the new group
            ' is still created and UpdateGroupType receives an empty string.
            For Each oItem In m_Groups.dgDataGrid.SelectedItems
                If CStr(oItem("TypeName").ToLower) = "dox" Then
                    aAllowedGroups.Add(CStr(oItem("ID")))
                End If
            Next

            ' A cancelled prompt returns an empty string, and then no group is inserted.
            newGroupname = InputBox("Gruppename", "Gruppenname eingeben", "neue Gruppe")
            If newGroupname = "" Then Exit Sub
            ' NewRow takes the grid table's schema; the row is only a template for
            ' Database.InsertRow and is not added to m_Groups.Table.
            Dim dRow As DataRow = m_Groups.Table.NewRow
            dRow.Item("Name") = newGroupname
            dRow.Item("Remark") = ""
            dRow.Item("TypeName") = "dox"
            dRow.Item("GroupType") = CInt(enGroupTypes.Allgemein)

            Database.InsertRow(dRow)

            ' LastID is used as the target of every copy below, so it is read right after the
            ' insert.
            Dim LastID As Integer = DBLayerDOX.GetLastDOXGroupID
            Dim TypeIDs As String = ""

            For Each gruppe As String In aAllowedGroups
                DBLayerDOX.CopyDOXAppspaces2Group(CInt(gruppe), LastID)
                DBLayerDOX.CopyDOXCommands2Group(CInt(gruppe), LastID)
                DBLayerDOX.CopyDOXUsers2Group(CInt(gruppe), LastID)
                ' Commands are copied to LastID before DeleteCommandsFromGroupID runs on the
                ' source group.
                DBLayerDOX.DeleteCommandsFromGroupID(CInt(gruppe))
                TypeIDs &= gruppe & ","
            Next
            ' Strips the trailing separator, e.g. "12,15," becomes "12,15".
            TypeIDs = TypeIDs.TrimEnd(","c)
            DBLayerDOX.UpdateGroupType(TypeIDs)

            ' The grid is rebuilt from the database so the new group appears, then scrolled to its
            ' ID.
            m_Groups.Table = Database.GetItemsSource(m_Groups.Type, "", "")
            m_Groups.ScrollToItem(CStr(LastID))

        Catch ex As Exception
            ' Steps completed before the exception stay in effect; the full exception text is
            ' shown.
            MsgBox("Fehler beim Rechtetrennen" & vbCrLf & ex.ToString)
        End Try
    End Sub

    Private Function OnCanSeperateGroupAssigns(ByVal param As Object) As Boolean
        Return True
    End Function

    Public ReadOnly Property ChangeMandant As Commands.DelegateCommand(Of Object)
        Get
            Return m_cmdChangeMandant
        End Get
    End Property

    ''' <summary>
    ''' Enabled only once the user grid exists and has at least one selected row; the other two user
    ''' commands use the same check.
    ''' </summary>
    Private Function OnCanChangeMandant(ByVal param As Object) As Boolean
        If Not m_User Is Nothing Then
            If m_User.dgDataGrid.SelectedItems.Count > 0 Then Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Writes the name of the Lizenzen member whose value equals param into LizenzType, e.g. param
    ''' 2 stores the name of the member with value 2; param 0 stores DBNull.
    ''' </summary>
    Private Sub OnChangeMandant(ByVal param As Object)
        Try
            Dim LizenzType As Object = [Enum].GetName(GetType(Lizenzen), CInt(param))
            If CInt(param) = 0 Then
                LizenzType = DBNull.Value
            End If
            For Each oItem As Object In m_User.dgDataGrid.SelectedItems
                ' BeginEdit and EndEdit commit the value to the underlying DataRow, and the gray
                ' background marks the edited rows in the grid.
                CType(oItem, DataRowView).BeginEdit()
                CType(oItem, DataRowView)("LizenzType") = LizenzType
                CType(oItem, DataRowView).EndEdit()
                ' ContainerFromItem returns Nothing for rows without a generated container, such
                ' as virtualized rows off screen, so only visible rows are colored.
                Dim oRow As ISH.Wpf.Controls.DataGridRow = TryCast(m_User.dgDataGrid.ItemContainerGenerator.ContainerFromItem(oItem), ISH.Wpf.Controls.DataGridRow)
                If oRow IsNot Nothing Then oRow.Background = Brushes.LightGray
            Next
        Catch ex As Exception
            MsgBox("Fehler beim Mandant schreiben!" & vbCrLf & ex.ToString)
        End Try
    End Sub

    Public ReadOnly Property ChangeLizenz As Commands.DelegateCommand(Of Object)
        Get
            Return m_cmdChangeLizenz
        End Get
    End Property

    Private Function OnCanChangeLizenz(ByVal param As Object) As Boolean
        If Not m_User Is Nothing Then
            If m_User.dgDataGrid.SelectedItems.Count > 0 Then Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Performs the same LizenzType write as OnChangeMandant and is the command bound to the menu
    ''' built by LoadLizenzCMS.
    ''' </summary>
    Private Sub OnChangeLizenz(ByVal param As Object)
        Try
            Dim LizenzType As Object = [Enum].GetName(GetType(Lizenzen), CInt(param))
            If CInt(param) = 0 Then
                LizenzType = DBNull.Value
            End If
            For Each oItem As Object In m_User.dgDataGrid.SelectedItems
                CType(oItem, DataRowView).BeginEdit()
                CType(oItem, DataRowView)("LizenzType") = LizenzType
                CType(oItem, DataRowView).EndEdit()
                CType(m_User.dgDataGrid.ItemContainerGenerator.ContainerFromItem(oItem), ISH.Wpf.Controls.DataGridRow).Background = Brushes.LightGray
            Next
        Catch ex As Exception
            MsgBox("Fehler beim Lizenz schreiben!" & vbCrLf & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Clearing first keeps repeated calls from duplicating entries. Each Lizenzen value becomes
    ''' one menu item whose integer is passed to ChangeLizenz, and Leer is shown as "Bitte wählen".
    ''' </summary>
    Private Sub LoadLizenzCMS()
        m_mnuChangeLizenz.Items.Clear()
        For Each lVal As Integer In [Enum].GetValues(GetType(Lizenzen))
            Dim sVal As String = [Enum].GetName(GetType(Lizenzen), lVal)
            If sVal = Lizenzen.Leer.ToString Then
                sVal = "Bitte wählen"
            End If
            Dim m As New MenuItem
            m.Header = sVal
            m.CommandParameter = lVal
            m.Command = Me.ChangeLizenz
            m_mnuChangeLizenz.Items.Add(m)
        Next
    End Sub

    Public ReadOnly Property ChangePasswortAblaufdatum As Commands.DelegateCommand(Of Object)
        Get
            Return m_cmdPasswortAblaufdatum
        End Get
    End Property

    Private Function OnCanChangePasswortAblaufdatum(ByVal param As Object) As Boolean
        If Not m_User Is Nothing Then
            If m_User.dgDataGrid.SelectedItems.Count > 0 Then Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' The expiry is counted from today: Täglich gives today, jede_Woche today plus 7 days and
    ''' jeden_Monat today plus one month (AddMonths clamps day 31 to the last day of a shorter
    ''' month). Any other value, including kein_Ablauf, stores DBNull.
    ''' </summary>
    Private Sub OnChangePasswortAblaufdatum(ByVal param As Object)
        Try
            Dim PasswordExpireDate As Object
            Select Case CInt(param)
                Case PasswortAblaufIntervalle.Täglich
                    PasswordExpireDate = Date.Today
                Case PasswortAblaufIntervalle.jede_Woche
                    PasswordExpireDate = Date.Today.AddDays(7)
                Case PasswortAblaufIntervalle.jeden_Monat
                    PasswordExpireDate = Date.Today.AddMonths(1)
                Case Else 'PasswortAblaufIntervalle.kein_Ablauf
                    PasswordExpireDate = DBNull.Value
            End Select
            For Each oItem As Object In m_User.dgDataGrid.SelectedItems
                CType(oItem, DataRowView).BeginEdit()
                CType(oItem, DataRowView)("PasswordExpireDate") = PasswordExpireDate
                CType(oItem, DataRowView).EndEdit()
                CType(m_User.dgDataGrid.ItemContainerGenerator.ContainerFromItem(oItem), ISH.Wpf.Controls.DataGridRow).Background = Brushes.LightGray
            Next
        Catch ex As Exception
            MsgBox("Fehler beim Passwort Ablaufdatum schreiben!" & vbCrLf & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Menu headers come from the enum names with underscores turned into spaces, e.g. "jede_Woche"
    ''' becomes "jede Woche".
    ''' </summary>
    Private Sub LoadPasswortAblaufIntervalle()
        m_mnuPasswortAblaufdatum.Items.Clear()
        For Each lVal As Integer In [Enum].GetValues(GetType(PasswortAblaufIntervalle))
            Dim sVal As String = [Enum].GetName(GetType(PasswortAblaufIntervalle), lVal)

            Dim m As New MenuItem
            m.Header = sVal.Replace("_", " ")
            m.CommandParameter = lVal
            m.Command = Me.ChangePasswortAblaufdatum
            m_mnuPasswortAblaufdatum.Items.Add(m)
        Next
    End Sub

#End Region

#Region " Settings & Dispose"

    ''' <summary>
    ''' Size is saved only in the Normal state, so a maximized or minimized size never overwrites
    ''' the restored size; state and zoom are saved every time.
    ''' </summary>
    Private Sub Main_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        My.Settings.WindowState = CInt(Me.WindowState)
        If Me.WindowState = WindowState.Normal Then
            My.Settings.LastHeight = Me.ActualHeight
            My.Settings.LastWidth = Me.ActualWidth
        End If
        My.Settings.ZoomValue = ZoomSlider.Value

        My.Settings.Save()

    End Sub

    ''' <summary>
    ''' One ScaleTransform is shared by all three grids. As a LayoutTransform it also changes their
    ''' measured size, so scrollbars follow the zoom. Grids not yet created are skipped.
    ''' </summary>
    Private Sub ZoomSlider_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Double)) Handles ZoomSlider.ValueChanged
        ' setting the scale transormation:
        Dim MyTransform As New ScaleTransform(e.NewValue, e.NewValue)
        If Not m_User Is Nothing Then
            m_User.dgDataGrid.LayoutTransform = MyTransform
        End If
        If Not m_Groups Is Nothing Then
            m_Groups.dgDataGrid.LayoutTransform = MyTransform
        End If
        If Not m_Rights Is Nothing Then
            m_Rights.dgDataGrid.LayoutTransform = MyTransform
        End If
    End Sub

    ''' <summary>
    ''' Each wheel event moves the zoom by a fixed 0.05 whatever the size of Delta; the slider's
    ''' Minimum and Maximum bound the result.
    ''' </summary>
    Private Sub ZoomSlider_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Input.MouseWheelEventArgs) Handles ZoomSlider.MouseWheel
        If e.Delta > 0 Then
            ZoomSlider.Value += 0.05
        ElseIf e.Delta < 0 Then
            ZoomSlider.Value -= 0.05
        End If
    End Sub

    ''' <summary>
    ''' Builds a list of quoted IDs of the selected users that have a non-empty Email, e.g. IDs 3
    ''' and 8 give "'3','8'". With no selection an empty filter is passed to the WinForms report
    ''' form.
    ''' </summary>
    Private Sub cmdReport_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdReport.Click
        Try
            Dim sFilter As String

            sFilter = ""
            If m_User.dgDataGrid.SelectedItems.Count > 0 Then
                For Each relation As DataRowView In m_User.dgDataGrid.SelectedItems
                    If relation("Email").ToString <> "" Then
                        sFilter &= "'" & relation("ID").ToString & "',"
                    End If
                Next
            End If
            sFilter = sFilter.ToString.TrimEnd(","c)

            Dim f As New FBerichte(Database.m_DataSource, sFilter)
            f.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
            f.ShowDialog()

        Catch ex As Exception
            MsgBox("Fehler beim Laden der Berichte" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Opens FLDAPRights without blocking, passing False; cmdUserPreview_Click opens the same form
    ''' with True.
    ''' </summary>
    Private Sub cmdLDAPRights_Click(sender As Object, e As RoutedEventArgs) Handles cmdLDAPRights.Click
        Dim LDAPRights = New FLDAPRights(False)
        LDAPRights.Show()

    End Sub

    ''' <summary>
    ''' After confirmation, each direct child of the LDAP path whose schema class equals
    ''' FLDAPRights.ElementType and whose name matches ElementPattern with Like has its "member"
    ''' attribute emptied and committed.
    ''' </summary>
    Private Sub cmdDeleteUsers_Click(sender As Object, e As RoutedEventArgs) Handles cmdDeleteUsers.Click
        If MsgBox("Wollen Sie die User wirklich aus den Rechtegruppen löschen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "User löschen...") = MsgBoxResult.Yes Then
            Try
                'Load the Path to be searched into DirectoryEntry
                Using dirEntry As New System.DirectoryServices.DirectoryEntry("LDAP://" & FLDAPRights.Server & "/" & FLDAPRights.RootDN)
                For Each subDir As System.DirectoryServices.DirectoryEntry In dirEntry.Children
                    ' Takes the part after the first "=", e.g. "CN=abc" gives "abc". A name
                    ' without "=" throws, and the message box in the Catch shows it.
                    Dim UserAccName As String = subDir.Name.Split("="c)(1)

                    If subDir.SchemaClassName = FLDAPRights.ElementType AndAlso UserAccName Like FLDAPRights.ElementPattern Then
                        subDir.Properties("member").Clear()
                        subDir.CommitChanges()
                        subDir.Close()
                    End If
                    subDir.Dispose()
                Next subDir
                End Using
            Catch ex As Exception
                MsgBox(ex.ToString)
            End Try
        End If
    End Sub

    Private Sub cmdUserPreview_Click(sender As Object, e As RoutedEventArgs) Handles cmdUserPreview.Click
        Dim LDAPRightsPreview = New FLDAPRights(True)
        LDAPRightsPreview.Show()
    End Sub

    ''' <summary>
    ''' Each dock's height limit is the window height minus 150, 175 or 200, applied only when the
    ''' result is at least 200. For example, a height of 360 sets dockUser to 210 and leaves the
    ''' other two at their previous limits. Exceptions are ignored.
    ''' </summary>
    Private Sub Main_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        Try
            Dim minHeight As Integer = 200
            If Me.ActualHeight - 150 >= minHeight Then
                dockUser.MaxHeight = Me.ActualHeight - 150
            End If
            If Me.ActualHeight - 175 >= minHeight Then
                dockGroups.MaxHeight = Me.ActualHeight - 175
            End If
            If Me.ActualHeight - 200 >= minHeight Then
                dockRights.MaxHeight = Me.ActualHeight - 200
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' After confirmation, the three delete calls run in sequence and their returned counts are
    ''' shown in one message.
    ''' </summary>
    Private Sub mnuItemDeleteDouble_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemDeleteDouble.Click
        If MsgBox("Möchten Sie wirklich alle doppelten Zuwesiungen löschen?" & vbCrLf &
                  "Achtung es können Daten verlorengehen!", MsgBoxStyle.Question Or MsgBoxStyle.YesNo,
                  "doppelte und leere Zuweisungen löschen") = MsgBoxResult.Yes Then
            Dim iXTabcount As Integer = Database.DeleteDoubleIxXTab
            Dim iSecAssigncount As Integer = Database.DeleteDoubleSec_Assign
            Dim iATVAssigncount As Integer = Database.DeleteDoublATV_Bereich_Assign
            MsgBox("Gelöschte Einträge:" & vbCrLf &
                   iXTabcount & " ixXTab" & vbCrLf &
                   iSecAssigncount & " SEC_ASSIGN" & vbCrLf &
                   iATVAssigncount & " ATV_Bereich_Assign" &
                   vbCrLf & vbCrLf, MsgBoxStyle.Information, "doppelte und leere Zuweisungen löschen")
        End If
    End Sub

#End Region

#Region " methods"
    Private Sub OnUserBeginningEdit(sender As ISH.Wpf.Controls.DataGrid, e As ISH.Wpf.Controls.DataGridBeginningEditEventArgs)
    End Sub

    ''' <summary>
    ''' The prompt editor gets the current data source and opens in its own non-modal 600×740
    ''' window.
    ''' </summary>
    Private Sub OnClickPromptEdit() Handles cmdPrompts.Click
        Dim oPromptEdit As New UcPromptEdit(Database.m_DataSource)

        Dim win As New Window With {.Content = oPromptEdit, .Title = "Prompt Editor", .Height = 740, .Width = 600}
        win.Show()
    End Sub

    ''' <summary>
    ''' Runs every entry of the shared ReloadCommands list according to its runtime type: Prism
    ''' DelegateCommand without a parameter, the generic form with Nothing, and a RoutedCommand with
    ''' no parameter or target. Entries of any other type are skipped.
    ''' </summary>
    Public Shared Sub TriggerAllReloads()
        For Each ReloadCommand As Object In ReloadCommands
            If TypeOf ReloadCommand Is Commands.DelegateCommand Then
                CType(ReloadCommand, Commands.DelegateCommand).Execute()
            ElseIf TypeOf ReloadCommand Is Commands.DelegateCommand(Of Object) Then
                CType(ReloadCommand, Commands.DelegateCommand(Of Object)).Execute(Nothing)
            ElseIf TypeOf ReloadCommand Is RoutedCommand Then
                CType(ReloadCommand, RoutedCommand).Execute(Nothing, Nothing)
            End If
        Next
    End Sub

#End Region

End Class
