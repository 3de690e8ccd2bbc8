''' <summary>
''' The database rules of the ATV tab (ucATV): areas and their copy, the assignments of the area
''' details (columns, categories, status, groups, ticket types, settings) and the edit masks, as
''' DBLayerATV runs them. The screens, their view models, Auftragskategorie and Auftragsvorlage hold
''' WPF types (brushes, windows) and cannot load under Mono (Auftragsvorlage fails on its unused
''' brush field _Color), so the template position rules are not tested here.
''' </summary>
Public Class ATVTests

    Private Shared Function Param(ds As TestDataSource, index As Integer, name As String) As Object
        Return ds.StatementParameters(index).First(Function(p) p.ParameterName.TrimStart("@"c) = name).Value
    End Function

    <Fact>
    Public Sub CopyBereichCopiesTheAreaAndItsAssignmentsWithoutGroupToTheInsertedArea()
        Dim ds As New TestDataSource With {.Answer = Function(sql)
                                                         If sql.StartsWith("select * from ATV_Bereich where") Then Return TestDataSource.Table("ID,Name,Sort,EditID,IsDefault,DefaultTitle,AllowNewAuftrag", New Object() {"3", "Eingang", "1", "2", "0", "T", "1"})
                                                         If sql.Contains("insert into ATV_Bereich") Then Return TestDataSource.Table("ID", New Object() {"9"})
                                                         If sql.StartsWith("select * from ATV_Bereich_Assign") Then Return TestDataSource.Table("TypeName,AssignedKeyType,AssignedKey,RKV_KEY,HID,GroupId,AppSpaceId,Displayname,FilterColumn,DBRoundtrip,Sort,FilterSort",
                                                                                                                                     New Object() {"Column", "ID", "5", "", "", "", "", "Nr", "1", "0", "1", ""})
                                                         Return Nothing
                                                     End Function}
        Database.m_DataSource = ds
        DBLayerATV.CopyBereich(3)
        Assert.Equal("Eingang_Kopie", Param(ds, 1, "name"))
        Assert.Contains("(GroupID is NULL or GroupID = '')", ds.Statements(2))
        Assert.StartsWith("INSERT INTO dbo.ATV_Bereich_Assign", ds.Statements(3))
        Assert.Equal("9", Param(ds, 3, "bid"))
        Assert.Equal("Column", Param(ds, 3, "tname"))
        DBLayerATV.CopyBereich(3, "Ausgang")
        Assert.Equal("Ausgang", Param(ds, 5, "name"))
    End Sub

    ''' <summary>
    ''' What the area details write under a TypeName, they read back under the same TypeName (a
    ''' value set under one name and read under another would leave the tab empty).
    ''' </summary>
    <Fact>
    Public Sub AssignmentsAreReadUnderTheTypeNameTheyAreWrittenWith()
        Dim ds As New TestDataSource
        Database.m_DataSource = ds
        DBLayerATV.InsertAssignedKategorien(3, 11)
        DBLayerATV.SelectAssignedKategorien(3)
        DBLayerATV.InsertAssignedStatus(3, 20)
        DBLayerATV.SelectAssignedStatus(3)
        DBLayerATV.InsertAssignedGroups(3, 44)
        DBLayerATV.SelectAssignedGroups(3)
        DBLayerATV.InsertAssignedCreateATV(3, "tt-1")
        DBLayerATV.SelectAssignedTicketTypes(3)
        DBLayerATV.InsertAssignedBereiche(3, 12)
        DBLayerATV.InsertAssignedSubAuftraege(3, 13)
        For i As Integer = 0 To 6 Step 2
            Assert.Contains("bas.BereichId = 3 and bas.TypeName = '" & Param(ds, i, "tna").ToString & "'", ds.Statements(i + 1))
        Next
        Assert.Equal({"ID", "11"}, {Param(ds, 0, "akt"), Param(ds, 0, "aky")})
        Assert.Equal({"StatusNum", "20"}, {Param(ds, 2, "akt"), Param(ds, 2, "aky")})
        ' An area or sub-order assignment carries the chosen row's ID, which the reads join on.
        Assert.Equal({"12", "13"}, {Param(ds, 8, "aky"), Param(ds, 9, "aky")})
        ' A group is a Bereich row carrying the group; other rows carry no group (NULL).
        Assert.Equal(44, Param(ds, 4, "gid"))
        Assert.Equal(DBNull.Value, Param(ds, 0, "gid"))
        Assert.Contains("left join  ixGroup as grp on bas.GroupId = grp.Id", ds.Statements(5))
    End Sub

    <Fact>
    Public Sub ColumnsAreAssignedWithStartValuesAndEditedInlineWithTheirCopyExcludeMarker()
        Dim ds As New TestDataSource
        Database.m_DataSource = ds
        DBLayerATV.InsertAssignedColumns(3, 7, "", False, "", "")
        Assert.Equal("Column", Param(ds, 0, "tna"))
        Assert.Equal(False, Param(ds, 0, "fco"))
        DBLayerATV.UpdateBereichAssignColumns(50, 7, 3, "Nummer", True, "2", "1", True)
        Assert.Equal("UPDATE ATV_Bereich_Assign SET [Displayname] = @d0, [FilterColumn] = @d1, [Sort] = @d2, [FilterSort] = @d3 WHERE [ID] = @w0 AND [TypeName] = @w1 AND [AssignedKey] = @w2 AND [BereichID] = @w3", ds.Statements(1))
        Assert.Equal({"Nummer", 50, "Column"}, {Param(ds, 1, "d0"), Param(ds, 1, "w0"), Param(ds, 1, "w1")})
        Assert.Equal("INSERT INTO ATV_Bereich_Assign ([AssignedKey], [TypeName], [BereichID], [AssignedKeyType]) VALUES (@d0, @d1, @d2, @d3)", ds.Statements(2))
        Assert.Equal("CopyExclude", Param(ds, 2, "d1"))
        DBLayerATV.UpdateBereichAssignColumns(50, 7, 3, "Nummer", True, "2", "1", False)
        Assert.StartsWith("DELETE FROM ATV_Bereich_Assign WHERE assignedkey = @assignedkey and typename = @typename", ds.Statements(4))
        Assert.Equal(New Object() {7, 3}, {Param(ds, 4, "assignedkey"), Param(ds, 4, "bereichid")})
    End Sub

    <Fact>
    Public Sub RemovingAnAssignmentMatchesItsKeyAndAnEmptyKeyAlsoMatchesNull()
        Dim ds As New TestDataSource
        Database.m_DataSource = ds
        DBLayerATV.DeleteAssignedColumns(3, 7)
        DBLayerATV.DeleteAssignedFillDefaultValues(3)
        Assert.Equal("delete from ATV_Bereich_Assign" & vbCrLf & "where TypeName = @tna and BereichId = @bid and (AssignedKey = @aky" & vbCrLf & ")", ds.Statements(0))
        Assert.Equal({"Column", "7", 3}, {Param(ds, 0, "tna"), Param(ds, 0, "aky"), Param(ds, 0, "bid")})
        Assert.EndsWith("(AssignedKey = @aky" & vbCrLf & " or AssignedKey is NULL)", ds.Statements(1))
    End Sub

    ''' <summary>
    ''' An option check box is on while a setting row exists: a click inserts or deletes it, and
    ''' a text setting is replaced (deleted, then inserted with its text).
    ''' </summary>
    <Fact>
    Public Sub SettingsAreInsertedAndDeletedByTheirNameAndAreOnWhileACountIsAboveZero()
        Dim count As Object = "0"
        Dim ds As New TestDataSource With {.Answer = Function(sql) If(count Is Nothing, New DataTable, TestDataSource.Table("Anzahl", New Object() {count}))}
        Database.m_DataSource = ds
        DBLayerATV.InsertAssignSetting("SetDateOnClose", 3)
        DBLayerATV.DeleteAssignSetting("MailPrefix", 3)
        DBLayerATV.InsertAssignSetting("MailPrefix", 3, "Betreff: ")
        Assert.Equal("INSERT INTO ATV_Bereich_Assign (TypeName,BereichId) VALUES (@name,@bereich)", ds.Statements(0))
        Assert.Equal({"SetDateOnClose", 3}, {Param(ds, 0, "name"), Param(ds, 0, "bereich")})
        Assert.Equal("DELETE FROM ATV_Bereich_Assign WHERE TypeName=@name and BereichId=@bereich", ds.Statements(1))
        Assert.Equal("Betreff: ", Param(ds, 2, "displayname"))
        Assert.False(DBLayerATV.SelectAssignedFillDefaultValues(3))
        count = "2"
        Assert.True(DBLayerATV.SelectAssignedFillDefaultValues(3))
        count = Nothing
        Assert.False(DBLayerATV.SelectAssignedFillDefaultValues(3))
        Assert.EndsWith("where TypeName = 'FillDefaultValues' and BereichId = 3", ds.Statements(5))
    End Sub

    <Fact>
    Public Sub EditMasksAreListedByNameAndSavedAndDeletedById()
        Dim ds As New TestDataSource
        Database.m_DataSource = ds
        DBLayerATV.SelectEdits()
        DBLayerATV.InsertNewEdit()
        DBLayerATV.UpdateEdit(4, "<UserControl/>", "Maske")
        DBLayerATV.DeleteEdit(4)
        Assert.Equal("SELECT ID,Content,GroupID,ISNULL(Name,'Leer') as Name FROM ATV_Edit order by Name", ds.Statements(0))
        Assert.Equal("INSERT INTO ATV_Edit (Content,GroupID,NAME) Values ('','','Neu')", ds.Statements(1))
        Assert.Equal("UPDATE ATV_Edit Set Content=@content,Name=@name WHERE ID=@id", ds.Statements(2))
        Assert.Equal({"<UserControl/>", 4, "Maske"}, {Param(ds, 2, "content"), Param(ds, 2, "id"), Param(ds, 2, "name")})
        Assert.Equal("DELETE FROM ATV_Edit WHERE ID=4", ds.Statements(3))
    End Sub

End Class
