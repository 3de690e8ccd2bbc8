' Stand-in for the ISH.BLL library (not served by any registry): ISH.BLL.Report writes the tables of a DataSet into
' a real .xlsx workbook (through the ClosedXML package), optionally starting from an Excel template (.xltx).
Imports System.IO
Imports ClosedXML.Excel
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports ISH.XMLStructure

Namespace ISH.BLL.Report

    ''' <summary>What WriteExcel writes where.</summary>
    Public Class ExcelReportConfig

        ''' <summary>The name of the report.</summary>
        Friend ReadOnly Property Name As String
        ''' <summary>The template the workbook starts from; "" for an empty workbook.</summary>
        Friend ReadOnly Property TemplatePath As String = ""

        ''' <summary>The file the workbook is saved to.</summary>
        Public Property OutPutPath As String = ""
        ''' <summary>True: a table without a worksheet of its name gets a new worksheet of its name; False: it goes into the worksheet at its position.</summary>
        Public Property CreateWorksheets As Boolean = True
        ''' <summary>True: the column names are written above the data.</summary>
        Public Property WriteHeaders As Boolean = True
        ''' <summary>The upper left cell of each table (header or first data row).</summary>
        Public Property DataStartCell As String = "A1"

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        ''' <summary>A report with a template and an output file; the path with a template extension (.xltx, .xlt, .xltm) is the template.</summary>
        Public Sub New(name As String, path1 As String, path2 As String)
            Me.Name = name
            If IsTemplate(path1) AndAlso Not IsTemplate(path2) Then
                TemplatePath = path1
                OutPutPath = path2
            Else
                OutPutPath = path1
                TemplatePath = path2
            End If
        End Sub

        Private Shared Function IsTemplate(path As String) As Boolean
            Dim ext As String = IO.Path.GetExtension(If(path, "")).ToLowerInvariant()
            Return ext = ".xltx" OrElse ext = ".xlt" OrElse ext = ".xltm"
        End Function
    End Class

    Public NotInheritable Class Excel

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Writes every table of data into the workbook config.OutPutPath (from config's template when it exists):
        ''' into the worksheet named like the table, else as config.CreateWorksheets says. openWorkbook opens the
        ''' saved file afterwards.
        ''' </summary>
        Public Shared Sub WriteExcel(ds As ISHDataSource, data As DataSet, config As ExcelReportConfig, openWorkbook As Boolean)
            If String.IsNullOrEmpty(config.OutPutPath) Then Throw New ArgumentException("The report " & config.Name & " has no output file.")
            Dim fromTemplate As Boolean = Not String.IsNullOrEmpty(config.TemplatePath) AndAlso File.Exists(config.TemplatePath)
            If fromTemplate Then
                File.Copy(config.TemplatePath, config.OutPutPath, True)
                ' A copied template is still a template document; it becomes a workbook before it is filled.
                Using doc As SpreadsheetDocument = SpreadsheetDocument.Open(config.OutPutPath, True)
                    doc.ChangeDocumentType(SpreadsheetDocumentType.Workbook)
                End Using
            End If

            Using workbook As XLWorkbook = If(fromTemplate, New XLWorkbook(config.OutPutPath), New XLWorkbook())
                Dim position As Integer = 0
                For Each table As DataTable In data.Tables
                    position += 1
                    Dim sheet As IXLWorksheet = Nothing
                    Dim sheetName As String = ExcelCells.SheetName(table.TableName, position)
                    If Not workbook.Worksheets.TryGetWorksheet(sheetName, sheet) Then
                        If Not config.CreateWorksheets AndAlso workbook.Worksheets.Count >= position Then
                            sheet = workbook.Worksheet(position)
                        Else
                            sheet = workbook.Worksheets.Add(sheetName)
                        End If
                    End If
                    ExcelCells.WriteTable(sheet, table, If(String.IsNullOrEmpty(config.DataStartCell), "A1", config.DataStartCell), config.WriteHeaders)
                Next
                If workbook.Worksheets.Count = 0 Then workbook.Worksheets.Add(ExcelCells.SheetName(config.Name, 1))
                If fromTemplate Then workbook.Save() Else workbook.SaveAs(config.OutPutPath)
            End Using

            If openWorkbook Then Process.Start(config.OutPutPath)
        End Sub
    End Class

    ''' <summary>Writing DataTables into ClosedXML worksheets.</summary>
    Friend Module ExcelCells

        ''' <summary>A valid worksheet name (at most 31 characters, none of : \ / ? * [ ]) from the table name.</summary>
        Friend Function SheetName(name As String, position As Integer) As String
            Dim result As String = If(name, "")
            For Each c In ":\/?*[]"
                result = result.Replace(c, "_"c)
            Next
            result = result.Trim("'"c)
            If result.Length > 31 Then result = result.Substring(0, 31)
            If result = "" Then result = "Tabelle" & position
            Return result
        End Function

        ''' <summary>Writes the table (with its column names first when writeHeaders) from the cell startCell on.</summary>
        Friend Sub WriteTable(sheet As IXLWorksheet, table As DataTable, startCell As String, writeHeaders As Boolean)
            Dim start As IXLCell = sheet.Cell(startCell)
            Dim row As Integer = start.Address.RowNumber
            Dim firstColumn As Integer = start.Address.ColumnNumber
            If writeHeaders Then
                For i As Integer = 0 To table.Columns.Count - 1
                    sheet.Cell(row, firstColumn + i).SetValue(table.Columns(i).ColumnName)
                    sheet.Cell(row, firstColumn + i).Style.Font.Bold = True
                Next
                row += 1
            End If
            For Each dataRow As DataRow In table.Rows
                If dataRow.RowState = DataRowState.Deleted Then Continue For
                For i As Integer = 0 To table.Columns.Count - 1
                    SetCell(sheet.Cell(row, firstColumn + i), dataRow(i))
                Next
                row += 1
            Next
        End Sub

        ''' <summary>Puts a database value into a cell: numbers, dates and Booleans as such, text as text, NULL and binary data as an empty cell.</summary>
        Friend Sub SetCell(cell As IXLCell, value As Object)
            If value Is Nothing OrElse TypeOf value Is DBNull OrElse TypeOf value Is Byte() Then Return
            Select Case Type.GetTypeCode(value.GetType())
                Case TypeCode.Boolean
                    cell.SetValue(CBool(value))
                Case TypeCode.DateTime
                    cell.SetValue(CDate(value))
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32,
                     TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    cell.SetValue(Convert.ToDouble(value))
                Case Else
                    cell.SetValue(value.ToString())
            End Select
        End Sub
    End Module
End Namespace
