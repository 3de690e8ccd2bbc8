' Reads and writes the tables behind areas (ATV_Bereich), their edit masks (ATV_Edit) and the
' ATV_Bereich_Assign rows, all through the shared m_DataSource. Those rows tie an area to columns,
' categories, statuses, sub orders, ticket types, groups and setting markers. Assignment rows are
' told apart by TypeName, with the target key stored as text in AssignedKey, or in GroupId for
' group assignments. The export loaders return whole tables under fixed upper-case names. Import
' takes such a dataset, splits its rows with CheckDoubleImport, asks whether clashing rows
' overwrite or get new IDs, then inserts every new row. CopyBereich duplicates one area with its
' group-free assignments.
Imports System.Data.SqlClient
Imports System.Data.Common
Imports RKVView.BLL
Imports Ionic.Zip
Imports ISH.Wpf.Controls
Imports ISHObjectLibrary
Imports ISH.BLL
Imports ISH.XMLStructure
Public Class DBLayerATV

#Region "ATV_Setting - Select, Update, Insert, Delete"
    ''' <summary>
    ''' Returns every edit mask sorted by name; a NULL name comes back as the literal 'Leer', so the
    ''' Name column always holds a string.
    ''' </summary>
    Shared Function SelectEdits() As DataTable
        Return m_DataSource.RunQuery("SELECT ID,Content,GroupID,ISNULL(Name,'Leer') as Name FROM ATV_Edit order by Name")
    End Function

    ''' <summary>
    ''' Content and name are replaced together, and the row is matched only by ID, so an ID that
    ''' does not exist updates nothing.
    ''' </summary>
    Shared Sub UpdateEdit(id As Integer, content As String, name As Object)
        Dim params As New List(Of DbParameter)()
        params.Add(m_DataSource.GetNewParameter("content", content))
        params.Add(m_DataSource.GetNewParameter("id", id))
        params.Add(m_DataSource.GetNewParameter("name", name))
        m_DataSource.ExcecuteNonQuery("UPDATE ATV_Edit Set Content=@content,Name=@name WHERE ID=@id", params.ToArray())
    End Sub

    ''' <summary>
    ''' Adds a mask with empty content and group and the name 'Neu'; the database assigns the ID,
    ''' which is not returned, so callers reload through SelectEdits to see the new row.
    ''' </summary>
    Shared Sub InsertNewEdit()
        m_DataSource.ExcecuteNonQuery("INSERT INTO ATV_Edit (Content,GroupID,NAME) Values ('','','Neu')")
    End Sub

    Shared Sub DeleteEdit(id As Integer)
        m_DataSource.ExcecuteNonQuery("DELETE FROM ATV_Edit WHERE ID=" & id)
    End Sub

    ''' <summary>
    ''' Lists the users of one group: SEC_ASSIGN rows with XID 1 whose Id2 equals the group are
    ''' joined to ixuser through Id1. The LEFT JOIN together with 'us.ID is not null' drops link
    ''' rows without a matching user, and DISTINCT collapses a user linked more than once.
    ''' </summary>
    Shared Function SelectUsersFromGroupID(GroupID As Integer) As DataTable
        Dim query As String = "SELECT distinct us.ID, us.Name from ISH_DOX.SEC_ASSIGN as sec" & vbCrLf
        query = String.Concat(query, "LEFT JOIN ixuser as us on us.Id=sec.Id1" & vbCrLf)
        query = String.Concat(query, "WHERE sec.Id2=", GroupID, vbCrLf)
        query = String.Concat(query, "AND sec.XID=1 AND us.ID is not null" & vbCrLf)
        query = String.Concat(query, "ORDER BY us.Name")
        Return m_DataSource.RunQuery(query)
    End Function

#End Region

#Region "ATV_Bereich_Assign - Select, Update, Insert, Delete"
    ''' <summary>
    ''' Returns the area rows linked to bereichID by assignments of type Bereich, ordered by the
    ''' area's Sort. There is no not-null filter here, so an assignment whose key matches no area
    ''' still yields a row, with NULL in every column.
    ''' </summary>
    Shared Function SelectAssignedBereiche(bereichID As Integer) As DataTable
        Dim query As String = "SELECT ber.* FROM ATV_Bereich_Assign as bas" & vbCrLf
        query = String.Concat(query, "left join  ATV_Bereich as ber on bas.AssignedKey = ber.ID" & vbCrLf)
        query = String.Concat(query, "where bas.BereichId = ", bereichID, "and bas.TypeName = '", ATVBereichAssignedTyp.Bereich.ToString(), "'" & vbCrLf)
        query = String.Concat(query, "order by ber.Sort")
        Return m_DataSource.RunQuery(query)
    End Function
    ''' <summary>
    ''' The kat.ID not-null condition keeps only assignments that match an existing category, which
    ''' turns the left join into a match-only join; rows are ordered by category text.
    ''' </summary>
    Shared Function SelectAssignedKategorien(bereichID As Integer) As DataTable
        Dim query As String = "SELECT kat.* FROM ATV_Bereich_Assign as bas" & vbCrLf
        query = String.Concat(query, "left join  ATV_Kategorie as kat on bas.AssignedKey = kat.ID" & vbCrLf)
        query = String.Concat(query, "where kat.ID is not null and bas.BereichId = ", bereichID, " and bas.TypeName = '", ATVBereichAssignedTyp.Kategorie.ToString(), "'" & vbCrLf)
        query = String.Concat(query, "order by kat.Kategorie")
        Return m_DataSource.RunQuery(query)
    End Function
    ''' <summary>
    ''' Status assignments keep the status number, not a row ID, in AssignedKey (see
    ''' InsertAssignedStatus), hence the join on sta.StatusNum; keys without a status are filtered
    ''' out.
    ''' </summary>
    Shared Function SelectAssignedStatus(bereichID As Integer) As DataTable
        Dim query As String = "SELECT sta.* FROM ATV_Bereich_Assign as bas" & vbCrLf
        query = String.Concat(query, "left join  ATV_Status as sta on bas.AssignedKey = sta.StatusNum" & vbCrLf)
        query = String.Concat(query, "where sta.StatusNum is not null and bas.BereichId = ", bereichID, " and bas.TypeName = '", ATVBereichAssignedTyp.Status.ToString(), "'" & vbCrLf)
        query = String.Concat(query, "order by sta.StatusNum")
        Return m_DataSource.RunQuery(query)
    End Function
    ''' <summary>
    ''' Sub-order assignments are joined to ATV_Auftrag by ID and ordered by Auftragsnummer; without
    ''' a not-null filter, a key with no matching order still returns a row.
    ''' </summary>
    Shared Function SelectAssignedSubAuftraege(bereichID As Integer) As DataTable
        Dim query As String = "SELECT auf.* FROM ATV_Bereich_Assign as bas" & vbCrLf
        query = String.Concat(query, "left join  ATV_Auftrag as auf on bas.AssignedKey = auf.ID" & vbCrLf)
        query = String.Concat(query, "where bas.BereichId = ", bereichID, " and bas.TypeName = '", ATVBereichAssignedTyp.SubAuftragEdit.ToString(), "'" & vbCrLf)
        query = String.Concat(query, "order by auf.Auftragsnummer")
        Return m_DataSource.RunQuery(query)
    End Function
    ''' <summary>
    ''' Reports whether the area carries the FillDefaultValues marker written by
    ''' InsertAssignedFillDefaultValues: the query counts such rows, and any count above zero gives
    ''' True. Example: one marker row gives Anzahl 1 and True; none gives 0 and False.
    ''' </summary>
    Shared Function SelectAssignedFillDefaultValues(bereichId As Integer) As Boolean
        Dim query As String = "select count(Id) as Anzahl from ATV_Bereich_Assign " & vbCrLf
        query = String.Concat(query, "where TypeName = '", ATVBereichAssignedTyp.FillDefaultValues.ToString, "' and BereichId = ", bereichId)
        Dim dt As DataTable = m_DataSource.RunQuery(query)
        If dt.Rows.Count > 0 Then
            If dt.Rows(0)(0) <= 0 Then
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Group assignments share the TypeName Bereich with area assignments but carry the group in
    ''' GroupId (InsertAssignedGroups). Area assignments get a NULL GroupId from InsertAssigned, so
    ''' the join on ixGroup plus the not-null test returns only groups, in the assignment's Sort
    ''' order.
    ''' </summary>
    Shared Function SelectAssignedGroups(bereichID As Integer) As DataTable
        Dim query As String = "SELECT grp.* FROM ATV_Bereich_Assign as bas" & vbCrLf
        query = String.Concat(query, "left join  ixGroup as grp on bas.GroupId = grp.Id" & vbCrLf)
        query = String.Concat(query, "where grp.ID is not null and bas.BereichId = ", bereichID, " and bas.TypeName = '", ATVBereichAssignedTyp.Bereich.ToString(), "'" & vbCrLf)
        query = String.Concat(query, "order by bas.Sort")
        Return m_DataSource.RunQuery(query)
    End Function
    ''' <summary>
    ''' Lists the ticket types assigned to the area for creation (TypeName CreateATV). The derived
    ''' table tt is the same list that SelectTicketTypenForExport returns: SEC_ASSIGN rows with XID
    ''' 4 link a type (ID1) to an appspace (ID2), limited to appspaces whose WEBCONTENT is non-zero.
    ''' Assignments whose key is not such a type are dropped, and the result is sorted by appspace
    ''' SORT, then type name.
    ''' </summary>
    Shared Function SelectAssignedTicketTypes(bereichID As Integer) As DataTable
        Dim query As String = "SELECT tt.* FROM ATV_Bereich_Assign as bas" & vbCrLf
        query = String.Concat(query, "left join  (SELECT tyapp.TYPE_UID, typ.NAME, apps.IsDefault, apps.SORT FROM ISH_DOX.APPSPACES as apps" & vbCrLf)
        query = String.Concat(query, "LEFT JOIN (SELECT ID1 as TYPE_UID, ID2 as APPID FROM ISH_DOX.SEC_ASSIGN WHERE XID=4) as tyapp on apps.APPSPACE_UID = tyapp.APPID" & vbCrLf)
        query = String.Concat(query, "left join ISH_DOX.TYPES as typ on tyapp.TYPE_UID = typ.TYPE_UID" & vbCrLf)
        query = String.Concat(query, "where apps.WEBCONTENT <> 0 AND tyapp.TYPE_UID is not NULL) as tt on bas.AssignedKey = tt.TYPE_UID" & vbCrLf)
        query = String.Concat(query, "where bas.BereichId = ", bereichID, " and bas.TypeName = '", ATVBereichAssignedTyp.CreateATV.ToString(), "' AND tt.TYPE_UID is not null" & vbCrLf)
        query = String.Concat(query, "order by tt.SORT,tt.NAME")
        Return m_DataSource.RunQuery(query)
    End Function

    ''' <summary>
    ''' These removal wrappers each fix the TypeName and pass the integer key to DeleteAssigned,
    ''' where it is converted to the String parameter and compared with the text stored by the
    ''' matching insert wrapper.
    ''' </summary>
    Shared Sub DeleteAssignedBereiche(bereichID As Integer, berID As Integer)
        DeleteAssigned(bereichID, ATVBereichAssignedTyp.Bereich.ToString(), berID)
    End Sub
    Shared Sub DeleteAssignedColumns(bereichID As Integer, colID As Integer)
        DeleteAssigned(bereichID, ATVBereichAssignedTyp.Column.ToString(), colID)
    End Sub
    Shared Sub DeleteAssignedKategorien(bereichID As Integer, katID As Integer)
        DeleteAssigned(bereichID, ATVBereichAssignedTyp.Kategorie.ToString(), katID)
    End Sub
    ''' <summary>Deletes the category together with its area assignments.</summary>
    Shared Sub DeleteKategorie(katID As Integer)
        Dim params As New List(Of DbParameter)()
        params.Add(m_DataSource.GetNewParameter("tna", ATVBereichAssignedTyp.Kategorie.ToString()))
        ' The assignment match gets the key as text, because AssignedKey is stored as a string,
        ' while ATV_Kategorie gets the integer ID. Assignments are removed first in the same
        ' batch, across every area.
        params.Add(m_DataSource.GetNewParameter("aky", katID.ToString()))
        params.Add(m_DataSource.GetNewParameter("id", katID))
        m_DataSource.ExcecuteNonQuery("DELETE FROM ATV_Bereich_Assign WHERE TypeName = @tna AND AssignedKey = @aky" & vbCrLf & "DELETE FROM ATV_Kategorie WHERE ID = @id", params.ToArray())
    End Sub
    Shared Sub DeleteAssignedStatus(bereichID As Integer, statusNum As Integer)
        DeleteAssigned(bereichID, ATVBereichAssignedTyp.Status.ToString(), statusNum)
    End Sub
    Shared Sub DeleteAssignedSubAuftraege(bereichID As Integer, aufID As Integer)
        DeleteAssigned(bereichID, ATVBereichAssignedTyp.SubAuftragEdit.ToString(), aufID)
    End Sub
    ''' <summary>
    ''' Passes an empty key, which DeleteAssigned widens to NULL keys as well; the marker row
    ''' written by InsertAssignedFillDefaultValues has no key, so this call removes it.
    ''' </summary>
    Shared Sub DeleteAssignedFillDefaultValues(bereichID As Integer)
        DeleteAssigned(bereichID, ATVBereichAssignedTyp.FillDefaultValues.ToString(), "")
    End Sub
    ''' <summary>
    ''' Group rows carry no usable AssignedKey, so they are found by GroupId under the Bereich type
    ''' instead.
    ''' </summary>
    Shared Sub DeleteAssignedGroups(bereichID As Integer, groupID As Integer)
        Dim query As String = "delete from ATV_Bereich_Assign" & vbCrLf
        query = String.Concat(query, "where TypeName = @tna and BereichId = @bid and GroupId = @gid")
        Dim params As New List(Of DbParameter)()
        params.Add(m_DataSource.GetNewParameter("tna", ATVBereichAssignedTyp.Bereich.ToString()))
        params.Add(m_DataSource.GetNewParameter("gid", groupID))
        params.Add(m_DataSource.GetNewParameter("bid", bereichID))
        m_DataSource.RunQuery(query, params.ToArray())
    End Sub
    Shared Sub DeleteAssignedCreateATV(bereichID As Integer, ttID As String)
        DeleteAssigned(bereichID, ATVBereichAssignedTyp.CreateATV.ToString(), ttID)
    End Sub

    ''' <summary>
    ''' Removes the rows of one type and area whose key equals assignedKey; callers with integer
    ''' keys rely on the implicit conversion to String in this signature.
    ''' </summary>
    Shared Sub DeleteAssigned(bereichID As Integer, TypeName As String, assignedKey As String)
        Dim query As String = "delete from ATV_Bereich_Assign" & vbCrLf
        query = String.Concat(query, "where TypeName = @tna and BereichId = @bid and (AssignedKey = @aky" & vbCrLf)
        ' An empty key also matches NULL: setting rows leave the key unset.
        If assignedKey = "" Then
            query = String.Concat(query, " or AssignedKey is NULL")
        End If
        query = String.Concat(query, ")")
        Dim params As New List(Of DbParameter)()
        params.Add(m_DataSource.GetNewParameter("tna", TypeName))
        params.Add(m_DataSource.GetNewParameter("aky", assignedKey))
        params.Add(m_DataSource.GetNewParameter("bid", bereichID))
        m_DataSource.RunQuery(query, params.ToArray())
    End Sub

    ''' <summary>
    ''' The trailing -1 becomes a NULL GroupId in InsertAssigned, which keeps these area rows out of
    ''' SelectAssignedGroups.
    ''' </summary>
    Shared Sub InsertAssignedBereiche(bereichID As Integer, berID As Integer)
        InsertAssigned(ATVBereichAssignedTyp.Bereich.ToString(), "ID", berID, bereichID, "", False, "", "", -1)
    End Sub
    Shared Sub InsertAssignedColumns(bereichID As Integer, colID As Integer, displayName As String, filter As Boolean, sort As String, filtersort As String)
        InsertAssigned(ATVBereichAssignedTyp.Column.ToString(), "ID", colID, bereichID, displayName, filter, sort, filtersort, -1)
    End Sub
    Shared Sub InsertAssignedKategorien(bereichID As Integer, katID As Integer)
        InsertAssigned(ATVBereichAssignedTyp.Kategorie.ToString(), "ID", katID, bereichID, "", False, "", "", -1)
    End Sub
    ''' <summary>
    ''' The key type label is StatusNum rather than ID, matching SelectAssignedStatus, which joins
    ''' on the status number.
    ''' </summary>
    Shared Sub InsertAssignedStatus(bereichID As Integer, staNum As Integer)
        InsertAssigned(ATVBereichAssignedTyp.Status.ToString(), "StatusNum", staNum, bereichID, "", False, "", "", -1)
    End Sub
    Shared Sub InsertAssignedSubAuftraege(bereichID As Integer, aufID As Integer)
        InsertAssigned(ATVBereichAssignedTyp.SubAuftragEdit.ToString(), "ID", aufID, bereichID, "", False, "", "", -1)
    End Sub
    Shared Sub InsertAssignedFillDefaultValues(bereichID As Integer)
        Dim query As String = "declare @Insert as integer=0" & vbCrLf
        query = String.Concat(query, "select @Insert = COUNT(BereichId) from ATV_Bereich_Assign" & vbCrLf)
        query = String.Concat(query, "where TypeName = @tna and BereichId = @bid" & vbCrLf)
        query = String.Concat(query, "if isnull(@Insert,0) = 0 begin" & vbCrLf)
        query = String.Concat(query, "Insert into ATV_Bereich_Assign (TypeName,BereichId)" & vbCrLf)
        query = String.Concat(query, vbTab & "values (@tna,@bid) end")
        Dim params As New List(Of DbParameter)()
        params.Add(m_DataSource.GetNewParameter("tna", ATVBereichAssignedTyp.FillDefaultValues.ToString()))
        params.Add(m_DataSource.GetNewParameter("bid", bereichID))
        m_DataSource.RunQuery(query, params.ToArray())
    End Sub
    ''' <summary>
    ''' Generic keyless setting row. Unlike InsertAssignedFillDefaultValues there is no existence
    ''' check, so each call adds another row for the same type and area.
    ''' </summary>
    Shared Sub InsertAssignSetting(typeName As String, bereichID As Integer)
        Dim query As String = "INSERT INTO ATV_Bereich_Assign (TypeName,BereichId) VALUES (@name,@bereich)"
        m_DataSource.RunQuery(query, New DbParameter() {m_DataSource.GetNewParameter("@name", typeName), m_DataSource.GetNewParameter("@bereich", bereichID)})
    End Sub
    Shared Sub InsertAssignSetting(typeName As String, bereichID As Integer, displayname As String)
        Dim query As String = "INSERT INTO ATV_Bereich_Assign (TypeName,BereichId,displayname) VALUES (@name,@bereich,@displayname)"
        m_DataSource.RunQuery(query, New DbParameter() {m_DataSource.GetNewParameter("@name", typeName), m_DataSource.GetNewParameter("@bereich", bereichID), m_DataSource.GetNewParameter("@displayname", displayname)})
    End Sub
    ''' <summary>
    ''' Removes every row of the type for the area, whatever its key, so it also removes rows added
    ''' by repeated InsertAssignSetting calls.
    ''' </summary>
    Shared Sub DeleteAssignSetting(typeName As String, bereichID As Integer)
        Dim query As String = "DELETE FROM ATV_Bereich_Assign WHERE TypeName=@name and BereichId=@bereich"
        m_DataSource.RunQuery(query, New DbParameter() {m_DataSource.GetNewParameter("@name", typeName), m_DataSource.GetNewParameter("@bereich", bereichID)})
    End Sub

    ''' <summary>
    ''' A group assignment has an empty key type and key, with the group in GroupId;
    ''' SelectAssignedGroups and DeleteAssignedGroups find these rows again through GroupId.
    ''' </summary>
    Shared Sub InsertAssignedGroups(bereichID As Integer, groupID As Integer)
        InsertAssigned(ATVBereichAssignedTyp.Bereich.ToString(), "", "", bereichID, "", False, "", "", groupID)
    End Sub
    ''' <summary>
    ''' Ticket type IDs are strings and are stored as given, with the key type TickettypeId.
    ''' </summary>
    Shared Sub InsertAssignedCreateATV(bereichID As Integer, ttID As String)
        InsertAssigned(ATVBereichAssignedTyp.CreateATV.ToString(), "TickettypeId", ttID, bereichID, "", False, "", "", -1)
    End Sub

    ''' <summary>
    ''' Inserts one assignment with all attributes bound as parameters; the ID column is not listed,
    ''' so the database assigns it.
    ''' </summary>
    Shared Sub InsertAssigned(typeName As String, assignedKeyType As String, assignedKey As String, bereichID As Integer, Optional displayName As String = "",
                        Optional filterColumn As Boolean = False, Optional sort As String = "", Optional filterSort As String = "", Optional groupId As Integer = -1)
        Dim query As String = "Insert into ATV_Bereich_Assign (TypeName,AssignedKeyType,AssignedKey,BereichId,DisplayName,FilterColumn,Sort,FilterSort,GroupId)" & vbCrLf
        query = String.Concat(query, "values (@tna,@akt,@aky,@bid,@dna,@fco,@sor,@fso,@gid)")
        Dim params As New List(Of DbParameter)()
        params.Add(m_DataSource.GetNewParameter("tna", typeName))
        params.Add(m_DataSource.GetNewParameter("akt", assignedKeyType))
        params.Add(m_DataSource.GetNewParameter("aky", assignedKey))
        params.Add(m_DataSource.GetNewParameter("bid", bereichID))
        params.Add(m_DataSource.GetNewParameter("dna", displayName))
        params.Add(m_DataSource.GetNewParameter("fco", filterColumn))
        params.Add(m_DataSource.GetNewParameter("sor", sort))
        params.Add(m_DataSource.GetNewParameter("fso", filterSort))
        ' -1 means no group: it becomes DBNull, so GroupId is NULL rather than -1. The group join
        ' and CopyBereich's 'GroupID is NULL' filter test for exactly that.
        params.Add(m_DataSource.GetNewParameter("gid", If(groupId = -1, DBNull.Value, CObj(groupId))))
        m_DataSource.RunQuery(query, params.ToArray())
    End Sub

    ''' <summary>
    ''' Updates the display attributes of one column assignment, matched on its row ID, type Column,
    ''' column key and area. It then brings the CopyExclude marker in line with the CopyExclude
    ''' flag.
    ''' </summary>
    Shared Sub UpdateBereichAssignColumns(asID As Integer, colID As Integer, bereichID As Integer, DisplayName As String, FilterColumn As Boolean, sort As String, FilterSort As String, CopyExclude As Boolean)
        Dim iup As InsertUpateManager = CreateBereichAssignUpdateManager(asID, "Column", colID, bereichID)
        iup.AddDataParameter("Displayname", DisplayName)
        iup.AddDataParameter("FilterColumn", FilterColumn)
        iup.AddDataParameter("Sort", sort)
        iup.AddDataParameter("FilterSort", FilterSort)
        iup.PerformUpdate()

        ' CopyExclude is stored as a separate assignment row with the column ID as key; when
        ' column IDs clash, Import renumbers it together with the Column rows.
        If CopyExclude = True Then
            Dim iupExclude As New InsertUpateManager(m_DataSource, "ATV_Bereich_Assign")
            iupExclude.AddDataParameter("AssignedKey", colID)
            iupExclude.AddDataParameter("TypeName", "CopyExclude")
            iupExclude.AddDataParameter("BereichID", bereichID)
            iupExclude.AddDataParameter("AssignedKeyType", "ID")
            iupExclude.PerformInsert()
        Else
            ' Clearing the flag removes every CopyExclude row for this column and area.
            Dim lstParam As New List(Of DbParameter) From {
                m_DataSource.GetNewParameter("@assignedkey", colID),
                m_DataSource.GetNewParameter("@typename", "CopyExclude"),
                m_DataSource.GetNewParameter("@bereichid", bereichID),
                m_DataSource.GetNewParameter("@assignedkeytype", "ID")
            }
            m_DataSource.RunQuery("DELETE FROM ATV_Bereich_Assign WHERE assignedkey = @assignedkey and typename = @typename and bereichid = @bereichid and assignedkeytype = @assignedkeytype", lstParam.ToArray)
        End If

    End Sub
    ''' <summary>
    ''' Prepares an update on ATV_Bereich_Assign with the row ID, type, key and area added as where
    ''' parameters; the caller adds the new values and runs PerformUpdate.
    ''' </summary>
    Shared Function CreateBereichAssignUpdateManager(asID As Integer, typeName As String, colID As Integer, bereichID As Integer) As InsertUpateManager
        Dim iup As New InsertUpateManager(m_DataSource, "ATV_Bereich_Assign")
        iup.AddWhereParameter("ID", asID)
        iup.AddWhereParameter("TypeName", typeName)
        iup.AddWhereParameter("AssignedKey", colID)
        iup.AddWhereParameter("BereichID", bereichID)
        Return iup
    End Function

    ''' <summary>
    ''' Same update as UpdateBereichAssignColumns, but for a Status assignment and written as plain
    ''' SQL with TypeName fixed to 'Status'. Here colID is the status number stored in AssignedKey,
    ''' and there is no CopyExclude handling.
    ''' </summary>
    Shared Sub UpdateBereichAssignStatus(asID As Integer, colID As Integer, bereichID As Integer, DisplayName As String, FilterColumn As Boolean, sort As String, FilterSort As String)
        Dim query As String = "update ATV_Bereich_Assign" & vbCrLf
        query = String.Concat(query, "set Displayname = @nam, FilterColumn = @fco, Sort = @sor, FilterSort = @fso" & vbCrLf)
        query = String.Concat(query, "where ID=@aid and TypeName='Status' and AssignedKey=@cid and BereichID=@bid")
        Dim params As New List(Of DbParameter)()
        params.Add(m_DataSource.GetNewParameter("nam", DisplayName))
        params.Add(m_DataSource.GetNewParameter("fco", FilterColumn))
        params.Add(m_DataSource.GetNewParameter("sor", sort))
        params.Add(m_DataSource.GetNewParameter("fso", FilterSort))
        params.Add(m_DataSource.GetNewParameter("aid", asID))
        params.Add(m_DataSource.GetNewParameter("cid", colID))
        params.Add(m_DataSource.GetNewParameter("bid", bereichID))
        m_DataSource.RunQuery(query, params.ToArray())
    End Sub

#End Region

#Region "AdminStudio - import/export"
#Region "import helper functions (local datasets)"
    ''' <summary>
    ''' Selects an free ID from Table - looks in database table and datatable
    ''' </summary>
    ''' <param name="table">Datatable for ID Search</param>
    ''' <returns>Integer</returns>
    ''' <remarks></remarks>
    Shared Function GetNewImportID(table As DataTable, newDS As DataSet, Optional schema As String = "dbo", Optional column As String = "ID") As Integer
        Dim res As Integer = 1

        Dim dbId As Integer = GetNewID(table.TableName, schema, column)
        ' GetMaxIDFromDatatable returns 1 for an empty table or for a name that newDS does not
        ' contain, so this candidate is at least 2.
        Dim nId As Integer = Math.Max(GetMaxIDFromDatatable(table, column), GetMaxIDFromDatatable(newDS.Tables(table.TableName), column)) + 1

        ' Takes the larger of the next free database ID and the next ID in the datatable or in the
        ' same table of newDS, so neither IDs given to rows renumbered earlier in the same import
        ' nor those of the new rows are reused. Example: database max 40 gives 41, datatable max
        ' 45 gives 46, so the result is 46.
        If dbId < nId Then
            res = nId
        Else
            res = dbId
        End If

        Return res
    End Function

    ''' <summary>
    ''' Selects an free ID from Table
    ''' </summary>
    ''' <returns>Integer</returns>
    ''' <remarks></remarks>
    Shared Function GetNewID(tableName As String, Optional schema As String = "dbo", Optional column As String = "ID") As Integer
        Dim res As Integer = 1
        ' Schema, table and column names are concatenated because SQL cannot bind identifiers as
        ' parameters; MAX and the +1 are computed in the same statement.
        Dim query As String = "Select Max(" & column & ")  + 1 from " & schema & "." & tableName
        Dim dt As DataTable = m_DataSource.RunQuery(query)
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            res = dt.Rows(0)(0)
        End If
        Return res
    End Function
#End Region
#Region "Export (Top-Level Tables)"

    ''' <summary>
    ''' The export loaders share one shape: a leading Checked bit column that is always 0, then
    ''' every column of the table, plus a fixed upper-case TableName. CheckDoubleImport and Import
    ''' look tables up by these names.
    ''' </summary>
    Shared Function SelectBereichEditForExport() As DataTable
        Dim dt As DataTable = m_DataSource.RunQuery("SELECT Convert(bit,'0') as Checked, * FROM ATV_Edit order by name")
        dt.TableName = "ATV_EDIT"
        Return dt
    End Function
    Shared Function SelectBereicheForExport() As DataTable
        Dim dt As DataTable = m_DataSource.RunQuery("SELECT Convert(bit,'0') as Checked, * FROM ATV_Bereich order by name")
        dt.TableName = "ATV_BEREICH"
        Return dt
    End Function
    Shared Function SelectBereichAssignForExport() As DataTable
        Dim dt As DataTable = m_DataSource.RunQuery("SELECT Convert(bit,'0') as Checked, * FROM ATV_Bereich_Assign order by typename")
        dt.TableName = "ATV_BEREICH_ASSIGN"
        Return dt
    End Function
    Shared Function SelectColumnsForExport() As DataTable
        Dim dt As DataTable = m_DataSource.RunQuery("SELECT Convert(bit,'0') as Checked, * FROM ATV_Columns order by columnname")
        dt.TableName = "ATV_COLUMNS"
        Return dt
    End Function
    Shared Function SelectStatusForExport() As DataTable
        Dim dt As DataTable = m_DataSource.RunQuery("SELECT Convert(bit,'0') as Checked, * FROM ATV_Status order by statustext")
        dt.TableName = "ATV_STATUS"
        Return dt
    End Function
    Shared Function SelectKategorienForExport() As DataTable
        Dim dt As DataTable = m_DataSource.RunQuery("SELECT Convert(bit,'0') as Checked, * FROM ATV_Kategorie")
        dt.TableName = "ATV_KATEGORIE"
        Return dt
    End Function
    ''' <summary>
    ''' Unlike the other loaders this one has no Checked column, and its TableName is set to the
    ''' empty string; the query is the ticket-type list that is also nested in
    ''' SelectAssignedTicketTypes.
    ''' </summary>
    Shared Function SelectTicketTypenForExport() As DataTable
        Dim query As String = "SELECT tyapp.TYPE_UID, typ.NAME, apps.IsDefault, apps.SORT FROM ISH_DOX.APPSPACES as apps" & vbCrLf
        query = String.Concat(query, "LEFT JOIN (SELECT ID1 as TYPE_UID, ID2 as APPID FROM ISH_DOX.SEC_ASSIGN WHERE XID=4) as tyapp on apps.APPSPACE_UID = tyapp.APPID" & vbCrLf)
        query = String.Concat(query, "left join ISH_DOX.TYPES as typ on tyapp.TYPE_UID = typ.TYPE_UID" & vbCrLf)
        query = String.Concat(query, "where apps.WEBCONTENT <> 0 AND tyapp.TYPE_UID is not NULL" & vbCrLf)
        query = String.Concat(query, "ORDER BY apps.SORT, apps.NAME")
        Dim dt As DataTable = m_DataSource.RunQuery(query)
        dt.TableName = ""
        Return dt
    End Function
    Shared Function SelectIxGroupsForExport() As DataTable
        Dim dt As DataTable = m_DataSource.RunQuery("SELECT Convert(bit,'0') as Checked, * FROM ixGroup")
        dt.TableName = "IXGROUP"
        Return dt
    End Function

#End Region
#Region "Import (Create Dataset)"
    ''' <summary>
    ''' Table and column names are concatenated into the INSERT and UPDATE texts, so they are first
    ''' looked up in INFORMATION_SCHEMA.COLUMNS for the schema. No catalog rows means the table is
    ''' unknown. Otherwise every DataTable column must be found there, compared case-insensitively,
    ''' or an ArgumentException naming it is thrown.
    ''' </summary>
    Private Shared Sub CheckImportColumns(dt As DataTable, schema As String)
        Dim query As String = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_SCHEMA = @sch AND TABLE_NAME = @tab"
        Dim existing As DataTable = m_DataSource.RunQuery(query, New DbParameter() {m_DataSource.GetNewParameter("sch", schema), m_DataSource.GetNewParameter("tab", dt.TableName)})
        Dim names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If existing IsNot Nothing Then
            For Each r As DataRow In existing.Rows
                names.Add(r(0).ToString())
            Next
        End If
        If names.Count = 0 Then
            Throw New ArgumentException("Unbekannte Tabelle: " & dt.TableName)
        End If
        For Each column As DataColumn In dt.Columns
            If Not names.Contains(column.ColumnName) Then
                Throw New ArgumentException("Unbekannte Spalte: " & column.ColumnName)
            End If
        Next
    End Sub

    Private Shared Function GetInsertForTable(dt As DataTable, Optional schema As String = "dbo", Optional identityInsert As Boolean = True) As String
        ' The catalog check runs only when the table has rows, so empty tables such as unused
        ' clones cost no lookup.
        If dt.Rows.Count > 0 Then
            CheckImportColumns(dt, schema)
        End If
        Dim taben As String = "INSERT INTO " & schema & ".@table (@columns) VALUES (@values)"
        Dim columns As New List(Of String)
        Dim values As New List(Of String)
        For Each column As DataColumn In dt.Columns
            ' For TYPE_FIELDS, SEC_ASSIGN and ATV_Bereich_Assign the ID column is left out so the
            ' database numbers the rows, and identity insert is switched off for them.
            If dt.TableName = "TYPE_FIELDS" OrElse dt.TableName = "SEC_ASSIGN" OrElse dt.TableName.ToLower = "atv_bereich_assign" Then
                If column.ColumnName = "ID" Then
                    identityInsert = False
                    Continue For
                End If
            End If
            columns.Add(column.ColumnName)
            values.Add("@" & column.ColumnName)
        Next
        ' Example: a table ATV_KATEGORIE with columns ID and Kategorie gives 'INSERT INTO
        ' dbo.ATV_KATEGORIE (ID,Kategorie) VALUES (@ID,@Kategorie)'.
        Dim res As String = taben.Replace("@table", dt.TableName).Replace("@columns", Join(columns.ToArray, ",")).Replace("@values", Join(values.ToArray, ","))
        'identity insert
        If identityInsert And dt.TableName.ToLower <> "atv_status" Then
            res = String.Concat("SET IDENTITY_INSERT ", schema & "." & dt.TableName, " ON;" & vbCrLf, res, vbCrLf, "SET IDENTITY_INSERT ", schema & "." & dt.TableName, " OFF;")
        End If
        Return res

    End Function
    Private Shared Function GetUpdateForTable(dt As DataTable, whereColumn As String, Optional schema As String = "dbo") As String
        CheckImportColumns(dt, schema)
        Dim taben As String = "UPDATE " & schema & "." & dt.TableName

        Dim columns As String = "SET "
        Dim where As String = ""

        For Each column As DataColumn In dt.Columns
            If column.ColumnName <> whereColumn Then
                columns &= column.ColumnName & " = @" & column.ColumnName & ","
            Else
                where = "where " & column.ColumnName & " = @" & column.ColumnName
            End If

        Next
        columns = columns.TrimEnd(",")
        Return taben & vbCrLf & columns & vbCrLf & where
    End Function

    Private Shared Function GetImportValue(ds As ISHDataSource, query As String, value As Object) As Object
        Dim dt As DataTable = ds.RunQuery(query, New DbParameter() {ds.GetNewParameter("val", value)})
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            Return dt.Rows(0)(0)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Teilt die Importdaten in neue und bereits in der Datenbank vorhandene Zeilen auf.
    ''' </summary>
    ''' <param name="import">Import Dataset</param>
    ''' <remarks></remarks>
    Shared Sub CheckDoubleImport(ByRef newDS As DataSet, ByRef doubleDS As DataSet, import As DataSet)
        Dim ds As ISHDataSource = m_DataSource
        'create Dataset for import/update
        If newDS Is Nothing Then
            newDS = New DataSet
        End If
        'Dataset which contains the Rows which are already in the database-tables
        If doubleDS Is Nothing Then
            doubleDS = New DataSet
        End If
        ' Every import table gets an empty clone with the same columns in both datasets, so rows
        ' can be moved with ImportRow and later code can index any of these names.
        For Each dt As DataTable In import.Tables
            If Not newDS.Tables.Contains(dt.TableName) Then
                newDS.Tables.Add(dt.Clone())
            End If
            If Not doubleDS.Tables.Contains(dt.TableName) Then
                doubleDS.Tables.Add(dt.Clone())
            End If
            If Not doubleDS.Tables.Contains(dt.TableName & "_CURRENT") Then
                With dt.Clone()
                    .TableName = String.Concat(.TableName, "_CURRENT")
                End With
            End If
        Next
        'START ATV
        '-------------------------
        'ATV_BEREICH
        Dim table As DataTable = import.Tables("ATV_BEREICH")
        ' An area is new when its ID is absent from ATV_Bereich, otherwise it clashes. The import
        ' dataset must contain ATV_BEREICH, ATV_EDIT, ATV_BEREICH_ASSIGN, ATV_COLUMNS,
        ' ATV_KATEGORIE and ATV_STATUS, because a table that is not there comes back as Nothing
        ' and reading its Rows throws.
        For Each row As DataRow In table.Rows
            Dim idCheck As Object = GetImportValue(ds, "SELECT ID FROM ATV_Bereich WHERE ID=@val", row("ID").ToString())
            If idCheck Is Nothing OrElse IsDBNull(idCheck) Then
                newDS.Tables("ATV_BEREICH").ImportRow(row)
            Else
                doubleDS.Tables("ATV_BEREICH").ImportRow(row)
            End If
        Next

        'ATV_EDIT
        table = import.Tables("ATV_EDIT")
        For Each row As DataRow In table.Rows
            'ID
            Dim idCheck As Object = GetImportValue(ds, "SELECT ID FROM ATV_Edit WHERE ID=@val", row("ID").ToString())
            If idCheck Is Nothing OrElse IsDBNull(idCheck) Then
                newDS.Tables("ATV_EDIT").ImportRow(row)
            Else
                doubleDS.Tables("ATV_EDIT").ImportRow(row)
            End If
        Next

        'ATV_BEREICH_ASSIGN
        table = import.Tables("ATV_BEREICH_ASSIGN")
        ' Assignments are never checked for clashes: all of them go to newDS. Import then rewrites
        ' their references and inserts them with IDs assigned by the database.
        For Each row As DataRow In table.Rows
            newDS.Tables("ATV_BEREICH_ASSIGN").ImportRow(row)
        Next

        'ATV_COLUMNS
        table = import.Tables("ATV_COLUMNS")
        For Each row As DataRow In table.Rows
            'ID
            Dim idCheck As Object = GetImportValue(ds, "SELECT ID FROM ATV_COLUMNS WHERE ID=@val", row("ID").ToString())
            If idCheck Is Nothing OrElse IsDBNull(idCheck) Then
                newDS.Tables("ATV_COLUMNS").ImportRow(row)
            Else
                doubleDS.Tables("ATV_COLUMNS").ImportRow(row)
            End If
        Next

        'ATV_KATEGORIE
        table = import.Tables("ATV_KATEGORIE")
        For Each row As DataRow In table.Rows
            'ID
            Dim idCheck As Object = GetImportValue(ds, "SELECT ID FROM ATV_KATEGORIE WHERE ID=@val", row("ID").ToString())
            If idCheck Is Nothing OrElse IsDBNull(idCheck) Then
                newDS.Tables("ATV_KATEGORIE").ImportRow(row)
            Else
                doubleDS.Tables("ATV_KATEGORIE").ImportRow(row)
            End If
        Next

        'ATV_STATUS
        table = import.Tables("ATV_STATUS")
        For Each row As DataRow In table.Rows
            'ID
            If row("StatusNum").ToString <> "70" Then
                Dim idCheck As Object = GetImportValue(ds, "SELECT StatusNum FROM ATV_STATUS WHERE StatusNum=@val", row("StatusNum").ToString())
                If idCheck Is Nothing OrElse IsDBNull(idCheck) Then
                    newDS.Tables("ATV_STATUS").ImportRow(row)
                Else
                    doubleDS.Tables("ATV_STATUS").ImportRow(row)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Hilfsfunktion um Ids zu ersetzen (innerhalb von Datatables).
    ''' </summary>
    ''' <param name="table">Import-Table</param>
    ''' <param name="oldId">alte Id</param>
    ''' <param name="newId">neue Id</param>
    ''' <param name="column">Spalte in der ersetzt werden soll</param>
    ''' <param name="where">benutzerdefinierter Where String aber ACHTUNG Spaltenname ist anzugeben.</param>
    Shared Sub UpdateImportID(ds As DataSet, tableName As String, oldId As Integer, newId As Integer, Optional column As String = "ID", Optional where As String = "")
        ' Looks the table up by name in the dataset; DataSet table lookup falls back to a
        ' case-insensitive match, so 'ATV_Bereich' finds ATV_BEREICH.
        UpdateImportID(ds.Tables(tableName), oldId, newId, column, where)
    End Sub
    ''' <summary>
    ''' Sets column to newId on every row selected by where. The default filter 'column = oldId'
    ''' suits columns that hold only one kind of ID. When a column such as AssignedKey holds keys of
    ''' several kinds, callers pass their own filter. Example: oldId 5, newId 41 and column EditId
    ''' give the filter 'EditId = 5', and each matching row's EditId becomes 41.
    ''' </summary>
    Shared Sub UpdateImportID(table As DataTable, oldId As Integer, newId As Integer, Optional column As String = "ID", Optional where As String = "")
        If where = "" Then
            where = column & " = " & oldId
        End If
        Dim rows As DataRow() = table.Select(where)
        For Each dr As DataRow In rows
            dr(column) = newId
        Next
    End Sub

    ''' <summary>
    ''' Gibt die Größte ID für die angegebene Spalte(default ID) und Datatable zurück
    ''' </summary>
    ''' <param name="table">Gesuchte Datatable</param>
    ''' <param name="column">Gesuchte Column</param>
    ''' <returns>Größter Wert der Spalte oder 1</returns>
    ''' <remarks></remarks>
    Shared Function GetMaxIDFromDatatable(table As DataTable, Optional column As String = "ID") As Integer
        Dim res As Integer = 1
        Try
            ' Compute returns DBNull for a table with no rows, and a Nothing table throws on
            ' access; both failures are caught, so the result falls back to 1.
            Dim maxID As Object = table.Compute("MAX(" & column & ")", "")
            res = CType(maxID, Integer)
        Catch ex As Exception
            'Abfangen weil wenn in Spalte noch nichts drin steht wäre es zumindest eine mögliche Fehlerquelle
        End Try
        Return res

    End Function

    ''' <summary>
    ''' Importfunktion für ATV_Import-Dataset der AdminStudio (V2).
    ''' </summary>
    ''' <param name="importDs">Import-Dataset</param>
    ''' <param name="ds">DB-DataSource</param>
    ''' <returns>False = Abbrechen; True = alles anderes</returns>
    ''' <remarks></remarks>
    Shared Function Import(importDs As DataSet, ds As ISHDataSource) As Boolean
        Dim newDS As New DataSet
        'create Dataset for import/update
        Dim doubleDS As New DataSet
        'Dataset which contains the Rows which are already in the database-tables
        Dim edit As Boolean = False

        Dim bereich As Boolean = False
        'Prüft ob Such- oder Bearbeitungsmaske schon vorhanden sind und ob diese aktualisiert werden sollen
        CheckDoubleImport(newDS, doubleDS, importDs)
        ' The two flags record whether doubleDS holds clashing masks, or clashing areas, columns,
        ' categories or statuses; the scan stops once both are set.
        For Each table As DataTable In doubleDS.Tables
            If table.TableName = "ATV_EDIT" And table.Rows.Count > 0 Then
                edit = True
            End If
            If {"ATV_BEREICH", "ATV_COLUMNS", "ATV_KATEGORIE", "ATV_STATUS"}.Contains(table.TableName) And table.Rows.Count > 0 Then
                bereich = True
            End If
            If edit And bereich Then
                Exit For
            End If
        Next
        If edit Then
            Dim editTable As DataTable = doubleDS.Tables("ATV_EDIT")
            ' The button flags add up: OKCancel (1) plus AbortRetryIgnore (2) gives 3, the
            ' Yes/No/Cancel set. Cancel returns False, Yes overwrites the existing rows, and No
            ' falls to Case Else, which imports the clashing rows under new IDs.
            Select Case MsgBox("Es gibt eine oder mehrere Bearbeitungsmasken mit der selben ID!" & vbCrLf & "Möchten Sie die bestehenede Daten überschreiben?", MsgBoxStyle.Question + MsgBoxStyle.OkCancel + MsgBoxStyle.AbortRetryIgnore, "ATV-Import")
                Case MsgBoxResult.Cancel
                    Return False
                Case MsgBoxResult.Yes
                    'update das Commandobject
                    For Each row As DataRow In editTable.Rows
                        Dim query As String = ""
                        Dim params As Dictionary(Of String, DbParameter) = DBLayerDOX.GetParamsForRow(row)
                        query = GetUpdateForTable(editTable, "ID")
                        ds.ExcecuteNonQuery(query, params.Values.ToArray())
                    Next
                Case Else
                    ' Renumber: each clashing mask gets a fresh ID, and areas in both datasets
                    ' that point at the old ID through EditId are redirected first, since the old
                    ' value is read from the row. Because the row already holds its new ID when
                    ' the next one is numbered, IDs climb: with database next 41, masks 5 and 6
                    ' become 41 and then 42.
                    For Each row As DataRow In editTable.Rows
                        'insert Command und ID ändern
                        Dim nId As Integer = 1
                        nId = GetNewImportID(editTable, newDS)
                        UpdateImportID(newDS, "ATV_Bereich", row("ID"), nId, "EditId")
                        UpdateImportID(doubleDS, "ATV_Bereich", row("ID"), nId, "EditId")
                        row("ID") = nId
                    Next
                    ' The renumbered masks are inserted with their new IDs, inside the
                    ' IDENTITY_INSERT wrapper built by GetInsertForTable.
                    Dim inscomm As String = GetInsertForTable(editTable)
                    For Each row As DataRow In editTable.Rows
                        Dim params As Dictionary(Of String, DbParameter) = DBLayerDOX.GetParamsForRow(row)
                        ds.ExcecuteNonQuery(inscomm, params.Values.ToArray())
                    Next
            End Select
        End If
        If bereich Then
            ' The same three-way choice as for masks, asked once for all clashing areas, columns,
            ' categories and statuses together.
            Select Case MsgBox("Es gibt eine oder mehrere Bereiche mit der selben ID!" & vbCrLf & "Möchten Sie die bestehenede Daten überschreiben?", MsgBoxStyle.Question + MsgBoxStyle.OkCancel + MsgBoxStyle.AbortRetryIgnore, "ATV-Import")
                Case MsgBoxResult.Cancel
                    Return False
                Case MsgBoxResult.Yes
                    'update das Commandobject
                    For Each table As DataTable In doubleDS.Tables
                        If table.TableName.ToUpper <> "ATV_EDIT" Then
                            For Each row As DataRow In table.Rows
                                Dim query As String = ""
                                Dim params As Dictionary(Of String, DbParameter) = DBLayerDOX.GetParamsForRow(row)
                                Select Case table.TableName.ToUpper
                                    Case "ATV_BEREICH"
                                        ' Overwriting an area first removes all its assignments,
                                        ' so the imported assignment rows, inserted at the end
                                        ' from newDS, replace them instead of adding to them.
                                        Dim delQuery As String = "DELETE FROM ATV_Bereich_Assign where BereichId = @bid"
                                        ds.RunQuery(delQuery, New DbParameter() {ds.GetNewParameter("bid", row("ID"))})
                                        query = GetUpdateForTable(table, "ID")
                                        ds.ExcecuteNonQuery(query, params.Values.ToArray())
                                    Case "ATV_COLUMNS"
                                        query = GetUpdateForTable(table, "ID")
                                        ds.ExcecuteNonQuery(query, params.Values.ToArray())
                                    Case "ATV_KATEGORIE"
                                        query = GetUpdateForTable(table, "ID")
                                        ds.ExcecuteNonQuery(query, params.Values.ToArray())
                                    Case "ATV_STATUS"
                                        ' Statuses are matched on StatusNum; the other tables are
                                        ' matched on ID.
                                        query = GetUpdateForTable(table, "StatusNum")
                                        ds.ExcecuteNonQuery(query, params.Values.ToArray())
                                    Case ""

                                End Select
                            Next
                        End If
                    Next
                Case Else
                    ' Renumber path: every clashing row gets an ID above both the database and the
                    ' in-memory rows, and the newDS assignments that refer to it are redirected
                    ' before the row changes. The AssignedKey filters include TypeName because the
                    ' same key value can belong to a column, a category or a status.
                    For Each table As DataTable In doubleDS.Tables
                        If table.TableName.ToUpper <> "ATV_EDIT" Then
                            For Each row As DataRow In table.Rows
                                'insert Command und ID ändern
                                Dim nId As Integer = 1
                                Select Case table.TableName.ToUpper
                                    Case "ATV_BEREICH"
                                        nId = GetNewImportID(table, newDS)
                                        ' Areas are referenced through BereichId, so all their
                                        ' imported assignments move to the new ID.
                                        UpdateImportID(newDS, "ATV_Bereich_Assign", row("ID"), nId, "BereichId")

                                        row("ID") = nId
                                    Case "ATV_COLUMNS"
                                        nId = GetNewImportID(table, newDS)
                                        ' CopyExclude markers also carry a column ID, so they are
                                        ' moved together with the Column rows.
                                        UpdateImportID(newDS, "ATV_Bereich_Assign", row("ID"), nId, "AssignedKey", "(TypeName='Column' or TypeName='CopyExclude') and AssignedKey='" & row("ID") & "'")
                                        row("ID") = nId
                                    Case "ATV_KATEGORIE"
                                        nId = GetNewImportID(table, newDS)
                                        UpdateImportID(newDS, "ATV_Bereich_Assign", row("ID"), nId, "AssignedKey", "TypeName='Kategorie' and AssignedKey='" & row("ID") & "'")
                                        row("ID") = nId
                                    Case "ATV_STATUS"
                                        ' Statuses are numbered on StatusNum, and the database
                                        ' side of GetNewImportID reads the same column.
                                        nId = GetNewImportID(table, newDS, "dbo", "StatusNum")
                                        UpdateImportID(newDS, "ATV_Bereich_Assign", row("StatusNum"), nId, "AssignedKey", "TypeName='Status' and AssignedKey='" & row("StatusNum") & "'")
                                        row("StatusNum") = nId
                                    Case ""

                                End Select

                            Next
                        End If
                    Next
                    ' The renumbered rows are then inserted as new rows, with one statement per
                    ' table from GetInsertForTable.
                    For Each table As DataTable In doubleDS.Tables
                        If table.TableName.ToUpper <> "ATV_EDIT" Then
                            Dim inscomm As String = GetInsertForTable(table)
                            For Each row As DataRow In table.Rows
                                Dim params As Dictionary(Of String, DbParameter) = DBLayerDOX.GetParamsForRow(row)
                                Select Case table.TableName.ToUpper
                                    Case "ATV_BEREICH_ASSIGN"

                                End Select
                                ds.ExcecuteNonQuery(inscomm, params.Values.ToArray())
                            Next
                        End If
                    Next
            End Select

        End If
        'insert because everything new
        For Each table As DataTable In newDS.Tables
            ' This runs after the clash handling, so assignments already carry final area, column,
            ' category and status IDs; assignment rows get their own IDs from the database.
            Dim inscomm As String = GetInsertForTable(table)
            For Each row As DataRow In table.Rows
                Dim params As Dictionary(Of String, DbParameter) = DBLayerDOX.GetParamsForRow(row)
                Select Case table.TableName.ToUpper
                    Case "ATV_BEREICH_ASSIGN"

                End Select
                ds.ExcecuteNonQuery(inscomm, params.Values.ToArray())
            Next
        Next
        ' True on every path except Cancel in one of the dialogs.
        Return True
    End Function

#End Region
#End Region
    ''' <summary>
    ''' Kopiert einen Bereich und alle zugehörigen Zuweisungen.
    ''' </summary>
    ''' <param name="bereichID">zu kopierender Bereich</param>
    ''' <remarks></remarks>
    Shared Sub CopyBereich(bereichID As Integer, Optional name As String = "")
        ' The source area must exist: with an unknown ID, dt has no rows and dt.Rows(0) throws.
        Dim query As String = "select * from ATV_Bereich where ID = " & bereichID
        Dim dt As DataTable = m_DataSource.RunQuery(query)

        ' OUTPUT ... INTO a table variable collects the new identity value, and the closing SELECT
        ' returns it as the batch's single result row.
        query = "DECLARE @ids TABLE (ID int); insert into ATV_Bereich (Name,Sort,EditID,IsDefault,DefaultTitle,AllowNewAuftrag) output inserted.ID INTO @ids values (@name,@sort,@edit,@def,@title,@allow); SELECT ID FROM @ids"
        Dim params As New List(Of DbParameter)
        ' Without a name, the copy takes the source name with '_Kopie' appended, so 'Lager'
        ' becomes 'Lager_Kopie'; the other fields are copied unchanged.
        params.Add(m_DataSource.GetNewParameter("name", If(name = "", dt.Rows(0)("Name").ToString & "_Kopie", name)))
        params.Add(m_DataSource.GetNewParameter("sort", dt.Rows(0)("Sort")))
        params.Add(m_DataSource.GetNewParameter("edit", dt.Rows(0)("EditID")))
        params.Add(m_DataSource.GetNewParameter("def", dt.Rows(0)("IsDefault")))
        params.Add(m_DataSource.GetNewParameter("title", dt.Rows(0)("DefaultTitle")))
        params.Add(m_DataSource.GetNewParameter("allow", dt.Rows(0)("AllowNewAuftrag")))
        Dim dtNew As DataTable = m_DataSource.RunQuery(query, params.ToArray())
        ' The copied assignments are attached to the ID returned by the insert. The insert itself
        ' leaves the ID to the database.
        Dim newBerId As String = dtNew.Rows(0)(0).ToString()

        ' Only assignments without a group are copied; group assignments, which carry a GroupId,
        ' stay with the source area only.
        query = "select * from ATV_Bereich_Assign where BereichId = " & bereichID & " and (GroupID is NULL or GroupID = '')"
        Dim daBer As DataTable = m_DataSource.RunQuery(query)

        query = "INSERT INTO dbo.ATV_Bereich_Assign (TypeName,AssignedKeyType,AssignedKey,RKV_KEY,HID,GroupId,AppSpaceId,BereichId,Displayname,FilterColumn,DBRoundtrip,Sort,FilterSort) values (@tname,@akt,@ak,@rkvk,@hid,@gid,@asid,@bid,@dname,@fcol,@dbrt,@sort,@fsort)"
        For Each row As DataRow In daBer.Rows
            ' params is reused and cleared for each row; every column except the row ID is carried
            ' over, with BereichId set to the copy's ID.
            params.Clear()

            params.Add(m_DataSource.GetNewParameter("tname", row("TypeName")))
            params.Add(m_DataSource.GetNewParameter("akt", row("AssignedKeyType")))
            params.Add(m_DataSource.GetNewParameter("ak", row("AssignedKey")))
            params.Add(m_DataSource.GetNewParameter("rkvk", row("RKV_KEY")))
            params.Add(m_DataSource.GetNewParameter("hid", row("HID")))
            params.Add(m_DataSource.GetNewParameter("gid", row("GroupId")))
            params.Add(m_DataSource.GetNewParameter("asid", row("AppSpaceId")))
            params.Add(m_DataSource.GetNewParameter("bid", newBerId))
            params.Add(m_DataSource.GetNewParameter("dname", row("Displayname")))
            params.Add(m_DataSource.GetNewParameter("fcol", row("FilterColumn")))
            params.Add(m_DataSource.GetNewParameter("dbrt", row("DBRoundtrip")))
            params.Add(m_DataSource.GetNewParameter("sort", row("Sort")))
            params.Add(m_DataSource.GetNewParameter("fsort", row("FilterSort")))

            m_DataSource.RunQuery(query, params.ToArray())
        Next
    End Sub
End Class
