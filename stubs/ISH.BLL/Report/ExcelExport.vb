' Stand-in for the ISH.BLL library (not served by any registry): ISH.BLL.DatenExport.ExcelExport saves a DataTable
' as an .xlsx workbook (through the ClosedXML package) at a place the user picks.
Imports ClosedXML.Excel
Imports ISH.BLL.Report

Namespace ISH.BLL.DatenExport

    Public Class ExcelExport

        Private ReadOnly m_Table As DataTable

        Public Sub New(table As DataTable)
            m_Table = table
        End Sub

        ''' <summary>Asks for the file and writes the table (with its column names) into it; answers False when the user cancels.</summary>
        Public Function ExportData() As Boolean
            Dim dialog As New Microsoft.Win32.SaveFileDialog With {
                .Filter = "Excel-Arbeitsmappe (*.xlsx)|*.xlsx",
                .DefaultExt = ".xlsx",
                .FileName = If(String.IsNullOrEmpty(m_Table.TableName), "Export", m_Table.TableName) & ".xlsx"}
            If dialog.ShowDialog() <> True Then Return False

            Using workbook As New XLWorkbook()
                Dim sheet As IXLWorksheet = workbook.Worksheets.Add(ExcelCells.SheetName(m_Table.TableName, 1))
                ExcelCells.WriteTable(sheet, m_Table, "A1", True)
                sheet.Columns().AdjustToContents()
                workbook.SaveAs(dialog.FileName)
            End Using
            Return True
        End Function
    End Class
End Namespace
