Imports System.IO

''' <summary>
''' Each test starts from TestDataSource.Use, and the source it returns records the SQL text,
''' parameters and transactions that Database sends.
''' </summary>
Public Class DatabaseTests

    <Fact>
    Public Sub GetItemsSourceOfTheRightsGridQueriesThePoliciesAndNamesTheTable()
        ' Any query gets the one-row table. "Rechte" maps to T_RKVVSecPolicy, sorted by
        ' ProvidedName, and the returned table takes that name.
        Dim ds = TestDataSource.Use(Function(sql) TestDataSource.Table("ID,ProvidedName", New Object() {1, "A"}))
        Dim t = Database.GetItemsSource("Rechte")
        Assert.Equal("select * from T_RKVVSecPolicy order by ProvidedName", ds.Statements.Single())
        Assert.Equal("T_RKVVSecPolicy", t.TableName)
        Assert.Equal(1, t.Rows.Count)
    End Sub

    <Fact>
    Public Sub ALeadingDInTheSelectionKeyAsksForTheAssignedInsteadOfTheFreeItems()
        Dim ds = TestDataSource.Use()
        ' Both keys end in "Gr2Us" and differ only in the first letter: A yields a "not in" filter
        ' and D an "in" filter, both for the same id 7.
        Database.GetItemsSource("AGr2Us", "7")
        Database.GetItemsSource("DGr2Us", "7")
        Assert.Contains("Id not in (select gr.id", ds.Statements(0))
        Assert.Contains("Id in (select gr.id", ds.Statements(1))
        Assert.DoesNotContain("not in", ds.Statements(1))
    End Sub

    <Fact>
    Public Sub UpdateRowOfAnIxGroupWritesTypeAndNameTogetherAsParameters()
        Dim ds = TestDataSource.Use()
        ' Typ and Name are joined with a space into @GroupName ("KG" + "Bau" gives "KG Bau"). The
        ' flags are written as literals: "True" becomes 1 and DBNull ExcludeWeb becomes 0.
        Dim t = TestDataSource.Table("ID,Typ,Name,Remark,LDAPGroup,ForceLDAPAssign,ExcludeWeb,TypeName,GROUPTYPE",
                                     New Object() {"3", "KG", "Bau", "r", "", "True", DBNull.Value, "ix", "-1"})
        t.TableName = "ixgroup"
        Database.UpdateRow(t.Rows(0))
        Assert.StartsWith("UPDATE ixgroup SET [Name]=@GroupName", ds.Statements.Single())
        Assert.EndsWith("[ForceLDAPAssign]=1, [ExcludeWeb]=0 WHERE [ID]=@ID", ds.Statements.Single())
        Assert.Equal("KG Bau", ds.StatementParameters.Single().First(Function(p) p.ParameterName = "@GroupName").Value)
    End Sub

    <Fact>
    Public Sub UpdateRowSkipsVirtualAndCountedColumnsAndKeepsANullLicence()
        Dim ds = TestDataSource.Use()
        ' Only Name and LizenzType are set: ID goes into the WHERE clause, and GroupsGes, Checked
        ' and EqualWithPersonen are skipped. " Meier " is trimmed, and DBNull stays DBNull. These
        ' parameter names are upper case without "@".
        Dim t = TestDataSource.Table("ID,Name,LizenzType,GroupsGes,Checked,EqualWithPersonen", New Object() {"4", " Meier ", DBNull.Value, "2", "True", "1"})
        t.TableName = "ixuser"
        Database.UpdateRow(t.Rows(0))
        Assert.Equal("UPDATE ixuser SET [Name]=@NAME, [LizenzType]=@LIZENZTYPE WHERE [ID]=@ID", ds.Statements.Single())
        Dim ps = ds.StatementParameters.Single()
        Assert.Equal("Meier", ps.First(Function(p) p.ParameterName = "NAME").Value)
        Assert.Equal(DBNull.Value, ps.First(Function(p) p.ParameterName = "LIZENZTYPE").Value)
        Assert.DoesNotContain(ps, Function(p) p.ParameterName = "EQUALWITHPERSONEN")
    End Sub

    <Fact>
    Public Sub TheConnectionStringIsStoredEncryptedAndReadBack()
        ' A new directory named with a Guid serves as both folders for the property service, so no
        ' earlier stored value can take part.
        Dim dir = Path.Combine(Path.GetTempPath(), "AdminStudioTests_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        ISH.PropertyService.InitializeService(dir, dir, "Rechteverwaltung")
        Database.ConnStr = "srv;db;user;geheim"
        ' The stored ConnectionString must not contain the last segment in plain text, while the
        ' ConnStr getter returns the original string.
        Assert.DoesNotContain("geheim", CStr(ISH.PropertyService.Get("ConnectionString")))
        Assert.Equal("srv;db;user;geheim", Database.ConnStr)
    End Sub
    ' ---- Start: the database choice when the connection names "master" (Main.New) ----

    <Fact>
    Public Sub TheMasterChoiceListsOnlyDatabasesWithTheRKVTablesUnderTheirOwnName()
        ' Statement 0 lists the databases, and each one is then probed for T_LIEGENSCHAFT in its
        ' own sys.tables. Master comes first (statement 1) and gets Nothing, so only RKV remains,
        ' as both key and value.
        Dim ds = TestDataSource.Use(Function(sql)
                             If sql = "Select * From master.sys.databases" Then Return TestDataSource.Table("name", New Object() {"master"}, New Object() {"RKV"})
                             If sql.StartsWith("select * From RKV.sys.tables") Then Return TestDataSource.Table("name", New Object() {"T_LIEGENSCHAFT"})
                             Return Nothing
                         End Function)
        Dim dbs = Database.GetRKVViewDB()
        Assert.Equal("RKV", dbs.Single().Key)
        Assert.Equal("RKV", dbs.Single().Value)
        Assert.Equal("select * From master.sys.tables where name = 'T_LIEGENSCHAFT'", ds.Statements(1))
    End Sub

    ' ---- Grids: area and group filters, the checks before save and delete ----

    <Fact>
    Public Sub TheAreaAndGroupFiltersAskForTheIdsToShow()
        Dim ds = TestDataSource.Use()
        Database.GetItemsForBerChanged("O'Bau", "Rechte")
        Database.GetIdsForGroupChanged("12")
        ' The quote in O'Bau is doubled inside the like pattern because the text is embedded as a
        ' literal. The group filter reads Id1 from ixXTab with XId 1 and Id2 12.
        Assert.Equal("select distinct id from T_RKVVSecPolicy where ProvidedName like '%O''Bau%'", ds.Statements(0))
        Assert.Equal("select distinct Id1 as Id from ixXTab where XId=1 and Id2=12", ds.Statements(1))
    End Sub

    <Fact>
    Public Sub ThePNRCheckCountsOtherUsersWithTheSamePNR()
        ' Any query answers a count of 1, so PNRExists is true. The user being edited (5) is left
        ' out by Id<>'5', and the quote in O'1 is doubled.
        Dim ds = TestDataSource.Use(Function(sql) TestDataSource.Table("c", New Object() {1}))
        Assert.True(Database.PNRExists("O'1", "5"))
        Assert.Equal("select count(PNR) from ixuser where PNR='O''1' and Id<>'5'", ds.Statements.Single())
    End Sub

    <Fact>
    Public Sub AGroupCountsAsAssignedOnlyThroughItsOwnProjects()
        ' The lambda reads assigned on each call. At first project 2 has DBNull IDZ, so nothing
        ' counts; once IDZ is 2, the group counts as assigned.
        Dim assigned As Object = DBNull.Value
        Dim ds = TestDataSource.Use(Function(sql) If(sql.StartsWith("select * from fmsproject Left Join"),
                                             TestDataSource.Table("ID,IDZ", New Object() {1, DBNull.Value}, New Object() {2, assigned}),
                                             Nothing))
        Assert.False(Database.HasZuweisung("Gruppen", "4"))
        assigned = 2
        Assert.True(Database.HasZuweisung("Gruppen", "4"))
        ' The first statement joins with the group in Id1 under XId 9, and the second joins with
        ' the group in Id2 under XId 1.
        Assert.Contains("Xtab.Id1=4 and Xtab.XId=9", ds.Statements(0))
        Assert.Contains("Xtab.Id2=4 and Xtab.XId=1", ds.Statements(1))
    End Sub

    <Fact>
    Public Sub ADOXGroupCountsAsAssignedThroughUsersAppSpacesOrCommands()
        Dim commands = 0
        ' Only the ISH_DOX.COMMAND query returns a row, and only once commands is above 0; every
        ' other check is answered with Nothing.
        Dim ds = TestDataSource.Use(Function(sql) If(sql.Contains("ISH_DOX.COMMAND") AndAlso commands > 0, TestDataSource.Table("ID", New Object() {9}), Nothing))
        Assert.False(Database.HasZuweisung("DOXGruppen", "6"))
        commands = 1
        Assert.True(Database.HasZuweisung("DOXGruppen", "6"))
        ' Both calls together record six statements. The group is bound as the number 6 in one
        ' check and as the quoted text '6' in another.
        Assert.Equal(6, ds.Statements.Count)
        Assert.Contains("WHERE sec.Id2=6", ds.Statements(0))
        Assert.Contains("ass.Id2='6'", ds.Statements(1))
    End Sub

    <Fact>
    Public Sub DeletingADOXGroupAlsoRemovesItsAssignments()
        Dim ds = TestDataSource.Use()
        Database.DeleteItem("6", "DOXGruppen")
        ' The group row is deleted first, then its assignments under XIDs 1 to 3 (group in id2)
        ' and under 100 to 130 (group in id1).
        Assert.Equal({"DELETE from ISH_DOX.Groups where id=6",
                      "DELETE from ISH_DOX.SEC_ASSIGN WHERE XID In (1,2,3) And id2 = '6'",
                      "DELETE from ISH_DOX.SEC_ASSIGN WHERE XID in (100,110,120,130) and id1 = '6'"}, ds.Statements)
    End Sub

    ' ---- User jobs ----

    <Fact>
    Public Sub TheWizardsLicenceAndTenantListsHoldNullForNoChoice()
        TestDataSource.Use(Function(sql) TestDataSource.Table("MANDANT_ID,Mandant", New Object() {"3", "Nord"}))
        ' Each list starts with a placeholder row whose key is DBNull, so choosing it stores NULL.
        ' The licence entries, Lesen among them, do not come from the query, but the tenant rows
        ' do.
        Dim licences = Database.GetDataTableForCmbColumn("LizenzType", "")
        Assert.Equal("Bitte wählen", licences.Rows(0)("Display"))
        Assert.Equal(DBNull.Value, licences.Rows(0)("LizenzType"))
        Assert.Equal("Lesen", licences.Rows(1)("LizenzType"))
        Dim tenants = Database.GetDataTableForCmbColumn("Mandant_ID", "")
        Assert.Equal("keine Zuweisung", tenants.Rows(0)("Mandant"))
        Assert.Equal(DBNull.Value, tenants.Rows(0)("MANDANT_ID"))
        Assert.Equal("3", tenants.Rows(1)("MANDANT_ID"))
    End Sub

    <Fact>
    Public Sub CopyingRightsAssignmentsFromAnotherUserRunsInOneTransaction()
        Dim ds = TestDataSource.Use()
        Database.CopyToUserAssigns("3", "8")
        ' One statement fills both ixxtab and ISH_DOX.SEC_ASSIGN between begin and commit. The
        ' target user 3 is bound as @userid and the source user 8 as @copyuserid.
        Assert.Equal({"begin", "commit"}, ds.Transactions)
        Assert.Contains("INSERT INTO ixxtab (id1,id2,xid)", ds.Statements.Single())
        Assert.Contains("INSERT INTO ISH_DOX.SEC_ASSIGN (id1,id2,xid)", ds.Statements.Single())
        Dim ps = ds.StatementParameters.Single()
        Assert.Equal("3", ps.First(Function(p) p.ParameterName = "@userid").Value)
        Assert.Equal("8", ps.First(Function(p) p.ParameterName = "@copyuserid").Value)
    End Sub

    <Fact>
    Public Sub AssignmentsAreAddedOrRemovedByTheFirstLetterOfTheKey()
        Dim ds = TestDataSource.Use()
        ' AGr2Us inserts and DRi2Gr deletes. For a DOX group, "A" also inserts, with XId bound as
        ' 1.
        Database.AddOrDelZuweisung("AGr2Us", "3", "9", "1")
        Database.AddOrDelZuweisung("DRi2Gr", "9", "4", "9")
        Database.AddOrDelDoxGroupZuweisung("A", "3", "12")
        Assert.Equal("insert into ixxtab (id1,id2,xid) values (@Id1,@Id2,@XId)", ds.Statements(0))
        Assert.Equal({"3", "9", "1"}, ds.StatementParameters(0).Select(Function(p) p.Value.ToString))
        Assert.Equal("delete from ixxtab where id1=@Id1 and id2=@Id2 and xid=@XId", ds.Statements(1))
        Assert.Equal({"3", "12", "1"}, ds.StatementParameters(2).Select(Function(p) p.Value.ToString))
    End Sub

    <Fact>
    Public Sub TheEMailFromHRDataIsLookedUpByTheSevenDigitPNR()
        ' PNR 12 is padded to seven digits, 0000012, to match the zero-padded id, and the spaces
        ' around the e-mail answer are trimmed.
        Dim ds = TestDataSource.Use(Function(sql) TestDataSource.Table("email", New Object() {" a@b.example "}))
        Assert.Equal("a@b.example", Database.GetEmailFromPNR("12"))
        Assert.EndsWith("Right('0000000' + convert(varchar,id),7)='0000012'", ds.Statements.Single())
    End Sub

    ' ---- Group and right jobs ----

    <Fact>
    Public Sub ANewIxGroupIsStoredAsTypeAndNameAndADOXGroupUnderTheNextId()
        ' MAX(ID) answers 8. The ix row goes to ixgroup with "LG Bau" and ForceLDAPAssign 0. The
        ' DOX row goes to ISH_DOX.Groups with ID 8, the value the query answered, and GROUPTYPE 2
        ' written as a literal.
        Dim ds = TestDataSource.Use(Function(sql) If(sql.Contains("MAX(ID)"), TestDataSource.Table("m", New Object() {8}), Nothing))
        Dim t = TestDataSource.Table("ID,Typ,Name,Remark,TypeName,GROUPTYPE")
        t.TableName = "ixgroup"
        t.Rows.Add(DBNull.Value, "LG", "Bau", "r", "ix", DBNull.Value)
        t.Rows.Add(DBNull.Value, "DOX", "Akten", "d", "dox", "2")
        Database.InsertRow(t.Rows(0))
        Database.InsertRow(t.Rows(1))
        Assert.Equal("INSERT INTO ixgroup ([Name],[Remark],[ForceLDAPAssign]) Values (@GroupName,@GroupRemark,0)", ds.Statements(0))
        Assert.Equal("LG Bau", ds.StatementParameters(0).First(Function(p) p.ParameterName = "@GroupName").Value)
        Assert.Equal("INSERT INTO ISH_DOX.Groups ([ID],[Name],[DESCRIPTION],[GROUPTYPE]) Values (8,@GroupName,@GroupRemark,2)", ds.Statements(2))
    End Sub

    <Fact>
    Public Sub CopiesOfGroupsAndRightsInsertTheMissingAssignmentsUnderTheNewId()
        ' Every SELECT answers Id1 11 and Id2 21, and each copy inserts one row for it, so the
        ' statements alternate SELECT and INSERT.
        Dim ds = TestDataSource.Use(Function(sql) If(sql.StartsWith("SELECT"), TestDataSource.Table("Id1,Id2", New Object() {11, 21}), Nothing))
        Database.CopyUsers2Group(5, 7)
        Database.CopyRights2Group(5, 7)
        Database.CopyProjects2Group(5, 7)
        Database.CopyGroups2Right(4, 6)
        Assert.Contains("and Id1 not in (SELECT Id1 FROM ixXTab WHERE XId=1 and Id2=7)", ds.Statements(0))
        Assert.Equal("INSERT INTO ixXTab (XId,Id2,Id1) Values (1,7,11)", ds.Statements(1))
        Assert.Equal("INSERT INTO ixXTab (XId,Id1,Id2) Values (9,7,21)", ds.Statements(3))
        Assert.Equal("INSERT INTO ixXTab (XId,Id2,Id1) Values (4,7,11)", ds.Statements(5))
        Assert.Equal("INSERT INTO ixXTab (XId,Id1,Id2) Values (9,11,6)", ds.Statements(7))
    End Sub

    <Fact>
    Public Sub AMissingLGGroupGetsItsProjectsAndTheirParents()
        ' The max Id, 40, becomes the new group. Projects 100 and 101 under the key and parent 50
        ' of the project keyed exactly 123456 are each assigned to it.
        Dim ds = TestDataSource.Use(Function(sql)
                             If sql = "SELECT MAX(Id) FROM ixGroup" Then Return TestDataSource.Table("m", New Object() {40})
                             If sql.StartsWith("SELECT * FROM fmsProject WHERE RKV_KEY like") Then Return TestDataSource.Table("Id", New Object() {100}, New Object() {101})
                             If sql = "SELECT Id FROM fmsProject WHERE RKV_KEY = '123456'" Then Return TestDataSource.Table("Id", New Object() {100})
                             If sql = "SELECT ParentId FROM fmsProject WHERE Id=100" Then Return TestDataSource.Table("p", New Object() {50})
                             Return Nothing
                         End Function)
        Database.InsertLGGroup("Bau", "123456")
        Assert.Equal({"Bau", "123456"}, ds.StatementParameters(0).Select(Function(p) p.Value.ToString))
        ' Only the assignment statements have three parameters, and each is read as first > second
        ' : third, for example 100>40:4.
        Dim assigned = ds.StatementParameters.Where(Function(ps) ps.Length = 3).Select(Function(ps) ps(0).Value.ToString & ">" & ps(1).Value.ToString & ":" & ps(2).Value.ToString)
        Assert.Equal({"100>40:4", "101>40:4", "50>40:4"}, assigned)
    End Sub

    <Fact>
    Public Sub ANewRightIsStoredWithoutItsIdAndWithGID999()
        Dim ds = TestDataSource.Use()
        Dim t = TestDataSource.Table("ID,ProvidedName,Description,GID")
        t.TableName = "T_RKVVSecPolicy"
        t.Rows.Add(DBNull.Value, " Bau ", "Lesen", DBNull.Value)
        Database.InsertRow(t.Rows(0))
        ' ID is left out of the insert, " Bau " is trimmed, and the missing GID is written as 999.
        Assert.Equal("INSERT INTO T_RKVVSecPolicy ([ProvidedName], [Description], [GID]) Values (@PROVIDEDNAME, @DESCRIPTION, @GID)", ds.Statements.Single())
        Assert.Equal({"Bau", "Lesen", "999"}, ds.StatementParameters.Single().Select(Function(p) p.Value.ToString))
    End Sub
End Class
