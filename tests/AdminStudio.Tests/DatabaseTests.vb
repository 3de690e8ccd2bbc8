Imports System.IO

Public Class DatabaseTests

    Private Shared Function UseData(Optional answer As Func(Of String, DataTable) = Nothing) As TestDataSource
        Dim ds As New TestDataSource
        If answer IsNot Nothing Then ds.Answer = answer
        Database.m_DataSource = ds
        Return ds
    End Function

    <Fact>
    Public Sub GetItemsSourceOfTheRightsGridQueriesThePoliciesAndNamesTheTable()
        Dim ds = UseData(Function(sql) TestDataSource.Table("ID,ProvidedName", New Object() {1, "A"}))
        Dim t = Database.GetItemsSource("Rechte")
        Assert.Equal("select * from T_RKVVSecPolicy order by ProvidedName", ds.Statements.Single())
        Assert.Equal("T_RKVVSecPolicy", t.TableName)
        Assert.Equal(1, t.Rows.Count)
    End Sub

    <Fact>
    Public Sub ALeadingDInTheSelectionKeyAsksForTheAssignedInsteadOfTheFreeItems()
        Dim ds = UseData()
        Database.GetItemsSource("AGr2Us", "7")
        Database.GetItemsSource("DGr2Us", "7")
        Assert.Contains("Id not in (select gr.id", ds.Statements(0))
        Assert.Contains("Id in (select gr.id", ds.Statements(1))
        Assert.DoesNotContain("not in", ds.Statements(1))
    End Sub

    <Fact>
    Public Sub UpdateRowOfAnIxGroupWritesTypeAndNameTogetherAsParameters()
        Dim ds = UseData()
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
        Dim ds = UseData()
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
        Dim dir = Path.Combine(Path.GetTempPath(), "AdminStudioTests_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        ISH.PropertyService.InitializeService(dir, dir, "Rechteverwaltung")
        Database.ConnStr = "srv;db;user;geheim"
        Assert.DoesNotContain("geheim", CStr(ISH.PropertyService.Get("ConnectionString")))
        Assert.Equal("srv;db;user;geheim", Database.ConnStr)
    End Sub
End Class
