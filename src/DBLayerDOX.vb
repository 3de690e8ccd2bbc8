Imports ISH.XMLStructure
Imports System.Data.Common
Imports ISH.BLL.Documents
Imports ISH.BLL
''' <summary>
''' Shared data-access methods for the ISH_DOX schema. Most members build SQL and run it through the
''' shared Database.m_DataSource, or through a passed-in ISHDataSource for the import and settings
''' helpers, and return DataTables, scalars or nothing. SEC_ASSIGN is the hub table: each row links
''' Id1 to Id2 under an XID. The select, assign, copy and clean methods differ mainly in which XID
''' values they filter on and which side of the pair holds the group. The *ForExport methods return
''' tables with a leading Checked bit column and a fixed TableName. Import, ImportTempl and
''' ImportElements read tables back from a DataSet and write them with delete-then-insert or
''' insert-or-update logic, and GetInsertForTable and GetParamsForRow build a column-for-column
''' INSERT from any DataTable.
''' </summary>
Public Class DBLayerDOX
    Public Shared Function SelectTypeEdits() As DataTable
        ' Rows come back sorted by name. Everything after -- is a SQL comment, so the ORDER BY ID
        ' text is never executed.
        Return Database.m_DataSource.RunQuery("SELECT * FROM ISH_DOX.TYPE_EDITS  order by name --ORDER BY ID")
    End Function
    ''' <summary>
    ''' Overwrites Content and NAME together, so callers must pass the current name even when only
    ''' the content changes. name is Object so DBNull can be passed. An unknown EDIT_UID makes the
    ''' UPDATE affect no rows.
    ''' </summary>
    Public Shared Sub UpdateTypeEdit(edit_uid As Guid, content As String, name As Object)
        Dim ParamList As New List(Of System.Data.Common.DbParameter)
        ParamList.Add(Database.m_DataSource.GetNewParameter("content", content))
        ParamList.Add(Database.m_DataSource.GetNewParameter("id", edit_uid))
        ParamList.Add(Database.m_DataSource.GetNewParameter("name", name))
        Database.m_DataSource.ExcecuteNonQuery("UPDATE ISH_DOX.TYPE_EDITS Set Content=@content, NAME=@name WHERE EDIT_UID=@id", ParamList.ToArray)
    End Sub
    ''' <summary>
    ''' Creates a row with empty content and the placeholder name 'Neu' under a new GUID, and
    ''' returns that GUID so the caller can load and edit the row it just created.
    ''' </summary>
    Public Shared Function InsertNewTypeEdit() As Guid
        Dim newguid As Guid = Guid.NewGuid
        Database.m_DataSource.ExcecuteNonQuery("INSERT INTO ISH_DOX.TYPE_EDITS (Content,NAME,EDIT_UID) Values ('','Neu','" & newguid.ToString & "')")
        Return newguid
    End Function
    Public Shared Sub DeleteTypeEdit(edit_uid As Guid)
        Database.m_DataSource.ExcecuteNonQuery("DELETE FROM ISH_DOX.TYPE_EDITS WHERE EDIT_UID='" & edit_uid.ToString & "'")
    End Sub


    Public Shared Function SelectAppSpaces() As DataTable
        ' Unsorted, because the ORDER BY after -- is a SQL comment.
        Return Database.m_DataSource.RunQuery("SELECT * FROM ISH_DOX.APPSPACES --ORDER BY ID")
    End Function
    ''' <summary>
    ''' All six editable columns are written on every call, so any column the caller does not mean
    ''' to change must be passed with its current value. The Object parameters allow DBNull for
    ''' nullable columns.
    ''' </summary>
    Public Shared Sub UpdateAppSpace(appspace_uid As Guid, content As String, name As Object, tabname As Object, comment As Object, docrootfolder As Object, HELPLINK As Object)
        Dim ParamList As New List(Of System.Data.Common.DbParameter)
        ParamList.Add(Database.m_DataSource.GetNewParameter("content", content))
        ParamList.Add(Database.m_DataSource.GetNewParameter("id", appspace_uid))
        ParamList.Add(Database.m_DataSource.GetNewParameter("name", name))
        ParamList.Add(Database.m_DataSource.GetNewParameter("tabname", tabname))
        ParamList.Add(Database.m_DataSource.GetNewParameter("comment", comment))
        ParamList.Add(Database.m_DataSource.GetNewParameter("docroot", docrootfolder))
        ParamList.Add(Database.m_DataSource.GetNewParameter("HELPLINK", HELPLINK))
        Database.m_DataSource.ExcecuteNonQuery("UPDATE ISH_DOX.APPSPACES SET CONTENT=@content, NAME=@name, TABNAME=@tabname, COMMENT=@comment, DOCUMENTROOTFOLDER=@docroot, HELPLINK=@HELPLINK WHERE APPSPACE_UID=@id", ParamList.ToArray)
    End Sub
    ''' <summary>
    ''' NAME and TABNAME both start as 'Neu', CONTENT as an empty string and WEBCONTENT as 0. The
    ''' returned GUID is the only way to find the row again.
    ''' </summary>
    Public Shared Function InsertNewAppSpace() As Guid
        Dim newguid As Guid = Guid.NewGuid
        Database.m_DataSource.ExcecuteNonQuery("INSERT INTO ISH_DOX.APPSPACES (APPSPACE_UID,NAME,TABNAME,CONTENT,WEBCONTENT) Values ('" & newguid.ToString & "','Neu','Neu','',0)")
        Return newguid
    End Function
    Public Shared Sub DeleteAppSpace(APPSPACE_UID As Guid)
        Database.m_DataSource.ExcecuteNonQuery("DELETE FROM ISH_DOX.APPSPACES WHERE APPSPACE_UID='" & APPSPACE_UID.ToString & "'")
    End Sub
    ''' <summary>
    ''' XID is concatenated as an integer, while Id1 and Id2 are sent as parameters with Nothing
    ''' turned into an empty string. A null id therefore matches stored empty strings, not NULL
    ''' columns. The Count(*) result is compared with 0.
    ''' </summary>
    Public Shared Function AssignmentExists(XID As Integer, Id1 As String, Id2 As String) As Boolean
        Return Database.m_DataSource.GetValue("SELECT Count(*) FROM ISH_DOX.SEC_ASSIGN WHERE XID=" & XID & " AND Id1=@id1 AND Id2=@id2",
                                              {Database.m_DataSource.GetNewParameter("@id1", If(Id1, String.Empty)),
                                               Database.m_DataSource.GetNewParameter("@id2", If(Id2, String.Empty))}) > 0
    End Function
    ''' <summary>
    ''' Performs no duplicate check. ImportTempl calls AssignmentExists first, and other callers
    ''' must do the same if a pair may already exist.
    ''' </summary>
    Public Shared Sub InsertAssignment(XID As Integer, Id1 As String, Id2 As String)
        Database.m_DataSource.ExcecuteNonQuery("INSERT INTO ISH_DOX.SEC_ASSIGN (XID, Id1, Id2) Values (" & XID & ",@id1,@id2)",
                                               Database.m_DataSource.GetNewParameter("@id1", If(Id1, String.Empty)),
                                               Database.m_DataSource.GetNewParameter("@id2", If(Id2, String.Empty)))
    End Sub
    ''' <summary>
    ''' Removes every row matching the XID/Id1/Id2 triple, so duplicate links disappear together.
    ''' </summary>
    Public Shared Sub DeleteAssignment(XID As Integer, Id1 As String, Id2 As String)
        Database.m_DataSource.ExcecuteNonQuery("DELETE FROM ISH_DOX.SEC_ASSIGN WHERE XID = " & XID & " AND Id1 = @id1 AND Id2 = @id2",
                                               Database.m_DataSource.GetNewParameter("@id1", If(Id1, String.Empty)),
                                               Database.m_DataSource.GetNewParameter("@id2", If(Id2, String.Empty)))
    End Sub
    ''' <summary>
    ''' In the queries of this class, XID 1 rows hold a user id in Id1 and a group id in Id2. The
    ''' integers reach AssignmentExists as strings through implicit conversion (5 and 12 become '5'
    ''' and '12'). The existence check keeps repeated calls from adding the same pair twice.
    ''' </summary>
    Public Shared Sub AssignUser2DOXGroup(UserID As Integer, GroupID As Integer)
        If Not AssignmentExists(1, UserID, GroupID) Then
            Database.m_DataSource.ExcecuteNonQuery("INSERT INTO ISH_DOX.SEC_ASSIGN (XID, Id1, Id2) Values (1," & UserID & "," & GroupID & ")")
        End If
    End Sub
    ''' <summary>
    ''' Deletes all XID 1 rows for this user/group pair.
    ''' </summary>
    Public Shared Sub UnAssignUser2DOXGroup(UserID As Integer, GroupID As Integer)
        Database.m_DataSource.ExcecuteNonQuery("DELETE FROM ISH_DOX.SEC_ASSIGN WHERE XID=1 AND Id1=" & UserID & " AND Id2=" & GroupID)
    End Sub
    ''' <summary>
    ''' Dispatches on the first character of Type: 'A' assigns and 'D' unassigns. Any other first
    ''' character, an empty string or Nothing (Left returns an empty string for these) does nothing.
    ''' </summary>
    Public Shared Sub AssignUser2DOXGroup(Type As String, UserID As Integer, GroupID As Integer)
        Select Case Strings.Left(Type, 1)
            Case "A"
                AssignUser2DOXGroup(UserID, GroupID)
            Case "D"
                UnAssignUser2DOXGroup(UserID, GroupID)
        End Select
    End Sub


    ''' <summary>
    ''' Returns the distinct groups linked to the user through XID 1. The filter is on sec and
    ''' GROUPS is LEFT JOINed, so a link whose group row no longer exists still yields a row with
    ''' null ID and Name.
    ''' </summary>
    Public Shared Function SelectDOXGroupsFromUserID(UserID As Integer) As DataTable
        Dim sql As String = "SELECT distinct gr.ID, gr.NAME as Name from ISH_DOX.SEC_ASSIGN as sec" & vbNewLine
        sql &= "LEFT JOIN ISH_DOX.GROUPS as gr on gr.Id=sec.Id2" & vbNewLine
        sql &= "WHERE sec.Id1=" & UserID & vbNewLine
        sql &= "AND sec.XID=1" & vbNewLine
        sql &= "ORDER BY gr.Name"
        Return Database.m_DataSource.RunQuery(sql)
    End Function
    ''' <summary>
    ''' Two hops: XID 1 rows give the user's groups, and XID 3 rows link an appspace GUID (Id1) to a
    ''' group (Id2). Joining the two on the shared Id2 yields every appspace reachable through any
    ''' of the user's groups, and distinct lists each one once. The WHERE conditions on both joined
    ''' aliases make the LEFT JOINs behave as inner joins.
    ''' </summary>
    Public Shared Function SelectAppSpacesFromUserID(UserID As Integer) As DataTable
        Dim sql As String = "SELECT distinct app.APPSPACE_UID, app.NAME as Name from ISH_DOX.APPSPACES as app" & vbNewLine
        sql &= "LEFT JOIN ISH_DOX.SEC_ASSIGN as appass on appass.Id1=app.APPSPACE_UID" & vbNewLine
        sql &= "LEFT JOIN ISH_DOX.SEC_ASSIGN as sec on sec.Id2=appass.Id2" & vbNewLine
        sql &= "WHERE sec.XID=1 AND appass.XID=3 AND sec.Id1=" & UserID & vbNewLine
        sql &= "ORDER BY app.NAME"
        Return Database.m_DataSource.RunQuery(sql)
    End Function
    ''' <summary>
    ''' Same two-hop pattern as SelectAppSpacesFromUserID, with XID 2 rows linking a command ID
    ''' (Id1) to a group (Id2).
    ''' </summary>
    Public Shared Function SelectCommandsFromUserID(UserID As Integer) As DataTable
        Dim sql As String = "SELECT distinct cm.ID, cm.NAME as Name from ISH_DOX.COMMAND as cm" & vbNewLine
        sql &= "LEFT JOIN ISH_DOX.SEC_ASSIGN as sec1 on sec1.Id1=cm.ID" & vbNewLine
        sql &= "LEFT JOIN ISH_DOX.SEC_ASSIGN as sec2 on sec2.Id2=sec1.Id2" & vbNewLine
        sql &= "WHERE sec1.XID=2 AND sec2.XID=1 AND sec2.Id1=" & UserID & vbNewLine
        sql &= "ORDER BY cm.NAME"
        Return Database.m_DataSource.RunQuery(sql)
    End Function
    ''' <summary>
    ''' Lists the members of a group through XID 1 links. The us.ID is not null test drops links
    ''' whose user row is missing. User and DSTNRZK are returned under the aliases Loginname and
    ''' Dienststelle.
    ''' </summary>
    Public Shared Function SelectUsersFromGroupID(GroupID As Integer) As DataTable
        Dim sql As String = "SELECT distinct us.ID, us.Name, us.[User] as Loginname,us.DSTNRZK as Dienststelle, us.[LizenzType] from ISH_DOX.SEC_ASSIGN as sec" & vbNewLine
        sql &= "LEFT JOIN ixuser as us on us.Id=sec.Id1" & vbNewLine
        sql &= "WHERE sec.Id2=" & GroupID & vbNewLine
        sql &= "AND sec.XID=1 AND us.ID is not null" & vbNewLine
        sql &= "ORDER BY us.Name"
        Return Database.m_DataSource.RunQuery(sql)
    End Function

    ''' <summary>
    ''' Returns the appspaces linked to the group by XID 3 rows. The group ID is written here as a
    ''' quoted string literal.
    ''' </summary>
    Public Shared Function SelectAppSpacesFromGroupID(GroupID As Integer) As DataTable
        Dim sql As String = "SELECT distinct app.APPSPACE_UID, app.NAME as Name from ISH_DOX.APPSPACES as app" & vbNewLine
        sql &= "LEFT JOIN ISH_DOX.SEC_ASSIGN as ass on ass.Id1=app.APPSPACE_UID" & vbNewLine
        sql &= "WHERE ass.XID = 3 AND ass.Id2='" & GroupID & "'" & vbNewLine
        sql &= "ORDER BY app.NAME"
        Return Database.m_DataSource.RunQuery(sql)
    End Function
    ''' <summary>
    ''' Like SelectCommandsFromUserID but for a single group, with the command Text and its TOOLTIP
    ''' under the alias Info.
    ''' </summary>
    Public Shared Function SelectCommandsFromGroupID(GroupID As Integer) As DataTable
        Dim sql As String = "SELECT distinct cm.ID, cm.NAME as Name, cm.Text, cm.TOOLTIP as Info from ISH_DOX.COMMAND as cm" & vbNewLine
        sql &= "LEFT JOIN ISH_DOX.SEC_ASSIGN as sec on sec.Id1=cm.ID" & vbNewLine
        sql &= "WHERE sec.XID=2 AND sec.Id2=" & GroupID & vbNewLine
        sql &= "ORDER BY cm.NAME"
        Return Database.m_DataSource.RunQuery(sql)
    End Function
    ''' <summary>
    ''' Reverse of SelectAppSpacesFromUserID. It returns the users whose XID 1 group also has an XID
    ''' 3 link to this appspace. The GUID is compared in the lowercase hyphenated form that
    ''' Guid.ToString produces.
    ''' </summary>
    Public Shared Function SelectUsersFromAppSpaceID(AppSpaceID As Guid) As DataTable
        Dim sql() As String = {"SELECT distinct us.Id, us.Name from ixuser as us",
        "LEFT JOIN ISH_DOX.SEC_ASSIGN as sec on sec.Id1=us.Id",
        "LEFT JOIN ISH_DOX.SEC_ASSIGN as ass on ass.Id2=sec.Id2"}
        Dim sqlstring As String = String.Join(vbNewLine, sql)
        sqlstring &= vbNewLine
        sqlstring &= "WHERE sec.XID=1 AND ass.XID=3 AND us.Id is not null AND ass.Id1='" & AppSpaceID.ToString & "'" & vbNewLine
        sqlstring &= "ORDER BY us.Name"
        Return Database.m_DataSource.RunQuery(sqlstring)
    End Function
    ''' <summary>
    ''' Returns the groups that carry an XID 3 link to the appspace.
    ''' </summary>
    Public Shared Function SelectDOXGroupsFromAppSpaceID(AppSpaceID As Guid) As DataTable
        Dim sql() As String = {"SELECT distinct gr.ID, gr.NAME as Name from ISH_DOX.GROUPS as gr",
"LEFT JOIN ISH_DOX.SEC_ASSIGN as ass on ass.Id2=gr.ID"}
        Dim sqlstring As String = String.Join(vbNewLine, sql)
        sqlstring &= vbNewLine
        sqlstring &= "WHERE ass.XID = 3 AND ass.Id1='" & AppSpaceID.ToString & "'" & vbNewLine
        sqlstring &= "ORDER BY gr.NAME"
        Return Database.m_DataSource.RunQuery(sqlstring)
    End Function

    ''' <summary>
    ''' Returns users who belong (XID 1) to a group that holds the command (XID 2), joined through
    ''' the shared group id in Id2.
    ''' </summary>
    Public Shared Function SelectUsersFromCommandID(CommandID As Integer) As DataTable
        Dim sql() As String = {"SELECT distinct us.Id, us.Name from ixuser as us",
        "LEFT JOIN ISH_DOX.SEC_ASSIGN as sec1 on sec1.Id1=us.Id",
        "LEFT JOIN ISH_DOX.SEC_ASSIGN as sec2 on sec2.Id2=sec1.Id2"}
        Dim sqlstring As String = String.Join(vbNewLine, sql)
        sqlstring &= vbNewLine
        sqlstring &= "WHERE sec1.XID=1 AND sec2.XID=2 AND us.Id is not null AND sec2.Id1=" & CommandID & vbNewLine
        sqlstring &= "ORDER BY us.Name"
        Return Database.m_DataSource.RunQuery(sqlstring)
    End Function
    ''' <summary>
    ''' Returns the groups that carry an XID 2 link to the command.
    ''' </summary>
    Public Shared Function SelectDOXGroupsFromCommandID(CommandID As Integer) As DataTable
        Dim sql() As String = {"SELECT distinct gr.ID, gr.NAME as Name from ISH_DOX.GROUPS as gr",
        "LEFT JOIN ISH_DOX.SEC_ASSIGN as sec on sec.Id2=gr.ID"}
        Dim sqlstring As String = String.Join(vbNewLine, sql)
        sqlstring &= vbNewLine
        sqlstring &= "WHERE sec.XID=2 AND sec.Id1=" & CommandID & vbNewLine
        sqlstring &= "ORDER BY gr.NAME"
        Return Database.m_DataSource.RunQuery(sqlstring)
    End Function
    ''' <summary>
    ''' Returns complete GROUPS rows. The IN subquery lists a group once even if it has several XID
    ''' 3 links to the appspace. A Nothing argument is sent as an empty string.
    ''' </summary>
    Public Shared Function SelectAppSpacesGroups(appSpaceID As String) As DataTable
        Dim sql() As String = {"SELECT grp.* FROM ISH_DOX.Groups as grp",
                  "where ID in(",
                  "SELECT Id2 FROM ISH_DOX.SEC_ASSIGN as sec",
                  "WHERE sec.XID=3 and Id1 = @appuid)",
                  "order by grp.Name" & vbNewLine}

        Return Database.m_DataSource.RunQuery(String.Join(vbNewLine, sql), {Database.m_DataSource.GetNewParameter("@appuid", If(appSpaceID, String.Empty))})
    End Function
    ''' <summary>
    ''' Each export query prepends Checked as bit 0 so a grid can mark the rows to include. The
    ''' TableName set afterwards is the name that Import looks up in the DataSet.
    ''' </summary>
    Public Shared Function SelectAPPSPACESForExport() As DataTable
        Dim dt As DataTable = Database.m_DataSource.RunQuery("SELECT Convert(bit,'0') as Checked, * FROM ISH_DOX.APPSPACES  order by name")
        dt.TableName = "APPSPACES"
        Return dt
    End Function
    Public Shared Function SelectSettingsForExport() As DataTable
        Dim dt As DataTable = Database.m_DataSource.RunQuery("SELECT Convert(bit,'0') as Checked, * FROM ISH_DOX.SETTINGS order by Name")
        dt.TableName = "Settings"
        Return dt
    End Function
    Public Shared Function SelectTYPE_EDITSForExport() As DataTable
        Dim dt As DataTable = Database.m_DataSource.RunQuery("SELECT Convert(bit,'0') as Checked, * FROM ISH_DOX.TYPE_EDITS order by name")
        dt.TableName = "TYPE_EDITS"
        Return dt
    End Function
    Public Shared Function SelectTYPE_FIELDSForExport() As DataTable
        Dim dt As DataTable = Database.m_DataSource.RunQuery("SELECT Convert(bit,'0') as Checked, * FROM ISH_DOX.TYPE_FIELDS order by name")
        dt.TableName = "TYPE_FIELDS"
        Return dt
    End Function
    Public Shared Function SelectLookUp_ValuesForExport() As DataTable
        ' Sorted by LOOKUPID. Import does not keep these ids; it renumbers them on the target.
        Dim dt As DataTable = Database.m_DataSource.RunQuery("SELECT Convert(bit,'0') as Checked, * FROM ISH_DOX.LOOKUP_VALUES order by LOOKUPID")
        dt.TableName = "LOOKUP_VALUES"
        Return dt
    End Function
    Public Shared Function SelectTYPE_TABLE_FIELDSForExport() As DataTable
        Dim dt As New DataTable
        ' TYPE_TABLE_FIELDS is optional. When no base table of that name exists, the method
        ' returns an empty DataTable with no columns and no TableName. Import checks the target
        ' the same way before writing this table.
        If TableViewExists("ISH_DOX", "TYPE_TABLE_FIELDS", TableView.Table) Then
            dt = Database.m_DataSource.RunQuery("SELECT Convert(bit,'0') as Checked, * FROM ISH_DOX.TYPE_TABLE_FIELDS order by name")
            dt.TableName = "TYPE_TABLE_FIELDS"
        End If
        Return dt
    End Function
    Public Shared Function SelectTYPESForExport() As DataTable
        ' Adds the type group's NAME as the column Gruppe for display. Import removes that column
        ' before building its INSERT because TYPES has no such column.
        Dim dt As DataTable = Database.m_DataSource.RunQuery("SELECT Convert(bit,'0') as Checked, ty.*,tg.NAME as Gruppe FROM ISH_DOX.TYPES as ty left join ISH_DOX.TYPE_GROUPS as tg on ty.GROUP_UID = tg.GROUP_UID  order by name")
        dt.TableName = "TYPES"
        Return dt
    End Function
    Public Shared Function SelectTYPE_GROUPSForExport() As DataTable
        Dim dt As DataTable = Database.m_DataSource.RunQuery("SELECT Convert(bit,'0') as Checked, * FROM ISH_DOX.TYPE_GROUPS order by name")
        dt.TableName = "TYPE_GROUPS"
        Return dt
    End Function
    Public Shared Function SelectIMAGESForExport() As DataTable
        ' Exports only images referenced from IMAGES_ASSIGN, and distinct collapses an image
        ' assigned several times into one row. In the LIKE pattern each underscore matches any
        ' single character. Because of the LEFT JOIN, an assignment pointing at a missing image
        ' yields a row of nulls.
        Dim SQL As String = "select distinct Convert(bit,'0') as Checked, i.* from ish_dox.IMAGES_ASSIGN as asg" & vbNewLine
        SQL &= "left join ish_dox.IMAGES as i on asg.IMAGEID = i.ID" & vbNewLine
        SQL &= "where not asg.xkey like 'IMG_PRESENTER_%' order by name" & vbNewLine

        Dim dt As DataTable = Database.m_DataSource.RunQuery(SQL)
        dt.TableName = "IMAGES"
        Return dt
    End Function
    Public Shared Function SelectIMAGES_ASSIGNForExport() As DataTable
        Dim dt As DataTable = Database.m_DataSource.RunQuery("SELECT Convert(bit,'0') as Checked, * FROM ISH_DOX.IMAGES_ASSIGN")
        dt.TableName = "IMAGES_ASSIGN"
        Return dt
    End Function
    Public Shared Function SelectSEC_ASSIGNForExport() As DataTable
        ' Combines the stored XID 4, 5 and 6 rows with generated ones. For every appspace, each
        ' type that has no XID 4 row at all is emitted as an XID 4 link to that appspace, and each
        ' type group without an XID 5 row as an XID 5 link. For example, 3 appspaces and 2
        ' unlinked types add 6 rows. Column names come from the first SELECT, and GUIDs are
        ' lowercased.
        Dim SQL As String = "SELECT Convert(bit,'0') as Checked, XID,ID1,ID2 FROM ISH_DOX.SEC_ASSIGN WHERE XID IN (4,5,6)" & vbNewLine
        SQL &= "UNION ALL" & vbNewLine
        SQL &= "SELECT Convert(bit,'0'),4,Lower(t.TYPE_UID),lower(a.appspace_uid) from ish_dox.appspaces as a " & vbNewLine
        SQL &= "  cross apply (select type_uid from ish_dox.types left join ish_dox.sec_assign as asg on upper(type_uid) = upper(asg.id1) and asg.xid=4 where asg.id2 is null) as t" & vbNewLine
        SQL &= "UNION ALL" & vbNewLine
        SQL &= "SELECT Convert(bit,'0'),5,Lower(g.GROUP_UID),lower(a.appspace_uid) from ish_dox.appspaces as a " & vbNewLine
        SQL &= "  cross apply (select GROUP_UID from ish_dox.TYPE_GROUPS left join ish_dox.sec_assign as asg on upper(GROUP_UID) = upper(asg.id1) and asg.xid=5 where asg.id2 is null) as g"

        Dim dt As DataTable = Database.m_DataSource.RunQuery(SQL)
        dt.TableName = "SEC_ASSIGN"
        Return dt
    End Function
    Public Shared Function SelectPIDX_ASSIGN_TYPESForExport() As DataTable
        Dim dt As DataTable = Database.m_DataSource.RunQuery("SELECT Convert(bit,'0') as Checked, * FROM ISH_DOX.PIDX_ASSIGN_TYPES order by name")
        dt.TableName = "PIDX_ASSIGN_TYPES"
        Return dt
    End Function
    ''' <summary>
    ''' Writes the configuration tables in a fixed order, and the order matters: TYPES runs before
    ''' TYPE_FIELDS so that the fields of replaced types are cleared before new ones are inserted.
    ''' Most tables replace an existing row with the same key by deleting it and then inserting the
    ''' imported row. SEC_ASSIGN rows are only added when missing. Tables read without a Contains or
    ''' Nothing check must exist in importDS, or the row loop throws. The only return statement
    ''' returns True, so failures surface as exceptions.
    ''' </summary>
    Public Shared Function Import(importDS As DataSet, ds As ISHDataSource, isOverWriteSettingsEnabled As Boolean) As Boolean
        Dim SQL As String = ""
        Dim Params As Dictionary(Of String, DbParameter) = Nothing

        'Insert APPSPACES
        Dim tblAppSpaces As DataTable = importDS.Tables("APPSPACES")
        ' The INSERT text is built once per table from the imported columns and reused for every
        ' row. GetParamsForRow supplies a parameter named @column for each of those columns.
        SQL = GetInsertForTable(tblAppSpaces)
        For Each row As DataRow In tblAppSpaces.Rows
            Params = GetParamsForRow(row)
            ' The existence check uses the GUID text. Deleting first lets the following INSERT
            ' write the imported values without colliding with the existing key.
            Dim existingRow = ds.GetValue("SELECT APPSPACE_UID FROM ISH_DOX.APPSPACES WHERE APPSPACE_UID=@uid", {ds.GetNewParameter("@uid", row("APPSPACE_UID").ToString)})
            If Not existingRow Is Nothing AndAlso Not IsDBNull(existingRow) Then
                ds.ExcecuteNonQuery("DELETE FROM ISH_DOX.APPSPACES WHERE APPSPACE_UID=@uid", {ds.GetNewParameter("@uid", row("APPSPACE_UID").ToString)})
            End If
            ds.ExcecuteNonQuery(SQL, Params.Values.ToArray)
        Next


        'Insert Settings
        If importDS.Tables.Contains("Settings") Then
            ' Settings go through a separate routine because existing rows are matched on several
            ' columns and are only overwritten when isOverWriteSettingsEnabled is set.
            GetInsertForSettings(importDS.Tables("Settings"), isOverWriteSettingsEnabled)
        End If

        'Insert LookUps
        Dim tblLookUps As DataTable = importDS.Tables("LOOKUP_VALUES")
        If Not tblLookUps Is Nothing Then
            SQL = GetInsertForTable(tblLookUps)
            ' Imported LOOKUPID values are replaced by consecutive ids starting at the value
            ' GetNextLookupId returns. For example, 3 rows with a next id of 50 get 50, 51 and 52.
            ' The row is changed before GetParamsForRow so the parameter carries the new id.
            Dim nextLookupId As Integer = DOX.Framework.Core.DataLookup.GetNextLookupId(ds, "LOOKUP_VALUES", "LOOKUPID")
            For Each row As DataRow In tblLookUps.Rows
                row("LOOKUPID") = nextLookupId
                Params = GetParamsForRow(row)
                Dim existingRow = ds.GetValue("SELECT APPSPACE_UID FROM ISH_DOX.LOOKUP_VALUES WHERE LOOKUP_BERID=@berid And Value=@value and isnull(name,'')= @name",
                                              {ds.GetNewParameter("@berid", row("LOOKUP_BERID").ToString),
                                               ds.GetNewParameter("@value", row("Value").ToString),
                                               ds.GetNewParameter("@name", row("Name").ToString)})
                ' A target entry with the same LOOKUP_BERID, Value and Name is removed so the
                ' renumbered row replaces it instead of duplicating it. isnull(name,'') lets a
                ' stored NULL name match an imported DBNull, whose ToString is an empty string.
                If Not existingRow Is Nothing AndAlso Not IsDBNull(existingRow) Then
                    ds.ExcecuteNonQuery("DELETE FROM ISH_DOX.LOOKUP_VALUES WHERE LOOKUP_BERID=@berid And Value=@value and isnull(name,'')= @name",
                                        {ds.GetNewParameter("@berid", row("LOOKUP_BERID").ToString),
                                         ds.GetNewParameter("@value", row("Value").ToString),
                                         ds.GetNewParameter("@name", row("Name").ToString)})
                End If
                ds.ExcecuteNonQuery(SQL, Params.Values.ToArray)
                ' Incremented for every row, including replacements, so ids stay unique within the
                ' batch.
                nextLookupId += 1
            Next
        End If

        'Insert Types
        Dim tblTypeEdits As DataTable = importDS.Tables("TYPE_EDITS")
        SQL = GetInsertForTable(tblTypeEdits)
        For Each row As DataRow In tblTypeEdits.Rows
            Params = GetParamsForRow(row)
            Dim existingRow = ds.GetValue("SELECT EDIT_UID FROM ISH_DOX.TYPE_EDITS WHERE EDIT_UID=@uid", {ds.GetNewParameter("@uid", row("EDIT_UID").ToString)})
            If Not existingRow Is Nothing AndAlso Not IsDBNull(existingRow) Then
                ds.ExcecuteNonQuery("DELETE FROM ISH_DOX.TYPE_EDITS WHERE EDIT_UID=@uid", {ds.GetNewParameter("@uid", row("EDIT_UID").ToString)})
            End If
            ds.ExcecuteNonQuery(SQL, Params.Values.ToArray)
        Next

        Dim tblTypes As DataTable = importDS.Tables("TYPES")
        ' When the import file has no ALLOWSUBELEMENTS column, one is added as an expression
        ' column that evaluates to FALSE, so the generated INSERT always lists it.
        If Not tblTypes.Columns.Contains("ALLOWSUBELEMENTS") Then
            tblTypes.Columns.Add("ALLOWSUBELEMENTS", GetType(Boolean), "FALSE")
        End If
        If tblTypes.Columns.Contains("Gruppe") Then
            tblTypes.Columns.Remove("Gruppe")
        End If
        SQL = GetInsertForTable(tblTypes)
        ' Checked once before the loop. Only when TYPE_FIELDS is a base table are the fields of a
        ' replaced type deleted along with the type.
        Dim istfExists As TableView = IsTableOrView("ISH_dox", "TYPE_FIELDS")
        For Each dtRow As DataRow In tblTypes.Rows
            Params = GetParamsForRow(dtRow)
            ' A DBNull ALLOWSUBELEMENTS value is replaced with False, and a missing key gets its
            ' own False parameter. The column is therefore never written as NULL.
            If Params.ContainsKey("ALLOWSUBELEMENTS") Then
                If Params("ALLOWSUBELEMENTS").Value Is DBNull.Value Then
                    Params("ALLOWSUBELEMENTS").Value = False
                End If
            Else
                Params.Add("ALLOWSUBELEMENTS", ds.GetNewParameter("@allowsubelements", False))
            End If
            Dim existingRow = ds.GetValue("SELECT TYPE_UID FROM ISH_DOX.TYPES WHERE TYPE_UID=@uid", {ds.GetNewParameter("@uid", dtRow("TYPE_UID").ToString)})
            If Not existingRow Is Nothing AndAlso Not IsDBNull(existingRow) Then
                ds.ExcecuteNonQuery("DELETE FROM ISH_DOX.TYPES WHERE TYPE_UID=@uid", {ds.GetNewParameter("@uid", dtRow("TYPE_UID").ToString)})
                '++PTS 1483
                If istfExists = TableView.Table Then
                    ds.ExcecuteNonQuery("DELETE FROM ISH_DOX.TYPE_FIELDS WHERE TYPE_UID=@uid", {ds.GetNewParameter("@uid", dtRow("TYPE_UID").ToString)})
                End If
                '--PTS 1483
            End If


            ' Types the IMAGE parameter as SqlDbType.Image so that binary data is sent correctly.
            ' The TYPES table must contain an IMAGE column and the parameters must be SqlParameter
            ' objects, otherwise the dictionary lookup or the cast throws.
            CType(Params("IMAGE"), System.Data.SqlClient.SqlParameter).SqlDbType = SqlDbType.Image
            ds.ExcecuteNonQuery(SQL, Params.Values.ToArray)
        Next


        'Insert Type-Fields
        '++PTS 1483 - Tabelle ISH_DOX.TYPE_FIELDS ist entfallen
        If importDS.Tables.Contains("TYPE_FIELDS") Then
            Dim tblTypeFields As DataTable = importDS.Tables("TYPE_FIELDS")
            ' Field rows are inserted without their own delete, because the fields of every
            ' replaced type were already removed in the TYPES loop.
            If IsTableOrView("ISH_dox", "TYPE_FIELDS") = TableView.Table Then
                SQL = GetInsertForTable(tblTypeFields)
                For Each row As DataRow In tblTypeFields.Rows
                    Params = GetParamsForRow(row)
                    ds.ExcecuteNonQuery(SQL, Params.Values.ToArray)
                Next
            End If
            '--PTS 1483 - Tabelle ISH_DOX.TYPE_FIELDS ist entfallen
        End If

        'Insert Table-Fields
        Dim tbltableFields As DataTable = importDS.Tables("TYPE_TABLE_FIELDS")
        If tbltableFields IsNot Nothing AndAlso TableViewExists("ISH_dox", "TYPE_TABLE_FIELDS", TableView.Table) Then
            SQL = GetInsertForTable(tbltableFields)
            For Each row As DataRow In tbltableFields.Rows
                ' Each imported row first removes any target row with the same NAME and TABLE_NAME
                ' pair, then any row with the same ID. The imported row therefore replaces both a
                ' same-named entry and a same-ID entry.
                ds.ExcecuteNonQuery("DELETE FROM ISH_DOX.TYPE_TABLE_FIELDS WHERE NAME=@name AND TABLE_NAME=@tablename",
                                    {ds.GetNewParameter("@name", row("NAME").ToString),
                                     ds.GetNewParameter("@tablename", row("TABLE_NAME").ToString)})
                Dim existingRow = ds.GetValue("SELECT ID FROM ISH_DOX.TYPE_TABLE_FIELDS WHERE ID=@id", {ds.GetNewParameter("@id", row("ID").ToString)})
                If Not existingRow Is Nothing AndAlso Not IsDBNull(existingRow) Then
                    ds.ExcecuteNonQuery("DELETE FROM ISH_DOX.TYPE_TABLE_FIELDS WHERE ID=@id", {ds.GetNewParameter("@id", row("ID").ToString)})
                End If
                Params = GetParamsForRow(row)
                ds.ExcecuteNonQuery(SQL, Params.Values.ToArray)
            Next

        End If
        'Insert TypeGroups

        Dim tblTypeGroups As DataTable = importDS.Tables("TYPE_GROUPS")
        SQL = GetInsertForTable(tblTypeGroups)
        For Each row As DataRow In tblTypeGroups.Rows
            Params = GetParamsForRow(row)
            Dim existingRow = ds.GetValue("SELECT GROUP_UID FROM ISH_DOX.TYPE_GROUPS WHERE GROUP_UID=@uid", {ds.GetNewParameter("@uid", row("GROUP_UID").ToString)})
            If Not existingRow Is Nothing AndAlso Not IsDBNull(existingRow) Then
                ds.ExcecuteNonQuery("DELETE FROM ISH_DOX.TYPE_GROUPS WHERE GROUP_UID=@uid", {ds.GetNewParameter("@uid", row("GROUP_UID").ToString)})
            End If
            ds.ExcecuteNonQuery(SQL, Params.Values.ToArray)
        Next


        'Insert Images
        Dim tblImages As DataTable = importDS.Tables("IMAGES")
        SQL = GetInsertForTable(tblImages)
        For Each row As DataRow In tblImages.Rows
            Params = GetParamsForRow(row)
            Dim existingRow = ds.GetValue("SELECT ID FROM ISH_DOX.IMAGES WHERE ID=@id", {ds.GetNewParameter("@id", row("ID").ToString)})
            If Not existingRow Is Nothing AndAlso Not IsDBNull(existingRow) Then
                ds.ExcecuteNonQuery("DELETE FROM ISH_DOX.IMAGES WHERE ID=@id", {ds.GetNewParameter("@id", row("ID").ToString)})
            End If
            ds.ExcecuteNonQuery(SQL, Params.Values.ToArray)
        Next

        'Insert Image-Assigns

        Dim tblImage_Assign As DataTable = importDS.Tables("IMAGES_ASSIGN")
        SQL = GetInsertForTable(tblImage_Assign)
        For Each row As DataRow In tblImage_Assign.Rows
            Params = GetParamsForRow(row)
            ' Two removals precede the insert: the row with the same ID, and then the row GetValue
            ' returns for the same XID and XKEY, so the imported assignment takes over that key.
            ' Despite its name, @typeuid carries the XID value.
            Dim existingRow = ds.GetValue("SELECT ID FROM ISH_DOX.IMAGES_ASSIGN WHERE ID=@id", {ds.GetNewParameter("@id", row("ID").ToString)})
            If Not existingRow Is Nothing AndAlso Not IsDBNull(existingRow) Then
                ds.ExcecuteNonQuery("DELETE FROM ish_dox.images_assign where id=@id", {ds.GetNewParameter("@id", existingRow)})
            End If
            Dim parr() As DbParameter = {
                ds.GetNewParameter("@typeuid", row.Item("XID")),
                ds.GetNewParameter("@xkey", row.Item("XKEY"))}
            existingRow = ds.GetValue("SELECT ID FROM ISH_DOX.IMAGES_ASSIGN WHERE xid=@typeuid and xkey=@xkey", parr)
            If Not existingRow Is Nothing AndAlso Not IsDBNull(existingRow) Then
                ds.ExcecuteNonQuery("DELETE FROM ish_dox.images_assign where id=@id", {ds.GetNewParameter("@id", existingRow)})
            End If

            ds.ExcecuteNonQuery(SQL, Params.Values.ToArray)
        Next

        Dim tblSEC_ASSIGN As DataTable = importDS.Tables("SEC_ASSIGN")
        SQL = GetInsertForTable(tblSEC_ASSIGN)
        For Each row As DataRow In tblSEC_ASSIGN.Rows
            Params = GetParamsForRow(row)
            Dim existingRow = ds.GetValue("SELECT ID FROM ISH_DOX.SEC_ASSIGN WHERE Id1=@id1 AND Id2=@id2 AND XID=@xid",
                                          {ds.GetNewParameter("@id1", row("Id1").ToString),
                                           ds.GetNewParameter("@id2", row("Id2").ToString),
                                           ds.GetNewParameter("@xid", row("XID").ToString)})
            ' Existing links are left untouched and only missing triples are inserted. Repeated
            ' imports therefore do not duplicate SEC_ASSIGN rows.
            If existingRow Is Nothing OrElse IsDBNull(existingRow) Then
                ds.ExcecuteNonQuery(SQL, Params.Values.ToArray)
            End If
        Next
        'Insert PIDX_ASSIGN_TYPES

        Dim tblPIDX_ASSIGN_TYPES As DataTable = importDS.Tables("PIDX_ASSIGN_TYPES")
        SQL = GetInsertForTable(tblPIDX_ASSIGN_TYPES)
        For Each row As DataRow In tblPIDX_ASSIGN_TYPES.Rows
            Params = GetParamsForRow(row)
            Dim existingRow = ds.GetValue("SELECT ID FROM ISH_DOX.PIDX_ASSIGN_TYPES WHERE ID=@id", {ds.GetNewParameter("@id", row("ID").ToString)})
            If Not existingRow Is Nothing AndAlso Not IsDBNull(existingRow) Then
                ds.ExcecuteNonQuery("DELETE FROM ISH_DOX.PIDX_ASSIGN_TYPES WHERE ID=@id", {ds.GetNewParameter("@id", row("ID").ToString)})
            End If
            ds.ExcecuteNonQuery(SQL, Params.Values.ToArray)
        Next
        Return True
    End Function
    Private Shared Function GetInsertForTable(dt As DataTable) As String
        Dim columns As New List(Of String)
        Dim params As New List(Of String)
        For Each col As DataColumn In dt.Columns
            If (dt.TableName = "TYPE_FIELDS" OrElse dt.TableName = "SEC_ASSIGN") AndAlso col.ColumnName = "ID" Then Continue For
            columns.Add(QuoteIdentifier(col.ColumnName))
            params.Add(ToParameterName(col.ColumnName))
        Next
        Return "INSERT INTO ISH_DOX." & QuoteIdentifier(dt.TableName) & " (" & Join(columns.ToArray, ",") & ") VALUES (" & Join(params.ToArray, ",") & ")"
    End Function
    ''' <summary>
    ''' Brackets a name and doubles any closing bracket inside it, so a]b becomes [a]]b]. Nothing
    ''' becomes [].
    ''' </summary>
    Private Shared Function QuoteIdentifier(name As String) As String
        Return "[" & If(name, String.Empty).Replace("]", "]]") & "]"
    End Function
    Private Shared Function ToParameterName(name As String) As String
        If String.IsNullOrEmpty(name) OrElse Not (Char.IsLetter(name(0)) OrElse name(0) = "_"c) OrElse
           Not name.All(Function(c) Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c OrElse c = "$"c) Then
            Throw New ArgumentException("Ungültiger Spaltenname: " & name)
        End If
        Return "@" & name
    End Function
    Public Shared Function GetParamsForRow(dr As DataRow) As Dictionary(Of String, DbParameter)
        Dim Params As New Dictionary(Of String, DbParameter)
        For Each col As DataColumn In dr.Table.Columns
            Params.Add(col.ColumnName, Database.m_DataSource.GetNewParameter("@" & col.ColumnName, dr(col.ColumnName)))
        Next
        Return Params
    End Function
    ''' <summary>
    ''' Merges settings one row at a time. A setting is identified by APPSPACE_UID, NAME, TYPE_UID
    ''' and KEY. When a match exists, only VALUE is rewritten, and only if overwrite is True; when
    ''' none exists, every column except ID is inserted. Any exception ends the loop and is shown in
    ''' a message box instead of being rethrown, so rows written before the error remain and Import
    ''' carries on.
    ''' </summary>
    Public Shared Sub GetInsertForSettings(dt As DataTable, overwrite As Boolean)
        Try
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    Dim Params As New List(Of DbParameter)
                    Dim columns As New List(Of String)
                    Dim params2 As New List(Of String)
                    Dim selectParams As New List(Of DbParameter)
                    ' The text deliberately stops after TYPE_UID so that either 'is null' or '=
                    ' @typeuid' can be appended. A comparison with NULL using = never matches, so
                    ' DBNull values need the IS NULL form. KEY is handled the same way below.
                    Dim Sql As String = "Select ID from ISH_DOX.Settings where APPSPACE_UID=@appuid and NAME= @name and TYPE_UID"
                    selectParams.Add(Database.m_DataSource.GetNewParameter("@appuid", dr("APPSPACE_UID").ToString))
                    selectParams.Add(Database.m_DataSource.GetNewParameter("@name", dr("NAME").ToString))

                    Dim Statement As String = String.Empty
                    If IsDBNull(dr("TYPE_UID")) Then
                        Sql &= " is null"
                    Else
                        Sql &= "= @typeuid"
                        selectParams.Add(Database.m_DataSource.GetNewParameter("@typeuid", dr("TYPE_UID").ToString))
                    End If
                    Sql &= " and [KEY]"
                    If IsDBNull(dr("KEY")) Then
                        Sql &= " is null"
                    Else
                        Sql &= "= @key"
                        selectParams.Add(Database.m_DataSource.GetNewParameter("@key", dr("KEY").ToString))
                    End If
                    Dim existingRow = Database.m_DataSource.RunQuery(Sql, selectParams.ToArray)
                    ' When several settings match, only the first row's ID is updated, and that ID
                    ' is concatenated into the statement.
                    If existingRow.Rows.Count > 0 Then
                        If overwrite Then
                            Statement = "Update ISH_DOX.SETTINGS SET VALUE= @value where ID=" & existingRow(0)("ID")
                            Params.Add(Database.m_DataSource.GetNewParameter("@value", dr("VALUE").ToString))
                        End If
                    Else
                        For Each col As DataColumn In dt.Columns
                            ' ToLower makes the ID exclusion case-insensitive, so ID, Id and id
                            ' are all skipped.
                            If col.ColumnName.ToLower <> "id" Then
                                columns.Add(QuoteIdentifier(col.ColumnName))
                                Params.Add(Database.m_DataSource.GetNewParameter("@" & col.ColumnName, dr(col.ColumnName)))
                                params2.Add(ToParameterName(col.ColumnName))
                            End If
                        Next
                        Statement = "INSERT INTO ISH_DOX.SETTINGS (" & Join(columns.ToArray, ",") & ") VALUES (" & Join(params2.ToArray, ",") & ")"
                    End If

                    If Statement <> String.Empty Then
                        Database.m_DataSource.ExcecuteNonQuery(Statement, Params.ToArray)
                    End If
                Next
            Else
                ' Shown when the table is Nothing or has no rows. Import calls this routine only
                ' when the table exists, so in practice the message appears for an empty table.
                MsgBox("Import enthält keine Settings!", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "Import...")
            End If
        Catch ex As Exception
            MsgBox("Fehler beim Importieren der Settings! " & ex.ToString(), MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Import...")
        End Try

    End Sub
    ''' <summary>
    ''' Wraps the statement between SET IDENTITY_INSERT ON and OFF for the named table in one batch,
    ''' so explicit identity values can be inserted and the setting is switched off again
    ''' afterwards.
    ''' </summary>
    Private Shared Function SetIdentityInsert(SQL As String, TableName As String) As String
        Return "SET IDENTITY_INSERT " & TableName & " ON" & vbNewLine &
            SQL & vbNewLine &
            "SET IDENTITY_INSERT " & TableName & " OFF"
    End Function
    ''' <summary>
    ''' Looks the name up in INFORMATION_SCHEMA.TABLES. Table requires TABLE_TYPE 'BASE TABLE', View
    ''' requires 'VIEW', and None accepts either. Callers pass both 'ISH_dox' and 'ISH_DOX', so
    ''' matching depends on the database collation.
    ''' </summary>
    Public Shared Function TableViewExists(schema As String, tableName As String, Optional type As TableView = TableView.Table) As Boolean
        Dim Statement As String = "SELECT * FROM INFORMATION_SCHEMA.TABLES" & vbNewLine
        Statement &= "WHERE TABLE_SCHEMA = @schema AND  TABLE_NAME = @tablename "
        Select Case type
            Case TableView.View
                Statement &= "AND TABLE_TYPE = 'VIEW'"
            Case TableView.Table
                Statement &= "AND TABLE_TYPE = 'BASE TABLE'"
            Case TableView.None
        End Select
        Dim dtResult As DataTable = Database.m_DataSource.RunQuery(Statement,
                                                                   Database.m_DataSource.GetNewParameter("@schema", If(schema, String.Empty)),
                                                                   Database.m_DataSource.GetNewParameter("@tablename", If(tableName, String.Empty)))
        If Not dtResult Is Nothing Then
            If dtResult.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Reports the TABLE_TYPE of the first match as View or Table. It returns None when nothing
    ''' matches or the type is anything else. val is an Object, so the comparisons are late-bound.
    ''' </summary>
    Public Shared Function IsTableOrView(schema As String, name As String) As TableView
        Dim result As TableView = TableView.None
        Dim Statement As String = "SELECT * FROM INFORMATION_SCHEMA.TABLES" & vbNewLine
        Statement &= "WHERE TABLE_SCHEMA = @schema AND  TABLE_NAME = @tablename"
        Dim dtResult As DataTable = Database.m_DataSource.RunQuery(Statement,
                                                                   Database.m_DataSource.GetNewParameter("@schema", If(schema, String.Empty)),
                                                                   Database.m_DataSource.GetNewParameter("@tablename", If(name, String.Empty)))
        If Not dtResult Is Nothing AndAlso dtResult.Rows.Count > 0 Then
            Dim val As Object = dtResult.Rows(0)("TABLE_TYPE")
            If val = "VIEW" Then
                result = TableView.View
            ElseIf val = "BASE TABLE" Then
                result = TableView.Table
            End If
        End If
        Return result
    End Function
    Public Shared Function SelectTypeFields(TypeID As Guid) As DataTable
        Return Database.m_DataSource.RunQuery("SELECT * FROM ISH_DOX.TYPE_FIELDS WHERE TYPE_UID='" & TypeID.ToString & "'")
    End Function
    Public Shared Sub InsertTypeField(TypeField As DataRow)
        Dim Statement As String = "INSERT INTO ISH_DOX.TYPE_FIELDS (TYPE_UID, NAME, NAME_EXPR, TYPE, LENGTH, IS_PROPERTY, AGGREGATION_EXPRESSION, IS_VIRTUAL, IS_VISIBLE, CATEGORY, DISPLAY_NAME, LOOKUP_ID, IS_SORT," & vbNewLine
        Statement &= "SORTORDER, SORTBYVALUE, IS_READONLY, DEFAULTVALUE) VALUES (@typeid, @name, @namex, @type, @len, @prop, @agg, @vir, @vis, @cat, @disp, @look, @issort, @sortorder, @sortval, @read, @defval)"
        Dim ParamList As List(Of System.Data.Common.DbParameter) = GetTypeFieldParams(TypeField)
        Database.m_DataSource.ExcecuteNonQuery(Statement, ParamList.ToArray)
        ' Reads back MAX(ID) of the whole table as the new row's ID and stores it in the passed
        ' row, so the same row can later be used with UpdateTypeField or DeleteTypeField.
        TypeField("ID") = Database.m_DataSource.GetValue("SELECT MAX(ID) FROM ISH_DOX.TYPE_FIELDS")
    End Sub
    Public Shared Sub UpdateTypeField(TypeField As DataRow)
        Dim Statement As String = "UPDATE ISH_DOX.TYPE_FIELDS SET TYPE_UID=@typeid, NAME=@name, NAME_EXPR=@namex, TYPE=@type, LENGTH=@len, IS_PROPERTY=@prop, AGGREGATION_EXPRESSION=@agg, IS_VIRTUAL=@vir, IS_VISIBLE=@vis," & vbNewLine
        Statement &= "CATEGORY=@cat, DISPLAY_NAME=@disp, LOOKUP_ID=@look, IS_SORT=@issort, SORTORDER=@sortorder, SORTBYVALUE=@sortval, IS_READONLY=@read, DEFAULTVALUE=@defval WHERE ID=@id"
        Dim ParamList As List(Of System.Data.Common.DbParameter) = GetTypeFieldParams(TypeField)
        Database.m_DataSource.ExcecuteNonQuery(Statement, ParamList.ToArray)
    End Sub
    Public Shared Sub DeleteTypeField(TypeField As DataRow)
        Dim Statement As String = "DELETE FROM ISH_DOX.TYPE_FIELDS WHERE ID=@id"
        Dim ParamList As List(Of System.Data.Common.DbParameter) = GetTypeFieldParams(TypeField)
        Database.m_DataSource.ExcecuteNonQuery(Statement, ParamList.ToArray)
    End Sub
    ''' <summary>
    ''' Maps each row column to the short parameter names shared by the INSERT, UPDATE and DELETE
    ''' statements. A column missing from the row's table makes the DataRow indexer throw
    ''' ArgumentException.
    ''' </summary>
    Private Shared Function GetTypeFieldParams(TypeField As DataRow) As List(Of System.Data.Common.DbParameter)
        Dim ParamList As New List(Of System.Data.Common.DbParameter)
        With Database.m_DataSource
            ParamList.Add(.GetNewParameter("@id", TypeField("ID")))
            ParamList.Add(.GetNewParameter("@typeid", TypeField("TYPE_UID")))
            ParamList.Add(.GetNewParameter("@name", TypeField("NAME")))
            ParamList.Add(.GetNewParameter("@namex", TypeField("NAME_EXPR")))
            ParamList.Add(.GetNewParameter("@type", TypeField("TYPE")))
            ParamList.Add(.GetNewParameter("@len", TypeField("LENGTH")))
            ParamList.Add(.GetNewParameter("@prop", TypeField("IS_PROPERTY")))
            ParamList.Add(.GetNewParameter("@agg", TypeField("AGGREGATION_EXPRESSION")))
            ParamList.Add(.GetNewParameter("@vir", TypeField("IS_VIRTUAL")))
            ParamList.Add(.GetNewParameter("@vis", TypeField("IS_VISIBLE")))
            ParamList.Add(.GetNewParameter("@cat", TypeField("CATEGORY")))
            ParamList.Add(.GetNewParameter("@disp", TypeField("DISPLAY_NAME")))
            ParamList.Add(.GetNewParameter("@look", TypeField("LOOKUP_ID")))
            ParamList.Add(.GetNewParameter("@issort", TypeField("IS_SORT")))
            ParamList.Add(.GetNewParameter("@sortorder", TypeField("SORTORDER")))
            ParamList.Add(.GetNewParameter("@sortval", TypeField("SORTBYVALUE")))
            ParamList.Add(.GetNewParameter("@read", TypeField("IS_READONLY")))
            ParamList.Add(.GetNewParameter("@defval", TypeField("DEFAULTVALUE")))
        End With

        Return ParamList
    End Function
    ''' <summary>
    ''' Returns the object_id of the table named in TYPES.TABLENAME. The result is -2 when TABLENAME
    ''' is NULL and -1 when no object of that name exists. sys.all_objects is searched by bare name,
    ''' so an object of that name in any schema counts.
    ''' </summary>
    Private Shared Function GetTableID(TypeID As Guid) As Integer
        Dim statement As String = "SELECT * FROM sys.all_objects WHERE name=@name"
        Dim tablename As Object = Database.m_DataSource.GetValue("SELECT TABLENAME FROM ISH_DOX.TYPES WHERE TYPE_UID='" & TypeID.ToString & "'")
        If IsDBNull(tablename) Then Return -2
        Dim dt As DataTable = Database.m_DataSource.RunQuery(statement, Database.m_DataSource.GetNewParameter("@name", tablename))
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)("object_id")
        Else
            Return -1
        End If

    End Function
    ''' <summary>
    ''' Returns the highest group ID. InsertDOXGroup adds 1 to it to get the next ID.
    ''' </summary>
    Public Shared Function GetLastDOXGroupID() As Integer
        Dim SQL As String = "SELECT max(ID) from ISH_DOX.GROUPS"
        Return Database.m_DataSource.GetValue(SQL, 0)
    End Function
    ''' <summary>
    ''' Copies every XID 1 user link from one group to another and skips users the target already
    ''' has. With source users 3, 4 and 5 and a target that already holds 4, only 3 and 5 are
    ''' inserted. The source links stay in place.
    ''' </summary>
    Public Shared Sub CopyDOXUsers2Group(OriginalGroupID As Integer, NewGroupID As Integer)
        Dim SQL As String = "INSERT INTO ISH_DOX.SEC_ASSIGN (XID,Id1,Id2)" & vbNewLine
        SQL &= "SELECT XID,Id1," & NewGroupID & " FROM ISH_DOX.SEC_ASSIGN WHERE XID=1 AND Id2=" & OriginalGroupID & vbNewLine
        SQL &= "and Id1 not in( select Id1 from ISH_DOX.SEC_ASSIGN where XID = 1 and Id2 = " & NewGroupID & ")"
        Database.m_DataSource.ExcecuteNonQuery(SQL)
    End Sub
    ''' <summary>
    ''' Same copy as CopyDOXUsers2Group for XID 3 appspace links.
    ''' </summary>
    Public Shared Sub CopyDOXAppspaces2Group(OriginalGroupID As Integer, NewGroupID As Integer)
        Dim SQL As String = "INSERT INTO ISH_DOX.SEC_ASSIGN (XID,Id1,Id2)" & vbNewLine
        SQL &= "SELECT XID,Id1," & NewGroupID & " FROM ISH_DOX.SEC_ASSIGN WHERE XID=3 AND Id2=" & OriginalGroupID & vbNewLine
        SQL &= "and Id1 not in( select Id1 from ISH_DOX.SEC_ASSIGN where XID = 3 and Id2 = " & NewGroupID & ")"
        Database.m_DataSource.ExcecuteNonQuery(SQL)
    End Sub
    ''' <summary>
    ''' Same copy for XID 2 command links.
    ''' </summary>
    Public Shared Sub CopyDOXCommands2Group(OriginalGroupID As Integer, NewGroupID As Integer)
        Dim SQL As String = "INSERT INTO ISH_DOX.SEC_ASSIGN (XID,Id1,Id2)" & vbNewLine
        SQL &= "SELECT XID,Id1," & NewGroupID & " FROM ISH_DOX.SEC_ASSIGN WHERE XID=2 AND Id2=" & OriginalGroupID & vbNewLine
        SQL &= "and Id1 not in( select Id1 from ISH_DOX.SEC_ASSIGN where XID = 2 and Id2 = " & NewGroupID & ")"
        Database.m_DataSource.ExcecuteNonQuery(SQL)
    End Sub
    ''' <summary>
    ''' For XID 100 to 130 the group sits in Id1 and the HID in Id2, the reverse of XID 1 to 3. The
    ''' column list is therefore (XID,Id2,Id1): the selected Id2 keeps the HID and the new group ID
    ''' fills Id1. XID 140, which IsHIDAssigned and SelectAssignedHIDs include, is not part of this
    ''' copy.
    ''' </summary>
    Public Shared Sub CopyDOXHIDAssigns2Group(OriginalGroupID As Integer, NewGroupID As Integer)
        Dim SQL As String = "INSERT INTO ISH_DOX.SEC_ASSIGN (XID,Id2,Id1)" & vbNewLine
        SQL &= "SELECT XID,Id2,'" & NewGroupID & "' FROM ISH_DOX.SEC_ASSIGN WHERE XID IN (100,110,120,130) AND Id1='" & OriginalGroupID & "'" & vbNewLine
        SQL &= "and Id2 not in( select Id2 from ISH_DOX.SEC_ASSIGN where XID IN (100,110,120,130) and Id1 = '" & NewGroupID & "')"
        Database.m_DataSource.ExcecuteNonQuery(SQL)
    End Sub
    Public Shared Function SelectPIDXChildren(HID As String, Intend As Integer) As DataTable
        ' Returns PIDX rows whose HID begins with the given text and whose INTEND equals the given
        ' value, sorted by name. Any % or _ inside HID itself also acts as a LIKE wildcard.
        Dim SQL As String = "SELECT * FROM ISH_DOX.PIDX WHERE INTEND=" & Intend & " AND HID like @hid + '%' ORDER BY NAME"
        Return Database.m_DataSource.RunQuery(SQL, Database.m_DataSource.GetNewParameter("@hid", If(HID, String.Empty)))
    End Function
    Public Shared Function IsHIDAssigned(HID As String, GroupID As Integer) As Boolean
        ' Counts HID links under any of the five HID XIDs, with the group written as a quoted
        ' string in Id1.
        Dim SQL As String = "SELECT Count(*) FROM ISH_DOX.SEC_ASSIGN WHERE XID IN (100,110,120,130,140) AND Id1='" & GroupID & "' AND Id2=@hid"
        Return CInt(Database.m_DataSource.GetValue(SQL, {Database.m_DataSource.GetNewParameter("@hid", If(HID, String.Empty))})) > 0
    End Function
    Public Shared Function GetHIDAssigns() As DataTable
        Dim SQL As String = "SELECT * FROM ISH_DOX.SEC_ASSIGN WHERE XID IN (100,110,120,130,140)"
        Return Database.m_DataSource.RunQuery(SQL)
    End Function
    Public Shared Function SelectAssignedHIDs(GroupID As Integer) As List(Of String)
        Dim result As New List(Of String)
        Dim SQL As String = "SELECT distinct Id2 FROM ISH_DOX.SEC_ASSIGN WHERE XID IN (100,110,120,130,140) AND Id1='" & GroupID & "'"
        Dim dt As DataTable = Database.m_DataSource.RunQuery(SQL)
        For Each dr As DataRow In dt.Rows
            ' The Id2 value is converted implicitly to String when it is added to the list.
            result.Add(dr("Id2"))
        Next
        Return result
    End Function
    Public Shared Function SelectFullPIDXTable() As DataTable
        Return Database.m_DataSource.RunQuery("SELECT * FROM ISH_DOX.PIDX ORDER BY NAME")
    End Function
    Public Shared Sub AssignHID(HID As String, GroupID As Integer, XID As Integer)
        ' The caller chooses which of the HID XIDs to use. No duplicate check is made.
        Dim SQL As String = "INSERT INTO ISH_DOX.SEC_ASSIGN (XID,Id1,Id2) VALUES (" & XID & ",'" & GroupID & "',@hid)"
        Database.m_DataSource.ExcecuteNonQuery(SQL, Database.m_DataSource.GetNewParameter("@hid", If(HID, String.Empty)))
    End Sub
    Public Shared Sub UnassignHID(HID As String, GroupID As Integer)
        ' Removes the HID from the group under all five HID XIDs at once, whichever XID was used
        ' when it was assigned.
        Dim SQL As String = "DELETE FROM ISH_DOX.SEC_ASSIGN WHERE XID IN (100,110,120,130,140) AND Id1='" & GroupID & "' AND Id2=@hid"
        Database.m_DataSource.ExcecuteNonQuery(SQL, Database.m_DataSource.GetNewParameter("@hid", If(HID, String.Empty)))
    End Sub
    Public Shared Function InsertDOXGroup(Name As String, Remark As String, Grouptype As Integer) As Integer
        ' The new ID is the current maximum plus one, so a maximum of 41 inserts and returns 42.
        Dim NewID As Integer = GetLastDOXGroupID() + 1
        Dim SQL As String = "INSERT INTO ISH_DOX.GROUPS (ID,NAME,DESCRIPTION,GROUPTYPE) VALUES(@id,@name,@desc,@type)"
        Database.m_DataSource.ExcecuteNonQuery(SQL, Database.m_DataSource.GetNewParameter("@name", Name),
                                                    Database.m_DataSource.GetNewParameter("@desc", Remark),
                                                    Database.m_DataSource.GetNewParameter("@type", Grouptype),
                                                    Database.m_DataSource.GetNewParameter("@id", NewID))
        Return NewID
    End Function
    Public Shared Sub DeleteDOXGroup(ID As Integer)
        Dim SQL As String = "DELETE FROM ISH_DOX.GROUPS WHERE ID=@id"
        Database.m_DataSource.ExcecuteNonQuery(SQL, Database.m_DataSource.GetNewParameter("@id", ID))
    End Sub
    Public Shared Function DOXGroupExists(Name As String, Remark As String, Grouptype As Integer) As Boolean
        ' Matches on all three columns. A group whose DESCRIPTION is NULL never matches the =
        ' comparison.
        Dim SQL As String = "SELECT Count(*) FROM ISH_DOX.GROUPS WHERE NAME=@name AND DESCRIPTION=@desc AND GROUPTYPE=@type"
        Return Database.m_DataSource.GetValue(SQL, Database.m_DataSource.GetNewParameter("@name", Name),
                                                    Database.m_DataSource.GetNewParameter("@desc", Remark),
                                                    Database.m_DataSource.GetNewParameter("@type", Grouptype)) > 0
    End Function
    Public Shared Function GetDOXGroupID(Name As String, Remark As String, Grouptype As Integer) As Integer
        Dim SQL As String = "SELECT ID FROM ISH_DOX.GROUPS WHERE NAME=@name AND DESCRIPTION=@desc AND GROUPTYPE=@type"
        ' Returns the ID of the first group GetValue yields for the name, description and type.
        Return Database.m_DataSource.GetValue(SQL, Database.m_DataSource.GetNewParameter("@name", Name),
                                                    Database.m_DataSource.GetNewParameter("@desc", Remark),
                                                    Database.m_DataSource.GetNewParameter("@type", Grouptype))
    End Function
    ''' <summary>
    ''' Deletes the group's XID 1 links whose Id1 is not in UserIDs, with any ' in an id doubled. An
    ''' empty list produces not in (''), which removes every link that has a non-empty Id1.
    ''' </summary>
    Public Shared Sub CleanUser2DOXGroupAssign(GroupID As Integer, UserIDs As List(Of String))
        Dim escapedIDs As String() = UserIDs.Select(Function(id) If(id, String.Empty).Replace("'", "''")).ToArray
        Dim SQL As String = "DELETE FROM ISH_DOX.SEC_ASSIGN WHERE XID=1 AND Id2='" & GroupID & "' AND Id1 not in ('" & Join(escapedIDs, "','") & "')"
        Database.m_DataSource.ExcecuteNonQuery(SQL)
    End Sub
    ''' <summary>
    ''' Finds groups whose DESCRIPTION ends with '(' + RootGroupName + ')' and whose ID is not in
    ''' ActualGroupIDs. It then deletes their XID 1 to 3 links (group in Id2), their HID links
    ''' (group in Id1) and the groups themselves.
    ''' </summary>
    Public Shared Sub CleanObsoleteDOXGroups(RootGroupName As String, ActualGroupIDs As List(Of String))
        Dim GroupsToDelete As DataTable
        Dim escapedIDs As String() = ActualGroupIDs.Select(Function(id) If(id, String.Empty).Replace("'", "''")).ToArray
        Dim SQL As String = "SELECT * FROM ISH_DOX.GROUPS WHERE DESCRIPTION like '%(" & If(RootGroupName, String.Empty).Replace("'", "''") & ")' AND ID not in ('" & Join(escapedIDs, "','") & "')"
        GroupsToDelete = Database.m_DataSource.RunQuery(SQL)
        If GroupsToDelete.Rows.Count > 0 Then
            Dim ParamList As New List(Of String)
            For Each drGroup As DataRow In GroupsToDelete.Rows
                ParamList.Add(drGroup("ID"))
            Next
            SQL &= "DELETE FROM ISH_DOX.SEC_ASSIGN WHERE XID in (1,2,3) AND Id2 in (@gid)" & vbNewLine
            SQL &= "DELETE FROM ISH_DOX.SEC_ASSIGN WHERE XID in (100,110,120,130) AND Id1 in (@gid)" & vbNewLine
            SQL &= "DELETE FROM ISH_DOX.GROUPS WHERE ID in (@gid)"
            ' The DELETE statements are appended to the SELECT text, so the executed batch repeats
            ' the SELECT before deleting. Every @gid is replaced textually by a quoted list, so
            ' IDs 7 and 9 become in ('7','9').
            Database.m_DataSource.ExcecuteNonQuery(SQL.Replace("@gid", "'" & Join(ParamList.ToArray, "','") & "'"))
        End If
    End Sub

    Public Shared Function SelectTemplateRootNodesForExport() As DataTable
        Dim SQL As String = "select Convert(bit,'0') as Checked,apps.APPSPACE_UID,apps.NAME,p.UID,p.HID,p.NAME" & vbNewLine
        SQL &= "from ish_Dox.APPSPACES as apps" & vbNewLine
        ' XID 7 rows link a PIDX node UID (Id1) to an appspace (Id2). Both joins compare against
        ' lowercased GUID text.
        SQL &= "inner join ish_dox.SEC_ASSIGN as sec on sec.id2 = lower(apps.APPSPACE_UID) and sec.XID = 7" & vbNewLine
        SQL &= "inner join ish_Dox.PIDX as p on sec.Id1 = lower(p.uid)" & vbNewLine

        Dim dt As DataTable = Database.m_DataSource.RunQuery(SQL)
        dt.TableName = "DOT_Vorlagenbaum"
        Return dt
    End Function
    Public Shared Function SelectTemplateNodesForExport() As DataTable
        ' Returns every PIDX row whose HID starts with '@'. In LIKE, @ is an ordinary character.
        Dim SQL As String = "select Convert(bit,'0') as Checked,* from ish_dox.pidx where hid like '@%'" & vbNewLine

        Dim dt As DataTable = Database.m_DataSource.RunQuery(SQL)
        dt.TableName = "DOT_PIDX"
        Return dt
    End Function
    Public Shared Function SelectTemplateAssignedMTsForExport() As DataTable
        Dim SQL As String = ""
        SQL &= "select Convert(bit,'0') as Checked," & vbNewLine
        SQL &= "def.*," & vbNewLine
        SQL &= "asg.ASSIGN_UID," & vbNewLine
        SQL &= "t.TYPE_UID" & vbNewLine
        SQL &= "from ish_dox.OT_MT_DEFINITIONS as def" & vbNewLine
        SQL &= "inner join ish_dox.OT_MT_ASSIGN as asg on def.DEF_UID = asg.DEF_UID" & vbNewLine
        SQL &= "inner join ish_dox.TYPES as t on asg.TYPE_UID = t.TYPE_UID" & vbNewLine
        ' Returns one row per assignment, so a definition attached to several of these types
        ' appears several times. ImportTempl tracks the def_uids it has already seen because of
        ' this.
        SQL &= "where t.TYPE_UID in (select type_uid from ish_dox.PIDX where hid like '@%')" & vbNewLine

        Dim dt As DataTable = Database.m_DataSource.RunQuery(SQL)
        dt.TableName = "DOT_Wartungsdefinitionen"
        Return dt
    End Function
    Public Shared Function SelectMT_Types_GrundlagenForExport() As DataTable
        Dim SQL As String = ""
        ' Checked is 1 here, so the rows are preselected. SRC records which table each row came
        ' from, and ImportTempl switches on that value.
        SQL &= "select Convert(bit,'1') as Checked,'MT_TYPE' as SRC,ID,TypeName as Name from ish_dox.OT_MT_TYPES" & vbNewLine
        SQL &= "union all" & vbNewLine
        SQL &= "select Convert(bit,'1') as Checked,'MT_GRUND',id,name from ish_dox.OT_MT_GRUNDLAGEN" & vbNewLine

        Dim dt As DataTable = Database.m_DataSource.RunQuery(SQL)
        dt.TableName = "DOT_Wartungstypen_Grundlagen"
        Return dt
    End Function
    Public Shared Function SelectMatrixAssignForExport() As DataTable
        Dim SQL As String = ""
        SQL &= "select Convert(bit,'1') as Checked, m.* from ISH_dox.MATRIX_DATA m" & vbNewLine
        ' Only cells whose VALUE is 'True' are exported, and rows with either of the two listed
        ' TOP_VALUE GUIDs are left out.
        SQL &= "where m.[VALUE]='True' and not m.TOP_VALUE in ('192bf863-8c34-43a0-9919-c7bd7fbd9575','b4f826ba-4d4f-46df-aa3f-6fa42030af66')"

        Dim dt As DataTable = Database.m_DataSource.RunQuery(SQL)
        dt.TableName = "DOT_Matrix_Zuweisungen"
        Return dt
    End Function
    Public Shared Function SelectTableNameFromType(typeUid As Guid) As String
        Dim mtTableName As Object = Database.m_DataSource.GetValue("select tablename from ish_dox.types where type_uid=@uid", Database.m_DataSource.GetNewParameter("@uid", typeUid))
        ' Returns an empty string both when the type has no TABLENAME and when no TYPES row
        ' matches.
        If IsDBNull(mtTableName) OrElse mtTableName Is Nothing Then
            Return String.Empty
        End If
        Return CType(mtTableName, String)
    End Function
    Public Shared Function ExistsHID(hid As String) As Boolean
        Dim val As Object = Database.m_DataSource.GetValue("select hid from ish_dox.pidx where hid=@hid", Database.m_DataSource.GetNewParameter("@hid", hid))
        ' Relies on VB comparison rules, under which Nothing equals String.Empty, so a lookup that
        ' yields Nothing counts as not found.
        Return val <> String.Empty
    End Function
    Public Shared Function ExistsUID(uid As String) As Boolean
        Dim val As Object = Database.m_DataSource.GetValue("select hid from ish_dox.pidx where uid=@uid", Database.m_DataSource.GetNewParameter("@uid", uid))
        Return val <> String.Empty
    End Function
    Public Shared Function ExistsUID(uid As String, tableName As String) As Boolean
        ' Same check against any table named by the caller. That table must have uid and hid
        ' columns.
        Dim val As Object = Database.m_DataSource.GetValue("select hid from " & tableName & " where uid=@uid", Database.m_DataSource.GetNewParameter("@uid", uid))
        Return val <> String.Empty
    End Function
    Public Shared Function ExistsMTDef(defUid As Guid) As Boolean
        ' isnull(...,'') turns a NULL key into an empty string, which reads as not found.
        Dim val As Object = Database.m_DataSource.GetValue("select isnull(lower(def_uid),'') def_uid from ish_dox.ot_mt_definitions where def_uid=@defuid", Database.m_DataSource.GetNewParameter("@defuid", defUid))
        Return val <> String.Empty
    End Function
    Public Shared Function ExistsMTAssign(assignUid As Guid) As Boolean
        Dim val As Object = Database.m_DataSource.GetValue("select isnull(lower(assign_uid),'') from ish_dox.ot_mt_assign where assign_uid=@assuid", Database.m_DataSource.GetNewParameter("@assuid", assignUid))
        Return val <> String.Empty
    End Function
    Public Shared Function ExistsMT_TYPE(ID As Integer) As Boolean
        Dim val As Object = Database.m_DataSource.GetValue("SELECT ISNULL(ID,0) FROM ISH_DOX.OT_MT_TYPES WHERE ID=@id", Database.m_DataSource.GetNewParameter("@id", ID))
        ' ISNULL(ID,0) > 0 means that an ID of 0 or below is treated as missing.
        Return val > 0
    End Function
    Public Shared Function ExistsMT_GRUNDLAGE(ID As Integer) As Boolean
        Dim val As Object = Database.m_DataSource.GetValue("SELECT ISNULL(ID,0) FROM ISH_DOX.OT_MT_GRUNDLAGEN WHERE ID=@id", Database.m_DataSource.GetNewParameter("@id", ID))
        Return val > 0
    End Function
    Public Shared Function ExistsMatrixAssign(assignTypeId As Guid, leftValue As String, topValue As String) As DataRow
        Dim List As New List(Of System.Data.Common.DbParameter)
        List.Add(Database.m_DataSource.GetNewParameter("@assignTypeId", assignTypeId))
        List.Add(Database.m_DataSource.GetNewParameter("@leftValue", leftValue))
        List.Add(Database.m_DataSource.GetNewParameter("@topValue", topValue))
        ' Returns the first matching MATRIX_DATA row, or Nothing when none matches.
        Dim dtResult As DataTable = Database.m_DataSource.RunQuery("SELECT * FROM ISH_DOX.MATRIX_DATA WHERE ASSIGN_TYPE_UID=@assignTypeId and LEFT_VALUE=@leftValue and TOP_VALUE=@topValue", List.ToArray)
        If Not dtResult Is Nothing AndAlso dtResult.Rows.Count > 0 Then
            Return dtResult.Rows(0)
        End If
        Return Nothing
    End Function
    Public Shared Function SelectMatrixAssignCombinedKeys() As DataTable
        ' CombinedKey is upper(ASSIGN_TYPE_UID) + '__' + upper(LEFT_VALUE) + '__' +
        ' upper(TOP_VALUE). ImportTempl builds the same key with ToUpper from imported rows, so it
        ' can find existing cells without one query per row.
        Return Database.m_DataSource.RunQuery("SELECT UPPER(ASSIGN_TYPE_UID) + '__' +  UPPER(LEFT_VALUE) + '__' + UPPER(TOP_VALUE) as CombinedKey,* FROM ISH_DOX.MATRIX_DATA")
    End Function


    ''' <summary>
    ''' Imports a template package in stages: XID 7 root links, PIDX nodes with their per-type table
    ''' rows, maintenance definitions with their type assignments, maintenance types and bases, and
    ''' finally matrix cells if that table is present. Every table except Matrix_Zuweisungen is read
    ''' without a Contains check. The only return statement returns True.
    ''' </summary>
    Public Shared Function ImportTempl(importDS As DataSet, ds As ISHDataSource, IsUpdateContinueOnExceededEnabled As Boolean) As Boolean

        Dim tblVorlagenbaum As DataTable = importDS.Tables("Vorlagenbaum")
        For Each drVorlagenbaum As DataRow In tblVorlagenbaum.Rows
            ' The XID 7 link is added only when the appspace exists in the target and the link is
            ' not already there. The full appspace list is queried again for every row.
            If DOX.Framework.Core.DataAppSpaces.SelectAppSpaces(ds).Select("APPSPACE_UID = '" & drVorlagenbaum("APPSPACE_UID").ToString & "'").Length > 0 AndAlso Not DBLayerDOX.AssignmentExists(7, drVorlagenbaum("UID").ToString, drVorlagenbaum("APPSPACE_UID").ToString) Then
                DBLayerDOX.InsertAssignment(7, drVorlagenbaum("UID").ToString,
                                            drVorlagenbaum("APPSPACE_UID").ToString)
            End If
        Next

        Dim tblPidx As DataTable = importDS.Tables("pidx")
        For Each drPIDX As DataRow In tblPidx.Rows
            ' There are three cases. A new HID with a new UID inserts the whole node plus a
            ' uid/hid row in the type's table. A new HID with a known UID updates the node,
            ' including its HID, and updates or creates the type-table row. A known HID updates
            ' the descriptive columns keyed by the imported uid and leaves HID and the type table
            ' alone.
            If Not ExistsHID(drPIDX("hid")) Then
                If Not ExistsUID(drPIDX("uid").ToString) Then
                    Dim iuMgr As New ISH.BLL.InsertUpateManager(ds, "ish_dox.pidx")

                    For Each col As DataColumn In tblPidx.Columns
                        iuMgr.AddDataParameter(col.ColumnName, drPIDX(col.ColumnName))
                    Next
                    iuMgr.PerformInsert()
                    ' Types with a TABLENAME have their own table in ish_dox, which receives a row
                    ' carrying the node's uid and hid.
                    Dim mtTableName As String = SelectTableNameFromType(drPIDX("TYPE_UID"))
                    If mtTableName <> String.Empty Then
                        iuMgr = New ISH.BLL.InsertUpateManager(ds, "ish_dox." & mtTableName)
                        iuMgr.AddDataParameter("uid", drPIDX("uid"))
                        iuMgr.AddDataParameter("hid", drPIDX("hid"))
                        iuMgr.PerformInsert()
                    End If

                Else
                    Dim iuMgr As New ISH.BLL.InsertUpateManager(ds, "ish_dox.pidx")

                    iuMgr.AddDataParameter("hid", drPIDX("hid"))
                    iuMgr.AddDataParameter("name", drPIDX("name"))
                    iuMgr.AddDataParameter("description", drPIDX("description"))
                    iuMgr.AddDataParameter("comment", drPIDX("comment"))
                    iuMgr.AddDataParameter("serialnr", drPIDX("serialnr"))
                    iuMgr.AddDataParameter("serialnr2", drPIDX("serialnr2"))
                    iuMgr.AddDataParameter("amount", drPIDX("amount"))
                    iuMgr.AddDataParameter("SORT_EXPRESSION", drPIDX("SORT_EXPRESSION"))
                    iuMgr.AddDataParameter("SORT_TYPE", drPIDX("SORT_TYPE"))
                    iuMgr.AddDataParameter("SORT_VALUE", drPIDX("SORT_VALUE"))
                    iuMgr.AddDataParameter("PREDECESSOR", drPIDX("PREDECESSOR"))
                    iuMgr.AddDataParameter("AUSDAT", drPIDX("AUSDAT"))
                    iuMgr.AddDataParameter("REF_TEMPLATE_UID", drPIDX("REF_TEMPLATE_UID"))
                    iuMgr.AddDataParameter("STATE", drPIDX("STATE"))
                    iuMgr.AddWhereParameter("uid", drPIDX("uid"))

                    iuMgr.PerformUpdate()
                    Dim mtTableName As String = SelectTableNameFromType(drPIDX("TYPE_UID"))
                    If mtTableName <> String.Empty Then

                        If ExistsUID(drPIDX("uid").ToString, "ish_dox." & mtTableName) Then
                            iuMgr = New ISH.BLL.InsertUpateManager(ds, "ish_dox." & mtTableName)
                            iuMgr.AddDataParameter("hid", drPIDX("hid"))
                            iuMgr.AddWhereParameter("uid", drPIDX("uid"))
                            iuMgr.PerformUpdate()
                        Else
                            iuMgr = New ISH.BLL.InsertUpateManager(ds, "ish_dox." & mtTableName)
                            iuMgr.AddDataParameter("hid", drPIDX("hid"))
                            iuMgr.AddDataParameter("uid", drPIDX("uid"))
                            iuMgr.PerformInsert()

                        End If
                    End If
                End If

            Else
                Dim iuMgr As New ISH.BLL.InsertUpateManager(ds, "ish_dox.pidx")


                iuMgr.AddDataParameter("name", drPIDX("name"))
                iuMgr.AddDataParameter("description", drPIDX("description"))
                iuMgr.AddDataParameter("comment", drPIDX("comment"))
                iuMgr.AddDataParameter("serialnr", drPIDX("serialnr"))
                iuMgr.AddDataParameter("serialnr2", drPIDX("serialnr2"))
                iuMgr.AddDataParameter("amount", drPIDX("amount"))
                iuMgr.AddDataParameter("SORT_EXPRESSION", drPIDX("SORT_EXPRESSION"))
                iuMgr.AddDataParameter("SORT_TYPE", drPIDX("SORT_TYPE"))
                iuMgr.AddDataParameter("SORT_VALUE", drPIDX("SORT_VALUE"))
                iuMgr.AddDataParameter("PREDECESSOR", drPIDX("PREDECESSOR"))
                iuMgr.AddDataParameter("AUSDAT", drPIDX("AUSDAT"))
                iuMgr.AddDataParameter("REF_TEMPLATE_UID", drPIDX("REF_TEMPLATE_UID"))
                iuMgr.AddDataParameter("STATE", drPIDX("STATE"))
                iuMgr.AddWhereParameter("uid", drPIDX("uid"))

                iuMgr.PerformUpdate()

            End If

        Next

        Dim tblMT_Templates As DataTable = importDS.Tables("Wartungsdefinitionen")
        Dim defUIDs As New HashSet(Of Guid)
        ' These columns are kept out of the generic column copy. assign_uid and type_uid belong to
        ' OT_MT_ASSIGN, def_uid is either inserted or used as the WHERE key, and
        ' continue_on_exceeded is written on insert but on update only when
        ' IsUpdateContinueOnExceededEnabled is set.
        Dim colsToExclude As New HashSet(Of String)({"assign_uid", "type_uid", "def_uid", "continue_on_exceeded"})
        For Each drDEF As DataRow In tblMT_Templates.Rows
            Dim defuid As Guid = drDEF("def_uid")
            ' A definition assigned to 3 types arrives as 3 rows. defUIDs makes sure it is
            ' inserted or updated only once, while each row's assignment is still checked below.
            If Not defUIDs.Contains(defuid) Then
                defUIDs.Add(defuid)
                Dim iuMgr As New ISH.BLL.InsertUpateManager(ds, "ish_dox.ot_mt_definitions")
                For Each col As DataColumn In tblMT_Templates.Columns
                    If Not colsToExclude.Contains(col.ColumnName.ToLower()) Then
                        iuMgr.AddDataParameter(col.ColumnName, drDEF(col.ColumnName))
                    End If
                Next
                If Not ExistsMTDef(defuid) Then
                    iuMgr.AddDataParameter("def_uid", drDEF("def_uid"))
                    iuMgr.AddDataParameter("continue_on_exceeded", drDEF("continue_on_exceeded"))
                    iuMgr.PerformInsert()
                Else
                    If IsUpdateContinueOnExceededEnabled Then
                        iuMgr.AddDataParameter("continue_on_exceeded", drDEF("continue_on_exceeded"))
                    End If
                    iuMgr.AddWhereParameter("def_uid", drDEF("def_uid"))
                    iuMgr.PerformUpdate()
                End If
            End If
            Dim assignuid As Guid = drDEF("assign_uid")
            If Not ExistsMTAssign(assignuid) Then
                Dim iuMgr As New ISH.BLL.InsertUpateManager(ds, "ish_dox.ot_mt_assign")
                iuMgr.AddDataParameter("assign_uid", drDEF("assign_uid"))
                iuMgr.AddDataParameter("type_uid", drDEF("type_uid"))
                iuMgr.AddDataParameter("def_uid", drDEF("def_uid"))
                ' New assignments get the current time as creation and change date, and user id 0.
                iuMgr.AddDataParameter("crdat", Date.Now)
                iuMgr.AddDataParameter("cruid", 0)
                iuMgr.AddDataParameter("chdat", Date.Now)
                iuMgr.AddDataParameter("chuid", 0)

                iuMgr.PerformInsert()
            End If
        Next

        Dim tblMT_T_G As DataTable = importDS.Tables("Wartungstypen_Grundlagen")
        For Each drTG As DataRow In tblMT_T_G.Rows
            ' The SRC values match those written by SelectMT_Types_GrundlagenForExport, and any
            ' other value is ignored. New MT_TYPE rows keep their imported ID. New MT_GRUND rows
            ' are inserted with Name only, so no ID is supplied; existing rows of both kinds are
            ' updated by ID.
            Select Case drTG("SRC").ToString.ToUpper()
                Case Is = "MT_TYPE"
                    Dim iuMgr As New ISH.BLL.InsertUpateManager(ds, "ish_dox.ot_mt_types")
                    iuMgr.AddDataParameter("TypeName", drTG("Name"))
                    If ExistsMT_TYPE(CInt(drTG("ID"))) Then
                        iuMgr.AddWhereParameter("ID", drTG("ID"))
                        iuMgr.PerformUpdate()
                    Else
                        iuMgr.AddDataParameter("ID", drTG("ID"))
                        iuMgr.PerformInsert()
                    End If
                Case Is = "MT_GRUND"
                    Dim iuMgr As New ISH.BLL.InsertUpateManager(ds, "ish_dox.ot_mt_grundlagen")
                    iuMgr.AddDataParameter("Name", drTG("Name"))
                    If ExistsMT_GRUNDLAGE(CInt(drTG("ID"))) Then
                        iuMgr.AddWhereParameter("ID", drTG("ID"))
                        iuMgr.PerformUpdate()
                    Else
                        iuMgr.PerformInsert()
                    End If
            End Select
        Next

        If importDS.Tables.Contains("Matrix_Zuweisungen") Then
            Dim tblMatrixAssigns As DataTable = importDS.Tables("Matrix_Zuweisungen")
            ' Existing cells are loaded once into a dictionary by CombinedKey. DatatableToDict
            ' keeps the first row for each key.
            Dim dictCombinedKeys As Dictionary(Of String, DataRow) = DatatableToDict(SelectMatrixAssignCombinedKeys, "CombinedKey")
            For Each dr As DataRow In tblMatrixAssigns.Rows
                Dim combinedKey = (dr("ASSIGN_TYPE_UID").ToString & "__" & dr("LEFT_VALUE").ToString & "__" & dr("TOP_VALUE").ToString).ToUpper
                Dim aDR As DataRow = If(dictCombinedKeys.ContainsKey(combinedKey), dictCombinedKeys(combinedKey), Nothing)
                ' New cells are inserted only when VALUE is true, so a false cell with no existing
                ' row is skipped. An existing cell is updated only when its ASSIGN_UID equals the
                ' imported one and VALUE differs. A matching key with a different ASSIGN_UID is
                ' left unchanged.
                If aDR Is Nothing AndAlso dr("VALUE").ToString.ToLower = "true" Then
                    Dim iuMgr As New ISH.BLL.InsertUpateManager(ds, "ish_dox.matrix_data")
                    iuMgr.AddDataParameter("ASSIGN_UID", dr("ASSIGN_UID"))
                    iuMgr.AddDataParameter("ASSIGN_TYPE_UID", dr("ASSIGN_TYPE_UID"))
                    iuMgr.AddDataParameter("LEFT_VALUE", dr("LEFT_VALUE"))
                    iuMgr.AddDataParameter("TOP_VALUE", dr("TOP_VALUE"))
                    iuMgr.AddDataParameter("VALUE", dr("VALUE"))
                    iuMgr.AddDataParameter("CRUID", dr("CRUID"))
                    iuMgr.AddDataParameter("CRDAT", dr("CRDAT"))
                    iuMgr.AddDataParameter("CHUID", dr("CHUID"))
                    iuMgr.AddDataParameter("CHDAT", dr("CHDAT"))
                    iuMgr.PerformInsert()
                ElseIf Not aDR Is Nothing AndAlso aDR("ASSIGN_UID") = dr("ASSIGN_UID") AndAlso dr("VALUE") <> aDR("VALUE") Then
                    Dim iuMgr As New ISH.BLL.InsertUpateManager(ds, "ish_dox.matrix_data")
                    iuMgr.AddWhereParameter("ASSIGN_UID", dr("ASSIGN_UID"))
                    iuMgr.AddDataParameter("VALUE", dr("VALUE"))
                    iuMgr.PerformUpdate()
                End If
            Next
        End If


        Return True
    End Function

    ''' <summary>
    ''' Uses the same three-way node logic as ImportTempl for DOXElements_PIDX, but the companion
    ''' data goes to ot_wi_common instead of a per-type table. Each node's documents are then
    ''' inserted unless one with the same MD5 hash exists. Nothing happens when DOXElements_PIDX has
    ''' no rows; otherwise the WICommon and Documents tables must be present.
    ''' </summary>
    Public Shared Function ImportElements(importDS As DataSet, ds As ISHDataSource) As Boolean
        Dim tblPidx As DataTable = importDS.Tables("DOXElements_PIDX")
        If tblPidx.Rows.Count > 0 Then
            Dim tblWiCommon As DataTable = importDS.Tables("DOXElements_WICommon")
            Dim tblDocuments As DataTable = importDS.Tables("DOXElements_Documents")

            ' ToDictionary throws when two WICommon rows share a HID. Documents are grouped
            ' instead, so several documents per HID are allowed.
            Dim dictWiCommon As Dictionary(Of String, DataRow) = tblWiCommon.AsEnumerable.ToDictionary(Of String)(Function(row) CType(row("HID"), String))
            Dim dictDocuments = tblDocuments.AsEnumerable.GroupBy(Function(row) row("HID").ToString).ToDictionary(Of String)(Function(group) group.Key)
            For Each drPIDX As DataRow In tblPidx.Rows
                Dim hid As String = drPIDX("hid").ToString
                If Not ExistsHID(hid) Then
                    If Not ExistsUID(drPIDX("uid").ToString) Then
                        Dim iuMgr As New ISH.BLL.InsertUpateManager(ds, "ish_dox.pidx")

                        For Each col As DataColumn In tblPidx.Columns
                            iuMgr.AddDataParameter(col.ColumnName, drPIDX(col.ColumnName))
                        Next
                        iuMgr.PerformInsert()

                        If dictWiCommon.ContainsKey(hid) Then
                            ' Whether ot_wi_common already holds the uid decides between update
                            ' and insert. On update, the uid column becomes the WHERE key rather
                            ' than a data value; the column-name test ignores case.
                            Dim existsUid As Boolean = DBLayerDOX.ExistsUID(drPIDX("uid").ToString, "ish_dox.ot_wi_common")
                            Dim wiCommonDR As DataRow = dictWiCommon(hid)
                            iuMgr = New ISH.BLL.InsertUpateManager(ds, "ish_dox.ot_wi_common")

                            For Each col As DataColumn In tblWiCommon.Columns
                                If existsUid AndAlso col.ColumnName.ToLower = "uid" Then
                                    iuMgr.AddWhereParameter(col.ColumnName, wiCommonDR(col.ColumnName))
                                Else
                                    iuMgr.AddDataParameter(col.ColumnName, wiCommonDR(col.ColumnName))
                                End If
                            Next
                            If existsUid Then
                                iuMgr.PerformUpdate()
                            Else
                                iuMgr.PerformInsert()
                            End If
                        End If

                    Else
                        Dim iuMgr As New ISH.BLL.InsertUpateManager(ds, "ish_dox.pidx")

                        iuMgr.AddDataParameter("hid", drPIDX("hid"))
                        iuMgr.AddDataParameter("name", drPIDX("name"))
                        iuMgr.AddDataParameter("description", drPIDX("description"))
                        iuMgr.AddDataParameter("comment", drPIDX("comment"))
                        iuMgr.AddDataParameter("serialnr", drPIDX("serialnr"))
                        iuMgr.AddDataParameter("serialnr2", drPIDX("serialnr2"))
                        iuMgr.AddDataParameter("amount", drPIDX("amount"))
                        iuMgr.AddDataParameter("SORT_EXPRESSION", drPIDX("SORT_EXPRESSION"))
                        iuMgr.AddDataParameter("SORT_TYPE", drPIDX("SORT_TYPE"))
                        iuMgr.AddDataParameter("SORT_VALUE", drPIDX("SORT_VALUE"))
                        iuMgr.AddDataParameter("PREDECESSOR", drPIDX("PREDECESSOR"))
                        iuMgr.AddDataParameter("AUSDAT", drPIDX("AUSDAT"))
                        iuMgr.AddDataParameter("REF_TEMPLATE_UID", drPIDX("REF_TEMPLATE_UID"))
                        iuMgr.AddDataParameter("STATE", drPIDX("STATE"))
                        iuMgr.AddWhereParameter("uid", drPIDX("uid"))

                        iuMgr.PerformUpdate()

                        If dictWiCommon.ContainsKey(hid) Then

                            Dim existsUid As Boolean = DBLayerDOX.ExistsUID(drPIDX("uid").ToString, "ish_dox.ot_wi_common")
                            Dim wiCommonDR As DataRow = dictWiCommon(hid)
                            iuMgr = New ISH.BLL.InsertUpateManager(ds, "ish_dox.ot_wi_common")

                            For Each col As DataColumn In tblWiCommon.Columns
                                If existsUid AndAlso col.ColumnName.ToLower = "uid" Then
                                    iuMgr.AddWhereParameter(col.ColumnName, wiCommonDR(col.ColumnName))
                                Else
                                    iuMgr.AddDataParameter(col.ColumnName, wiCommonDR(col.ColumnName))
                                End If
                            Next
                            If existsUid Then
                                iuMgr.PerformUpdate()
                            Else
                                iuMgr.PerformInsert()
                            End If

                        End If

                    End If

                Else
                    Dim iuMgr As New ISH.BLL.InsertUpateManager(ds, "ish_dox.pidx")

                    iuMgr.AddDataParameter("name", drPIDX("name"))
                    iuMgr.AddDataParameter("description", drPIDX("description"))
                    iuMgr.AddDataParameter("comment", drPIDX("comment"))
                    iuMgr.AddDataParameter("serialnr", drPIDX("serialnr"))
                    iuMgr.AddDataParameter("serialnr2", drPIDX("serialnr2"))
                    iuMgr.AddDataParameter("amount", drPIDX("amount"))
                    iuMgr.AddDataParameter("SORT_EXPRESSION", drPIDX("SORT_EXPRESSION"))
                    iuMgr.AddDataParameter("SORT_TYPE", drPIDX("SORT_TYPE"))
                    iuMgr.AddDataParameter("SORT_VALUE", drPIDX("SORT_VALUE"))
                    iuMgr.AddDataParameter("PREDECESSOR", drPIDX("PREDECESSOR"))
                    iuMgr.AddDataParameter("AUSDAT", drPIDX("AUSDAT"))
                    iuMgr.AddDataParameter("REF_TEMPLATE_UID", drPIDX("REF_TEMPLATE_UID"))
                    iuMgr.AddDataParameter("STATE", drPIDX("STATE"))
                    iuMgr.AddWhereParameter("uid", drPIDX("uid"))

                    iuMgr.PerformUpdate()

                End If

                ' Documents are handled for every node, including nodes whose HID already existed
                ' and were only updated.
                If dictDocuments.ContainsKey(hid) Then
                    Dim foundDocs As IGrouping(Of String, DataRow) = dictDocuments(hid)
                    For Each drDoc As DataRow In foundDocs
                        Dim doc As Document = Document.FromXmlString(drDoc("XmlDocData"))
                        doc.Data = If(IsDBNull(drDoc("DocumentData")), Nothing, CType(drDoc("DocumentData"), Byte()))
                        doc.Thumbnail = If(IsDBNull(drDoc("Thumbnail")), Nothing, CType(drDoc("Thumbnail"), Byte()))
                        ' A document whose MD5 hash is already stored is skipped, while a document
                        ' with an empty hash is always inserted. Id is set to 0 before insertion,
                        ' so the id carried in the XML is discarded.
                        If doc.MD5Hash <> String.Empty Then
                            If FMDocuments.SelectDocumentIdByMD5Hash(ds, doc.MD5Hash).HasValue Then
                                Continue For
                            End If
                        End If
                        doc.Id = 0
                        FMDocuments.InsertDocument(ds, doc, 0)
                    Next
                End If
            Next

        End If

        Return True
    End Function

    Public Shared Function SelectDOXElementsPidxForExport() As DataTable
        ' Exports non-template nodes only (HID not starting with '@') that have STATE 10.
        Dim SQL As String = "select Convert(bit,'0') as Checked,* from ish_dox.pidx where not hid like '@%' and state=10 order by hid" & vbNewLine
        Dim dt As DataTable = Database.m_DataSource.RunQuery(SQL)
        dt.TableName = "DOXElements_PIDX"
        Return dt
    End Function
    Public Shared Function SelectDOXElementsWICommonForExport() As DataTable
        ' Has no STATE filter, so it can include rows for nodes that
        ' SelectDOXElementsPidxForExport leaves out.
        Dim SQL As String = "select Convert(bit,'0') as Checked,* from ish_dox.ot_wi_common where not hid like '@%' order by hid" & vbNewLine
        Dim dt As DataTable = Database.m_DataSource.RunQuery(SQL)
        dt.TableName = "DOXElements_WICommon"
        Return dt
    End Function

    Public Shared Function DeleteCommandsFromGroupID(GroupID As Integer) As DataTable
        Dim sql As String = "DELETE from ISH_DOX.SEC_ASSIGN " & vbNewLine
        ' Removes every XID 2 command link of the group.
        sql &= "WHERE XID=2 AND Id2=" & GroupID & vbNewLine
        Return Database.m_DataSource.RunQuery(sql)
    End Function

    Public Shared Function UpdateGroupType(GroupIDs As String) As DataTable
        Dim sql As String = "Update ISH_DOX.GROUPS" & vbNewLine
        sql &= "set GROUPTYPE = 2" & vbNewLine
        ' GroupIDs is inserted verbatim into IN (...), so it must be a comma-separated list such
        ' as 3,7,9. Every listed group gets GROUPTYPE 2.
        sql &= "WHERE ID in(" & GroupIDs & ")"
        Return Database.m_DataSource.RunQuery(sql)
    End Function

    Public Shared Function UpdatePassword(UserId As Integer, Password As String)
        Dim sql As String = "Update [dbo].[ixUser]" & vbNewLine
        sql &= "SET [Password] = @password" & vbNewLine
        sql &= "WHERE Id=" & UserId

        ' Stores the value exactly as passed, with Nothing written as an empty string. No hashing
        ' happens in this method.
        Return Database.m_DataSource.RunQuery(sql, Database.m_DataSource.GetNewParameter("@password", If(Password, String.Empty)))

    End Function

    Public Shared Function GetHashPasswords() As Boolean
        Dim res As Boolean = False
        Dim sql As String = "SELECT [VALUE] from [dbo].[WebConfig] WHERE [NAME] = 'RKVView_HashPasswords'"
        ' A missing setting, or a value that Boolean.TryParse rejects, leaves res False.
        Boolean.TryParse(Database.m_DataSource.GetValue(sql), res)
        Return res
    End Function

    Public Shared Function GetAppSpaceTypeEdits(ds As ISHDataSource, appSpaceUID As Guid) As DataTable
        Dim result As New DataTable
        Dim sql As String = "select distinct te.*,'' as [KEY]" & vbNewLine
        sql &= "from ISH_DOX.APPSPACES app" & vbNewLine
        ' XID 4 rows link a type (Id1) to an appspace (Id2). Each edit used by such a type is
        ' returned once, with an extra empty KEY column that is filled in below.
        sql &= "inner join (select * from ISH_DOX.SEC_ASSIGN where XID = 4) asgt on app.APPSPACE_UID = asgt.Id2" & vbNewLine
        sql &= "inner join ISH_DOX.[TYPES] t on  asgt.Id1 = t.TYPE_UID" & vbNewLine
        sql &= "inner join ISH_DOX.TYPE_EDITS te on t.EDIT_UID = te.EDIT_UID" & vbNewLine
        sql &= "where app.APPSPACE_UID = @appuid " & vbNewLine
        result = ds.RunQuery(sql, ds.GetNewParameter("@appuid", appSpaceUID))

        'Fix zur Umgehung der Spaltenauswahl im Field Picker:
        For Each row As DataRow In result.Rows
            ' Keeps only edits whose Content contains 'Documents__' and sets Key to 'REGION_' plus
            ' the 36 characters after that 11-character marker. Content ending before marker
            ' position + 47 makes Substring throw. row("Key") reaches the KEY column because the
            ' lookup ignores case.
            If Not row("Content").ToString.Contains("Documents__") Then
                row.Delete()
            Else
                row("Key") = "REGION_" & row("Content").ToString.Substring(row("Content").ToString.IndexOf("Documents__") + 11, 36)
            End If
        Next
        ' Delete only marks the rows, which is why the For Each loop survives it. AcceptChanges
        ' then removes the marked rows.
        result.AcceptChanges()
        Return result
    End Function

    Public Shared Function GetDocUserCategories(ds As ISHDataSource, appSpaceUID As String, current_key As String) As DataTable
        Dim result As New DataTable
        ' Lists every category/word pair with two 0/1 flags showing whether the DOC_CATEGORIES and
        ' DOC_WORDS settings for this appspace and key contain it. Categories are stored as 'id;'
        ' items and words as 'catId,wordId;' items, each found at the start of VALUE or after a
        ' ';'. For example, '5;12;' flags categories 5 and 12 but not 2.
        Dim sql As String = "select cat.CategoryID,cat.Category,word.WID,word.Word, case when ISNULL(doxcat.ID,0) = 0 then 0 else 1 end as CategoryAssigned, case when ISNULL(doxword.ID,0) = 0 then 0 else 1 end as WordAssigned" & vbNewLine
        sql &= "from T_DOC_CAT cat" & vbNewLine
        sql &= "inner join T_DOC_WORDTOCAT word on cat.CategoryID = word.CategoryID" & vbNewLine
        sql &= "left join (select * from ISH_DOX.SETTINGS where [NAME] = 'DOC_CATEGORIES' and APPSPACE_UID = @appuid and [KEY] = @key) doxcat on doxcat.[VALUE] like convert(nvarchar,cat.CategoryID) + ';%' or doxcat.[VALUE] like '%;' + convert(nvarchar,cat.CategoryID) + ';%'" & vbNewLine
        sql &= "left join (select * from ISH_DOX.SETTINGS where [NAME] = 'DOC_WORDS' and APPSPACE_UID = @appuid and [KEY] = @key) doxword on doxword.[VALUE] like convert(nvarchar,cat.CategoryID) + ',' + convert(nvarchar,word.WID) + ';%' or doxword.[VALUE] like '%;' + convert(nvarchar,cat.CategoryID) + ',' + convert(nvarchar,word.WID) + ';%'" & vbNewLine
        sql &= "where (cat.categoryid < 100 or cat.categoryid = 1370)" & vbNewLine
        sql &= "order by cat.Category, word.WID" & vbNewLine
        result = ds.RunQuery(sql, ds.GetNewParameter("@appuid", appSpaceUID), ds.GetNewParameter("@key", current_key))
        Return result
    End Function

    Public Shared Function GetValueOfNodes(ds As ISHDataSource, appspaceUID As String, key As String, name As String) As DataTable
        Dim result As New DataTable
        Dim sql As String = "select VALUE from ISH_DOX.SETTINGS where APPSPACE_UID = @appuid and [KEY] = @key and NAME = @name"
        ' Returns the VALUE column of the setting rows that match appspace, key and name.
        result = ds.RunQuery(sql, ds.GetNewParameter("@appuid", appspaceUID), ds.GetNewParameter("@key", key), ds.GetNewParameter("@name", If(name, String.Empty)))
        Return result
    End Function

    Public Shared Sub CreateDoc(ds As ISHDataSource, appSpaceUID As String, key As String, name As String)
        ' Creates a setting with an empty VALUE and all other reference columns NULL. UpdateValues
        ' then matches it by the same NAME, APPSPACE_UID and KEY.
        Dim sql As String = "Insert Into ISH_dox.SETTINGS(Name,Value,User_ID,Group_ID,TYPE_UID,APPSPACE_UID,[KEY],APPSPACE_ID_OLD,TYPE_ID_OLD) Values(@name,'',NULL,NULL,Null,@appuid,@key,Null,Null)"
        ds.ExcecuteNonQuery(sql, ds.GetNewParameter("@appuid", appSpaceUID), ds.GetNewParameter("@key", key), ds.GetNewParameter("@name", If(name, String.Empty)))
    End Sub
    Public Shared Sub UpdateValues(ds As ISHDataSource, appSpaceUID As String, key As String, name As String, value As String)
        ' Updates every setting that matches name, appspace and key. If CreateDoc has not created
        ' the row, nothing changes.
        Dim sql As String = "UPDATE ISH_dox.SETTINGS SET VALUE=@value WHERE NAME = @name and APPSPACE_UID = @appuid and [KEY] = @key"
        ds.ExcecuteNonQuery(sql, ds.GetNewParameter("@appuid", appSpaceUID), ds.GetNewParameter("@key", key),
                            ds.GetNewParameter("@value", If(value, String.Empty)), ds.GetNewParameter("@name", If(name, String.Empty)))
    End Sub
    Public Shared Function GetAllItemsOfNodes(ds As ISHDataSource, appspaceUID As String, key As String) As DataTable
        Dim sql As String = "Select * From ISH_dox.SETTINGS Where APPSPACE_UID = @appuid and [KEY] = @key"
        ' Nothing arguments are sent as empty strings and match only empty stored values.
        Dim result As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@appuid", If(appspaceUID, String.Empty)), ds.GetNewParameter("@key", If(key, String.Empty)))
        Return result
    End Function

    Public Shared Function DatatableToDict(dt As DataTable, colName As String) As Dictionary(Of String, DataRow)
        Dim result As New Dictionary(Of String, DataRow)
        For Each dr As DataRow In dt.Rows
            Dim key As String = dr(colName).ToString
            ' Empty keys are dropped, including DBNull cells, whose ToString is an empty string.
            ' For duplicate keys the first row wins, so keys A, '' and A give a single entry A
            ' pointing at the first row.
            If key <> String.Empty AndAlso Not result.ContainsKey(key) Then
                result.Add(key, dr)
            End If
        Next
        Return result
    End Function

End Class
