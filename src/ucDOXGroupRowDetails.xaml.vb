' Shows the users, application spaces, commands and HID tree assigned to one DOX group, which it
' reads from the DataRowView in its DataContext, and lets the user add or remove each kind through
' selection dialogs. The Loaded handler stores the group ID in m_GroupID and calls LoadAssigns.
' Every add, remove and sync path calls LoadAssigns again after writing through DBLayerDOX, so the
' views match the database. GetLiegRightsLM is offered only for groups whose GROUPTYPE is 1.
' Inside one transaction on the shared Database.m_DataSource, it creates one DOX group per ix
' group found for the root group's users, syncs their users and HIDs, and deletes derived groups
' that no longer match. Clicking a node in the HID tree cycles its assignment code.
Imports System.Windows
Imports System.Windows.Controls
Imports ISH.Wpf.Controls.VTreeView
Imports ISH.XMLStructure
''' <summary>
''' The DataContext must be a DataRowView with ID and NAME columns, and GROUPTYPE for the rights
''' button, because the load path and every dialog title cast it directly.
''' </summary>
Public Class ucDOXGroupRowDetails

    Inherits UserControl

    ''' <summary>
    ''' Set only in the Loaded handler. All loads and assignment calls use it, so they depend on
    ''' Loaded having run first.
    ''' </summary>
    Private m_GroupID As Integer
    ''' <summary>
    ''' Group type that GetLiegRightsLM passes to InsertDOXGroup for the groups it creates. It is
    ''' declared without a type, so it is converted to Integer at the call.
    ''' </summary>
    Private m_LIEGGroupType = 2
    ''' <summary>
    ''' Raised at the end of GetLiegRightsLM after the reload, whether the sync committed or failed,
    ''' and also when it was cancelled after the transaction began.
    ''' </summary>
    Event GetLiegRightsFinished()

    ''' <summary>
    ''' Progress window for GetLiegRightsLM. Its Cancel flag is polled at each checkpoint, and the
    ''' window is closed when the method ends.
    ''' </summary>
    Private m_Status As StatusWindow



    ''' <summary>
    ''' Binds the group's users to dgUser and collapses the grid when there are none, so an empty
    ''' grid takes no layout space.
    ''' </summary>
    Private Sub LoadAssignedUsers()

        Dim datView As DataView = DBLayerDOX.SelectUsersFromGroupID(m_GroupID).DefaultView
        dgUser.ItemsSource = datView
        If datView.Count > 0 Then
            dgUser.Visibility = Visibility.Visible
        Else
            dgUser.Visibility = Visibility.Collapsed
        End If

    End Sub

    ''' <summary>
    ''' Same pattern for app spaces. GetLiegRightsLM also reads dgAppSpaces.ItemsSource to copy
    ''' these app spaces to new groups, so this load must have run before the sync.
    ''' </summary>
    Private Sub LoadAssignedAppSpaces()

        Dim datView As DataView = DBLayerDOX.SelectAppSpacesFromGroupID(m_GroupID).DefaultView
        dgAppSpaces.ItemsSource = datView
        If datView.Count > 0 Then
            dgAppSpaces.Visibility = Visibility.Visible
        Else
            dgAppSpaces.Visibility = Visibility.Collapsed
        End If

    End Sub


    ''' <summary>
    ''' Same pattern for commands: dgCommands collapses when the group has none.
    ''' </summary>
    Private Sub LoadAssignedCommands()

        Dim datView As DataView = DBLayerDOX.SelectCommandsFromGroupID(m_GroupID).DefaultView
        dgCommands.ItemsSource = datView
        If datView.Count > 0 Then
            dgCommands.Visibility = Visibility.Visible
        Else
            dgCommands.Visibility = Visibility.Collapsed
        End If

    End Sub


    ''' <summary>
    ''' Rebuilds the HID tree from scratch. Clearing the shared HIDNode.TempTree and resetting
    ''' HIDNode.HidAssignDic affects every user of those shared members, not just this control.
    ''' </summary>
    Private Sub LoadAssignedHIDs()
        trvHID.Items.Clear()
        HIDNode.TempTree.Clear()
        HIDNode.HidAssignDic = Nothing

        ' This is always true here because TempTree was just cleared, so the root elements are
        ' queried on every call.
        If Not HIDNode.TempTree.ContainsKey(String.Empty) Then
            HIDNode.TempTree.Add(String.Empty, New List(Of HIDNode))
            Dim tblRootElements As DataTable = DOX.Framework.Core.DataElements.SelectRootElements(Database.m_DataSource)
            For Each drRootElement As DataRow In tblRootElements.Rows
                ' The Like pattern '@*' skips root elements whose HID starts with '@'.
                If Not drRootElement("HID") Like "@*" Then
                    Dim HidNodeNew As New HIDNode(Database.m_DataSource, drRootElement("NAME").ToString, drRootElement("HID").ToString, 0, 0, drRootElement("RKV_ID").ToString)
                    HIDNode.TempTree(String.Empty).Add(HidNodeNew)
                End If
            Next
        End If

        ' The cached roots were built with group 0. Each one is recreated with m_GroupID as the
        ' group argument, and only these new nodes are added to trvHID.
        For Each HIDAssignInfo In HIDNode.TempTree(String.Empty)
            Dim HidNodeNew As New HIDNode(Database.m_DataSource, HIDAssignInfo.Name, HIDAssignInfo.HID, m_GroupID, 0, HIDAssignInfo.RKVId)
            trvHID.Items.Add(HidNodeNew)
        Next

    End Sub

    Private Sub cmdAddUser_Click(sender As Object, e As RoutedEventArgs)
        AddUser2DOXGroup()
    End Sub

    Private Sub cmdDelUser_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        DelUser2DOXGroup()
    End Sub

    ''' <summary>
    ''' Opens the selection dialog in mode 'AUs2DOXGr' for this group. On OK, it assigns the Id of
    ''' each selected row to the group and reloads all views. On cancel, nothing is written.
    ''' </summary>
    Private Sub AddUser2DOXGroup()

        ' The mode key and flags are interpreted by ucSelectionWindow. Both user dialogs pass True
        ' for the third argument, while the app-space and command dialogs pass False.
        Dim SelWindow As New ucSelectionWindow("AUs2DOXGr", m_GroupID, True, "", "")

        SelWindow.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
        ' The title embeds the group NAME from the DataContext row.
        SelWindow.Title = "Gruppe """ & DirectCast(DataContext, DataRowView)("NAME") & """ Benutzer zuweisen"

        ' The second argument names the data field behind each column. The loop below reads 'Id',
        ' so that field must be present in each selected row.
        SelWindow.DataGrid.AddColumn("ID", "Id", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Name", "Name", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Dienststelle", "DSTNRZK", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Loginname", "User", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("OIDC_Loginname", "OIDC_Loginname", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        ' Status is the only column added as ComboBox and with False for the fourth argument, in
        ' both user dialogs.
        SelWindow.DataGrid.AddColumn("Status", "Status", ucDataGrid.ColumnType.ComboBox, False, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Organisation", "Organisation", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("E-Mail", "Email", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Letzter Login", "LastLogin", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Lizenz", "LizenzType", ucDataGrid.ColumnType.Text, True, "", "", "", "")

        If SelWindow.ShowDialog Then

            ' Elements yields DataRows. A row whose Id cannot be converted by CInt throws and
            ' stops the loop before LoadAssigns runs.
            For Each Element As DataRow In SelWindow.Elements

                DBLayerDOX.AssignUser2DOXGroup(CInt(Element("Id")), m_GroupID)

            Next

            LoadAssigns()

        End If

    End Sub

    ''' <summary>
    ''' Mirrors AddUser2DOXGroup with mode 'DUs2DOXGr' and the same columns, calling
    ''' UnAssignUser2DOXGroup for each selected row.
    ''' </summary>
    Private Sub DelUser2DOXGroup()

        Dim SelWindow As New ucSelectionWindow("DUs2DOXGr", m_GroupID, True, "", "")

        SelWindow.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
        SelWindow.Title = "Gruppe """ & DirectCast(DataContext, DataRowView)("NAME") & """ Benutzer entfernen"


        SelWindow.DataGrid.AddColumn("ID", "Id", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Name", "Name", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Dienststelle", "DSTNRZK", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Loginname", "User", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("OIDC_Loginname", "OIDC_Loginname", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Status", "Status", ucDataGrid.ColumnType.ComboBox, False, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Organisation", "Organisation", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("E-Mail", "Email", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Letzter Login", "LastLogin", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Lizenz", "LizenzType", ucDataGrid.ColumnType.Text, True, "", "", "", "")

        If SelWindow.ShowDialog Then

            For Each Element As DataRow In SelWindow.Elements

                DBLayerDOX.UnAssignUser2DOXGroup(CInt(Element("Id")), m_GroupID)

            Next

            LoadAssigns()

        End If

    End Sub

    Private Sub cmdAddAppSpaces_Click(sender As Object, e As RoutedEventArgs)
        AddAppSpaces2DOXGroup()
    End Sub

    Private Sub cmdDelAppSpaces_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        DelAppSpaces2DOXGroup()
    End Sub

    ''' <summary>
    ''' App spaces go through the generic InsertAssignment with code 3, keyed by APPSPACE_UID and
    ''' the group ID, both passed as strings.
    ''' </summary>
    Private Sub AddAppSpaces2DOXGroup()

        Dim SelWindow As New ucSelectionWindow("AApp2DOXGr", m_GroupID, False, "", "")

        SelWindow.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
        SelWindow.Title = "Gruppe """ & DirectCast(DataContext, DataRowView)("NAME") & """ Anwendungsbereiche zuweisen"


        ' The 'APPSPACE_UID' field is the key read from each selected row below.
        SelWindow.DataGrid.AddColumn("ID", "APPSPACE_UID", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Name", "NAME", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Tabname", "TABNAME", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Kommentar", "COMMENT", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Dokumentenordner", "DOCUMENTROOTFOLDER", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Webkontent", "WEBCONTENT", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Sortierung", "SORT", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Default", "IsDefault", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Hilfelink", "HELPLINK", ucDataGrid.ColumnType.Text, True, "", "", "", "")

        If SelWindow.ShowDialog Then

            For Each element As DataRow In SelWindow.Elements

                DBLayerDOX.InsertAssignment(3, element("APPSPACE_UID").ToString, m_GroupID.ToString)

            Next

            LoadAssigns()

        End If

    End Sub

    ''' <summary>
    ''' Removal counterpart of AddAppSpaces2DOXGroup, using DeleteAssignment with the same code 3
    ''' and key order.
    ''' </summary>
    Private Sub DelAppSpaces2DOXGroup()

        Dim SelWindow As New ucSelectionWindow("DApp2DOXGr", m_GroupID, False, "", "")

        SelWindow.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
        SelWindow.Title = "Gruppe """ & DirectCast(DataContext, DataRowView)("NAME") & """ Anwendungsbereiche entfernen"


        SelWindow.DataGrid.AddColumn("ID", "APPSPACE_UID", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Name", "NAME", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Tabname", "TABNAME", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Kommentar", "COMMENT", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Dokumentenordner", "DOCUMENTROOTFOLDER", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Webkontent", "WEBCONTENT", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Sortierung", "SORT", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Default", "IsDefault", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Hilfelink", "HELPLINK", ucDataGrid.ColumnType.Text, True, "", "", "", "")

        If SelWindow.ShowDialog Then

            For Each element As DataRow In SelWindow.Elements

                DBLayerDOX.DeleteAssignment(3, element("APPSPACE_UID").ToString, m_GroupID.ToString)

            Next

            LoadAssigns()

        End If

    End Sub

    Private Sub cmdAddCommands_Click(sender As Object, e As RoutedEventArgs)
        AddCommands2DOXGroup()
    End Sub

    Private Sub cmdDelCommands_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        DelCommands2DOXGroup()
    End Sub

    ''' <summary>
    ''' Commands use assignment code 2 and the ID field of each selected row, following the same
    ''' generic assignment calls as app spaces.
    ''' </summary>
    Private Sub AddCommands2DOXGroup()

        Dim SelWindow As New ucSelectionWindow("ACm2DOXGr", m_GroupID, False, "", "")

        SelWindow.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
        SelWindow.Title = "Gruppe """ & DirectCast(DataContext, DataRowView)("NAME") & """ Befehle zuweisen"


        SelWindow.DataGrid.AddColumn("ID", "ID", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Systemname", "NAME", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Text", "TEXT", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Info", "TOOLTIP", ucDataGrid.ColumnType.Text, True, "", "", "", "")

        If SelWindow.ShowDialog Then

            For Each Element As DataRow In SelWindow.Elements

                DBLayerDOX.InsertAssignment(2, Element("ID").ToString, m_GroupID.ToString)

            Next
            LoadAssigns()

        End If

    End Sub

    ''' <summary>
    ''' Removal counterpart of AddCommands2DOXGroup, using DeleteAssignment with code 2.
    ''' </summary>
    Private Sub DelCommands2DOXGroup()

        Dim SelWindow As New ucSelectionWindow("DCm2DOXGr", m_GroupID, False, "", "")

        SelWindow.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
        SelWindow.Title = "Gruppe """ & DirectCast(DataContext, DataRowView)("NAME") & """ Befehle entfernen"


        SelWindow.DataGrid.AddColumn("ID", "ID", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Systemname", "NAME", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Text", "TEXT", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        SelWindow.DataGrid.AddColumn("Info", "TOOLTIP", ucDataGrid.ColumnType.Text, True, "", "", "", "")

        If SelWindow.ShowDialog Then

            For Each Element As DataRow In SelWindow.Elements

                DBLayerDOX.DeleteAssignment(2, Element("ID").ToString, m_GroupID.ToString)

            Next
            LoadAssigns()

        End If

    End Sub


    ''' <summary>
    ''' Runs the sync, then refreshes the HID tree again through the refresh handler.
    ''' GetLiegRightsLM has already called LoadAssigns, which reloads the tree as well.
    ''' </summary>
    Private Sub cmdGetLiegRights_Click(sender As Object, e As RoutedEventArgs)
        GetLiegRights()
        bRefreshHid_Click(sender, e)
    End Sub

    Private Sub GetLiegRights()

        GetLiegRightsLM()

    End Sub

    ''' <summary>
    ''' Target ("Soll") data comes from Query: one row per root-group user, ix group, project and
    ''' matching HID, plus any existing derived DOX group. QueryDeleteOld finds derived groups that
    ''' no longer correspond to an ix membership. QueryDelta returns the current ("Ist") users and
    ''' HIDs of every derived group. Missing groups are created first, then Soll and Ist are diffed
    ''' per group, then stale groups are deleted.
    ''' </summary>
    Private Sub GetLiegRightsLM()
        Dim DS As ISHDataSource = Database.m_DataSource

        Dim Query = ""
        Query &= "select" & vbCrLf
        Query &= "tabUser.Id as UserId," & vbCrLf
        Query &= "grpU.Id as ixGroupId,grpU.Name as ixName, grpU.Remark," & vbCrLf
        Query &= "fmsProj.RKV_KEY," & vbCrLf
        Query &= "doxGroups.ID as doxGroupId, doxGroups.DESCRIPTION as doxGroupDESCRIPTION," & vbCrLf
        Query &= "pidx.HID" & vbCrLf
        Query &= "from ISH_dox.GROUPS as g1 " & vbCrLf
        ' SEC_ASSIGN rows with XID 1 are joined as user Id1 to group Id2. Id2 is compared as
        ' nvarchar, which is why g1.ID is converted.
        Query &= "inner join ISH_dox.SEC_ASSIGN as asgUG on convert(nvarchar(100),g1.ID) = asgUG.Id2 and asgUG.XID = 1" & vbCrLf
        Query &= "inner join ixUser as tabUser on asgUG.Id1 = tabUser.Id" & vbCrLf
        Query &= "inner join ixXTab as xTabG on tabUser.Id = xTabG.Id1 and xTabG.XId = 1" & vbCrLf
        Query &= "inner join ixGroup as grpU on grpU.Id = xTabG.Id2" & vbCrLf
        ' The two ixXTab joins use XId 1 for user-to-ix-group and XId 4 for ix-group-to-project.
        Query &= "inner join ixXTab as xTabGP on grpU.Id = xTabGP.Id2 and xTabGP.XId = 4 " & vbCrLf
        Query &= "inner join fmsProject as fmsProj on xTabGP.Id1 = fmsProj.Id" & vbCrLf
        ' A derived group is recognised by NAME equal to the ix group name and DESCRIPTION 'ixName
        ' (rootName)'. For example, ix group 'A' under root 'R' matches a DOX group named 'A'
        ' described 'A (R)'. No match leaves doxGroupId NULL, which marks the group for creation.
        Query &= "left join ISH_dox.GROUPS as doxGroups on doxGroups.NAME = grpU.Name and doxGroups.DESCRIPTION = grpU.Name + ' (' + g1.NAME + ')'" & vbCrLf
        ' A left join, so projects without a PIDX row still appear, with a NULL HID.
        Query &= "left join ISH_dox.PIDX as pidx on ((fmsProj.RKV_KEY = pidx.RKV_ID))" & vbCrLf
        ' Only projects with ClassId 2, 3 or 10 take part in the target data.
        Query &= "where g1.ID = @rootGroupId and fmsProj.ClassId in (2,3,10)" & vbCrLf

        ' Returns DOX groups whose description ends in ' (rootName)' but is not produced by any
        ' current ix membership of the root's users. Unlike Query, this subquery has no project or
        ' ClassId filter.
        Dim QueryDeleteOld = "select * from ISH_dox.GROUPS" & vbCrLf
        QueryDeleteOld &= "where [DESCRIPTION] not in" & vbCrLf
        QueryDeleteOld &= "(" & vbCrLf
        QueryDeleteOld &= "Select distinct" & vbCrLf
        QueryDeleteOld &= "grpU.Name + ' (' + g1.NAME + ')'" & vbCrLf
        QueryDeleteOld &= "from ISH_dox.GROUPS as g1 " & vbCrLf
        QueryDeleteOld &= "inner join ISH_dox.SEC_ASSIGN as asgUG on convert(nvarchar(100),g1.ID) = asgUG.Id2 and asgUG.XID = 1" & vbCrLf
        QueryDeleteOld &= "inner join ixUser as tabUser on asgUG.Id1 = tabUser.Id" & vbCrLf
        QueryDeleteOld &= "inner join ixXTab as xTabG on tabUser.Id = xTabG.Id1 and xTabG.XId = 1" & vbCrLf
        QueryDeleteOld &= "inner join ixGroup as grpU on grpU.Id = xTabG.Id2" & vbCrLf
        QueryDeleteOld &= "where g1.ID = @rootGroupId" & vbCrLf
        QueryDeleteOld &= ")" & vbCrLf
        QueryDeleteOld &= "and [DESCRIPTION] like '% (' + (select name from ISH_dox.GROUPS where ID=@rootGroupId) + ')'" & vbCrLf

        ' One row per derived group, assigned user (XID 1) and HID (XID 100 or 130). Both are left
        ' joins, so a group with neither still yields one row with NULLs.
        Dim QueryDelta = "select" & vbCrLf
        QueryDelta &= "doxGroupsRef.ID as doxGroupsRefID," & vbCrLf
        QueryDelta &= "asgUG.Id1 as UserId," & vbCrLf
        QueryDelta &= "asgHID.Id2 as HID" & vbCrLf
        QueryDelta &= "from ISH_dox.GROUPS as g1 " & vbCrLf
        QueryDelta &= "inner join ISH_dox.GROUPS as doxGroupsRef on doxGroupsRef.[DESCRIPTION] like '% (' + g1.NAME + ')'" & vbCrLf
        QueryDelta &= "left join ISH_dox.SEC_ASSIGN as asgUG on convert(nvarchar(100),doxGroupsRef.ID) = asgUG.Id2 and asgUG.XID = 1" & vbCrLf
        QueryDelta &= "left join ISH_dox.SEC_ASSIGN as asgHID on convert(nvarchar(100),doxGroupsRef.ID) = asgHID.Id1 and asgHID.XID in (100,130)" & vbCrLf
        QueryDelta &= "where g1.ID = @rootGroupId " & vbCrLf
        QueryDelta &= "order by doxGroupsRef.ID,asgUG.Id1,asgHID.Id2" & vbCrLf

        Dim Cancelled As Boolean

        Try

            ' The window is shown before the transaction starts. DoEvents lets it paint and
            ' process a cancel click before Cancel is read.
            m_Status = New StatusWindow
            m_Status.Show()
            m_Status.lblCurrentGroup.Content = "Laden der Daten."
            System.Windows.Forms.Application.DoEvents()
            Cancelled = m_Status.Cancel
            If Cancelled Then
                m_Status.Close()
                ' This early exit happens before any transaction exists, so it skips the reload
                ' and the GetLiegRightsLM completion event.
                Exit Sub
            End If

            ' Commit happens only after the deletion step completes uncancelled. Otherwise the
            ' transaction is rolled back on cancel or on an exception.
            DS.BeginTransaction()

            ' Re-read from the DataContext instead of using m_GroupID.
            Dim rootGroupId = CType(DirectCast(DataContext, DataRowView)("ID"), Integer)

            Dim LiegDOXGroups = DS.RunQuery(Query, {DS.GetNewParameter("@rootGroupId", rootGroupId)})

            ' Queried before any insert, so only groups that existed at the start are candidates
            ' for deletion.
            Dim OldDOXGroups = DS.RunQuery(QueryDeleteOld, {DS.GetNewParameter("@rootGroupId", rootGroupId)})

            m_Status.lblCurrentGroup.Content = "Neue Gruppen anlegen."
            System.Windows.Forms.Application.DoEvents()
            Cancelled = m_Status.Cancel
            If Not Cancelled Then

                'anwenderrecht hinzufügen wenn nicht vorhanden
                Dim NewDoxGroupsQuery = From row In LiegDOXGroups.Rows.Cast(Of Object)()
                                        Select ixGroupId = CType(row("ixGroupId"), Integer), doxGroupId = row("doxGroupId"), Name = row("ixName") Distinct Where IsDBNull(doxGroupId)

                ' One entry per ix group that has no matching DOX group, that is, doxGroupId is
                ' NULL. Distinct collapses the repeats caused by the joined users, projects and
                ' HIDs.
                For Each NewDoxGroup In NewDoxGroupsQuery

                    ' The description uses the same 'ixName (rootName)' pattern that the three
                    ' queries match on, so later runs find this group instead of creating another.
                    Dim resultId = DBLayerDOX.InsertDOXGroup(CStr(NewDoxGroup.Name), (NewDoxGroup.Name & " (" & DirectCast(DataContext, DataRowView)("NAME") & ")"), CType(m_LIEGGroupType, Integer))
                    'Get Assigned AppSpaces from Main DOXGroup
                    For Each rowAppSp As DataRowView In dgAppSpaces.ItemsSource
                        ' Each new group gets every app space currently shown for the root group.
                        ' Ones already assigned are skipped.
                        If Not DBLayerDOX.AssignmentExists(3, rowAppSp("APPSPACE_UID").ToString, resultId) Then
                            DBLayerDOX.InsertAssignment(3, rowAppSp("APPSPACE_UID").ToString, resultId)
                        End If

                    Next


                    ' Writes the new ID and description back into every Query row for this ix
                    ' group, so the Soll grouping sees a real ID instead of NULL. Single quotes
                    ' are doubled for the DataTable.Select filter: name A'B becomes 'A''B'.
                    For Each LiegDOXGroup In LiegDOXGroups.Select("ixName = '" & Replace(NewDoxGroup.Name.ToString, "'", "''") & "'")
                        LiegDOXGroup("doxGroupId") = resultId
                        LiegDOXGroup("doxGroupDESCRIPTION") = NewDoxGroup.Name & " (" & DirectCast(DataContext, DataRowView)("NAME") & ")"
                    Next

                Next

                ' Read after the inserts, so newly created groups appear here with NULL users and
                ' HIDs and can be paired with their Soll entry.
                Dim DOXGroupsDelta As DataTable = DS.RunQuery(QueryDelta, {DS.GetNewParameter("@rootGroupId", rootGroupId)})


                'anwenderrechte entfernen wenn keinem liegenschaftsrecht angehörend
                '1. anwenderrechte hinzufügen
                '2. anwenderrechte entfernen
                '3. hids/abfragerechte zuordnen
                '4. hids entfernen

                'Gruppen bilden und matcheb
                Dim SollDOXGroups = (From row As DataRow In LiegDOXGroups.Rows.Cast(Of Object)()
                                     Group By doxGroupId = row("doxGroupId") Into g = Group
                                     Select doxGroupId,
                                            name = g.Select(Function(row) row("doxGroupDESCRIPTION").ToString).Distinct.First,
                                            users = g.Select(Function(row) row("UserId").ToString).Distinct,
                                            hids = g.Select(Function(row) row("HID")).Where(Function(value) Not IsDBNull(value)).Distinct.OrderByDescending(Function(value) value)).ToList

                ' Ist mirrors the Soll grouping above. Per derived group, it holds the distinct
                ' user IDs as strings and the non-NULL HIDs sorted descending. Soll is grouped by
                ' doxGroupId from Query, so any unresolved row keeps a NULL key.
                Dim IstDOXGroups = (From row As DataRow In DOXGroupsDelta.Rows.Cast(Of Object)()
                                    Group By doxGroupsRefID = row("doxGroupsRefID") Into g = Group
                                    Select doxGroupsRefID,
                                           users = g.Select(Function(row) row("UserId").ToString).Distinct,
                                           hids = g.Select(Function(row) row("HID")).Where(Function(value) Not IsDBNull(value)).Distinct.OrderByDescending(Function(value) value)).ToList

                If LiegDOXGroups.Rows.Count = 0 Then
                    LiegDOXGroups.Rows.Add(LiegDOXGroups.NewRow())
                End If
                If DOXGroupsDelta.Rows.Count = 0 Then
                    DOXGroupsDelta.Rows.Add(DOXGroupsDelta.NewRow())
                End If

                ' Cross join of Soll and Ist, keeping equal IDs or pairs where either ID is NULL,
                ' grouped by the non-NULL ID. For example, Soll IDs {5, 8} and Ist IDs {5, 8, 9}
                ' give groups 5 and 8. Group 9 is left untouched because an ID on only one side
                ' forms no pair.
                Dim GroupedDeltaDOXGroups = From Soll In SollDOXGroups, Ist In IstDOXGroups
                                            Where IsDBNull(Soll.doxGroupId) OrElse IsDBNull(Ist.doxGroupsRefID) OrElse Soll.doxGroupId = Ist.doxGroupsRefID
                                            Group By doxGroupID = If(IsDBNull(Soll.doxGroupId), Ist.doxGroupsRefID, Soll.doxGroupId) Into g = Group
                                            Select doxGroupID, g

                Dim Counter = 0
                ' Count enumerates the query once, and the For Each below enumerates it again.
                Dim Total = GroupedDeltaDOXGroups.Count

                For Each DoxGroup In GroupedDeltaDOXGroups

                    For Each GroupPair In DoxGroup.g

                        Counter += 1
                        m_Status.lblCurrentGroup.Content = Counter & " von " & Total & ": " & GroupPair.Soll.name
                        System.Windows.Forms.Application.DoEvents()
                        Cancelled = m_Status.Cancel
                        ' A cancel skips this pair's work. Cancelled is read again before the
                        ' deletion step, where it prevents the commit.
                        If Not Cancelled Then

                            ' Set differences drive the changes. For example, Soll users {1,2} and
                            ' Ist users {2,3} assign user 1 and unassign user 3. HIDs are diffed
                            ' the same way.
                            Dim NewUsersFromSettings = GroupPair.Soll.users.Except(GroupPair.Ist.users)
                            Dim GlobalHIDsNew = GroupPair.Soll.hids.Except(GroupPair.Ist.hids)

                            Dim UnUsedUsersFromDB = GroupPair.Ist.users.Except(GroupPair.Soll.users)
                            Dim GlobalHIDsOld = GroupPair.Ist.hids.Except(GroupPair.Soll.hids)

                            For Each user In NewUsersFromSettings

                                ' The empty-string check drops the '' that ToString yields for
                                ' NULL UserId values coming from the left joins.
                                If Not IsDBNull(user) AndAlso user <> String.Empty Then
                                    DBLayerDOX.AssignUser2DOXGroup(CType(user, Integer), CType(DoxGroup.doxGroupID, Integer))
                                End If

                            Next

                            For Each user In UnUsedUsersFromDB

                                If Not IsDBNull(user) AndAlso user <> String.Empty Then
                                    DBLayerDOX.UnAssignUser2DOXGroup(CType(user, Integer), CType(DoxGroup.doxGroupID, Integer))
                                End If

                            Next

                            ' NewHids holds every Soll HID plus all of its ancestors, found via
                            ' HID.Parent. An HID still needed as an ancestor of a wanted one is
                            ' therefore not unassigned below. The While stops at an ancestor that
                            ' is already collected.
                            Dim NewHids As New HashSet(Of String)
                            For Each globalHIDNew In GroupPair.Soll.hids
                                If Not IsDBNull(globalHIDNew) AndAlso globalHIDNew <> String.Empty AndAlso Not NewHids.Contains(CStr(globalHIDNew)) Then
                                    NewHids.Add(CStr(globalHIDNew))
                                    Dim parentHID = New DOX.Framework.Core.HID(CStr(globalHIDNew)).Parent
                                    While parentHID IsNot Nothing AndAlso NewHids.Contains(parentHID.Value) = False
                                        NewHids.Add(parentHID.Value)
                                        parentHID = parentHID.Parent
                                    End While
                                End If
                            Next

                            ' Each HID in Ist but not Soll is unassigned unless NewHids still
                            ' needs it. Its whole parent chain is then walked, and every ancestor
                            ' not in NewHids is unassigned too.
                            For Each globalHIDOld In GlobalHIDsOld
                                If Not IsDBNull(globalHIDOld) AndAlso globalHIDOld <> String.Empty Then
                                    If Not NewHids.Contains(CStr(globalHIDOld)) Then
                                        DBLayerDOX.UnassignHID(CStr(globalHIDOld), CType(DoxGroup.doxGroupID, Integer))
                                    End If
                                    Dim parentHID = New DOX.Framework.Core.HID(CStr(globalHIDOld)).Parent
                                    While parentHID IsNot Nothing
                                        If NewHids.Contains(parentHID.Value) = False Then
                                            DBLayerDOX.UnassignHID(parentHID.Value, CType(DoxGroup.doxGroupID, Integer))
                                        End If
                                        parentHID = parentHID.Parent
                                    End While
                                End If
                            Next

                            ' Each HID in Soll but not Ist is assigned with code 130, and its
                            ' ancestors are assigned with code 100. NewHidsGlobal stops a walk at
                            ' an ancestor already assigned in this pass, so a parent shared by two
                            ' new HIDs is assigned only once.
                            Dim NewHidsGlobal As New HashSet(Of String)

                            For Each globalHIDNew In GlobalHIDsNew
                                If Not IsDBNull(globalHIDNew) AndAlso globalHIDNew <> String.Empty AndAlso Not NewHidsGlobal.Contains(CStr(globalHIDNew)) Then
                                    NewHidsGlobal.Add(CStr(globalHIDNew))
                                    DBLayerDOX.AssignHID(CStr(globalHIDNew), CType(DoxGroup.doxGroupID, Integer), 130)
                                    Dim parentHID = New DOX.Framework.Core.HID(CStr(globalHIDNew)).Parent
                                    While parentHID IsNot Nothing AndAlso NewHidsGlobal.Contains(parentHID.Value) = False
                                        DBLayerDOX.AssignHID(parentHID.Value, CType(DoxGroup.doxGroupID, Integer), 100)
                                        NewHidsGlobal.Add(parentHID.Value)
                                        parentHID = parentHID.Parent
                                    End While
                                End If
                            Next

                        End If

                    Next
                Next


                'deletion of old groups
                m_Status.lblCurrentGroup.Content = "Alte Gruppen löschen."
                System.Windows.Forms.Application.DoEvents()
                Cancelled = m_Status.Cancel
                ' Deletion and commit run only if no cancel is read at this checkpoint. Each group
                ' found by QueryDeleteOld is removed through Database.DeleteItem under the
                ' 'DOXGruppen' key.
                If Not Cancelled Then

                    For Each DBDoxGroup As DataRow In OldDOXGroups.Rows
                        Database.DeleteItem(CStr(DBDoxGroup("ID")), "DOXGruppen")
                    Next

                    DS.CommitTransaction()

                    MsgBox("Fertig!", vbInformation, "Liegenschaftsrechte...")

                End If

            End If

            ' Covers a cancel at any checkpoint after BeginTransaction. HasTransaction guards the
            ' rollback call.
            If Cancelled AndAlso DS.HasTransaction Then
                DS.RollbackTransaction()
            End If

        Catch ex As Exception
            ' An exception rolls back every insert, assignment change and deletion of this run,
            ' then reports the message and exception through LogHandler.
            DS.RollbackTransaction()
            ISH.LogHandler.ShowError(GetType(ucDOXGroupRowDetails), "Fehler beim Übernehmen der Liegenschaftsrechte..." & vbCrLf & ex.Message, ex)
        End Try
        ' Runs after commit, cancel or failure alike, so the views show the database state after
        ' commit or rollback.
        LoadAssigns()

        RaiseEvent GetLiegRightsFinished()
        m_Status.Close()
    End Sub

    ''' <summary>
    ''' Depth-first search that starts at the trvHID roots when Parent is Nothing. A node matches
    ''' when its HID ends with the given HID, because of Like '*' &amp; HID, so this is a suffix
    ''' match and Like wildcards in HID take effect. The first match in pre-order wins.
    ''' </summary>
    Private Function FindHIDNodeByHID(HID As String, Parent As HIDNode) As HIDNode
        FindHIDNodeByHID = Nothing
        If Parent Is Nothing Then
            For Each ChildNode As HIDNode In trvHID.Items
                FindHIDNodeByHID = FindHIDNodeByHID(HID, ChildNode)
                If FindHIDNodeByHID IsNot Nothing Then Exit For
            Next
        Else
            If Parent.HID Like "*" & HID Then
                Return Parent
            Else
                For Each ChildNode As HIDNode In Parent.Children
                    FindHIDNodeByHID = FindHIDNodeByHID(HID, ChildNode)
                    If FindHIDNodeByHID IsNot Nothing Then Exit For
                Next
            End If
        End If
    End Function

    ''' <summary>
    ''' Same traversal as FindHIDNodeByHID, but RKVId must match exactly.
    ''' </summary>
    Private Function FindHIDNodeByRKVId(RKVId As String, Parent As HIDNode) As HIDNode
        FindHIDNodeByRKVId = Nothing
        If Parent Is Nothing Then
            For Each ChildNode As HIDNode In trvHID.Items
                FindHIDNodeByRKVId = FindHIDNodeByRKVId(RKVId, ChildNode)
                If FindHIDNodeByRKVId IsNot Nothing Then Exit For
            Next
        Else
            If Parent.RKVId = RKVId Then
                Return Parent
            Else
                For Each ChildNode As HIDNode In Parent.Children
                    FindHIDNodeByRKVId = FindHIDNodeByRKVId(RKVId, ChildNode)
                    If FindHIDNodeByRKVId IsNot Nothing Then Exit For
                Next
            End If
        End If
    End Function

    ''' <summary>
    ''' Reloads all four views. Every add, remove and sync path ends by calling this.
    ''' </summary>
    Private Sub LoadAssigns()

        LoadAssignedUsers()
        LoadAssignedAppSpaces()
        LoadAssignedCommands()
        LoadAssignedHIDs()

    End Sub

    ''' <summary>
    ''' m_GroupID is set only here, from the DataContext ID, so the DataContext must be a
    ''' DataRowView by load time.
    ''' </summary>
    Private Sub ucDOXGroupRowDetails_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        m_GroupID = CType(DirectCast(DataContext, DataRowView)("ID"), Integer)
        LoadAssigns()
    End Sub

    Private Sub bRefreshHid_Click(sender As Object, e As RoutedEventArgs)
        LoadAssignedHIDs()
    End Sub

    ''' <summary>
    ''' Cycles the clicked node's assignment 0 → 100 → 130 → 140 → 0. The current assignment is
    ''' always removed first, so code 140 ends unassigned and the other codes are replaced by the
    ''' next one. The node's AssignXID is updated in place, so no tree reload is needed.
    ''' </summary>
    Private Sub btnAssign_Click(sender As Object, e As RoutedEventArgs)
        If TypeOf sender Is Button Then
            Dim btn = DirectCast(sender, Button)
            If TypeOf btn.Tag Is HIDNode Then
                Dim Node = DirectCast(btn.Tag, HIDNode)
                ' AssignXID is held as a String and matched against numeric Case values through
                ' VB's implicit conversion.
                Dim CurrentXID As String = Node.AssignXID
                DBLayerDOX.UnassignHID(Node.HID, m_GroupID)
                Select Case CurrentXID
                    Case 0 'none
                        DBLayerDOX.AssignHID(Node.HID, m_GroupID, 100)
                        Node.AssignXID = 100
                    Case 100
                        DBLayerDOX.AssignHID(Node.HID, m_GroupID, 130)
                        Node.AssignXID = 130
                    Case 130
                        DBLayerDOX.AssignHID(Node.HID, m_GroupID, 140)
                        Node.AssignXID = 140
                    Case 140
                        Node.AssignXID = 0
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the rights-sync button only for GROUPTYPE '1'. Hidden keeps its layout space, unlike
    ''' the Collapsed used for empty grids. A DataContext that is not a DataRowView leaves the
    ''' visibility as it was.
    ''' </summary>
    Private Sub ucDOXGroupRowDetails_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If TypeOf e.NewValue Is DataRowView Then
            Dim drv = CType(e.NewValue, DataRowView)
            cmdGetLiegRights.Visibility = If(drv("GROUPTYPE").ToString = "1", Visibility.Visible, Visibility.Hidden)
        End If
    End Sub

End Class
