''' <summary>
''' The rights history (ucRechteHistorie, ucHistoryBereichVerwaltung): the statements of Database
''' that set the change tracking of an area, manage areas and read the history.
''' </summary>
Public Class HistoryTests

    <Fact>
    Public Sub DeferredTrackingDropsAndCreatesTheTriggerUnderTheNameTheAreaReadsBack()
        ' The default answer is an empty table, so each call below only records its statement, and
        ' Statements(0) to Statements(3) follow the order of the four calls.
        Dim ds = TestDataSource.Use()
        Database.SelectHistoryTables(3)
        Database.DropTrigger("T_SCHLM_KEY", "dbo", "_ChangeTrackingDeferred")
        Database.CreateDeferredTrigger("dbo", "T_SCHLM_KEY")
        Database.UpdateHistoryBereich(3, ChangeTrackingType.Verzoegert)

        ' The area query builds each trigger name as schema_table_ChangeTrackingDeferred, so for
        ' dbo and T_SCHLM_KEY it reads back "dbo_T_SCHLM_KEY_ChangeTrackingDeferred", the same
        ' name that the drop and the create use.
        Assert.Contains("ht.[SCHEMA] +'_'+ ht.TABLENAME + '_ChangeTrackingDeferred'", ds.Statements(0))
        Assert.EndsWith("where BEREICHID = 3 order by FullName", ds.Statements(0))
        ' The drop is guarded: the statement first checks for a trigger of that name, and the DROP
        ' TRIGGER follows after a CRLF.
        Assert.EndsWith("WHERE name = 'dbo_T_SCHLM_KEY_ChangeTrackingDeferred')" & vbCrLf & "DROP TRIGGER dbo.dbo_T_SCHLM_KEY_ChangeTrackingDeferred", ds.Statements(1))
        Assert.StartsWith("CREATE TRIGGER [dbo].[dbo_T_SCHLM_KEY_ChangeTrackingDeferred]", ds.Statements(2))
        ' ChangeTrackingType.Verzoegert is stored as the number 2 in ChangeTracking_Type.
        Assert.Equal("UPDATE T_FM_History_Bereich set ChangeTracking_Type = 2 WHERE ID = 3", ds.Statements(3))
    End Sub

    <Fact>
    Public Sub NormalTrackingRunsTheTriggerScriptForTheTable()
        Dim ds = TestDataSource.Use()
        ' CreateTrigger reports True even though every query answers an empty table. The table
        ' name goes in as the single parameter of the single statement, not as text in the SQL.
        Assert.True(Database.CreateTrigger("T_FM_ABTEILUNG"))
        Assert.Contains("AND TABLE_NAME in (@TriggerTable)", ds.Statements.Single())
        Assert.Contains("'_ChangeTracking on '", ds.Statements.Single())
        Assert.Equal("T_FM_ABTEILUNG", ds.StatementParameters.Single().Single().Value)
    End Sub

    <Fact>
    Public Sub TheHistoryOfAStandardGroupIsLimitedToItsTables()
        ' Every query, including the LIKE lookup, answers one row with TableName T_SCHLM_KEY.
        Dim ds = TestDataSource.Use(Function(sql) TestDataSource.Table("TableName", New Object() {"T_SCHLM_KEY"}))
        Database.SelectTablesLikeTableName("%T_SCHLM%")
        ' The second argument is an already quoted list and is placed verbatim inside "in (...)",
        ' with its trailing CRLF. An empty string drops the where clause altogether, as the third
        ' statement shows.
        Database.SelectTopHistory(5000, "'T_SCHLM_KEY'" & vbCrLf)
        Database.SelectTopHistory(5000, "")

        Assert.Contains("where t.name like '%T_SCHLM%'", ds.Statements(0))
        Assert.Equal("select top 5000 * from T_FM_CHANGETRACKING" & vbCrLf & "where TableName in ('T_SCHLM_KEY'" & vbCrLf & ")" & vbCrLf & "order by AuditID desc", ds.Statements(1))
        Assert.Equal("select top 5000 * from T_FM_CHANGETRACKING" & vbCrLf & "order by AuditID desc", ds.Statements(2))
    End Sub

    <Fact>
    Public Sub AnAreaIsCreatedFilledAndDeletedTogetherWithItsTables()
        ' Only the MAX(ID) query answers 7. Each insert is followed by that query, so Statements
        ' holds insert, max, insert, max before the deletes. This is why the delete check skips
        ' four entries.
        Dim ds = TestDataSource.Use(Function(sql) If(sql.StartsWith("SELECT MAX(ID)"), TestDataSource.Table("ID", New Object() {"7"}), New DataTable))

        Assert.Equal(7, Database.InsertHistoryBereich("O'Brien"))
        ' The quote in O'Brien is doubled inside the SQL literal.
        Assert.Equal("insert into T_FM_History_Bereich (Name) values ('O''Brien')", ds.Statements(0))
        Assert.Equal(7, Database.InsertHistoryTable(7, "T_FM_ABTEILUNG", "dbo"))
        Assert.Equal("insert into T_FM_History_Table (BEREICHID,TABLENAME,HASTRIGGER,[SCHEMA]) values (7,'T_FM_ABTEILUNG',0,'dbo')", ds.Statements(2))

        Database.DeleteHistoryBereich(7)
        ' The area's table rows are deleted before the area row itself.
        Assert.Equal({"delete from T_FM_History_Table where BEREICHID = 7", "delete from T_FM_History_Bereich where ID = 7"}, ds.Statements.Skip(4))
    End Sub
End Class
