''' <summary>
''' The localization texts in dbo.LocalizationResources as the import of an export writes them
''' (DBLayerLokalisierung.Import, run by ImportExportViewModel.OnImport).
''' </summary>
Public Class LocalizationTests

    Private Shared Function Import() As DataSet
        Dim ds As New DataSet
        ' Two rows in German: Known already exists according to UseData, and New does not.
        ds.Tables.Add(TestDataSource.Table("ResourceKey,ResourceLanguage,ResourceValue,IsDeleted",
                                           New Object() {"Journal.Print.Op$Known", "de", "Bekannt", "False"},
                                           New Object() {"Journal.Print.Op$New", "de", "Neu", "False"}))
        ds.Tables(0).TableName = "LocalizationData"
        Return ds
    End Function

    Private Shared Function UseData() As TestDataSource
        ' Only the existence query for the Known key finds a row. Every other query answers empty.
        Return TestDataSource.Use(Function(sql) If(sql.Contains("ResourceKey = 'Journal.Print.Op$Known'"), TestDataSource.Table("ResourceKey", New Object() {"x"}), New DataTable))
    End Function

    <Fact>
    Public Sub ImportInsertsNewKeysAndChangesKnownOnesOnlyWhenOverwriting()
        Dim ds = UseData()
        Assert.True(DBLayerLokalisierung.Import(Import(), False))
        ' Without overwrite, only New is written. The parameter order is value, deleted flag, key,
        ' language.
        Assert.Equal("INSERT INTO dbo.LocalizationResources ([ResourceValue], [IsDeleted], [ResourceKey], [ResourceLanguage]) VALUES (@d0, @d1, @d2, @d3)",
                     ds.Statements.Single(Function(s) Not s.StartsWith("SELECT")))
        ' Index 2 is @d2, which is ResourceKey.
        Assert.Equal("Journal.Print.Op$New", ds.StatementParameters.Last()(2).Value)

        ds = UseData()
        Assert.True(DBLayerLokalisierung.Import(Import(), True))
        ' With overwrite, Known is updated, matched by key and language together.
        Assert.Equal("UPDATE dbo.LocalizationResources SET [ResourceValue] = @d0, [IsDeleted] = @d1 WHERE [ResourceKey] = @w0 AND [ResourceLanguage] = @w1",
                     ds.Statements.First(Function(s) Not s.StartsWith("SELECT")))
    End Sub

    <Fact>
    Public Sub ExistenceIsAskedWithQuotesDoubled()
        Dim ds = UseData()
        ' The empty answer makes the row absent, so the result is False.
        Assert.False(DBLayerLokalisierung.DoesRowExist("Op$it's", "de"))
        Assert.Contains("WHERE ResourceKey = 'Op$it''s' AND ResourceLanguage = 'de'", ds.Statements.Single())
    End Sub

    <Fact>
    Public Sub AFailingRowMakesTheImportReportFailure()
        ' OnImport then rolls the whole import back.
        UseData()
        Dim broken = Import()
        ' Without IsDeleted the rows cannot be written. Import reports False instead of throwing.
        broken.Tables(0).Columns.Remove("IsDeleted")
        Assert.False(DBLayerLokalisierung.Import(broken, True))
    End Sub
End Class
