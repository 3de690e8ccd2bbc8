''' <summary>
''' The database side of the LDAP jobs (FLDAPRights is a WPF window and the directory is not here):
''' what the sync plans per group, what the preview counts, and what Durchführen runs first.
''' </summary>
Public Class LDAPTests

    <Fact>
    Public Sub AProjectGroupPlansOnlyTheCachedActiveUsersOfItsProjectKey()
        ' Every query answers users 1 and 2, but the AD cache holds only user 1.
        Dim ds = TestDataSource.Use(Function(sql) TestDataSource.Table("ID,Name", New Object() {1, "Meier"}, New Object() {2, "Ohne AD"}))
        Dim cache As New ADUserDictionary
        cache.Add(New ADUser(1, "CN=meier", "meier", Nothing, Nothing))
        Dim planned = Database.GetUsersForProject("100200", cache)
        ' User 2 has no cache entry and is left out of the plan.
        Assert.Equal({1}, planned.ADUsersById.Keys)
        ' Only the first six characters of RKV_KEY are compared, and only users with status 10
        ' count.
        Assert.Contains("where LEFT(pr.RKV_KEY,6)='100200'" & vbCrLf & "and us.status=10", ds.Statements.Single())
    End Sub

    <Fact>
    Public Sub ParentGroupAndForcedAssignmentsAreReadOnceUntilTheCacheIsCleared()
        ' Both cache queries answer user 1 with project key 100200.
        Dim ds = TestDataSource.Use(Function(sql) TestDataSource.Table("Id,RKV_KEY", New Object() {1, "100200"}))
        ' The caches are cleared first so that the lookups below must query. Otherwise entries
        ' left by another test could answer them.
        Database.ClearCachedUserProjectsFromOGroup()
        Database.ClearCachedUserProjectsForcedLDAPAssign()
        Assert.True(Database.HasUserProjectFromOGroup(1, "100200"))
        Assert.False(Database.HasUserProjectFromOGroup(1, "100300"))
        Assert.False(Database.HasUserProjectFromOGroup(2, "100200"))
        Assert.True(Database.HasForcedLDAPAssign(1, "100200"))
        ' Four lookups make only two statements: each cache is loaded once and then answers from
        ' memory.
        Assert.Equal(2, ds.Statements.Count)
        Assert.Contains("gr.LDAPGroup<>'' and gr.Name like 'OG%'", ds.Statements(0))
        Assert.Contains("gr.ForceLDAPAssign<>0", ds.Statements(1))
        ' Clearing only the parent-group cache costs exactly one more query on the next lookup.
        Database.ClearCachedUserProjectsFromOGroup()
        Database.HasUserProjectFromOGroup(1, "100200")
        Assert.Equal(3, ds.Statements.Count)
    End Sub

    <Fact>
    Public Sub ParentLdapGroupsComeFromOGKGAndCGGroupsWithTheirMembers()
        Dim ds = TestDataSource.Use()
        Database.GetGroupsWithOGroup()
        Database.GetDataTableForRowDetails("Us2Gr", "5")
        Assert.Equal("SELECT * FROM ixGroup WHERE LDAPGroup<>'' AND (Name like 'OG%' or Name like 'KG%' or Name like 'CG%')", ds.Statements(0))
        ' For Us2Gr, the id is matched against Id2, with XId 1.
        Assert.Contains("Xtab.Id2=5 and Xtab.XId=1", ds.Statements(1))
    End Sub

    <Fact>
    Public Sub ThePreviewCountsTheUsersProjectsThoseOfItsLdapParentGroupsAndTheseGroups()
        Dim ds = TestDataSource.Use()
        Database.GetAssignedProjectsForUser(7)
        Database.GetAssignedOGroupProjectsForUser(7)
        Database.GetUsersOGroups(7)
        ' The user's projects are reached through the groups the user is in, via ixxtab rows with
        ' xid 1.
        Assert.Contains("id2 in (select id2 from ixxtab where id1=7 and xid=1)", ds.Statements(0))
        Assert.Contains("where id1=7 and xid=1 and gr.LDAPGroup<>'' AND gr.Name like 'OG%'", ds.Statements(1))
        Assert.Contains("Xtab.Id1=7 AND gr.LDAPGroup<>'' AND gr.Name like 'OG%' AND Xtab.XId=1", ds.Statements(2))
    End Sub

    <Fact>
    Public Sub DurchfuehrenRunsTheTipProcedureOnlyWhereItExists()
        Dim ds = TestDataSource.Use()
        ' With an empty answer the procedure is not found, so only the existence check is
        ' recorded.
        Database.CheckUpdateIxuserTip()
        Assert.Single(ds.Statements)
        ' Once the check finds spUpdateIxuserTip, the procedure is run by name, which makes two
        ' statements.
        ds = TestDataSource.Use(Function(sql) TestDataSource.Table("name", New Object() {"spUpdateIxuserTip"}))
        Database.CheckUpdateIxuserTip()
        Assert.Equal("spUpdateIxuserTip", ds.Statements.Last())
        Assert.Equal(2, ds.Statements.Count)
    End Sub
End Class
