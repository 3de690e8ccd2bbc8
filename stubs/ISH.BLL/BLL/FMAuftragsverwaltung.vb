' Stand-in for the ISH.BLL library (not served by any registry): FMAuftragsverwaltung reads and writes the order
' management tables (ATV_Kategorie, ATV_Status, ATV_Bereich, ATV_Bereich_Assign, ATV_Columns, ATV_Pos_Template_Katalog).
Imports System.Data.Common
Imports ISH.XMLStructure

Namespace ISH.BLL

    ''' <summary>
    ''' Data functions of the order management. An assignment row of ATV_Bereich_Assign ties something (TypeName,
    ''' AssignedKeyType, AssignedKey) to a Bereich (BereichId); a setting is a row with only TypeName and BereichId
    ''' (and optionally DisplayName), as the program's DBLayerATV writes them.
    ''' </summary>
    Public NotInheritable Class FMAuftragsverwaltung

        Private Sub New()
        End Sub

#Region "Kategorien"
        ''' <summary>
        ''' Writes a category. An ID that matches no row (a new category has 0) inserts the category, and the new ID is
        ''' handed back through id.
        ''' </summary>
        Public Shared Sub SaveKategorie(ds As ISHDataSource, ByRef id As Integer, name As String, isPos As Boolean, sort As String, color As String, isOKategorie As Boolean, oKategorie As Integer)
            Dim values As DbParameter() = {
                ds.GetNewParameter("@name", name),
                ds.GetNewParameter("@ispos", isPos),
                ds.GetNewParameter("@sort", sort),
                ds.GetNewParameter("@color", color),
                ds.GetNewParameter("@isokat", isOKategorie),
                ds.GetNewParameter("@okat", oKategorie),
                ds.GetNewParameter("@id", id)}
            Dim changed As Integer = ds.ExcecuteNonQuery("UPDATE ATV_Kategorie SET Kategorie = @name, IsPos = @ispos, Sort = @sort, Color = @color, IsOKategorie = @isokat, OKategorie = @okat WHERE ID = @id", values)
            If changed = 0 Then
                Dim inserted As DataTable = ds.RunQuery("DECLARE @ids TABLE (ID int); INSERT INTO ATV_Kategorie (Kategorie, IsPos, Sort, Color, IsOKategorie, OKategorie) OUTPUT inserted.ID INTO @ids VALUES (@name, @ispos, @sort, @color, @isokat, @okat); SELECT ID FROM @ids",
                    ds.GetNewParameter("@name", name),
                    ds.GetNewParameter("@ispos", isPos),
                    ds.GetNewParameter("@sort", sort),
                    ds.GetNewParameter("@color", color),
                    ds.GetNewParameter("@isokat", isOKategorie),
                    ds.GetNewParameter("@okat", oKategorie))
                If inserted.Rows.Count > 0 Then id = CInt(inserted.Rows(0)(0))
            End If
        End Sub
#End Region

#Region "Bereich assignments"
        ''' <summary>
        ''' All Bereiche with ID, Name and a Boolean column "assigned" that says whether the key is assigned to the
        ''' Bereich under typeName/keyType. The first row is a placeholder (ID 0, "Alle Bereiche") that stands for no
        ''' Bereich; SaveBereichAssign skips it.
        ''' </summary>
        Public Shared Function GetAssignmentBereiche(ds As ISHDataSource, id As Object, typeName As String, keyType As String) As DataTable
            Dim sql As String = "SELECT ber.ID, ber.Name, CONVERT(bit, CASE WHEN EXISTS (SELECT 1 FROM ATV_Bereich_Assign AS bas" &
                " WHERE bas.BereichId = ber.ID AND bas.TypeName = @type AND bas.AssignedKeyType = @keytype AND bas.AssignedKey = @key)" &
                " THEN 1 ELSE 0 END) AS assigned FROM ATV_Bereich AS ber ORDER BY ber.Sort, ber.Name"
            Dim table As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@type", typeName), ds.GetNewParameter("@keytype", keyType), ds.GetNewParameter("@key", CStr(id)))
            Dim all As DataRow = table.NewRow()
            all("ID") = 0
            all("Name") = "Alle Bereiche"
            all("assigned") = False
            table.Rows.InsertAt(all, 0)
            table.AcceptChanges()
            Return table
        End Function

        ''' <summary>Makes the stored assignments of the key match the "assigned" column of each Bereich row.</summary>
        Public Shared Sub SaveBereichAssign(ds As ISHDataSource, id As Object, bereiche As DataTable, typeName As String, keyType As String)
            If bereiche Is Nothing Then Return
            Const sql As String =
                "IF @assigned = 1 AND NOT EXISTS (SELECT 1 FROM ATV_Bereich_Assign WHERE TypeName = @type AND AssignedKeyType = @keytype AND AssignedKey = @key AND BereichId = @bereich)" & vbCrLf &
                "  INSERT INTO ATV_Bereich_Assign (TypeName, AssignedKeyType, AssignedKey, BereichId) VALUES (@type, @keytype, @key, @bereich)" & vbCrLf &
                "IF @assigned = 0" & vbCrLf &
                "  DELETE FROM ATV_Bereich_Assign WHERE TypeName = @type AND AssignedKeyType = @keytype AND AssignedKey = @key AND BereichId = @bereich"
            For Each row As DataRow In bereiche.Rows
                If row.RowState = DataRowState.Deleted OrElse IsDBNull(row("ID")) OrElse CInt(row("ID")) <= 0 Then Continue For
                Dim assigned As Boolean = Not IsDBNull(row("assigned")) AndAlso CBool(row("assigned"))
                ds.ExcecuteNonQuery(sql,
                    ds.GetNewParameter("@assigned", assigned),
                    ds.GetNewParameter("@type", typeName),
                    ds.GetNewParameter("@keytype", keyType),
                    ds.GetNewParameter("@key", CStr(id)),
                    ds.GetNewParameter("@bereich", CInt(row("ID"))))
            Next
        End Sub

        ''' <summary>True while a setting row typeName exists for the Bereich.</summary>
        Public Shared Function GetBereichAssignSetting(ds As ISHDataSource, typeName As Object, bereichId As Integer) As Boolean
            Dim count As Object = ds.GetValue("SELECT COUNT(*) FROM ATV_Bereich_Assign WHERE TypeName = @type AND BereichId = @bereich",
                ds.GetNewParameter("@type", CStr(typeName)), ds.GetNewParameter("@bereich", bereichId))
            Return count IsNot Nothing AndAlso CInt(count) > 0
        End Function

        ''' <summary>The AssignedKey of the first row typeName/keyType of the Bereich; "" when there is none.</summary>
        Public Shared Function GetBereichAssignedKey(ds As ISHDataSource, typeName As String, keyType As String, bereichId As Integer) As String
            Dim value As Object = ds.GetValue("SELECT TOP 1 AssignedKey FROM ATV_Bereich_Assign WHERE TypeName = @type AND AssignedKeyType = @keytype AND BereichId = @bereich ORDER BY ID",
                ds.GetNewParameter("@type", typeName), ds.GetNewParameter("@keytype", keyType), ds.GetNewParameter("@bereich", bereichId))
            Return If(value Is Nothing, "", value.ToString())
        End Function

        ''' <summary>The AssignedKeyType of the first row typeName of the Bereich; "" when there is none.</summary>
        Public Shared Function GetBereichAssignedKeyType(ds As ISHDataSource, typeName As String, bereichId As Integer) As String
            Dim value As Object = ds.GetValue("SELECT TOP 1 AssignedKeyType FROM ATV_Bereich_Assign WHERE TypeName = @type AND BereichId = @bereich ORDER BY ID",
                ds.GetNewParameter("@type", typeName), ds.GetNewParameter("@bereich", bereichId))
            Return If(value Is Nothing, "", value.ToString())
        End Function

        ''' <summary>The DisplayName of the setting row typeName of the Bereich (the text of a text setting); "" when there is none.</summary>
        Public Shared Function GetBereichAssignSettingDisplayname(ds As ISHDataSource, typeName As String, bereichId As Integer) As String
            Dim value As Object = ds.GetValue("SELECT TOP 1 DisplayName FROM ATV_Bereich_Assign WHERE TypeName = @type AND BereichId = @bereich ORDER BY ID",
                ds.GetNewParameter("@type", typeName), ds.GetNewParameter("@bereich", bereichId))
            Return If(value Is Nothing, "", value.ToString())
        End Function

        ''' <summary>All assignment rows typeName/keyType of the Bereich (e.g. the report files under "Report"/"FileName").</summary>
        Public Shared Function GetBereichAssign(ds As ISHDataSource, typeName As String, keyType As String, bereichId As Integer) As DataTable
            Return ds.RunQuery("SELECT * FROM ATV_Bereich_Assign WHERE TypeName = @type AND AssignedKeyType = @keytype AND BereichId = @bereich ORDER BY ID",
                ds.GetNewParameter("@type", typeName), ds.GetNewParameter("@keytype", keyType), ds.GetNewParameter("@bereich", bereichId))
        End Function

        ''' <summary>
        ''' The columns assigned to the Bereich: asID (the assignment row), ID and ColumnName of the column, BereichId,
        ''' BDisplayname, FilterColumn, Sort, FilterSort and CopyExclude (a CopyExclude row exists for the column).
        ''' </summary>
        Public Shared Function GetAssignedColumns(ds As ISHDataSource, bereichId As Integer) As DataTable
            Dim sql As String = "SELECT bas.ID AS asID, col.ID, col.ColumnName, bas.BereichId, bas.DisplayName AS BDisplayname," &
                " CONVERT(bit, ISNULL(bas.FilterColumn, 0)) AS FilterColumn, bas.Sort, bas.FilterSort," &
                " CONVERT(bit, CASE WHEN EXISTS (SELECT 1 FROM ATV_Bereich_Assign AS ex WHERE ex.TypeName = 'CopyExclude'" &
                " AND ex.BereichId = bas.BereichId AND ex.AssignedKey = bas.AssignedKey) THEN 1 ELSE 0 END) AS CopyExclude" &
                " FROM ATV_Bereich_Assign AS bas INNER JOIN ATV_Columns AS col ON bas.AssignedKey = CONVERT(nvarchar(50), col.ID)" &
                " WHERE bas.BereichId = @bereich AND bas.TypeName = 'Column' ORDER BY bas.Sort, col.ColumnName"
            Return ds.RunQuery(sql, ds.GetNewParameter("@bereich", bereichId))
        End Function
#End Region

#Region "Status"
        ''' <summary>All status rows.</summary>
        Public Shared Function GetStatus(ds As ISHDataSource) As DataTable
            Return ds.RunQuery("SELECT * FROM ATV_Status ORDER BY StatusNum")
        End Function

        ''' <summary>The text of the status with that number; "" when there is none.</summary>
        Public Shared Function GetStatusByNum(ds As ISHDataSource, statusNum As Integer?) As String
            If Not statusNum.HasValue Then Return String.Empty
            Dim value As Object = ds.GetValue("SELECT StatusText FROM ATV_Status WHERE StatusNum = @num", ds.GetNewParameter("@num", statusNum.Value))
            Return If(value Is Nothing, String.Empty, value.ToString())
        End Function

        ''' <summary>
        ''' Writes one changed status row by its RowState: an added row is inserted, a modified row updated (only the
        ''' changed columns), a deleted row deleted together with its Bereich assignments. Columns that ATV_Status does
        ''' not have (ColorBrush, Bereiche, CntBereiche) are left out; a "Bereiche" table is saved as the assignments.
        ''' </summary>
        Public Shared Sub SaveStatus(ds As ISHDataSource, row As DataRow)
            Dim dbColumns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each c As DataColumn In ds.RunQuery("SELECT TOP 0 * FROM ATV_Status").Columns
                dbColumns.Add(c.ColumnName)
            Next

            Select Case row.RowState
                Case DataRowState.Deleted
                    Dim num As Object = row("StatusNum", DataRowVersion.Original)
                    ds.ExcecuteNonQuery("DELETE FROM ATV_Bereich_Assign WHERE TypeName = 'Status' AND AssignedKey = @key", ds.GetNewParameter("@key", CStr(num)))
                    ds.ExcecuteNonQuery("DELETE FROM ATV_Status WHERE StatusNum = @num", ds.GetNewParameter("@num", num))
                    Return
                Case DataRowState.Added
                    Dim iu As New InsertUpateManager(ds, "ATV_Status")
                    For Each c As DataColumn In row.Table.Columns
                        ' Unset values stay out, so the database fills its own (an identity column, defaults).
                        If dbColumns.Contains(c.ColumnName) AndAlso Not IsDBNull(row(c)) Then iu.AddDataParameter(c.ColumnName, row(c))
                    Next
                    iu.PerformInsert()
                Case DataRowState.Modified
                    Dim iu As New InsertUpateManager(ds, "ATV_Status")
                    Dim anyChange As Boolean = False
                    For Each c As DataColumn In row.Table.Columns
                        If dbColumns.Contains(c.ColumnName) AndAlso Not Object.Equals(row(c, DataRowVersion.Original), row(c, DataRowVersion.Current)) Then
                            iu.AddDataParameter(c.ColumnName, row(c))
                            anyChange = True
                        End If
                    Next
                    iu.AddWhereParameter("StatusNum", row("StatusNum", DataRowVersion.Original))
                    If anyChange Then iu.PerformUpdate()
            End Select

            If row.Table.Columns.Contains("Bereiche") AndAlso TypeOf row("Bereiche") Is DataTable Then
                SaveBereichAssign(ds, row("StatusNum"), DirectCast(row("Bereiche"), DataTable), "Status", "StatusNum")
            End If
        End Sub
#End Region

#Region "Vorlagen-Kataloge"
        ''' <summary>Renames a template catalogue.</summary>
        Public Shared Sub SaveKatalog(ds As ISHDataSource, templateId As Guid, text As String)
            ds.ExcecuteNonQuery("UPDATE ATV_Pos_Template_Katalog SET NAME = @name WHERE KATALOG_UID = @id",
                ds.GetNewParameter("@name", text), ds.GetNewParameter("@id", templateId))
        End Sub

        ''' <summary>Adds a template catalogue.</summary>
        Public Shared Sub InsertNewKatalog(ds As ISHDataSource, templateId As Guid, text As String)
            ds.ExcecuteNonQuery("INSERT INTO ATV_Pos_Template_Katalog (KATALOG_UID, NAME) VALUES (@id, @name)",
                ds.GetNewParameter("@id", templateId), ds.GetNewParameter("@name", text))
        End Sub
#End Region

    End Class
End Namespace
