' Stand-in for the ISH.BLL library (not served by any registry): FMCommon, small shared helpers (user number lookup,
' pivoting a table, the 14-digit date stamp).
Imports ISH.XMLStructure

Namespace ISH.BLL

    Public NotInheritable Class FMCommon

        Private Sub New()
        End Sub

        ''' <summary>The personnel number (ixUser.PNR) of the user with that Id; "" when there is none.</summary>
        Public Shared Function GetPNRbyUID(ds As ISHDataSource, uid As Integer) As String
            Dim value As Object = ds.GetValue("SELECT PNR FROM ixUser WHERE Id = @id", ds.GetNewParameter("@id", uid))
            Return If(value Is Nothing, "", value.ToString())
        End Function

        ''' <summary>
        ''' Turns the rows of table into one row per rowKey value: the other columns are kept (values of the first row
        ''' of each key), and every distinct value of pivotColumn becomes a column holding that row's valueColumn.
        ''' Nothing gives Nothing.
        ''' </summary>
        Public Shared Function PivotTable(table As DataTable, rowKey As String, pivotColumn As String, valueColumn As String) As DataTable
            If table Is Nothing Then Return Nothing
            Dim result As New DataTable(table.TableName)
            Dim kept As New List(Of DataColumn)
            For Each c As DataColumn In table.Columns
                If c.ColumnName <> pivotColumn AndAlso c.ColumnName <> valueColumn Then
                    kept.Add(c)
                    result.Columns.Add(c.ColumnName, c.DataType)
                End If
            Next
            Dim valueType As Type = table.Columns(valueColumn).DataType

            Dim rowsByKey As New Dictionary(Of Object, DataRow)
            For Each source As DataRow In table.Rows
                If source.RowState = DataRowState.Deleted Then Continue For
                Dim key As Object = source(rowKey)
                Dim target As DataRow = Nothing
                If Not rowsByKey.TryGetValue(key, target) Then
                    target = result.NewRow()
                    For Each c In kept
                        target(c.ColumnName) = source(c)
                    Next
                    result.Rows.Add(target)
                    rowsByKey.Add(key, target)
                End If
                Dim pivotName As String = source(pivotColumn).ToString()
                If pivotName = "" Then Continue For
                If Not result.Columns.Contains(pivotName) Then result.Columns.Add(pivotName, valueType)
                target(pivotName) = source(valueColumn)
            Next
            result.AcceptChanges()
            Return result
        End Function

        ''' <summary>The date as the 14-digit stamp yyyyMMddHHmmss.</summary>
        Public Shared Function ToX14Date(d As Date) As String
            Return d.ToString("yyyyMMddHHmmss", Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace
