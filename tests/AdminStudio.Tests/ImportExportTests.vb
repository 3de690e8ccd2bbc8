Imports System.ComponentModel

''' <summary>
''' The import of an export file (tab Import/Export and the -import switch): the importers that
''' ImportExportViewModel.OnImport runs in one transaction, on data sets shaped like a read export,
''' and the import history that refuses a second import of the same export.
''' </summary>
Public Class ImportExportTests

    ''' <summary>
    ''' Unlike TestDataSource.Use, the answer also receives the data source, so it can inspect what
    ''' has been recorded so far.
    ''' </summary>
    Private Shared Function UseData(answer As Func(Of TestDataSource, String, DataTable)) As TestDataSource
        Dim ds As New TestDataSource
        ' The lambda captures ds before the source is installed. Record adds a statement before it
        ' asks Answer, so while a query is being answered, the last parameter entry belongs to
        ' that query.
        ds.Answer = Function(sql) answer(ds, sql)
        Database.m_DataSource = ds
        Return ds
    End Function

    Private Shared Function LastParameter(ds As TestDataSource, name As String) As Object
        ' First throws if the latest statement has no parameter of that name, which also fails the
        ' test.
        Return ds.StatementParameters.Last().First(Function(p) p.ParameterName = name).Value
    End Function

    ''' <summary>The DOX tables of an export (names without the DOX_ prefix, as OnImport passes them).</summary>
    Private Shared Function DOXImport() As DataSet
        ' Eight tables, named by position further down. Only APPSPACES (one row, a1) and
        ' SEC_ASSIGN (XID 4 with t1/a1 and t2/a1) carry rows.
        Dim ds As New DataSet
        For Each t In {TestDataSource.Table("APPSPACE_UID,NAME", New Object() {"a1", "Raum"}),
                       TestDataSource.Table("EDIT_UID,NAME"), TestDataSource.Table("TYPE_UID,NAME,IMAGE,GROUP_UID"),
                       TestDataSource.Table("GROUP_UID,NAME"), TestDataSource.Table("ID,NAME"), TestDataSource.Table("ID,XID,XKEY,IMAGEID"),
                       TestDataSource.Table("XID,ID1,ID2", New Object() {"4", "t1", "a1"}, New Object() {"4", "t2", "a1"}),
                       TestDataSource.Table("ID,NAME")}
            ds.Tables.Add(t)
        Next
        ' Names are assigned by index, so this order must match the order of the tables added
        ' above.
        Dim names = {"APPSPACES", "TYPE_EDITS", "TYPES", "TYPE_GROUPS", "IMAGES", "IMAGES_ASSIGN", "SEC_ASSIGN", "PIDX_ASSIGN_TYPES"}
        For i = 0 To names.Length - 1
            ds.Tables(i).TableName = names(i)
        Next
        Return ds
    End Function

    <Fact>
    Public Sub DOXImportReplacesAnExistingAppSpaceAndAddsOnlyNewAssignments()
        ' App space a1 already exists. The SEC_ASSIGN lookup finds a row only when @id1 is t1, so
        ' t1 counts as an existing assignment and t2 as a new one.
        Dim ds = UseData(Function(src, sql)
                             If sql.StartsWith("SELECT APPSPACE_UID FROM ISH_DOX.APPSPACES") Then Return TestDataSource.Table("APPSPACE_UID", New Object() {"a1"})
                             If sql.StartsWith("SELECT ID FROM ISH_DOX.SEC_ASSIGN") AndAlso LastParameter(src, "@id1").ToString = "t1" Then Return TestDataSource.Table("ID", New Object() {1})
                             Return New DataTable
                         End Function)

        Assert.True(DBLayerDOX.Import(DOXImport(), ds, False))

        ' IndexOf gives -1 if the delete is missing. The check then looks at Statements(0), which
        ' is not the insert, so the test still fails.
        Dim i = ds.Statements.IndexOf("DELETE FROM ISH_DOX.APPSPACES WHERE APPSPACE_UID=@uid")
        Assert.Equal("INSERT INTO ISH_DOX.[APPSPACES] ([APPSPACE_UID],[NAME]) VALUES (@APPSPACE_UID,@NAME)", ds.Statements(i + 1))
        ' This collects the index of every SEC_ASSIGN insert. Single then demands exactly one,
        ' which is the t2 row.
        Dim secInserts = Enumerable.Range(0, ds.Statements.Count).Where(Function(n) ds.Statements(n).StartsWith("INSERT INTO ISH_DOX.[SEC_ASSIGN]")).ToList()
        Assert.Equal("INSERT INTO ISH_DOX.[SEC_ASSIGN] ([XID],[ID1],[ID2]) VALUES (@XID,@ID1,@ID2)", ds.Statements(secInserts.Single()))
        ' StatementParameters shares its indexes with Statements, because Record adds to both
        ' lists together.
        Assert.Equal("t2", ds.StatementParameters(secInserts.Single()).First(Function(p) p.ParameterName = "@ID1").Value)
    End Sub

    <Fact>
    Public Sub DOXImportOfAnExportWithoutTypeTableFieldsSkipsThemInADatabaseThatHasThem()
        ' An export from a database without ISH_DOX.TYPE_TABLE_FIELDS carries no such table.
        Dim ds = UseData(Function(src, sql) If(sql.Contains("INFORMATION_SCHEMA.TABLES"), TestDataSource.Table("TABLE_TYPE", New Object() {"BASE TABLE"}), New DataTable))

        ' Every INFORMATION_SCHEMA query answers BASE TABLE, so the target seems to have every
        ' table that is asked about, yet DOXImport carries no TYPE_TABLE_FIELDS table.
        Assert.True(DBLayerDOX.Import(DOXImport(), ds, False))
        Assert.DoesNotContain(ds.Statements, Function(s) s.Contains("TYPE_TABLE_FIELDS"))
    End Sub

    <Fact>
    Public Sub DOXImportReplacesTypeFieldsOnlyWhereTypeFieldsIsATable()
        ' There are two runs: TYPE_FIELDS as a base table, and Nothing, meaning an empty answer,
        ' so the object is not found at all.
        For Each tableType In {"BASE TABLE", Nothing}
            ' The loop variable is copied so that the lambda uses this run's value.
            Dim kind = tableType
            Dim ds = UseData(Function(src, sql)
                                 If sql.Contains("INFORMATION_SCHEMA.TABLES") Then Return If(kind Is Nothing, New DataTable, TestDataSource.Table("TABLE_TYPE", New Object() {kind}))
                                 If sql.StartsWith("SELECT TYPE_UID FROM ISH_DOX.TYPES") Then Return TestDataSource.Table("TYPE_UID", New Object() {"t1"})
                                 Return New DataTable
                             End Function)
            Dim import = DOXImport()
            ' Adds type t1, matching the existing TYPE_UID answer, so its fields are replaced and
            ' not merely added.
            import.Tables("TYPES").Rows.Add("t1", "Akte", DBNull.Value, DBNull.Value)
            Dim fields = TestDataSource.Table("TYPE_UID,NAME", New Object() {"t1", "Nummer"})
            fields.TableName = "TYPE_FIELDS"
            import.Tables.Add(fields)

            Assert.True(DBLayerDOX.Import(import, ds, False))
            Dim written = ds.Statements.Where(Function(s) s.Contains("TYPE_FIELDS")).ToList()
            If kind Is Nothing Then
                Assert.Empty(written)
            Else
                ' When TYPE_FIELDS is a table, the type's fields are deleted first, then the one
                ' field row is inserted, in that order.
                Assert.Equal({"DELETE FROM ISH_DOX.TYPE_FIELDS WHERE TYPE_UID=@uid", "INSERT INTO ISH_DOX.[TYPE_FIELDS] ([TYPE_UID],[NAME]) VALUES (@TYPE_UID,@NAME)"}, written)
            End If
        Next
    End Sub

    <Fact>
    Public Sub DOXImportOverwritesAnExistingSettingOnlyWhenAsked()
        For Each overwrite In {True, False}
            ' The settings lookup finds ID 7 for any setting, so the imported DOC_WORDS setting
            ' counts as existing.
            Dim ds = UseData(Function(src, sql) If(sql.StartsWith("Select ID from ISH_DOX.Settings"), TestDataSource.Table("ID", New Object() {7}), New DataTable))
            Dim import = DOXImport()
            Dim settings = TestDataSource.Table("ID,NAME,VALUE,APPSPACE_UID,TYPE_UID,KEY", New Object() {"1", "DOC_WORDS", "3,12;", "a1", DBNull.Value, "k"})
            settings.TableName = "Settings"
            import.Tables.Add(settings)

            Assert.True(DBLayerDOX.Import(import, ds, overwrite))
            Dim written = ds.Statements.Where(Function(s) s.Contains("ISH_DOX.SETTINGS")).ToList()
            ' Contains is case-sensitive, so the lookup "ISH_DOX.Settings" is not counted. With
            ' overwrite, only an update of row 7's VALUE is written; without overwrite, nothing is
            ' written.
            Assert.Equal(If(overwrite, {"Update ISH_DOX.SETTINGS SET VALUE= @value where ID=7"}, {}), written)
        Next
    End Sub

    <Fact>
    Public Sub ATVImportInsertsNewRowsUnderTheirIdsAndLetsTheDatabaseNumberAssignments()
        ' The column query lists every column that the six tables below use.
        Dim ds = UseData(Function(src, sql) If(sql.StartsWith("SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS"),
                                               TestDataSource.Table("COLUMN_NAME", {"ID"}, {"Name"}, {"EditId"}, {"TypeName"}, {"AssignedKey"}, {"BereichId"}, {"StatusNum"}),
                                               New DataTable))
        Dim import As New DataSet
        ' Six tables, named by position from the list that follows. ATV_STATUS holds status 10 and
        ' status 70.
        For Each t In {TestDataSource.Table("ID,Name,EditId", New Object() {"1", "Eingang", "2"}), TestDataSource.Table("ID,Name", New Object() {"2", "Maske"}),
                       TestDataSource.Table("ID,TypeName,AssignedKey,BereichId", New Object() {"9", "Status", "10", "1"}),
                       TestDataSource.Table("ID,Name"), TestDataSource.Table("ID,Name"),
                       TestDataSource.Table("StatusNum,Name", New Object() {"10", "Offen"}, New Object() {"70", "Storniert"})}
            import.Tables.Add(t)
        Next
        Dim names = {"ATV_BEREICH", "ATV_EDIT", "ATV_BEREICH_ASSIGN", "ATV_COLUMNS", "ATV_KATEGORIE", "ATV_STATUS"}
        For i = 0 To names.Length - 1
            import.Tables(i).TableName = names(i)
        Next

        ' Import succeeds even though ATV_COLUMNS and ATV_KATEGORIE are empty.
        Assert.True(DBLayerATV.Import(import, ds))

        ' The ATV_BEREICH row keeps its ID 1: IDENTITY_INSERT is switched on and off within one
        ' statement around the insert.
        Assert.Contains("SET IDENTITY_INSERT dbo.ATV_BEREICH ON;" & vbCrLf & "INSERT INTO dbo.ATV_BEREICH (ID,Name,EditId) VALUES (@ID,@Name,@EditId)" & vbCrLf &
                        "SET IDENTITY_INSERT dbo.ATV_BEREICH OFF;", ds.Statements)
        ' The assignment insert leaves ID out, so the imported 9 is not written.
        Assert.Contains("INSERT INTO dbo.ATV_BEREICH_ASSIGN (TypeName,AssignedKey,BereichId) VALUES (@TypeName,@AssignedKey,@BereichId)", ds.Statements)
        ' Status 70 is never imported; status rows keep their number without IDENTITY_INSERT.
        Assert.Equal("INSERT INTO dbo.ATV_STATUS (StatusNum,Name) VALUES (@StatusNum,@Name)", ds.Statements.Single(Function(s) s.Contains("ATV_STATUS (")))
    End Sub

    <Fact>
    Public Sub TemplateImportAssignsTheTreeAndUpdatesContinueOnExceededOnlyWhenAsked()
        ' App space a1 exists, and any query on ot_mt_definitions or ot_mt_assign finds a row, so
        ' the maintenance definition is updated, not inserted.
        Dim ds = UseData(Function(src, sql)
                             If sql.StartsWith("SELECT * FROM ISH_DOX.APPSPACES") Then Return TestDataSource.Table("APPSPACE_UID", New Object() {"a1"})
                             If sql.Contains("ot_mt_definitions") OrElse sql.Contains("ot_mt_assign") Then Return TestDataSource.Table("UID", New Object() {"x"})
                             Return New DataTable
                         End Function)
        Dim import As New DataSet
        import.Tables.Add(TestDataSource.Table("APPSPACE_UID,UID", New Object() {"a1", "u1"}))
        import.Tables(0).TableName = "Vorlagenbaum"
        import.Tables.Add(TestDataSource.Table("uid,hid,TYPE_UID"))
        import.Tables(1).TableName = "PIDX"
        ' The definition columns are typed Guid and Boolean, as in a read export.
        ' continue_on_exceeded is True, so only the flag decides whether it is written.
        Dim defs = import.Tables.Add("Wartungsdefinitionen")
        defs.Columns.Add("def_uid", GetType(Guid))
        defs.Columns.Add("assign_uid", GetType(Guid))
        defs.Columns.Add("type_uid", GetType(Guid))
        defs.Columns.Add("continue_on_exceeded", GetType(Boolean))
        defs.Columns.Add("NAME")
        defs.Rows.Add(Guid.NewGuid, Guid.NewGuid, Guid.NewGuid, True, "Prüfung")
        import.Tables.Add(TestDataSource.Table("SRC,ID,Name"))
        import.Tables(3).TableName = "Wartungstypen_Grundlagen"

        Assert.True(DBLayerDOX.ImportTempl(import, ds, False))
        ' The tree assignment is written with the literal XID 7.
        Assert.Contains("INSERT INTO ISH_DOX.SEC_ASSIGN (XID, Id1, Id2) Values (7,@id1,@id2)", ds.Statements)
        ' When not asked, the update sets only NAME and leaves continue_on_exceeded out.
        Assert.Equal("UPDATE ish_dox.ot_mt_definitions SET [NAME] = @d0 WHERE [def_uid] = @w0", ds.Statements.Last(Function(s) s.StartsWith("UPDATE")))

        ' The second run appends to the same source, so Last finds this run's update.
        DBLayerDOX.ImportTempl(import, ds, True)
        Assert.Equal("UPDATE ish_dox.ot_mt_definitions SET [NAME] = @d0, [continue_on_exceeded] = @d1 WHERE [def_uid] = @w0", ds.Statements.Last(Function(s) s.StartsWith("UPDATE")))
    End Sub

    <Fact>
    Public Sub ElementImportInsertsANewElementWithItsCommonData()
        ' Every query answers an empty table, so no element exists and both rows are inserted.
        Dim ds = UseData(Function(src, sql) New DataTable)
        Dim import As New DataSet
        import.Tables.Add(TestDataSource.Table("uid,hid,name", New Object() {"u1", "H-1", "Pumpe"}))
        import.Tables(0).TableName = "DOXElements_PIDX"
        import.Tables.Add(TestDataSource.Table("uid,hid,HERSTELLER", New Object() {"u1", "H-1", "Acme"}))
        import.Tables(1).TableName = "DOXElements_WICommon"
        import.Tables.Add(TestDataSource.Table("HID,XmlDocData,DocumentData,Thumbnail"))
        import.Tables(2).TableName = "DOXElements_Documents"

        Assert.True(DBLayerDOX.ImportElements(import, ds))
        Assert.Contains("INSERT INTO ish_dox.pidx ([uid], [hid], [name]) VALUES (@d0, @d1, @d2)", ds.Statements)
        ' The common data is the final statement. The documents table is empty, so nothing is
        ' written after it.
        Assert.Equal("INSERT INTO ish_dox.ot_wi_common ([uid], [hid], [HERSTELLER]) VALUES (@d0, @d1, @d2)", ds.Statements.Last())
    End Sub

    <Fact>
    Public Sub AnExportIsRefusedOnceItsImportIsRecorded()
        Dim uid = Guid.NewGuid
        ' The history query finds the uid only once an insert into ADS_Import_History has been
        ' recorded, the way the real table would behave.
        Dim ds = UseData(Function(src, sql) If(sql.StartsWith("SELECT * FROM ADS_Import_History") AndAlso src.Statements.Any(Function(s) s.StartsWith("INSERT INTO ADS_Import_History")),
                                               TestDataSource.Table("UID", New Object() {uid.ToString}), New DataTable))

        Assert.False(Database.IsImported(uid))
        Database.SetImport(uid, "export.zip", New Date(2024, 5, 1))
        ' The uid and file name are passed as parameters of the recording insert, not placed in
        ' the SQL text.
        Assert.Equal(uid, LastParameter(ds, "@uid"))
        Assert.Equal("export.zip", LastParameter(ds, "@ifile"))
        Assert.True(Database.IsImported(uid))
    End Sub

    ''' <summary>
    ''' A constant in a base class, used to check that inherited constants are collected too.
    ''' </summary>
    Public Class BaseWebSettings
        <Description("Basis")>
        Public Const BaseName As String = "Base_Value"
    End Class

    Public Class WebSettings
        Inherits BaseWebSettings
        <Description("Adresse der Webanwendung")>
        Public Const Url As String = "RKVView_URL"
        ''' <summary>
        ''' A constant without a Description maps to an empty string.
        ''' </summary>
        Public Const Plain As String = "Plain"
        ''' <summary>
        ''' A Shared ReadOnly field is not a Const and must not appear.
        ''' </summary>
        Public Shared ReadOnly NotAConstant As String = "NotAConstant"
    End Class

    <Fact>
    Public Sub WebConfigNamesAreTheClassConstantsWithTheirDescriptions()
        ' The dictionary is keyed by each constant's value, not by its field name.
        Dim names = RKVWebConfigViewModel.GetStringsFromClassConstants(GetType(WebSettings))

        Assert.Equal("Adresse der Webanwendung", names("RKVView_URL"))
        Assert.Equal("", names("Plain"))
        Assert.Equal("Basis", names("Base_Value"))
        Assert.False(names.ContainsKey("NotAConstant"))
    End Sub
End Class
