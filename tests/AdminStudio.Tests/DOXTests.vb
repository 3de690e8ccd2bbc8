''' <summary>
''' The database rules of the DOX tab (ucDOXAdmin): rights and assignments, element types and their
''' fields, type edits, app spaces and the document category tree. DocCategorieNode derives from the
''' WPF TreeNode and cannot load under Mono, so its DOC_CATEGORIES/DOC_WORDS encoding is not tested here.
''' </summary>
Public Class DOXTests

    ''' <summary>The parameter values of one recorded statement, as text (NULL as "").</summary>
    Private Shared Function Values(ds As TestDataSource, index As Integer) As String()
        ' Values come in the order the statement added its parameters, so every asserted array
        ' fixes that order too.
        Return ds.StatementParameters(index).Select(Function(p) p.Value.ToString).ToArray
    End Function

    Private Shared Function Param(ds As TestDataSource, index As Integer, name As String) As String
        ' Unlike Values, this matches the name exactly, so callers pass it with or without "@" as
        ' the statement named it, for example "@typeid".
        Return ds.StatementParameters(index).First(Function(p) p.ParameterName = name).Value.ToString
    End Function

    <Fact>
    Public Sub UserDetailsAssignADOXGroupOnlyOnceAndRemoveIt()
        Dim count = "0"
        ' The lambda reads count when each query runs, so changing it later changes the existence
        ' check: "0" means not yet assigned and "1" means already assigned.
        Dim ds As New TestDataSource With {.Answer = Function(sql) TestDataSource.Table("c", New Object() {count})}
        Database.m_DataSource = ds
        DBLayerDOX.AssignUser2DOXGroup(7, 3)
        count = "1"
        DBLayerDOX.AssignUser2DOXGroup(7, 3)
        DBLayerDOX.UnAssignUser2DOXGroup(7, 3)
        ' Four statements in all: the check and the insert on the first call, only the check on
        ' the second because count is "1", then the delete.
        Assert.Equal(4, ds.Statements.Count)
        ' The check binds user 7 and group 3 as parameters, while the insert and the delete write
        ' them as literals under XID 1.
        Assert.Equal({"7", "3"}, Values(ds, 0))
        Assert.Equal("INSERT INTO ISH_DOX.SEC_ASSIGN (XID, Id1, Id2) Values (1,7,3)", ds.Statements(1))
        Assert.Equal("DELETE FROM ISH_DOX.SEC_ASSIGN WHERE XID=1 AND Id1=7 AND Id2=3", ds.Statements(3))
    End Sub

    <Fact>
    Public Sub GroupDetailsAssignAppSpacesAndCommandsByKind()
        Dim ds As New TestDataSource
        Database.m_DataSource = ds
        ' The first argument becomes the XID literal, and both ids go in as parameters, so a
        ' non-numeric id such as "a1b2" is passed through unchanged.
        DBLayerDOX.InsertAssignment(3, "a1b2", "5")
        DBLayerDOX.DeleteAssignment(2, "12", "5")
        DBLayerDOX.InsertAssignment(2, Nothing, "5")
        Assert.Equal("INSERT INTO ISH_DOX.SEC_ASSIGN (XID, Id1, Id2) Values (3,@id1,@id2)", ds.Statements(0))
        Assert.Equal({"a1b2", "5"}, Values(ds, 0))
        Assert.Equal("DELETE FROM ISH_DOX.SEC_ASSIGN WHERE XID = 2 AND Id1 = @id1 AND Id2 = @id2", ds.Statements(1))
        ' A missing id is written as an empty string, never as NULL.
        Assert.Equal({"", "5"}, Values(ds, 2))
    End Sub

    <Fact>
    Public Sub CopyGroupCopiesTheChosenKindsToTheNewestGroup()
        ' Only the max(ID) query gets a row (9). The copy statements are answered with Nothing,
        ' because they return no data.
        Dim ds As New TestDataSource With {.Answer = Function(sql) If(sql.Contains("max(ID)"), TestDataSource.Table("m", New Object() {"9"}), Nothing)}
        Database.m_DataSource = ds
        Dim newId As Integer = DBLayerDOX.GetLastDOXGroupID
        DBLayerDOX.CopyDOXAppspaces2Group(4, newId)
        DBLayerDOX.CopyDOXHIDAssigns2Group(4, newId)
        Assert.Equal(9, newId)
        ' The copy is an INSERT…SELECT that keeps the source rows' XID and Id1 and puts the new
        ' group 9 in as Id2. It skips any Id1 that group 9 already holds, so running it again adds
        ' no duplicates.
        Assert.Contains("SELECT XID,Id1,9 FROM ISH_DOX.SEC_ASSIGN WHERE XID=3 AND Id2=4", ds.Statements(1))
        Assert.Contains("Id1 not in( select Id1 from ISH_DOX.SEC_ASSIGN where XID = 3 and Id2 = 9)", ds.Statements(1))
        ' HID rights hold the group in Id1, so they are copied the other way round.
        Assert.Contains("SELECT XID,Id2,'9' FROM ISH_DOX.SEC_ASSIGN WHERE XID IN (100,110,120,130) AND Id1='4'", ds.Statements(2))
        Database.m_DataSource = New TestDataSource
        ' A fresh source answers the max query with no row, and GetLastDOXGroupID then returns 0.
        Assert.Equal(0, DBLayerDOX.GetLastDOXGroupID)
    End Sub

    <Fact>
    Public Sub LiegenschaftsrechteSubgroupTakesTheNextIdAndItsHidsAreAssigned()
        Dim ds As New TestDataSource With {.Answer = Function(sql) If(sql.Contains("max(ID)"), TestDataSource.Table("m", New Object() {"41"}), Nothing)}
        Database.m_DataSource = ds
        ' The new id is the max plus one, 41 + 1 = 42. It is returned and is also bound as the
        ' last insert parameter.
        Assert.Equal(42, DBLayerDOX.InsertDOXGroup("Nord", "Nord (Bau)", 2))
        Assert.Equal({"Nord", "Nord (Bau)", "2", "42"}, Values(ds, 1))
        DBLayerDOX.AssignHID("0001.0002", 42, 130)
        DBLayerDOX.UnassignHID("0001.0002", 42)
        ' AssignHID writes the XID it is given (130). UnassignHID deletes across the whole listed
        ' XID range, 140 included, so it needs no XID from the caller.
        Assert.Equal("INSERT INTO ISH_DOX.SEC_ASSIGN (XID,Id1,Id2) VALUES (130,'42',@hid)", ds.Statements(2))
        Assert.Equal("DELETE FROM ISH_DOX.SEC_ASSIGN WHERE XID IN (100,110,120,130,140) AND Id1='42' AND Id2=@hid", ds.Statements(3))
        Assert.Equal({"0001.0002"}, Values(ds, 3))
    End Sub

    <Fact>
    Public Sub TypeFieldsAreReadAndWrittenUnderTheTypeUid()
        Dim typeId = Guid.NewGuid
        ' Only the MAX(ID) query answers, with 17. InsertTypeField reads that value back into the
        ' row after its insert.
        Dim ds As New TestDataSource With {.Answer = Function(sql) If(sql.StartsWith("SELECT MAX(ID)"), TestDataSource.Table("m", New Object() {"17"}), Nothing)}
        Database.m_DataSource = ds
        DBLayerDOX.SelectTypeFields(typeId)
        Assert.Equal("SELECT * FROM ISH_DOX.TYPE_FIELDS WHERE TYPE_UID='" & typeId.ToString & "'", ds.Statements(0))
        Dim fields = TestDataSource.Table("ID,TYPE_UID,NAME,NAME_EXPR,TYPE,LENGTH,IS_PROPERTY,AGGREGATION_EXPRESSION,IS_VIRTUAL,IS_VISIBLE,CATEGORY,DISPLAY_NAME,LOOKUP_ID,IS_SORT,SORTORDER,SORTBYVALUE,IS_READONLY,DEFAULTVALUE")
        ' Rows.Add fills only ID (DBNull), TYPE_UID and NAME; every later column stays DBNull.
        Dim field = fields.Rows.Add(DBNull.Value, typeId.ToString, "Nummer")
        DBLayerDOX.InsertTypeField(field)
        Assert.StartsWith("INSERT INTO ISH_DOX.TYPE_FIELDS (TYPE_UID, NAME,", ds.Statements(1))
        Assert.Equal(typeId.ToString, Param(ds, 1, "@typeid"))
        ' The new field takes the highest ID, so a later edit updates that row.
        Assert.Equal("17", field("ID"))
        DBLayerDOX.UpdateTypeField(field)
        DBLayerDOX.DeleteTypeField(field)
        Assert.EndsWith("WHERE ID=@id", ds.Statements(3))
        ' Both the update and the delete key on @id, which now holds the 17 taken from the row.
        Assert.Equal("17", Param(ds, 3, "@id"))
        Assert.Equal("DELETE FROM ISH_DOX.TYPE_FIELDS WHERE ID=@id", ds.Statements(4))
    End Sub

    ''' <summary>ISH_DOX.TYPE_EDITS as a query answers it: one mask plus each one inserted since.</summary>
    Private Shared Function TypeEditsTable(ds As TestDataSource) As DataTable
        ' Builds a new table on every query. It holds one fixed Guid.Empty row plus one row per
        ' recorded insert, whose EDIT_UID is piece 5 after splitting on single quotes, that is,
        ' the third quoted literal.
        Dim t As New DataTable
        t.Columns.Add("EDIT_UID", GetType(Guid))
        t.Columns.Add("NAME")
        t.Columns.Add("Content")
        t.Rows.Add(Guid.Empty, "Alt", "")
        For Each insert In ds.Statements.Where(Function(st) st.StartsWith("INSERT INTO ISH_DOX.TYPE_EDITS"))
            t.Rows.Add(Guid.Parse(insert.Split("'"c)(5)), "Neu", "")
        Next
        ' Without this call the added rows would stay in the Added state; afterwards every row is
        ' Unchanged.
        t.AcceptChanges()
        Return t
    End Function

    <Fact>
    Public Sub TypeEditsNewSelectsTheNewMaskWhichSaveReloadAndDeleteKeep()
        Dim ds As New TestDataSource
        ' Answer is set after construction because the lambda needs ds itself to read its recorded
        ' statements. Every query gets this table, whatever its text.
        ds.Answer = Function(sql) TypeEditsTable(ds)
        Database.m_DataSource = ds
        Dim model As New DOXTypeEditsViewModel
        model.OnNew()
        ' OnNew inserts a mask and selects it. Its EDIT_UID is kept so the same mask can be
        ' followed through save, reload and delete.
        Dim uid = model.SelectedTypeEdit("EDIT_UID")
        Assert.Equal("Neu", model.SelectedTypeEdit("NAME"))
        model.SelectedTypeEdit("NAME") = "Maske"
        model.OnSave()
        Assert.Equal("UPDATE ISH_DOX.TYPE_EDITS Set Content=@content, NAME=@name WHERE EDIT_UID=@id", ds.Statements.Last)
        ' The parameters of the last update, in order, are content (""), the id as text, and the
        ' new name.
        Assert.Equal({"", uid.ToString, "Maske"}, Values(ds, ds.Statements.Count - 1))
        ' Reload reads new rows and selects the same mask again by its EDIT_UID.
        Dim before = model.SelectedTypeEdit
        model.Reload.Execute(Nothing)
        Assert.NotSame(before, model.SelectedTypeEdit)
        ' The selected row is a different DataRow object but has the same EDIT_UID, so the reload
        ' reselected the mask by its key, not by reference.
        Assert.Equal(uid, model.SelectedTypeEdit("EDIT_UID"))
        model.OnDelete()
        ' The DELETE is the second-to-last statement because OnDelete records one more statement
        ' after it.
        Assert.Equal("DELETE FROM ISH_DOX.TYPE_EDITS WHERE EDIT_UID='" & uid.ToString & "'", ds.Statements(ds.Statements.Count - 2))
        Assert.Null(model.SelectedTypeEdit)
        Assert.Null(model.Preview)
    End Sub

    ''' <summary>ISH_DOX.APPSPACES as a query answers it: each area inserted so far.</summary>
    Private Shared Function AppSpacesTable(ds As TestDataSource) As DataTable
        ' The uid is piece 1 after splitting on single quotes, the first quoted literal. Only four
        ' of the seven columns are filled, and the rest stay DBNull.
        Dim t As New DataTable
        t.Columns.Add("APPSPACE_UID", GetType(Guid))
        For Each c In {"NAME", "TABNAME", "CONTENT", "COMMENT", "DOCUMENTROOTFOLDER", "HELPLINK"}
            t.Columns.Add(c)
        Next
        For Each insert In ds.Statements.Where(Function(st) st.StartsWith("INSERT INTO ISH_DOX.APPSPACES"))
            t.Rows.Add(Guid.Parse(insert.Split("'"c)(1)), "Neu", "Neu", "")
        Next
        t.AcceptChanges()
        Return t
    End Function

    <Fact>
    Public Sub AppSpacesNewSelectsTheNewAreaWhichSaveAndDeleteWrite()
        Dim ds As New TestDataSource
        ' Every other query answers Nothing, so here only the area list is read back.
        ds.Answer = Function(sql) If(sql.StartsWith("SELECT * FROM ISH_DOX.APPSPACES"), AppSpacesTable(ds), Nothing)
        Database.m_DataSource = ds
        Dim model As New DOXAppSpacesViewModel
        model.OnNew()
        Dim uid = model.SelectedAppSpace("APPSPACE_UID")
        model.SelectedAppSpace("NAME") = "Bau"
        model.OnSave()
        Assert.EndsWith("WHERE APPSPACE_UID=@id", ds.Statements.Last)
        ' NAME now holds "Bau" while the other "Neu" from the insert is kept. The empty entries
        ' are columns left DBNull or empty.
        Assert.Equal({"", uid.ToString, "Bau", "Neu", "", "", ""}, Values(ds, ds.Statements.Count - 1))
        model.OnDelete()
        Assert.Equal("DELETE FROM ISH_DOX.APPSPACES WHERE APPSPACE_UID='" & uid.ToString & "'", ds.Statements(ds.Statements.Count - 2))
        Assert.Null(model.SelectedAppSpace)
        ' After the delete, no area is selected and the type edit list is reset to Nothing.
        Assert.Null(model.TypeEdits)
    End Sub

    Private Shared Function AppSpaceAnswer(sql As String, areas As DataTable, region As String) As DataTable
        If sql.StartsWith("SELECT * FROM ISH_DOX.APPSPACES") Then Return areas
        ' e1's Viewer carries a Documents__ region and e2 has none, so only e1 can pass the
        ' documents-region filter.
        Dim edits = TestDataSource.Table("EDIT_UID,NAME,Content,KEY",
                                         New Object() {"e1", "Dokumente", "<Viewer Region=""Documents__" & region & """/>", ""},
                                         New Object() {"e2", "Ohne Dokumente", "<Grid/>", ""})
        ' As a query answers it: the rows are unchanged.
        edits.AcceptChanges()
        Return edits
    End Function

    <Fact>
    Public Sub SelectingAnAppSpaceLoadsItsDocumentTypeEditsAndClearsTheTypeEdit()
        Dim app = Guid.NewGuid
        Dim region = Guid.NewGuid.ToString
        Dim areas As New DataTable
        areas.Columns.Add("APPSPACE_UID", GetType(Guid))
        areas.Columns.Add("NAME")
        areas.Rows.Add(app, "Bau")
        Dim ds As New TestDataSource With {.Answer = Function(sql) AppSpaceAnswer(sql, areas, region)}
        Database.m_DataSource = ds
        Dim model As New DOXAppSpacesViewModel
        model.SelectedAppSpace = model.AppSpaces(0)
        model.SelectedTypeEdit = model.TypeEdits(0)
        ' Setting SelectedAppSpace again, even to the same row, must leave SelectedTypeEdit null.
        model.SelectedAppSpace = model.AppSpaces(0)
        Assert.Null(model.SelectedTypeEdit)
        ' Only type edits with a documents region remain; their KEY names the tree's settings.
        Assert.Equal(1, model.TypeEdits.Count)
        ' KEY is derived from the region: the text after Documents__ with REGION_ in front, so
        ' region abc gives REGION_abc.
        Assert.Equal("REGION_" & region, model.TypeEdits(0)("KEY"))
        ' The last query binds the selected area's uid as @appuid.
        Assert.Equal(app.ToString, Param(ds, ds.Statements.Count - 1, "@appuid"))
    End Sub

    <Fact>
    Public Sub CategoryTreeSettingsAreReadCreatedAndWrittenPerAppSpaceAndKey()
        Dim ds As New TestDataSource
        Database.m_DataSource = ds
        ' These calls receive the data source directly as their first argument.
        DBLayerDOX.GetDocUserCategories(ds, "app", "REGION_1")
        DBLayerDOX.CreateDoc(ds, "app", "REGION_1", "DOC_CATEGORIES")
        DBLayerDOX.UpdateValues(ds, "app", "REGION_1", "DOC_WORDS", Nothing)
        ' A single statement reads both settings, DOC_CATEGORIES and DOC_WORDS, for the same area
        ' and key.
        Assert.Contains("where [NAME] = 'DOC_CATEGORIES' and APPSPACE_UID = @appuid and [KEY] = @key", ds.Statements(0))
        Assert.Contains("where [NAME] = 'DOC_WORDS' and APPSPACE_UID = @appuid and [KEY] = @key", ds.Statements(0))
        Assert.Equal({"app", "REGION_1"}, Values(ds, 0))
        Assert.Equal({"app", "REGION_1", "DOC_CATEGORIES"}, Values(ds, 1))
        ' A cleared value is written as an empty string, never as NULL.
        Assert.Equal({"app", "REGION_1", "", "DOC_WORDS"}, Values(ds, 2))
    End Sub

    <Fact>
    Public Sub DatatableToDictSkipsEmptyAndRepeatedKeysAndKeepsTheFirstRow()
        ' Of the five rows, the empty key and the DBNull key are dropped and the second "a" is
        ' ignored. That leaves a (the row with V 1) and b, in the order they came.
        Dim t = TestDataSource.Table("KEY,V", New Object() {"a", "1"}, New Object() {"", "2"}, New Object() {"a", "3"}, New Object() {DBNull.Value, "4"}, New Object() {"b", "5"})
        Dim d = DBLayerDOX.DatatableToDict(t, "KEY")
        Assert.Equal({"a", "b"}, d.Keys)
        Assert.Equal("1", d("a")("V"))
    End Sub
End Class
