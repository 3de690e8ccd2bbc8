' Presents a Windows Forms dialog where the user picks a report, narrows it by department,
' organisation, area or person, and then either renders an embedded RDLC report in a ReportViewer
' or writes an Excel workbook. The constructor stores the data source, a list of preselected user
' IDs and the report folder. Load fills the report list, and the two SelectedIndexChanged handlers
' then fill the dependent selectors in turn. cmdReport_Click builds SQL from the selector text,
' runs it through m_ds.RunQuery and hands the DataTable to the viewer or to the Excel writer.
' Every branch keys on the visible item text, so those strings must stay identical in all
' handlers.
Imports Microsoft.Reporting.WinForms
Imports System.Data.SqlClient
Imports ISH.BLL.Report
Imports ISH.XMLStructure

''' <summary>
''' The form holds only these three fields; which report is chosen and how it is filtered lives in
''' the controls, and their current text drives each query.
''' </summary>
Public Class FBerichte
    ''' <summary>
    ''' Folder of the reports, always ending in a backslash so that "Reports_Template\..." can be
    ''' appended directly. If the constructor fails before this is set, it stays Nothing, and the
    ''' template checks in LoadCombo then look up a relative path.
    ''' </summary>
    Private m_PathReports As String
    ''' <summary>
    ''' Data source shared by every query in this form. Each report runs its SQL through RunQuery
    ''' and uses the returned DataTable, and the Excel exports also pass it on to Excel.WriteExcel.
    ''' </summary>
    Private m_ds As ISHDataSource
    ''' <summary>
    ''' ID list that ReportWeblogin places verbatim inside an SQL IN (...) clause; when it is empty,
    ''' the Weblogin export covers every ixuser row instead.
    ''' </summary>
    Private m_SelUserIDs As String = ""
    ''' <summary>
    ''' The caller supplies the data source and the ID list. Any exception, including one from
    ''' InitializeComponent, is shown as full text in a message box, and the form is still created
    ''' with whatever fields were set by then.
    ''' </summary>
    Public Sub New(ds As ISHDataSource, SelUserIDs As String)
        Try
            InitializeComponent()
            m_ds = ds
            m_SelUserIDs = SelUserIDs
            ' In a debug build the base directory ends in bin\debug\net48\. Removing that part points
            ' at the project folder, so "c:\proj\bin\debug\net48\" becomes "c:\proj\reports\". The
            ' whole path is lowercased, which Windows file lookups ignore.
            Dim b = AppDomain.CurrentDomain.BaseDirectory
            m_PathReports = b.ToLower.Replace("bin\debug\net48\", "")
            ' Appended after the replace, so a build whose base directory has no bin\debug\net48\
            ' part gets reports\ directly under the program folder.
            m_PathReports &= "reports\"
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Filling the list here means that setting SelectedIndex in LoadCombo triggers
    ''' cmbReports_SelectedIndexChanged while the form loads. LoadCombo catches its own errors, so
    ''' this outer handler only sees what escapes from it.
    ''' </summary>
    Private Sub FBerichte_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Call LoadCombo()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Turns any value into text for an SQL string literal by doubling each single quote; for
    ''' example, Haus 'A' becomes Haus ''A'', so the surrounding quotes still close where intended.
    ''' Nothing and DBNull convert to an empty string. Callers must wrap the result in quotes
    ''' themselves.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Adds the fixed entries first. The three template-based Excel reports are added only when
    ''' their .xltx file is found under m_PathReports, and the Weblogin export only when
    ''' RKVView_Weblogin is non-empty. The item text doubles as the report key in every other
    ''' handler.
    ''' </summary>
    Private Sub LoadCombo()
        Try
            ' Placeholder at index 0; the selection handler and cmdReport_Click both treat this
            ' exact text as "nothing chosen".
            cmbReports.Items.Add("Bitte wählen")
            cmbReports.Items.Add("Abteilungszuweisungen")
            cmbReports.Items.Add("Organisationszuweisungen")
            cmbReports.Items.Add("Personenzuweisungen")
            cmbReports.Items.Add("Rechte zu einem User")
            cmbReports.Items.Add("Rechte zu einer Abteilung")
            cmbReports.Items.Add("Rechtegruppen zu einer Abteilung")
            cmbReports.Items.Add("Rechtebeschreibungen")
            cmbReports.Items.Add("Userauswertung")
            cmbReports.Items.Add("Status")
            cmbReports.Items.Add("DOX-Gruppen zu einer Abteilung")

            ' Checked once, when the list is built: a template added after the form opens is not
            ' offered until the form is opened again. The Status and DOX-Gruppen exports also use
            ' templates but are listed unconditionally.
            If IO.File.Exists(m_PathReports & "Reports_Template\Rechte_Organisation.xltx") Then
                cmbReports.Items.Add("Rechte zu einer Organisation")
            End If
            If IO.File.Exists(m_PathReports & "Reports_Template\Rechteübersicht.xltx") Then
                cmbReports.Items.Add("Rechteübersicht")
            End If
            If IO.File.Exists(m_PathReports & "Reports_Template\Lizenzauswertung.xltx") Then
                cmbReports.Items.Add("Lizenzauswertung")
            End If
            ' The entry text is whatever RKVView_Weblogin holds, and both handlers compare against
            ' that same value; an empty value means the Weblogin export is never offered.
            If RKVView_Weblogin <> String.Empty Then
                cmbReports.Items.Add(RKVView_Weblogin)
            End If

            ' Selecting the placeholder raises SelectedIndexChanged, which makes the department
            ' selector visible but loads nothing into it.
            cmbReports.SelectedIndex = 0
        Catch ex As Exception
            MsgBox("Fehler beim Befüllen der Combo." & ex.Message, MsgBoxStyle.Critical)
        End Try

    End Sub
    ''' <summary>
    ''' Reloads the employee selector with the ixuser rows whose dstnrzk equals the department text.
    ''' Each row shows name plus pnr in parentheses, e.g. name Beispiel and pnr 0815 give "Beispiel
    ''' (0815)", and keeps id as the value that is read later through SelectedValue. Under SQL
    ''' Server's default NULL concatenation, a NULL name or pnr gives a NULL ident.
    ''' </summary>
    Private Sub LoadComboPersonen()
        Try

            Dim SQL As String = "select name + ' (' + pnr + ')'as ident,id from ixuser where dstnrzk='" & SqlText(cmbAbteilung.Text) & "' order by ident"
            Dim DT As DataTable = m_ds.RunQuery(SQL)
            ' ValueMember and DisplayMember are set before DataSource, so the binding uses the id
            ' and ident columns from the start.
            cmbMitarbeiter.ValueMember = "id"
            cmbMitarbeiter.DisplayMember = "ident"
            cmbMitarbeiter.DataSource = DT
        Catch
            MsgBox("Fehler beim Laden der Personen")
        End Try
    End Sub

    ''' <summary>
    ''' Reconfigures the department selector for the chosen report: it sets the label, whether free
    ''' text may be typed, and which distinct values fill the list. Binding a new DataSource moves
    ''' the selection, which in turn runs cmbAbteilung_SelectedIndexChanged to show or reload the
    ''' employee selector.
    ''' </summary>
    Private Sub cmbReports_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbReports.SelectedIndexChanged
        Try
            ' Shown again on every change because the Weblogin branch below hides them.
            cmbAbteilung.Visible = True
            lbAbteilung.Visible = True

            If cmbReports.Text <> "Bitte wählen" Then
                ' Clearing the binding first empties the list. Reports with no branch below, such
                ' as Userauswertung or Status, are therefore left with an empty, visible selector
                ' instead of values from the previous report.
                cmbAbteilung.DataSource = Nothing
                If cmbReports.Text = "Abteilungszuweisungen" OrElse cmbReports.Text = "DOX-Gruppen zu einer Abteilung" OrElse cmbReports.Text = "Personenzuweisungen" OrElse
                    cmbReports.Text = "Rechte zu einem User" OrElse cmbReports.Text = "Rechte zu einer Abteilung" OrElse cmbReports.Text = "Rechtegruppen zu einer Abteilung" Then

                    lbAbteilung.Text = "Abteilungsauswahl"
                    ' DropDown allows typing a department that is not in the list; the report
                    ' queries read cmbAbteilung.Text, so typed text is used as it stands.
                    cmbAbteilung.DropDownStyle = Forms.ComboBoxStyle.DropDown
                    Dim SQL As String = "select distinct dstnrzk from ixuser order by dstnrzk"
                    Dim DT As DataTable = m_ds.RunQuery(SQL)
                    cmbAbteilung.ValueMember = "dstnrzk"
                    cmbAbteilung.DisplayMember = "dstnrzk"
                    cmbAbteilung.DataSource = DT

                ElseIf cmbReports.Text = "Rechtebeschreibungen" Then
                    lbAbteilung.Text = "Bereichsauswahl"
                    ' DropDownList restricts the choice to the listed areas plus the "Alle
                    ' Bereiche" row, so the text always matches either an area or that row.
                    cmbAbteilung.DropDownStyle = Forms.ComboBoxStyle.DropDownList
                    Dim SQL As String = "select distinct bereich from T_RECHTEVERWALTUNG_BEREICHE order by bereich"
                    Dim DT As DataTable = m_ds.RunQuery(SQL)
                    ' The all-areas row is built on the query result and inserted at position 0,
                    ' so it is preselected. DataRow lookup by name is case-insensitive when
                    ' unambiguous, so "Bereich" finds the query's "bereich" column.
                    Dim nr As DataRow = DT.NewRow
                    nr("Bereich") = "Alle Bereiche"
                    DT.Rows.InsertAt(nr, 0)

                    cmbAbteilung.ValueMember = "Bereich"
                    cmbAbteilung.DataSource = DT

                ElseIf cmbReports.Text = "Organisationszuweisungen" OrElse cmbReports.Text = "Rechte zu einer Organisation" Then
                    lbAbteilung.Text = "Organisationsauswahl"
                    ' Organisation assignments accept typed text, while organisation rights allow
                    ' only listed values. That second report reads cmbAbteilung.SelectedValue,
                    ' which is set only for a list item.
                    If cmbReports.Text = "Organisationszuweisungen" Then
                        cmbAbteilung.DropDownStyle = Forms.ComboBoxStyle.DropDown
                    Else
                        cmbAbteilung.DropDownStyle = Forms.ComboBoxStyle.DropDownList
                    End If
                    Dim SQL As String = "select distinct organisation from ixuser order by organisation"
                    Dim DT As DataTable = m_ds.RunQuery(SQL)
                    cmbAbteilung.ValueMember = "organisation"
                    cmbAbteilung.DisplayMember = "organisation"
                    cmbAbteilung.DataSource = DT
                ElseIf cmbReports.Text = RKVView_Weblogin Then
                    lbMitarbeiter.Visible = False
                    cmbMitarbeiter.Visible = False
                    cmbAbteilung.Visible = False
                    lbAbteilung.Visible = False
                End If
            End If
        Catch ex As Exception
            MsgBox("Fehler beim Laden der Combobox" & ex.Message, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Runs whenever the department selection moves, including when cmbReports_SelectedIndexChanged
    ''' rebinds the list. The employee selector starts hidden and is shown and reloaded only for the
    ''' two per-person reports; every other report leaves it hidden.
    ''' </summary>
    Private Sub cmbAbteilung_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbAbteilung.SelectedIndexChanged
        Try
            lbMitarbeiter.Visible = False
            cmbMitarbeiter.Visible = False
            If cmbReports.Text = "Personenzuweisungen" OrElse cmbReports.Text = "Rechte zu einem User" Then
                lbMitarbeiter.Visible = True
                cmbMitarbeiter.Visible = True
                ' LoadComboPersonen filters by cmbAbteilung.Text, so it reads the department that
                ' has just been selected.
                Call LoadComboPersonen()
            ElseIf cmbReports.Text = "Abteilungszuweisungen" Then
                lbMitarbeiter.Visible = False
                cmbMitarbeiter.Visible = False
            ElseIf cmbReports.Text = "Rechtebeschreibungen" Then
                lbMitarbeiter.Visible = False
                cmbMitarbeiter.Visible = False
            ElseIf cmbReports.Text = "Organisationszuweisungen" Then
                lbMitarbeiter.Visible = False
                cmbMitarbeiter.Visible = False
            End If
        Catch ex As Exception
            MsgBox("Fehler " & ex.Message, MsgBoxStyle.Critical)
        End Try

    End Sub
    ''' <summary>
    ''' Builds and shows the selected report. A new ReportViewer replaces the panel content on every
    ''' click. RDLC branches fill it with one ReportDataSource and an embedded report, while Excel
    ''' branches leave it empty and write a file; RefreshReport runs at the end in both cases. Any
    ''' exception from SQL, file access or the report aborts the whole click with one message.
    ''' </summary>
    Private Sub cmdReport_Click(sender As Object, e As EventArgs) Handles cmdReport.Click
        Try

            If cmbReports.Text <> "Bitte wählen" Then
                ' Removes the previous viewer so that only the one created below is shown in
                ' Panel1.
                Panel1.Controls.Clear()

                Dim rv As New ReportViewer With {
                    .Dock = Forms.DockStyle.Fill,
                    .Name = "RepView"
                }
                Panel1.Controls.Add(rv)

                ' Clearing the data sources and resetting the viewer gives each branch an empty
                ' LocalReport to configure.
                rv.LocalReport.DataSources.Clear()
                rv.Reset()

                ' Department and organisation assignments share one query that differs only in the
                ' filter column. The result lists each user's IX groups and DOX groups together,
                ' told apart by the Typ column ('IX' or 'DOX').
                If cmbReports.Text = "Abteilungszuweisungen" OrElse cmbReports.Text = "Organisationszuweisungen" Then

                    Dim sqlS As String = ""
                    sqlS &= vbTab & "select gr.id as [ID],gr.Name as [Gruppenname],'IX' as Typ,'' as GROUPTYPE ," & vbNewLine
                    ' userlogin takes up to 16 characters after the first backslash of
                    ' ixuser.[user]. For 'DOMAIN\jdoe' the backslash is at position 7, so the
                    ' substring starts at 8 and yields 'jdoe'. With no backslash, CHARINDEX
                    ' returns 0 and the value is taken from its start.
                    sqlS &= "ixUser.name as ident,ixUser.email,ixuser.pnr,ixUser.DSTNRZK as abteilung,organisation,lastlogin, SUBSTRING(ixuser.[user], charindex('\',ixuser.[user])+1,16) as userlogin,ixUser.id" & vbNewLine
                    sqlS &= vbTab & "from ixXTab as Xtab" & vbNewLine
                    sqlS &= "left join ixGroup as gr on gr.Id=Xtab.Id2" & vbNewLine
                    sqlS &= " left join ixUser on ixUser.Id = Xtab.id1" & vbNewLine
                    ' Only the two report names that reach this branch are tested, so exactly one
                    ' WHERE line is always emitted, and the 'and' conditions appended next attach
                    ' to it.
                    If cmbReports.Text = "Abteilungszuweisungen" Then
                        sqlS &= "where Xtab.Id1 in  (select id from ixuser where DSTNRZK = '" & SqlText(cmbAbteilung.Text) & "')" & vbNewLine
                    ElseIf cmbReports.Text = "Organisationszuweisungen" Then
                        sqlS &= "where Xtab.Id1 in  (select id from ixuser where Organisation = '" & SqlText(cmbAbteilung.Text) & "')" & vbNewLine
                    End If

                    ' IX groups count only when the first two letters of their name are one of the
                    ' listed prefixes. XId = 1 selects the ixXTab rows that join a user (Id1) to a
                    ' group (Id2), and Status = 10 keeps only users with that status.
                    sqlS &= "and LEFT(gr.Name,2) in ('LG','KG','OG','CG','SG')and Xtab.XId=1  and gr.Id is not null and ixUser.Status = 10" & vbNewLine
                    sqlS &= "" & vbNewLine
                    ' UNION ALL keeps both halves unchanged. The result's column names come from
                    ' the first SELECT, so the second must keep the same twelve columns in the
                    ' same order.
                    sqlS &= "UNION ALL" & vbNewLine
                    ' GROUPTYPE is turned into a label: 1 gives 'Kombinierte Gruppe', 2 gives
                    ' 'HID-Gruppe', and any other value an empty string.
                    sqlS &= "SELECT distinct gr.ID, gr.NAME as [Gruppenname], 'DOX' as Typ,(CASE GROUPTYPE WHEN 1 THEN 'Kombinierte Gruppe' WHEN 2 THEN 'HID-Gruppe' ELSE '' END) as GROUPTYPE" & vbNewLine
                    sqlS &= " ,ixUser.name,ixUser.email,ixuser.pnr,ixUser.DSTNRZK,organisation,lastlogin, SUBSTRING(ixuser.[user], charindex('\',ixuser.[user])+1,16) as userlogin,sec.Id1" & vbNewLine
                    sqlS &= "from ISH_DOX.SEC_ASSIGN as sec" & vbNewLine
                    sqlS &= "LEFT JOIN ISH_DOX.GROUPS as gr on gr.Id=sec.Id2" & vbNewLine
                    sqlS &= " left join ixUser on ixUser.Id = sec.id1" & vbNewLine
                    If cmbReports.Text = "Abteilungszuweisungen" Then
                        sqlS &= "WHERE sec.Id1 in  (select id from ixuser where DSTNRZK = '" & SqlText(cmbAbteilung.Text) & "')" & vbNewLine
                    ElseIf cmbReports.Text = "Organisationszuweisungen" Then
                        sqlS &= "WHERE sec.Id1 in  (select id from ixuser where Organisation = '" & SqlText(cmbAbteilung.Text) & "')" & vbNewLine
                    End If
                    sqlS &= "   AND sec.XID=1  and gr.Id is not null and ixUser.Status = 10" & vbNewLine

                    Dim DT As DataTable = m_ds.RunQuery(sqlS)
                    ' The name given to ReportDataSource must match the dataset name inside the
                    ' .rdlc, or the report has no data to bind; both assignment reports use this
                    ' name.
                    Dim datasource As New ReportDataSource("FM_RechteABT", DT)
                    rv.LocalReport.DataSources.Add(datasource)
                    If cmbReports.Text = "Abteilungszuweisungen" Then
                        ' The string must equal the manifest name of the embedded .rdlc (the
                        ' AdminStudio prefix plus the file name), so renaming a report file means
                        ' changing it here.
                        rv.LocalReport.ReportEmbeddedResource = "AdminStudio.RECHTE_Abteilungsrechte.rdlc"
                    ElseIf cmbReports.Text = "Organisationszuweisungen" Then
                        rv.LocalReport.ReportEmbeddedResource = "AdminStudio.RECHTE_Organisationsrechte.rdlc"
                    End If
                    rv.LocalReport.EnableExternalImages = True
                ElseIf cmbReports.Text = "Personenzuweisungen" Then
                    Dim sqlS As String = ""
                    sqlS &= "select ixgroup.id, ixgroup.name as gruppenname,  'IX' as Typ,'' as GROUPTYPE,ixUser.Name as ident, ixUser.Email,ixUser.PNR,dstnrzk as abteilung" & vbNewLine
                    sqlS &= ",organisation,lastlogin, SUBSTRING(ixuser.[user], charindex('\',ixuser.[user])+1,16) as userlogin,ixUser.id" & vbNewLine
                    sqlS &= " from ixxtab " & vbNewLine
                    sqlS &= " left join ixgroup on ixxtab.id2 = ixgroup.id " & vbNewLine
                    sqlS &= " left join ixUser on ixUser.Id = ixXTab.id1" & vbNewLine
                    sqlS &= " where xid = 1 and ixuser.status=10 and ixuser.id='" & SqlText(cmbMitarbeiter.SelectedValue) & "'" & vbNewLine
                    sqlS &= " " & vbNewLine
                    ' Plain UNION removes rows that are identical in both halves, unlike the UNION
                    ' ALL of the department query.
                    sqlS &= " union" & vbNewLine
                    sqlS &= " SELECT distinct gr.ID, gr.NAME as [Gruppenname], 'DOX' as Typ,(CASE GROUPTYPE WHEN 1 THEN 'Kombinierte Gruppe' WHEN 2 THEN 'HID-Gruppe' ELSE '' END) as GROUPTYPE " & vbNewLine
                    sqlS &= " ,ixUser.name,ixUser.email,ixuser.pnr,ixUser.DSTNRZK,organisation,lastlogin, SUBSTRING(ixuser.[user], charindex('\',ixuser.[user])+1,16) as userlogin,sec.Id1" & vbNewLine
                    sqlS &= "from ISH_DOX.SEC_ASSIGN as sec" & vbNewLine
                    sqlS &= "LEFT JOIN ISH_DOX.GROUPS as gr on gr.Id=sec.Id2" & vbNewLine
                    sqlS &= " left join ixUser on ixUser.Id = sec.id1" & vbNewLine
                    sqlS &= "WHERE sec.Id1 = '" & SqlText(cmbMitarbeiter.SelectedValue) & "'  AND sec.XID=1  and gr.Id is not null and ixUser.Status = 10" & vbNewLine
                    sqlS &= " order by dstnrzk,ixgroup.name"
                    Dim DT As DataTable = m_ds.RunQuery(sqlS)
                    Dim datasource As New ReportDataSource("FM_RechteABT", DT)
                    rv.LocalReport.DataSources.Add(datasource)
                    rv.LocalReport.ReportEmbeddedResource = "AdminStudio.RECHTE_Abteilungsrechte.rdlc"
                    rv.LocalReport.EnableExternalImages = True
                ElseIf cmbReports.Text = "Rechte zu einem User" Then
                    Dim sqlS As String = ""
                    sqlS &= "select distinct ri.Description as [Recht]" & vbNewLine
                    sqlS &= ",ixGroup.Name as Gruppenname,ixUser.Name as Username,ri.id as RechteID " & vbNewLine
                    sqlS &= "from ixXTab as Xtab" & vbNewLine
                    sqlS &= " left join ixXTab as xtab2 on xtab2.Id1=Xtab.Id2" & vbNewLine
                    sqlS &= " left join t_rkvvsecpolicy as ri on ri.id=xtab2.id2" & vbNewLine
                    sqlS &= " left join ixgroup on Xtab.id2 = ixgroup.id " & vbNewLine
                    sqlS &= " left join ixUser on ixUser.Id = xtab.id1" & vbNewLine
                    sqlS &= " where xtab2.XId=9 and xtab.id1='" & SqlText(cmbMitarbeiter.SelectedValue) & "'" & vbNewLine
                    sqlS &= " and Xtab.XId=1 and ixUser.Status = 10 order by ri.Description" & vbNewLine
                    Dim DT As DataTable = m_ds.RunQuery(sqlS)
                    Dim datasource As New ReportDataSource("FM_RECHTE_RECHTE_User2Recht", DT)
                    rv.LocalReport.DataSources.Add(datasource)
                    rv.LocalReport.ReportEmbeddedResource = "AdminStudio.RECHTE_Rechte_zu_User.rdlc"
                    rv.LocalReport.EnableExternalImages = True

                ElseIf cmbReports.Text = "Rechtebeschreibungen" Then
                    ' Lists each right with its read/write flags, group level and attached
                    ' functions, ordered by area and then group level.
                    Dim sqlS As String = ""
                    sqlS &= "select  " & vbNewLine
                    sqlS &= "bereich.id,bereich,recht.providedname,recht.rechtename,recht.lesen,recht.schreiben,recht.grplevel,funk.funktion" & vbNewLine
                    sqlS &= "from T_RECHTEVERWALTUNG_RECHTEFUNKTION funk" & vbNewLine
                    sqlS &= "left join T_RECHTEVERWALTUNG_RECHTE recht on funk.rechteid=recht.autoid" & vbNewLine
                    sqlS &= "left join T_RECHTEVERWALTUNG_BEREICHE bereich on bereich.id = recht.bereichsid" & vbNewLine
                    ' "Alle Bereiche" is the row that cmbReports_SelectedIndexChanged inserted at
                    ' index 0. Selecting it leaves out the WHERE clause, so every area is listed.
                    If cmbAbteilung.Text <> "Alle Bereiche" Then
                        sqlS &= "where bereich.bereich='" & SqlText(cmbAbteilung.Text) & "'" & vbNewLine
                    End If
                    sqlS &= " order by bereich.bereich,recht.grplevel"
                    Dim DT As DataTable = m_ds.RunQuery(sqlS)
                    Dim datasource As New ReportDataSource("FM_RECHTE_RECHTE_RechteBeschreibung", DT)
                    rv.LocalReport.DataSources.Add(datasource)
                    rv.LocalReport.ReportEmbeddedResource = "AdminStudio.RECHTE_Rechtebeschreibungen.rdlc"
                    rv.LocalReport.EnableExternalImages = True
                ElseIf cmbReports.Text = "Userauswertung" Then
                    Dim DlgSaveFile As New Forms.FolderBrowserDialog
                    Dim PfadDatei As String
                    Dim blOK As Boolean = True
                    If DlgSaveFile.ShowDialog = Windows.Forms.DialogResult.OK Then
                        PfadDatei = DlgSaveFile.SelectedPath & "\Userauswertung " & Today.ToString("yyyyMMdd") & ".xlsx"

                        ' Declining the overwrite keeps the old file and skips the export; the
                        ' Else branch further down then offers to open the existing file.
                        If IO.File.Exists(PfadDatei) Then
                            If MsgBox("Achtung! Datei existiert bereits im Zielort, das Überschreiben kann zu Datenverlust führen. Datei überschreiben?", MsgBoxStyle.Exclamation + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                                IO.File.Delete(PfadDatei)
                            Else
                                blOK = False
                            End If
                        End If

                        If blOK Then

                            Dim SQL As String
                            SQL = ""
                            SQL &= "select " & vbNewLine
                            ' The main SELECT takes the ixuser columns plus one aggregate from
                            ' each derived table joined below. All those joins are LEFT JOINs on
                            ' the user id, so a user without matches keeps the row with NULL in
                            ' that column rather than 0.
                            SQL &= "us.Id,us.[User],RZ,Name,us.PNR,rtrim(ltrim(us.DSTNRZK)) as DSTNRZK,Email,Organisation,ixFMS,Workstation,Notebook,[IT-Koordinator],LastLogin,Remind," & vbNewLine
                            SQL &= "[Status],[LizenzType]," & vbNewLine
                            ' PasswordSet is 1 when a password is stored and 0 when it is NULL or
                            ' empty; the conversion to bit makes it arrive as a Boolean column.
                            SQL &= "convert(bit,case when isnull(us.password,'')='' then 0 else 1 end) as PasswordSet, us.Mandant_ID, us.Aktenzahl, " & vbNewLine
                            SQL &= "GroupGes.GroupsGes, RightsGes.RightsGes, RightsWrite.RightsWrite, RightsRead.RightsRead, LiegGes.LiegGes, PYL.AvgLoginsPerMonthPastYear as AvgLoginsPerMonthPastYear, PFYL.AvgLoginsPerMonthPastYear as AvgLoginsPerMonthLastFullYear," & vbNewLine
                            SQL &= "LoginsWithinPast30Days.cnt as LoginsPast30Days," & vbNewLine
                            SQL &= "GrpLevel100Count.GrpLevelCount as GrpLevel100Count, GrpLevel500Count.GrpLevelCount as GrpLevel500Count, GrpLevelOtherCount.GrpLevelCount as GrpLevelOtherCount " & vbNewLine
                            SQL &= "" & vbNewLine
                            SQL &= "from ixuser as us" & vbNewLine
                            SQL &= "" & vbNewLine
                            SQL &= "left join " & vbNewLine
                            SQL &= "(" & vbNewLine
                            ' GroupsGes counts the user's XId 1 rows in ixXTab, that is, the
                            ' number of the user's group assignments.
                            SQL &= "	select ID1, COUNT(*) as GroupsGes fROM dbo.ixXTab where XId = '1' group by Id1" & vbNewLine
                            SQL &= ") as GroupGes on GroupGes.Id1 = us.Id" & vbNewLine
                            SQL &= "" & vbNewLine
                            SQL &= "left join " & vbNewLine
                            SQL &= "(" & vbNewLine
                            ' Each rights count follows the same pattern: user-to-group rows (xid
                            ' 1) are joined to group-to-right rows (xid 9) and to T_RKVVSecPolicy,
                            ' then grouped by user. COUNT(ri.ID) counts paths, so a right granted
                            ' through two groups adds 2.
                            SQL &= "	select xusgr.UserID, COUNT(ri.ID) RightsWrite" & vbNewLine
                            SQL &= "	from " & vbNewLine
                            SQL &= "	(" & vbNewLine
                            SQL &= "		select Id1 UserID, Id2 GroupID from ixXTab where xid = 1" & vbNewLine
                            SQL &= "	) xusgr" & vbNewLine
                            SQL &= "	inner join (select Id1 GroupID, Id2 RightID from ixXTab where xid = 9) xgrri on xusgr.GroupID = xgrri.GroupID" & vbNewLine
                            SQL &= "	inner join T_RKVVSecPolicy ri on xgrri.RightID = ri.ID" & vbNewLine
                            ' RightsWrite keeps only rights whose AllowWrite is non-zero;
                            ' RightsRead below does the same with AllowRead, and RightsGes counts
                            ' all rights with no flag filter.
                            SQL &= "	where ri.AllowWrite <> 0 " & vbNewLine
                            SQL &= "	group by xusgr.UserID" & vbNewLine
                            SQL &= ") as RightsWrite on RightsWrite.UserID = us.Id" & vbNewLine
                            SQL &= "" & vbNewLine
                            SQL &= "left join " & vbNewLine
                            SQL &= "(" & vbNewLine
                            SQL &= "	select xusgr.UserID, COUNT(ri.ID) RightsRead" & vbNewLine
                            SQL &= "	from " & vbNewLine
                            SQL &= "	(" & vbNewLine
                            SQL &= "		select Id1 UserID, Id2 GroupID from ixXTab where xid = 1" & vbNewLine
                            SQL &= "	) xusgr" & vbNewLine
                            SQL &= "	inner join (select Id1 GroupID, Id2 RightID from ixXTab where xid = 9) xgrri on xusgr.GroupID = xgrri.GroupID" & vbNewLine
                            SQL &= "	inner join T_RKVVSecPolicy ri on xgrri.RightID = ri.ID" & vbNewLine
                            SQL &= "	where ri.AllowRead <> 0 " & vbNewLine
                            SQL &= "	group by xusgr.UserID" & vbNewLine
                            SQL &= ") as RightsRead on RightsRead.UserID = us.Id" & vbNewLine
                            SQL &= "" & vbNewLine
                            SQL &= "left join " & vbNewLine
                            SQL &= "(" & vbNewLine
                            SQL &= "	select xusgr.UserID, COUNT(ri.ID) RightsGes" & vbNewLine
                            SQL &= "	from " & vbNewLine
                            SQL &= "	(" & vbNewLine
                            SQL &= "		select Id1 UserID, Id2 GroupID from ixXTab where xid = 1" & vbNewLine
                            SQL &= "	) xusgr" & vbNewLine
                            SQL &= "	inner join (select Id1 GroupID, Id2 RightID from ixXTab where xid = 9) xgrri on xusgr.GroupID = xgrri.GroupID" & vbNewLine
                            SQL &= "	inner join T_RKVVSecPolicy ri on xgrri.RightID = ri.ID" & vbNewLine
                            SQL &= "	group by xusgr.UserID" & vbNewLine
                            SQL &= ") as RightsGes on RightsGes.UserID = us.Id" & vbNewLine
                            SQL &= "" & vbNewLine
                            SQL &= "left join " & vbNewLine
                            SQL &= "(" & vbNewLine
                            SQL &= "	select xusgr.UserID, COUNT(fms.ID) LiegGes" & vbNewLine
                            SQL &= "	from " & vbNewLine
                            SQL &= "	(" & vbNewLine
                            SQL &= "		select Id1 UserID, Id2 GroupID from ixXTab where xid = 1" & vbNewLine
                            SQL &= "	) xusgr" & vbNewLine
                            ' For LiegGes the xid 4 rows are read the other way round: Id2 is the
                            ' group and Id1 the fmsProject id. Only projects with ClassId 2 are
                            ' counted.
                            SQL &= "	inner join (select Id2 GroupID, Id1 FMSID from ixXTab where xid = 4) xgrfms on xusgr.GroupID = xgrfms.GroupID" & vbNewLine
                            SQL &= "	inner join fmsProject fms on xgrfms.FMSID = fms.id" & vbNewLine
                            SQL &= "	where fms.ClassId=2" & vbNewLine
                            SQL &= "	group by xusgr.UserID" & vbNewLine
                            SQL &= ") as LiegGes on LiegGes.UserID = us.Id" & vbNewLine
                            SQL &= "" & vbNewLine
                            SQL &= "LEFT JOIN" & vbNewLine
                            SQL &= "(" & vbNewLine
                            SQL &= "	SELECT" & vbNewLine
                            SQL &= "	PastYearLogs.[User] as [User], PastYearLogs.AvgLoginsPerMonthPastYear as AvgLoginsPerMonthPastYear" & vbNewLine
                            SQL &= "	FROM" & vbNewLine
                            SQL &= "	(" & vbNewLine
                            SQL &= "		SELECT" & vbNewLine
                            ' COUNT(*)/12 is integer division in SQL Server, so 30 logins in the
                            ' period give 2 per month and 11 logins give 0.
                            SQL &= "		abc.uid as [User], COUNT(*)/12 AS AvgLoginsPerMonthPastYear" & vbNewLine
                            SQL &= "		FROM" & vbNewLine
                            SQL &= "		(" & vbNewLine
                            SQL &= "			SELECT" & vbNewLine
                            SQL &= "			*" & vbNewLine
                            SQL &= "			FROM Q_FM_LOG" & vbNewLine
                            SQL &= "			WHERE" & vbNewLine
                            SQL &= "			msg = 'Login' AND" & vbNewLine
                            ' PYL covers a rolling window, from exactly one year before the
                            ' current server time up to now.
                            SQL &= "			Date >= DATEADD(YEAR,-1,GETDATE()) AND" & vbNewLine
                            SQL &= "			Date < GETDATE()" & vbNewLine
                            SQL &= "		) abc" & vbNewLine
                            SQL &= "		GROUP BY abc.uid" & vbNewLine
                            SQL &= "	) PastYearLogs" & vbNewLine
                            SQL &= ") PYL on us.Id = PYL.[User]" & vbNewLine
                            SQL &= "" & vbNewLine
                            SQL &= "LEFT JOIN" & vbNewLine
                            SQL &= "(" & vbNewLine
                            SQL &= "	SELECT" & vbNewLine
                            SQL &= "	PastYearLogs.[User] as [User], PastYearLogs.AvgLoginsPerMonthPastYear as AvgLoginsPerMonthPastYear" & vbNewLine
                            SQL &= "	FROM" & vbNewLine
                            SQL &= "	(" & vbNewLine
                            SQL &= "		SELECT" & vbNewLine
                            SQL &= "		abc.uid as [User], COUNT(*)/12 AS AvgLoginsPerMonthPastYear" & vbNewLine
                            SQL &= "		FROM" & vbNewLine
                            SQL &= "		(" & vbNewLine
                            SQL &= "			SELECT" & vbNewLine
                            SQL &= "			*" & vbNewLine
                            SQL &= "			FROM Q_FM_LOG" & vbNewLine
                            SQL &= "			WHERE" & vbNewLine
                            SQL &= "			msg = 'Login' AND" & vbNewLine
                            ' PFYL covers the previous calendar year, from 1 January of last year
                            ' up to, but not including, 1 January of the current year.
                            SQL &= "			Date >= DATEFROMPARTS(YEAR(DATEADD(year,-1,GETDATE())),1,1) AND" & vbNewLine
                            SQL &= "			Date < DATEFROMPARTS(YEAR(GETDATE()),1,1)" & vbNewLine
                            SQL &= "		) abc" & vbNewLine
                            SQL &= "		GROUP BY abc.uid" & vbNewLine
                            SQL &= "	) PastYearLogs" & vbNewLine
                            SQL &= ") PFYL on us.Id = PFYL.[User]" & vbNewLine
                            SQL &= "" & vbNewLine
                            SQL &= "LEFT JOIN" & vbNewLine
                            SQL &= "(" & vbNewLine
                            SQL &= "	SELECT COUNT(id) as cnt,uid" & vbNewLine
                            SQL &= "	FROM Q_FM_LOG" & vbNewLine
                            ' Counts log rows with msg 'Login' that are newer than 30 days before
                            ' now, matched to the user by uid.
                            SQL &= "	WHERE Date <= GETDATE()" & vbNewLine
                            SQL &= "	AND Date > DATEADD(DAY,-30,GETDATE())" & vbNewLine
                            SQL &= "	AND msg = 'Login'" & vbNewLine
                            SQL &= "	group by uid" & vbNewLine
                            SQL &= ") LoginsWithinPast30Days on us.id = LoginsWithinPast30Days.uid" & vbNewLine
                            SQL &= "" & vbNewLine
                            SQL &= "left join " & vbNewLine
                            SQL &= "(" & vbNewLine
                            SQL &= "	select xusgr.UserID, COUNT(ri.ID) GrpLevelCount" & vbNewLine
                            SQL &= "	from " & vbNewLine
                            SQL &= "	(" & vbNewLine
                            SQL &= "		select Id1 UserID, Id2 GroupID from ixXTab where xid = 1" & vbNewLine
                            SQL &= "	) xusgr" & vbNewLine
                            SQL &= "	inner join (select Id1 GroupID, Id2 RightID from ixXTab where xid = 9) xgrri on xusgr.GroupID = xgrri.GroupID" & vbNewLine
                            SQL &= "	inner join T_RKVVSecPolicy ri on xgrri.RightID = ri.ID" & vbNewLine
                            ' Rights are split by GroupLevel into 500, 100 and all other values. A
                            ' right whose GroupLevel is NULL fails both <> tests further down and
                            ' so falls into none of the three counts.
                            SQL &= "	where ri.GroupLevel = 500" & vbNewLine
                            SQL &= "	group by xusgr.UserID" & vbNewLine
                            SQL &= ") as GrpLevel500Count on GrpLevel500Count.UserID = us.Id" & vbNewLine
                            SQL &= "" & vbNewLine
                            SQL &= "left join " & vbNewLine
                            SQL &= "(" & vbNewLine
                            SQL &= "	select xusgr.UserID, COUNT(ri.ID) GrpLevelCount" & vbNewLine
                            SQL &= "	from " & vbNewLine
                            SQL &= "	(" & vbNewLine
                            SQL &= "		select Id1 UserID, Id2 GroupID from ixXTab where xid = 1" & vbNewLine
                            SQL &= "	) xusgr" & vbNewLine
                            SQL &= "	inner join (select Id1 GroupID, Id2 RightID from ixXTab where xid = 9) xgrri on xusgr.GroupID = xgrri.GroupID" & vbNewLine
                            SQL &= "	inner join T_RKVVSecPolicy ri on xgrri.RightID = ri.ID" & vbNewLine
                            SQL &= "	where ri.GroupLevel = 100" & vbNewLine
                            SQL &= "	group by xusgr.UserID" & vbNewLine
                            SQL &= ") as GrpLevel100Count on GrpLevel100Count.UserID = us.Id" & vbNewLine
                            SQL &= "" & vbNewLine
                            SQL &= "left join " & vbNewLine
                            SQL &= "(" & vbNewLine
                            SQL &= "	select xusgr.UserID, COUNT(ri.ID) GrpLevelCount" & vbNewLine
                            SQL &= "	from " & vbNewLine
                            SQL &= "	(" & vbNewLine
                            SQL &= "		select Id1 UserID, Id2 GroupID from ixXTab where xid = 1" & vbNewLine
                            SQL &= "	) xusgr" & vbNewLine
                            SQL &= "	inner join (select Id1 GroupID, Id2 RightID from ixXTab where xid = 9) xgrri on xusgr.GroupID = xgrri.GroupID" & vbNewLine
                            SQL &= "	inner join T_RKVVSecPolicy ri on xgrri.RightID = ri.ID" & vbNewLine
                            SQL &= "	where ri.GroupLevel <> 100 and" & vbNewLine
                            SQL &= "	ri.GroupLevel <> 500" & vbNewLine
                            SQL &= "	group by xusgr.UserID" & vbNewLine
                            SQL &= ") as GrpLevelOtherCount on GrpLevelOtherCount.UserID = us.Id" & vbNewLine
                            SQL &= "" & vbNewLine
                            SQL &= "order by Name" & vbNewLine

                            ' ToTable(False, ...) projects the 13 listed columns, in this order,
                            ' into a new table and keeps duplicate rows. The names must match the
                            ' SQL aliases, and the renames below turn them into German sheet
                            ' headers.
                            Dim xDataTable As DataTable = m_ds.RunQuery(SQL).DefaultView.ToTable(False, "User", "Name", "PNR", "DSTNRZK", "LizenzType", "RightsRead", "RightsWrite", "AvgLoginsPerMonthLastFullYear", "LoginsPast30Days", "GrpLevel100Count", "GrpLevel500Count", "GrpLevelOtherCount", "AvgLoginsPerMonthPastYear")
                            xDataTable.Columns("DSTNRZK").ColumnName = "Dienststelle"
                            xDataTable.Columns("LizenzType").ColumnName = "Lizenz"
                            xDataTable.Columns("RightsRead").ColumnName = "Leserechte"
                            xDataTable.Columns("RightsWrite").ColumnName = "Schreibrechte"
                            ' The header names the year before the current local year, which is
                            ' the calendar year that PFYL measures.
                            xDataTable.Columns("AvgLoginsPerMonthLastFullYear").ColumnName = "Durchschnittslogins pro Monat im letzten vollen Jahr (" & Now.AddYears(-1).Year.ToString & ")"
                            xDataTable.Columns("LoginsPast30Days").ColumnName = "Logins letzte 30 Tage"
                            xDataTable.Columns("GrpLevel100Count").ColumnName = "Gruppenlvl Anzahl 100"
                            xDataTable.Columns("GrpLevel500Count").ColumnName = "Gruppenlvl Anzahl 500"
                            xDataTable.Columns("GrpLevelOtherCount").ColumnName = "Gruppenlvl Anzahl Sonstige"
                            xDataTable.Columns("AvgLoginsPerMonthPastYear").ColumnName = "Durchschnittslogins pro Monat in den letzten 365 Tagen"

                            xDataTable.TableName = "Userauswertung"

                            Dim xDataset As New DataSet
                            xDataset.Tables.Add(xDataTable)

                            ' Only a name is passed to the constructor here; the output path
                            ' follows as a property, and CreateWorksheets is on, unlike the
                            ' template-based exports further down.
                            Dim xConfig As New ExcelReportConfig("Userauswertung")

                            xConfig.OutPutPath = PfadDatei
                            xConfig.CreateWorksheets = True
                            xConfig.WriteHeaders = True
                            xConfig.DataStartCell = "A1"
                            Excel.WriteExcel(m_ds, xDataset, xConfig, False)

                            ' Success is judged only by whether the file exists after WriteExcel;
                            ' if it is missing, no message is shown.
                            If IO.File.Exists(PfadDatei) Then
                                If MsgBox("Bericht wurde erfolgreich erstellt. Wollen Sie die Datei öffnen?", MsgBoxStyle.YesNo + MsgBoxStyle.Information) = MsgBoxResult.Yes Then
                                    Process.Start(PfadDatei)
                                End If
                            End If
                        Else
                            ' PfadDatei still holds the path of the file that was kept, so the
                            ' user can open that existing version.
                            If MsgBox("Erstellen des Berichtes abgebrochen. Wollen Sie die bereits bestehende Datei öffnen?", MsgBoxStyle.YesNo + MsgBoxStyle.Information) = MsgBoxResult.Yes Then
                                Process.Start(PfadDatei)
                            End If
                        End If
                    End If
                ElseIf cmbReports.Text = "Rechte zu einer Abteilung" Then
                    Dim sqlS As String = ""
                    sqlS &= "select distinct ri.Description as [Recht]" & vbNewLine
                    ' The department text is echoed back as a constant dstnrzk column, so every
                    ' row carries the selected department while the filtering happens in the
                    ' subquery.
                    sqlS &= ",ixGroup.Name as Gruppenname,ixUser.Name as Username,ixuser.Id as UserId,ixUser.PNR,ri.id as RechteID,'" & SqlText(cmbAbteilung.Text) & "' as dstnrzk, ixGroup.Id as GruppenID" & vbNewLine
                    sqlS &= "from ixXTab as Xtab" & vbNewLine
                    sqlS &= " left join ixXTab as xtab2 on xtab2.Id1=Xtab.Id2" & vbNewLine
                    sqlS &= " left join t_rkvvsecpolicy as ri on ri.id=xtab2.id2" & vbNewLine
                    sqlS &= " left join ixgroup on Xtab.id2 = ixgroup.id " & vbNewLine
                    sqlS &= " left join ixUser on ixUser.Id = xtab.id1" & vbNewLine
                    sqlS &= " where xtab2.XId=9 and xtab.id1 in (" & vbNewLine
                    sqlS &= "select id from ixuser where dstnrzk='" & SqlText(cmbAbteilung.Text) & "'" & vbNewLine
                    sqlS &= ")" & vbNewLine
                    sqlS &= " and Xtab.XId=1 and ixUser.Status = 10 order by ri.Description" & vbNewLine
                    Dim DT As DataTable = m_ds.RunQuery(sqlS)
                    Dim datasource As New ReportDataSource("FM_RECHTE_RECHTE_Abteilung2Recht", DT)
                    rv.LocalReport.DataSources.Add(datasource)
                    rv.LocalReport.ReportEmbeddedResource = "AdminStudio.RECHTE_Rechte_zu_Abteilung.rdlc"
                    rv.LocalReport.EnableExternalImages = True
                    ' SetParameters needs a parameter named Abteilung declared in the .rdlc; it
                    ' receives the selected department text.
                    rv.LocalReport.SetParameters(New ReportParameter("Abteilung", cmbAbteilung.Text))
                ElseIf cmbReports.Text = "Rechtegruppen zu einer Abteilung" Then
                    ' Runs the same query and data source name as the department rights report
                    ' above; only the embedded layout differs.
                    Dim sqlS As String = ""
                    sqlS &= "select distinct ri.Description as [Recht]" & vbNewLine
                    sqlS &= ",ixGroup.Name as Gruppenname,ixUser.Name as Username,ixuser.Id as UserId,ixUser.PNR,ri.id as RechteID,'" & SqlText(cmbAbteilung.Text) & "' as dstnrzk, ixGroup.Id as GruppenID" & vbNewLine
                    sqlS &= "from ixXTab as Xtab" & vbNewLine
                    sqlS &= " left join ixXTab as xtab2 on xtab2.Id1=Xtab.Id2" & vbNewLine
                    sqlS &= " left join t_rkvvsecpolicy as ri on ri.id=xtab2.id2" & vbNewLine
                    sqlS &= " left join ixgroup on Xtab.id2 = ixgroup.id " & vbNewLine
                    sqlS &= " left join ixUser on ixUser.Id = xtab.id1" & vbNewLine
                    sqlS &= " where xtab2.XId=9 and xtab.id1 in (" & vbNewLine
                    sqlS &= "select id from ixuser where dstnrzk='" & SqlText(cmbAbteilung.Text) & "'" & vbNewLine
                    sqlS &= ")" & vbNewLine
                    sqlS &= " and Xtab.XId=1 and ixUser.Status = 10 order by ri.Description" & vbNewLine
                    Dim DT As DataTable = m_ds.RunQuery(sqlS)
                    Dim datasource As New ReportDataSource("FM_RECHTE_RECHTE_Abteilung2Recht", DT)
                    rv.LocalReport.DataSources.Add(datasource)
                    rv.LocalReport.ReportEmbeddedResource = "AdminStudio.RECHTE_Rechtegruppen_zu_Abteilung.rdlc"
                    rv.LocalReport.EnableExternalImages = True
                    rv.LocalReport.SetParameters(New ReportParameter("Abteilung", cmbAbteilung.Text))
                ElseIf cmbReports.Text = "Rechte zu einer Organisation" Then
                    Dim DlgSaveFile As New Forms.FolderBrowserDialog
                    Dim PfadDatei As String
                    Dim Template As String
                    If DlgSaveFile.ShowDialog = Windows.Forms.DialogResult.OK Then
                        Dim sqlS As String = ""
                        sqlS &= "SELECT DISTINCT TOP (100) PERCENT ri.ID, ri.Description AS Recht, dbo.ixUser.Name AS Username, dbo.ixUser.DSTNRZK, 'X' AS Rechte" & vbNewLine
                        sqlS &= "FROM dbo.ixXTab AS Xtab" & vbNewLine
                        sqlS &= "LEFT OUTER JOIN dbo.ixXTab AS xtab2 ON xtab2.Id1 = Xtab.Id2" & vbNewLine
                        sqlS &= "LEFT OUTER JOIN dbo.T_RKVVSecPolicy AS ri ON ri.ID = xtab2.Id2" & vbNewLine
                        sqlS &= "LEFT OUTER JOIN dbo.ixGroup ON Xtab.Id2 = dbo.ixGroup.Id" & vbNewLine
                        sqlS &= "LEFT OUTER JOIN dbo.ixUser ON dbo.ixUser.Id = Xtab.Id1" & vbNewLine
                        ' The subquery selects the ids of users in the chosen organisation. The
                        ' outer query then resolves their rights through the same two ixXTab hops
                        ' as the other rights reports and drops rows without a matching right.
                        sqlS &= "WHERE (xtab2.XId = 9) AND (ri.ID IS NOT NULL) AND (Xtab.XId = 1) AND (Xtab.Id1 IN" & vbNewLine
                        sqlS &= "(SELECT Xtab.Id1" & vbNewLine
                        sqlS &= "FROM dbo.ixXTab AS Xtab" & vbNewLine
                        sqlS &= "LEFT OUTER JOIN dbo.ixXTab AS xtab2 ON xtab2.Id1 = Xtab.Id2" & vbNewLine
                        sqlS &= "LEFT OUTER JOIN dbo.ixGroup AS ixGroup_1 ON Xtab.Id2 = ixGroup_1.Id" & vbNewLine
                        sqlS &= "LEFT OUTER JOIN dbo.ixUser AS ixUser_1 ON ixUser_1.Id = Xtab.Id1" & vbNewLine
                        sqlS &= "WHERE (ixUser_1.Organisation LIKE '" & SqlText(cmbAbteilung.SelectedValue) & "')))" & vbNewLine
                        sqlS &= "ORDER BY Recht" & vbNewLine
                        Dim dtRIGr As DataTable = m_ds.RunQuery(sqlS)
                        ' The table names label the two tables handed to the workbook writer:
                        ' rights first, DOX groups second.
                        dtRIGr.TableName = "Rechte-Daten"
                        Dim myDataset As New DataSet
                        myDataset.Tables.Add(dtRIGr)

                        sqlS = "Select Distinct groups.ID, groups.NAME as Recht, ixUser.Name as Username, dbo.ixUser.DSTNRZK, 'X' as Rechte from ISH_DOX.SEC_ASSIGN as secassign" & vbNewLine
                        sqlS &= "left outer join ISH_DOX.GROUPS as groups on secassign.Id2 = groups.ID" & vbNewLine
                        sqlS &= "left outer join dbo.ixUser on dbo.ixUser.Id = secassign.Id1" & vbNewLine
                        sqlS &= "where secassign.XID = 1 and groups.NAME is not null and (secassign.Id1 IN" & vbNewLine
                        sqlS &= "(SELECT ID1 from ISH_DOX.SEC_ASSIGN secassign_1" & vbNewLine
                        sqlS &= "left outer join dbo.ixUser as ixuser_1 on ixuser_1.Id = secassign_1.Id1" & vbNewLine
                        sqlS &= "where secassign_1.XID=1 and (ixuser_1.Organisation like '" & SqlText(cmbAbteilung.SelectedValue) & "')))" & vbNewLine
                        sqlS &= "order by groups.NAME" & vbNewLine
                        dtRIGr = m_ds.RunQuery(sqlS)
                        dtRIGr.TableName = "Dox-Rechte-Daten"
                        myDataset.Tables.Add(dtRIGr)

                        ' The file name includes the organisation value, so each organisation gets
                        ' its own file per day.
                        PfadDatei = DlgSaveFile.SelectedPath & "\Rechte_Haus " & cmbAbteilung.SelectedValue & "_" & Date.Today.ToString("yyyyMMdd") & ".xlsx"
                        Template = m_PathReports & "Reports_Template\Rechte_Organisation.xltx"
                        Dim xConfig = New ExcelReportConfig("IT-Haus Rechte", Template, PfadDatei)
                        ' Unlike the other Excel exports, an existing file is deleted here without
                        ' asking.
                        If IO.File.Exists(PfadDatei) Then
                            IO.File.Delete(PfadDatei)
                        End If

                        Excel.WriteExcel(m_ds, myDataset, xConfig, False)

                        If IO.File.Exists(PfadDatei) Then
                            If MsgBox("Bericht wurde erfolgreich erstellt. Wollen Sie die Datei öffnen?", MsgBoxStyle.YesNo + MsgBoxStyle.Information) = MsgBoxResult.Yes Then
                                Process.Start(PfadDatei)
                            End If
                        End If
                    Else
                        MsgBox("Es wurde kein Pfad ausgewählt. Bericht wird nicht ausgeführt.", MsgBoxStyle.Exclamation)
                    End If
                ElseIf cmbReports.Text = RKVView_Weblogin Then
                    ' ReportWeblogin opens Excel itself; the empty viewer created above stays in
                    ' the panel.
                    ReportWeblogin()
                ElseIf cmbReports.Text = "Rechteübersicht" Then
                    ' Rechteübersicht, Lizenzauswertung, Status and DOX-Gruppen follow one
                    ' pattern: choose a folder, build a dated file name, confirm any overwrite,
                    ' run one query into a table named Rohdaten, and write it with the matching
                    ' template, CreateWorksheets off and headers from A1.
                    Dim DlgSaveFile As New Forms.FolderBrowserDialog
                    Dim PfadDatei As String

                    If DlgSaveFile.ShowDialog = Windows.Forms.DialogResult.OK Then
                        PfadDatei = DlgSaveFile.SelectedPath & "\Rechteübersicht " & Today.ToString("yyyyMMdd") & ".xlsx"
                        Dim blOK As Boolean = True

                        If IO.File.Exists(PfadDatei) Then
                            If MsgBox("Achtung! Datei existiert bereits im Zielort, das Überschreiben kann zu Datenverlust führen. Datei überschreiben?", MsgBoxStyle.Exclamation + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                                IO.File.Delete(PfadDatei)
                            Else
                                blOK = False
                            End If
                        End If

                        If blOK Then

                            Dim SQL As String = ""
                            ' Name, PNR and department of every ixUser row, with no status filter.
                            SQL &= "SELECT Name, PNR, DSTNRZK" & vbNewLine
                            SQL &= "FROM ixUser" & vbNewLine

                            Dim xDataTable As DataTable = m_ds.RunQuery(SQL)
                            xDataTable.TableName = "Rohdaten"

                            Dim xDataset As New DataSet
                            xDataset.Tables.Add(xDataTable)

                            Dim xConfig As New ExcelReportConfig("Rechteübersicht", PfadDatei, m_PathReports & "Reports_Template\Rechteübersicht.xltx")
                            xConfig.CreateWorksheets = False
                            xConfig.WriteHeaders = True
                            xConfig.DataStartCell = "A1"

                            Excel.WriteExcel(m_ds, xDataset, xConfig, False)


                            If IO.File.Exists(PfadDatei) Then
                                If MsgBox("Bericht wurde erfolgreich erstellt. Wollen Sie die Datei öffnen?", MsgBoxStyle.YesNo + MsgBoxStyle.Information) = MsgBoxResult.Yes Then
                                    Process.Start(PfadDatei)
                                End If
                            End If
                        Else
                            If MsgBox("Erstellen des Berichtes abgebrochen. Wollen Sie die bereits bestehende Datei öffnen?", MsgBoxStyle.YesNo + MsgBoxStyle.Information) = MsgBoxResult.Yes Then
                                Process.Start(PfadDatei)
                            End If
                        End If
                    End If

                ElseIf cmbReports.Text = "Lizenzauswertung" Then
                    Dim DlgSaveFile As New Forms.FolderBrowserDialog
                    Dim PfadDatei As String

                    If DlgSaveFile.ShowDialog = Windows.Forms.DialogResult.OK Then
                        PfadDatei = DlgSaveFile.SelectedPath & "\Lizenzauswertung " & Today.ToString("yyyyMMdd") & ".xlsx"
                        Dim blOK As Boolean = True

                        If IO.File.Exists(PfadDatei) Then
                            If MsgBox("Achtung! Datei existiert bereits im Zielort, das Überschreiben kann zu Datenverlust führen. Datei überschreiben?", MsgBoxStyle.Exclamation + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                                IO.File.Delete(PfadDatei)
                            Else
                                blOK = False
                            End If
                        End If

                        If blOK Then

                            Dim SQL As String = ""
                            ' LizenzType is aliased to Lizenz, which becomes the column header.
                            SQL &= "SELECT Name, PNR, LizenzType as Lizenz" & vbNewLine
                            SQL &= "FROM ixUser" & vbNewLine

                            Dim xDataTable As DataTable = m_ds.RunQuery(SQL)
                            xDataTable.TableName = "Rohdaten"

                            Dim xDataset As New DataSet
                            xDataset.Tables.Add(xDataTable)

                            Dim xConfig As New ExcelReportConfig("Lizenzauswertung", PfadDatei, m_PathReports & "Reports_Template\Lizenzauswertung.xltx")
                            xConfig.CreateWorksheets = False
                            xConfig.WriteHeaders = True
                            xConfig.DataStartCell = "A1"

                            Excel.WriteExcel(m_ds, xDataset, xConfig, False)


                            If IO.File.Exists(PfadDatei) Then
                                If MsgBox("Bericht wurde erfolgreich erstellt. Wollen Sie die Datei öffnen?", MsgBoxStyle.YesNo + MsgBoxStyle.Information) = MsgBoxResult.Yes Then
                                    Process.Start(PfadDatei)
                                End If
                            End If
                        Else
                            If MsgBox("Erstellen des Berichtes abgebrochen. Wollen Sie die bereits bestehende Datei öffnen?", MsgBoxStyle.YesNo + MsgBoxStyle.Information) = MsgBoxResult.Yes Then
                                Process.Start(PfadDatei)
                            End If
                        End If
                    End If

                ElseIf cmbReports.Text = "Status" Then

                    Dim DlgSaveFile As New Forms.FolderBrowserDialog
                    Dim PfadDatei As String

                    If DlgSaveFile.ShowDialog = Windows.Forms.DialogResult.OK Then
                        PfadDatei = DlgSaveFile.SelectedPath & "\Status " & Today.ToString("yyyyMMdd") & ".xlsx"
                        Dim blOK As Boolean = True

                        If IO.File.Exists(PfadDatei) Then
                            If MsgBox("Achtung! Datei existiert bereits im Zielort, das Überschreiben kann zu Datenverlust führen. Datei überschreiben?", MsgBoxStyle.Exclamation + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                                IO.File.Delete(PfadDatei)
                            Else
                                blOK = False
                            End If
                        End If

                        If blOK Then

                            Dim SQL As String = ""
                            ' SQL Server accepts aliases in single quotes as column names, so the
                            ' German headers come straight from the query.
                            SQL &= "SELECT StatusNum As 'Nr.', StatusText As 'Text', PrintedState As 'Gedruckt', Color As 'Farbe', IsClosedTechnically As 'Technisch abgeschlossen', IsClosedBusiness As 'Kaufmännisch abgeschlossen', ClosedState As 'Abgeschlossen', IsTemplate As 'Vorlage'" & vbNewLine
                            SQL &= "FROM ATV_Status" & vbNewLine

                            Dim xDataTable As DataTable = m_ds.RunQuery(SQL)
                            xDataTable.TableName = "Rohdaten"

                            Dim xDataset As New DataSet
                            xDataset.Tables.Add(xDataTable)

                            Dim xConfig As New ExcelReportConfig("Statusauswertung", PfadDatei, m_PathReports & "Reports_Template\Statusauswertung.xltx")
                            xConfig.CreateWorksheets = False
                            xConfig.WriteHeaders = True
                            xConfig.DataStartCell = "A1"

                            Excel.WriteExcel(m_ds, xDataset, xConfig, False)


                            If IO.File.Exists(PfadDatei) Then
                                If MsgBox("Bericht wurde erfolgreich erstellt. Wollen Sie die Datei öffnen?", MsgBoxStyle.YesNo + MsgBoxStyle.Information) = MsgBoxResult.Yes Then
                                    Process.Start(PfadDatei)
                                End If
                            End If
                        Else
                            If MsgBox("Erstellen des Berichtes abgebrochen. Wollen Sie die bereits bestehende Datei öffnen?", MsgBoxStyle.YesNo + MsgBoxStyle.Information) = MsgBoxResult.Yes Then
                                Process.Start(PfadDatei)
                            End If
                        End If
                    End If
                ElseIf cmbReports.Text = "DOX-Gruppen zu einer Abteilung" Then

                    Dim DlgSaveFile As New Forms.FolderBrowserDialog
                    Dim PfadDatei As String

                    If DlgSaveFile.ShowDialog = Windows.Forms.DialogResult.OK Then
                        PfadDatei = DlgSaveFile.SelectedPath & "\DOXGruppenauswertung " & Today.ToString("yyyyMMdd") & ".xlsx"
                        Dim blOK As Boolean = True

                        If IO.File.Exists(PfadDatei) Then
                            If MsgBox("Achtung! Datei existiert bereits im Zielort, das Überschreiben kann zu Datenverlust führen. Datei überschreiben?", MsgBoxStyle.Exclamation + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                                IO.File.Delete(PfadDatei)
                            Else
                                blOK = False
                            End If
                        End If

                        If blOK Then

                            Dim SQL As String = ""
                            ' Only the department text filters this report; the employee selector
                            ' is not used.
                            SQL &= "SELECT DISTINCT g.Name AS 'DOX-Gruppenname', g.DESCRIPTION AS Beschreibung, u.[User], u.Name, u.PNR, u.DSTNRZK, u.Email, u.Organisation" & vbNewLine
                            SQL &= "FROM ixuser u" & vbNewLine
                            ' The ids on the ixuser and GROUPS side are converted to
                            ' nvarchar(200), so the joins compare text with SEC_ASSIGN's id1 and
                            ' id2; a user id of 42 is matched as '42'.
                            SQL &= "JOIN ISH_dox.SEC_ASSIGN sa ON Convert(nvarchar(200), u.id) = sa.id1" & vbNewLine
                            SQL &= "JOIN ISH_dox.GROUPS g ON sa.id2 = Convert(nvarchar(200), g.id)" & vbNewLine
                            SQL &= "WHERE u.DSTNRZK='" & SqlText(cmbAbteilung.Text) & "'" & vbNewLine

                            Dim xDataTable As DataTable = m_ds.RunQuery(SQL)
                            xDataTable.TableName = "Rohdaten"

                            Dim xDataset As New DataSet
                            xDataset.Tables.Add(xDataTable)

                            Dim xConfig As New ExcelReportConfig("DOXGruppenauswertung", PfadDatei, m_PathReports & "Reports_Template\DOXGruppenauswertung.xltx")
                            xConfig.CreateWorksheets = False
                            xConfig.WriteHeaders = True
                            xConfig.DataStartCell = "A1"

                            Excel.WriteExcel(m_ds, xDataset, xConfig, False)


                            If IO.File.Exists(PfadDatei) Then
                                If MsgBox("Bericht wurde erfolgreich erstellt. Wollen Sie die Datei öffnen?", MsgBoxStyle.YesNo + MsgBoxStyle.Information) = MsgBoxResult.Yes Then
                                    Process.Start(PfadDatei)
                                End If
                            End If
                        Else
                            If MsgBox("Erstellen des Berichtes abgebrochen. Wollen Sie die bereits bestehende Datei öffnen?", MsgBoxStyle.YesNo + MsgBoxStyle.Information) = MsgBoxResult.Yes Then
                                Process.Start(PfadDatei)
                            End If
                        End If
                    End If

                End If

                ' Runs for every report; after an Excel branch it refreshes a viewer that has no
                ' report set.
                rv.RefreshReport()
            Else
                MsgBox("Kein Bericht ausgewählt")
            End If

        Catch ex As Exception
            MsgBox("Fehler beim Ausführen des Reports." & ex.Message, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the Weblogin list directly in a visible Excel instance through late-bound COM calls.
    ''' It writes one header row, then, for each user, the login, name, PNR, email, organisation,
    ''' department and a link made of RKVView_WebloginPfad plus the encrypted user ID. The sheet
    ''' values are read into an array, filled in memory and written back with one assignment.
    ''' </summary>
    Private Sub ReportWeblogin()
        Try
            Dim objApp
            Dim objBook
            Dim objSheet

            ' CreateObject needs Excel installed. The variables are untyped, so every member call
            ' is resolved at run time, which requires Option Strict Off for this file.
            objApp = CreateObject("Excel.Application")
            ' The window is made visible before it is filled, so the user sees the workbook being
            ' built, and it stays open afterward.
            objApp.Visible = True
            objApp.Workbooks.Add

            objBook = objApp.Workbooks(1)
            objSheet = objApp.Worksheets(1)
            objSheet.Range("A1")

            Dim row As Integer = 1
            Dim XPos As Integer = 1

            Dim actRow As Integer = row
            Dim actColumn As Integer = XPos

            ' Text format for columns A to H keeps values such as PNRs with leading zeros as typed
            ' text rather than numbers.
            objSheet.Columns("A:H").NumberFormat = "@"

            Dim SQL = ""
            SQL &= "select id,[User] as Username,Name, PNR,DSTNRZK,Email,Organisation, '' as Verweis" & vbNewLine
            SQL &= "From ixuser" & vbNewLine
            ' An empty ID list selects all users. Otherwise the list is inserted between the
            ' parentheses exactly as given, so it must already be valid SQL, e.g. 3,7,12.
            If m_SelUserIDs <> String.Empty Then
                SQL &= "where id in (" & m_SelUserIDs & ")" & vbNewLine
            End If
            SQL &= "order by name"
            Dim dataSelUsers As DataTable = m_ds.RunQuery(SQL)

            Dim x As Array

            x = objSheet.UsedRange.Value2
            ' Reading Value of a multi-cell range gives a 1-based two-dimensional array, so x(1,1)
            ' is A1. The count is added before concatenating because + binds tighter than &: with
            ' 3 users the range is A1:AZ23, 23 rows by 52 columns.
            x = objSheet.Range("A1:AZ" & dataSelUsers.Rows.Count + 20).Value
            ' WriteUeberschrift fills row 1 from column 1. actColumn is passed ByVal, so it is
            ' still 1 afterward and only actRow has to move.
            WriteUeberschrift(x, actRow, actColumn)
            actRow += 1
            For Each row2 As DataRow In dataSelUsers.Rows
                x(actRow, actColumn) = row2("Username").ToString
                actColumn += 1
                x(actRow, actColumn) = row2("Name").ToString
                actColumn += 1
                x(actRow, actColumn) = row2("PNR").ToString
                actColumn += 1
                x(actRow, actColumn) = row2("Email").ToString
                actColumn += 1
                x(actRow, actColumn) = row2("Organisation").ToString
                actColumn += 1
                x(actRow, actColumn) = row2("DSTNRZK").ToString
                actColumn += 1
                Dim verweis As String = ""
                ' The link part is the user's ID encrypted by EncryptByPassword; appended to
                ' RKVView_WebloginPfad, it fills the Verweis column.
                verweis = ISH.Crypto.AESCrypto.EncryptByPassword(row2("ID"), "abcdef", "zyxwvu")
                Dim pfad As String = RKVView_WebloginPfad
                x(actRow, actColumn) = pfad & verweis
                actColumn += 1

                actRow += 1
                ' The column resets to XPos so that every user row starts in column A.
                actColumn = XPos
            Next
            ' Writes the whole array back in one COM call instead of one call per cell.
            objSheet.Range("A1:AZ" & dataSelUsers.Rows.Count + 20).Value = x

            ' Formatting is applied after the data is in place: a bold header row, an AutoFilter
            ' over the columns and widths fitted to the content.
            objSheet.Range("A1:Z1").Font.Bold = True
            objSheet.Range("A:Z").Autofilter
            objSheet.Columns("A:Z").EntireColumn.AutoFit

            objSheet.Range("A1").Select

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the seven column titles into one row of x, starting at idxCol. Their order must match
    ''' the order in which ReportWeblogin fills each data row, or headers and values end up shifted.
    ''' idxCol is ByVal, so the caller's column counter is unchanged.
    ''' </summary>
    Private Sub WriteUeberschrift(ByRef x As Array, ByVal RowUeberschrift As Integer, ByVal idxCol As Integer)
        Try
            x(RowUeberschrift, idxCol) = "Username"
            idxCol += 1
            x(RowUeberschrift, idxCol) = "Name"
            idxCol += 1
            x(RowUeberschrift, idxCol) = "PNR"
            idxCol += 1
            x(RowUeberschrift, idxCol) = "Email"
            idxCol += 1
            x(RowUeberschrift, idxCol) = "Organisation"
            idxCol += 1
            x(RowUeberschrift, idxCol) = "Abteilung" 'DSTNRZK
            idxCol += 1
            x(RowUeberschrift, idxCol) = "Verweis"
            idxCol += 1
        Catch ex As Exception
            MsgBox("Fehler beim Schreiben der Überschrift " & vbNewLine & ex.Message)
        End Try
    End Sub

End Class
