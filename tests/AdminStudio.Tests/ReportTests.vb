Imports System.Text.RegularExpressions
Imports System.Xml.Linq

''' <summary>
''' What FBerichte (a WinForms form, not shown here) takes from the project: the embedded report
''' definitions.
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
End Class
