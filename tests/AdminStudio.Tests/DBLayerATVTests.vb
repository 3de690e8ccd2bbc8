''' <summary>
''' Tests two DataTable helpers of DBLayerATV: UpdateImportID, which rewrites an old id to a new one
''' in the ID column or in a named column of the rows a filter picks, and GetMaxIDFromDatatable,
''' which answers 1 for an empty table.
''' </summary>
Public Class DBLayerATVTests

    <Fact>
    Public Sub UpdateImportIDReplacesTheOldIdOrWhatTheFilterSelects()
        Dim t = TestDataSource.Table("ID,TypeName,AssignedKey", New Object() {"5", "Column", "5"}, New Object() {"6", "Status", "5"})
        DBLayerATV.UpdateImportID(t, 5, 9)
        Assert.Equal("9", t.Rows(0)("ID"))
        DBLayerATV.UpdateImportID(t, 5, 7, "AssignedKey", "TypeName='Column' and AssignedKey='5'")
        Assert.Equal("7", t.Rows(0)("AssignedKey"))
        ' Row 1 also holds AssignedKey 5, but its TypeName is Status, so the filter leaves it
        ' unchanged.
        Assert.Equal("5", t.Rows(1)("AssignedKey"))
    End Sub

    <Fact>
    Public Sub GetMaxIDFromDatatableAnswersOneForAnEmptyTable()
        Dim t As New DataTable
        t.Columns.Add("ID", GetType(Integer))
        Assert.Equal(1, DBLayerATV.GetMaxIDFromDatatable(t))
        t.Rows.Add(45)
        t.Rows.Add(3)
        Assert.Equal(45, DBLayerATV.GetMaxIDFromDatatable(t))
    End Sub
End Class
