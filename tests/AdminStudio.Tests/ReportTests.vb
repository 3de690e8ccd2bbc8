Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports ISH.BLL.Report

''' <summary>
''' What FBerichte (a WinForms form, not shown here) takes from the project: the embedded report
''' definitions and the Excel templates under reports\Reports_Template.
''' </summary>
Public Class ReportTests

    Private Shared ReadOnly Rdl As XNamespace = "http://schemas.microsoft.com/sqlserver/reporting/2008/01/reportdefinition"

    <Fact>
    Public Sub EachReportDefinitionIsEmbeddedWithTheDataSetAndParameterThatFBerichteHandsIt()
        Dim reports = {("RECHTE_Abteilungsrechte", "FM_RechteABT", False),
                       ("RECHTE_Organisationsrechte", "FM_RechteABT", False),
                       ("RECHTE_Rechte_zu_User", "FM_RECHTE_RECHTE_User2Recht", False),
                       ("RECHTE_Rechtebeschreibungen", "FM_RECHTE_RECHTE_RechteBeschreibung", False),
                       ("RECHTE_Rechte_zu_Abteilung", "FM_RECHTE_RECHTE_Abteilung2Recht", True),
                       ("RECHTE_Rechtegruppen_zu_Abteilung", "FM_RECHTE_RECHTE_Abteilung2Recht", True)}
        For Each r In reports
            Using s = GetType(Database).Assembly.GetManifestResourceStream("AdminStudio." & r.Item1 & ".rdlc")
                Assert.NotNull(s)
                Dim doc = XDocument.Load(s)
                Dim dataSet = doc.Descendants(Rdl + "DataSet").Single()
                Assert.Equal(r.Item2, dataSet.Attribute("Name").Value)
                Assert.Equal(r.Item2, doc.Descendants(Rdl + "DataSetName").Single().Value)
                ' Every field is shown once, and the table shows no field the data set lacks.
                Dim fields = dataSet.Descendants(Rdl + "Field").Select(Function(f) f.Attribute("Name").Value)
                Dim shown = doc.Descendants(Rdl + "Value").Select(Function(v) Regex.Match(v.Value, "^=Fields!(\w+)\.Value$")).
                    Where(Function(m) m.Success).Select(Function(m) m.Groups(1).Value)
                Assert.Equal(fields, shown)
                ' LocalReport.SetParameters fails for a parameter the definition does not declare.
                Assert.Equal(r.Item3, doc.Descendants(Rdl + "ReportParameter").Any(Function(p) p.Attribute("Name").Value = "Abteilung"))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub TheExcelTemplatesTakeTheReportTablesIntoTheirOwnSheets()
        Dim templates = FindTemplates()
        Dim outDir = Path.Combine(Path.GetTempPath(), "AdminStudioReports_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(outDir)
        For Each name In {"Rechteübersicht", "Lizenzauswertung", "Statusauswertung", "DOXGruppenauswertung", "Rechte_Organisation"}
            Dim data As New DataSet
            For Each tableName In If(name = "Rechte_Organisation", {"Rechte-Daten", "Dox-Rechte-Daten"}, {"Rohdaten"})
                Dim t = TestDataSource.Table("Name,PNR", New Object() {"Meier", "7"})
                t.TableName = tableName
                data.Tables.Add(t)
            Next
            Dim outFile = Path.Combine(outDir, name & ".xlsx")
            ' As FBerichte configures them: the organisation report names the template first.
            Dim config = If(name = "Rechte_Organisation",
                            New ExcelReportConfig("IT-Haus Rechte", Path.Combine(templates, name & ".xltx"), outFile),
                            New ExcelReportConfig(name, outFile, Path.Combine(templates, name & ".xltx")) With {.CreateWorksheets = False, .DataStartCell = "A1"})
            Excel.WriteExcel(Nothing, data, config, False)
            Using wb As New ClosedXML.Excel.XLWorkbook(outFile)
                Assert.Equal(data.Tables.Cast(Of DataTable).Select(Function(t) t.TableName), wb.Worksheets.Select(Function(ws) ws.Name))
                Assert.Equal("Meier", wb.Worksheet(1).Cell("A2").GetString())
            End Using
        Next
        Directory.Delete(outDir, True)
    End Sub

    ''' <summary>src\reports\Reports_Template of the checkout the tests run in.</summary>
    Private Shared Function FindTemplates() As String
        Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While dir IsNot Nothing AndAlso Not Directory.Exists(Path.Combine(dir.FullName, "src", "reports", "Reports_Template"))
            dir = dir.Parent
        End While
        Assert.NotNull(dir)
        Return Path.Combine(dir.FullName, "src", "reports", "Reports_Template")
    End Function
End Class
