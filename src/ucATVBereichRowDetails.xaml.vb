' Shows and edits the configuration of one order area inside a row-details panel: the columns,
' categories, statuses, groups and ticket types assigned to it, a set of on/off settings, two
' combo settings and several text settings. Loading starts when the control gets a DataRowView of
' the area as its DataContext, and the area ID taken from that row keys every later read and
' write. Each add or remove button opens a selection dialog, makes one database call per chosen
' row and then reloads the grids. Inline column edits, check box clicks, combo changes and the
' save button write straight to the database, while m_EnableCheckEvent stops combo writes while
' code is filling in values.
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports ISH.BLL
Imports System.Data
Imports ISH.Wpf.Common
Imports System.Windows.Forms.Integration


Public Partial Class ucATVBereichRowDetails
    Inherits System.Windows.Controls.UserControl
    ''' <summary>
    ''' ID of the displayed area, read from the DataContext row in Loaded. Every load, insert and
    ''' delete below is keyed by it, so it must be set before any of them run; until then it holds
    ''' 0.
    ''' </summary>
    Private m_BereichId As Integer
    ''' <summary>
    ''' Cleared while code sets combo values, so cmbSetting_SelectionChanged writes only selections
    ''' the user makes.
    ''' </summary>
    Private m_EnableCheckEvent As Boolean = True

    ''' <summary>
    ''' The status editor window opened by MenuItem_Click, kept so that EditStatusClosed can close
    ''' it from the view model's event.
    ''' </summary>
    Private m_StatusEditDialog As System.Windows.Window
    ''' <summary>
    ''' Text boxes that Button_Click saves together; each box's Tag names the setting it holds.
    ''' Loaded rebuilds this array.
    ''' </summary>
    Private m_TextFields As TextBox() = {txtFooter, txtPrefix, txtSuffix, txtZuIgnorierenDerStatusNummerBeimKopieren}


    ''' <summary>
    ''' Automatic column generation is turned off, so dgColumns shows only the columns declared for
    ''' it and not every field of the bound table.
    ''' </summary>
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

        dgColumns.AutoGenerateColumns = False

    End Sub


    ''' <summary>
    ''' Does all loading, but only when a DataContext is present; without one nothing is read and
    ''' m_BereichId stays 0.
    ''' </summary>
    Private Sub ucATVGroupRowDetails_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Dim dtLocation As DataTable
        Dim strReports As String
        Dim row As DataRow

        If Me.DataContext IsNot Nothing Then

            ' The DataContext must be a DataRowView with an ID column. The Add and Del methods
            ' later read NAME from the same row for their dialog titles.
            m_BereichId = CType(DirectCast(DataContext, DataRowView)("ID"), Integer)

            ' The grids are filled first because the sort combo below reuses the columns grid's
            ' view as its item list.
            LoadAssigns()

            strReports = ""
            ' Each check box's Tag is a setting name, and the lookup returns whether this area has
            ' that setting stored. cbFillDefaultValues_Click inserts or deletes the same Tag when
            ' the box is clicked, so reading and writing share one key.
            cbFillDefaultValues.IsChecked = FMAuftragsverwaltung.GetBereichAssignSetting(Database.m_DataSource, cbFillDefaultValues.Tag, m_BereichId)
            cbAssignCompanyFromGewerkStandort.IsChecked = FMAuftragsverwaltung.GetBereichAssignSetting(Database.m_DataSource, cbAssignCompanyFromGewerkStandort.Tag, m_BereichId)
            cbAllowDocumentsOnClosedAuftrag.IsChecked = FMAuftragsverwaltung.GetBereichAssignSetting(Database.m_DataSource, cbAllowDocumentsOnClosedAuftrag.Tag, m_BereichId)
            cbCheckSubStatusBeforeClose.IsChecked = FMAuftragsverwaltung.GetBereichAssignSetting(Database.m_DataSource, cbCheckSubStatusBeforeClose.Tag, m_BereichId)
            cbCopyValuesToSubAuftrag.IsChecked = FMAuftragsverwaltung.GetBereichAssignSetting(Database.m_DataSource, cbCopyValuesToSubAuftrag.Tag, m_BereichId)
            cbActualDateAuftragsverwaltung.IsChecked = FMAuftragsverwaltung.GetBereichAssignSetting(Database.m_DataSource, cbActualDateAuftragsverwaltung.Tag, m_BereichId)
            cbSetDateOnClose.IsChecked = FMAuftragsverwaltung.GetBereichAssignSetting(Database.m_DataSource, cbSetDateOnClose.Tag, m_BereichId)
            cbSetEndDateOnClose.IsChecked = FMAuftragsverwaltung.GetBereichAssignSetting(Database.m_DataSource, cbSetEndDateOnClose.Tag, m_BereichId)

            ' The two combos are settings keyed by their Tag: the edit mask of the sub-orders
            ' (ATV_Edit) and the column the orders are sorted by. m_EnableCheckEvent is cleared
            ' so selecting the stored value does not write it back.
            m_EnableCheckEvent = False
            ' The items are edit masks from the database. GetSettingKey returns the stored ID, or
            ' Nothing when there is none, which leaves the combo without a selection.
            SubauftragEdit.ItemsSource = DBLayerATV.SelectEdits().DefaultView
            SubauftragEdit.SelectedValue = GetSettingKey(SubauftragEdit.Tag)
            ' Shares the DataView already bound to dgColumns, so the choices are exactly the
            ' columns assigned to this area.
            [Default].ItemsSource = dgColumns.ItemsSource
            [Default].SelectedValue = GetSettingKey([Default].Tag)
            m_EnableCheckEvent = True

            ' Single stored values: the template order ID comes from the ID field of its setting,
            ' and the keyword and the mail texts come from their named settings for this area.
            txtTemplateAuftagID.Text = FMAuftragsverwaltung.GetBereichAssignedKey(Database.m_DataSource, "TemplateAuftragId", "ID", m_BereichId)
            txtDefaultSchlagwort.Text = FMAuftragsverwaltung.GetBereichAssignedKeyType(Database.m_DataSource, "DefaultSchlagwort", m_BereichId)
            txtPrefix.Text = FMAuftragsverwaltung.GetBereichAssignSettingDisplayname(Database.m_DataSource, "MailPrefix", m_BereichId)
            txtFooter.Text = FMAuftragsverwaltung.GetBereichAssignSettingDisplayname(Database.m_DataSource, "MailFooter", m_BereichId)
            txtSuffix.Text = FMAuftragsverwaltung.GetBereichAssignSettingDisplayname(Database.m_DataSource, "MailSuffix", m_BereichId)
            txtZuIgnorierenDerStatusNummerBeimKopieren.Text = FMAuftragsverwaltung.GetBereichAssignSettingDisplayname(Database.m_DataSource, "ZuIgnorierenDerStatusNummerBeimKopierentxt", m_BereichId)

            ' Report file names are joined with a trailing separator: rows a.rpt and b.rpt give
            ' "a.rpt;b.rpt;", and a table with no rows leaves the box blank.
            dtLocation = FMAuftragsverwaltung.GetBereichAssign(Database.m_DataSource, "Report", "FileName", m_BereichId)
            For Each row In dtLocation.Rows
                If row IsNot Nothing Then
                    strReports = strReports & row.Item("AssignedKey").ToString
                    strReports = strReports & ";"
                End If
            Next

            ' Rebuilt here, after InitializeComponent has created the controls, so that
            ' Button_Click saves the live text boxes.
            m_TextFields = {txtFooter, txtPrefix, txtSuffix, txtZuIgnorierenDerStatusNummerBeimKopieren}

            txtReport.Text = strReports

        End If


    End Sub


    ''' <summary>
    ''' Reloads all five grids and the default-values box from the database. It runs after every add
    ''' or remove except those for groups, which reload only their own grid.
    ''' </summary>
    Private Sub LoadAssigns()
        LoadAssignedColumns()
        LoadAssignedKategorien()
        LoadAssignedStatus()
        LoadAssignedGroups()
        LoadAssignedFillDefaultValues()
        LoadAssignedCreateATV()
    End Sub


    Private Sub insert()
        MsgBox("INSERT")
    End Sub


    Private Sub delete()
        MsgBox("DELETE")
    End Sub


    ''' <summary>
    ''' The grid binds to the table's default view, so each grid item is a DataRowView whose Row
    ''' dgColumns_RowEditEnding1 reads back after an edit.
    ''' </summary>
    Private Sub LoadAssignedColumns()
        Dim dtLocation As DataTable
        Dim dv As DataView

        dtLocation = FMAuftragsverwaltung.GetAssignedColumns(Database.m_DataSource, m_BereichId)

        dv = dtLocation.DefaultView
        dgColumns.ItemsSource = dv

    End Sub


    Private Sub LoadAssignedKategorien()
        Dim dtLocation As DataTable
        Dim dv As DataView

        dtLocation = DBLayerATV.SelectAssignedKategorien(m_BereichId)

        dv = dtLocation.DefaultView
        dgKategorien.ItemsSource = dv

    End Sub


    Private Sub LoadAssignedStatus()
        Dim dtLocation As DataTable
        Dim dv As DataView

        dtLocation = DBLayerATV.SelectAssignedStatus(m_BereichId)

        dv = dtLocation.DefaultView
        dgStatus.ItemsSource = dv

    End Sub


    Private Sub LoadAssignedGroups()
        Dim dtLocation As DataTable
        Dim dv As DataView

        dtLocation = DBLayerATV.SelectAssignedGroups(m_BereichId)

        dv = dtLocation.DefaultView
        dgGroups.ItemsSource = dv

    End Sub


    ''' <summary>
    ''' Sets the box from the stored value for this area, with the flag cleared only while the value
    ''' is assigned.
    ''' </summary>
    Private Sub LoadAssignedFillDefaultValues()

        m_EnableCheckEvent = False
        cbFillDefaultValues.IsChecked = DBLayerATV.SelectAssignedFillDefaultValues(m_BereichId)
        m_EnableCheckEvent = True

    End Sub


    Private Sub LoadAssignedCreateATV()
        Dim dtLocation As DataTable
        Dim dv As DataView

        dtLocation = DBLayerATV.SelectAssignedTicketTypes(m_BereichId)

        dv = dtLocation.DefaultView
        dgCreateATV.ItemsSource = dv

    End Sub


    ''' <summary>
    ''' Each button handler forwards to one Add or Del method, which holds the dialog and database
    ''' logic.
    ''' </summary>
    Private Sub cmdAddBereich_Click(sender As Object, e As RoutedEventArgs)
        AddBereiche()
    End Sub


    Private Sub cmdDelBereich_Click(sender As Object, e As RoutedEventArgs)
        DelBereiche()
    End Sub


    Private Sub cmdAddColumns_Click(sender As Object, e As RoutedEventArgs)
        AddColumns()
    End Sub


    Private Sub cmdDelColumns_Click(sender As Object, e As RoutedEventArgs)
        DelColumns()
    End Sub


    Private Sub cmdAddKategorie_Click(sender As Object, e As RoutedEventArgs)
        AddKategorien()
    End Sub


    Private Sub cmdDelKategorie_Click(sender As Object, e As RoutedEventArgs)
        DelKategorien()
    End Sub


    Private Sub cmdAddStatus_Click(sender As Object, e As RoutedEventArgs)
        AddStatus()
    End Sub


    Private Sub cmdDelStatus_Click(sender As Object, e As RoutedEventArgs)
        DelStatus()
    End Sub


    Private Sub cmdAddSubAuftrag_Click(sender As Object, e As RoutedEventArgs)
        AddSubAuftraege()
    End Sub


    Private Sub cmdDelSubAuftrag_Click(sender As Object, e As RoutedEventArgs)
        DelSubAuftraege()
    End Sub


    Private Sub cmdAddGroup_Click(sender As Object, e As RoutedEventArgs)
        AddGroup()
    End Sub


    Private Sub cmdDelGroup_Click(sender As Object, e As RoutedEventArgs)
        DelGroup()
    End Sub


    Private Sub cmdAddCreateATV_Click(sender As Object, e As RoutedEventArgs)
        AddCreateATV()
    End Sub


    Private Sub cmdDelCreateATV_Click(sender As Object, e As RoutedEventArgs)
        DelCreateATV()
    End Sub


    Private Function OnCanEditStatus(param As String) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Opens the status editor modally. ShowDialog blocks until the window closes, and only then is
    ''' the assigned status grid reloaded, so it reflects whatever the dialog changed.
    ''' </summary>
    Private Sub MenuItem_Click(sender As Object, e As RoutedEventArgs)
        Dim StatusEditViewModel As New StatusEditViewModel(Database.m_DataSource, False)
        Dim StatusEdit As New StatusEdit(StatusEditViewModel)
        Me.m_StatusEditDialog = New System.Windows.Window() With {
                                    .Title = "Status bearbeiten ...",
                                    .Width = 600,
                                    .Height = 400,
                                    .WindowStartupLocation = WindowStartupLocation.CenterScreen,
                                    .Content = StatusEdit
                                }
        ' Lets keyboard input reach a WPF window opened from a Windows Forms host.
        System.Windows.Forms.Integration.ElementHost.EnableModelessKeyboardInterop(m_StatusEditDialog)
        ' The view model raises Closed when the editor is finished, and EditStatusClosed then
        ' closes the window, which ends ShowDialog. Each click attaches this handler to a new view
        ' model.
        AddHandler StatusEditViewModel.Closed, AddressOf Me.EditStatusClosed
        Me.m_StatusEditDialog.ShowDialog()
        LoadAssignedStatus()
    End Sub

    ''' <summary>
    ''' Reached only through the view model's Closed event, and does nothing if no window has been
    ''' stored.
    ''' </summary>
    Private Sub EditStatusClosed()
        If Me.m_StatusEditDialog IsNot Nothing Then
            Me.m_StatusEditDialog.Close()
        End If
    End Sub


    ''' <summary>
    ''' Pattern shared by every Add and Del method: build a selection window from a mode code and
    ''' the area ID, give it the columns to show as header and field name, and show it modally. Only
    ''' a True result writes anything. A False or Nothing result, from cancel or close, falls
    ''' through the If and changes nothing.
    ''' </summary>
    Private Sub AddBereiche()
        Dim row As DataRow
        Dim win As ucSelectionWindow
        Dim res As Boolean?

        win = New ucSelectionWindow("ABe2ATVBe", m_BereichId, False, "", "")
        ' The title quotes the area's NAME taken from the DataContext row.
        win.Title = "Auftrag """ & DirectCast(DataContext, DataRowView)("NAME") & """ Bereich zuweisen"
        win.DataGrid.AddColumn("ID", "Id", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        win.DataGrid.AddColumn("Name", "Name", ucDataGrid.ColumnType.Text, True, "", "", "", "")

        win.WindowStartupLocation = WindowStartupLocation.CenterScreen
        res = win.ShowDialog()
        If res Then
            For Each row In win.Elements
                ' Each chosen row's ID is linked to this area with one database call. The grids
                ' are reloaded only after all the inserts.
                DBLayerATV.InsertAssignedBereiche(m_BereichId, row.Item("ID"))
            Next
            LoadAssigns()
        End If

    End Sub


    Private Sub AddColumns()
        Dim row As DataRow
        Dim win As ucSelectionWindow
        Dim res As Boolean?

        ' Same flow as AddBereiche, but with the columns mode code.
        win = New ucSelectionWindow("ACol2ATVBe", m_BereichId, False, "", "")
        win.Title = "Auftrag """ & DirectCast(DataContext, DataRowView)("NAME") & """ Spalten zuweisen"
        win.DataGrid.AddColumn("ID", "ID", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        win.DataGrid.AddColumn("ColumnName", "ColumnName", ucDataGrid.ColumnType.Text, True, "", "", "", "")


        win.WindowStartupLocation = WindowStartupLocation.CenterScreen
        res = win.ShowDialog()
        If res Then
            For Each row In win.Elements
                ' New columns get blank values and False for the remaining arguments. The
                ' per-column values are written later by dgColumns_RowEditEnding1 when a row is
                ' edited.
                DBLayerATV.InsertAssignedColumns(m_BereichId, row.Item("ID"), "", False, "", "")
            Next
            LoadAssigns()
        End If

    End Sub


    Private Sub AddKategorien()
        Dim row As DataRow
        Dim win As ucSelectionWindow
        Dim res As Boolean?

        ' Same flow, with the categories mode code. The extra grid columns only help the user
        ' choose; only ID is written.
        win = New ucSelectionWindow("AKat2ATVBe", m_BereichId, False, "", "")
        win.Title = "Auftrag """ & DirectCast(DataContext, DataRowView)("NAME") & """ Kategorien zuweisen"
        win.DataGrid.AddColumn("ID", "ID", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        win.DataGrid.AddColumn("Kategorie", "Kategorie", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        win.DataGrid.AddColumn("IsPos", "IsPos", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        win.DataGrid.AddColumn("OKategorie", "OKategorie", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        win.DataGrid.AddColumn("IsOKategorie", "IsOKategorie", ucDataGrid.ColumnType.Text, True, "", "", "", "")

        win.WindowStartupLocation = WindowStartupLocation.CenterScreen
        res = win.ShowDialog()
        If res Then
            For Each row In win.Elements
                DBLayerATV.InsertAssignedKategorien(m_BereichId, row.Item("ID"))
            Next
            LoadAssigns()
        End If

    End Sub


    Private Sub AddStatus()
        Dim row As DataRow
        Dim win As ucSelectionWindow
        Dim res As Boolean?

        ' Statuses are keyed by StatusNum and not by an ID column, both here and in DelStatus. The
        ' closed and printed check boxes only display state.
        win = New ucSelectionWindow("ASt2ATVBe", m_BereichId, False, "", "")
        win.Title = "Auftrag """ & DirectCast(DataContext, DataRowView)("NAME") & """ Status zuweisen"
        win.DataGrid.AddColumn("StatusNum", "StatusNum", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        win.DataGrid.AddColumn("StatusText", "StatusText", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        win.DataGrid.AddColumn("Geschloßen", "ClosedState", ucDataGrid.ColumnType.CheckBox, True, "", "", "", "")
        win.DataGrid.AddColumn("Gedruckt", "PrintedState", ucDataGrid.ColumnType.CheckBox, True, "", "", "", "")
        win.DataGrid.AddColumn("Farbe", "Color", ucDataGrid.ColumnType.Text, True, "", "", "", "")

        win.WindowStartupLocation = WindowStartupLocation.CenterScreen
        res = win.ShowDialog()
        If res Then
            For Each row In win.Elements
                DBLayerATV.InsertAssignedStatus(m_BereichId, row.Item("StatusNum"))
            Next
            LoadAssigns()
        End If

    End Sub


    Private Sub AddSubAuftraege()
        Dim row As DataRow
        Dim win As ucSelectionWindow
        Dim res As Boolean?

        ' Same flow for sub-orders, keyed by each chosen row's ID.
        win = New ucSelectionWindow("ASau2ATVBe", m_BereichId, False, "", "")
        win.Title = "Auftrag """ & DirectCast(DataContext, DataRowView)("NAME") & """ Subaufträge zuweisen"
        win.DataGrid.AddColumn("ID", "Id", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        win.DataGrid.AddColumn("Auftragsnummer", "Auftragsnummer", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        win.DataGrid.AddColumn("Kurztitel", "Kurztitel", ucDataGrid.ColumnType.Text, True, "", "", "", "")

        win.WindowStartupLocation = WindowStartupLocation.CenterScreen
        res = win.ShowDialog()
        If res Then
            For Each row In win.Elements
                DBLayerATV.InsertAssignedSubAuftraege(m_BereichId, row.Item("ID"))
            Next
            LoadAssigns()
        End If

    End Sub


    Private Sub AddGroup()
        Dim row As DataRow
        Dim win As ucSelectionWindow
        Dim res As Boolean?

        ' Same flow for groups. The LDAP columns are only shown for the choice.
        win = New ucSelectionWindow("AGrp2ATVBe", m_BereichId, False, "", "")
        win.Title = "Auftrag """ & DirectCast(DataContext, DataRowView)("NAME") & """ Gruppen zuweisen"
        win.DataGrid.AddColumn("ID", "Id", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        win.DataGrid.AddColumn("Name", "Name", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        win.DataGrid.AddColumn("Remark", "Remark", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        win.DataGrid.AddColumn("LDAPGroup", "LDAPGroup", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        win.DataGrid.AddColumn("ForceLDAPAssign", "ForceLDAPAssign", ucDataGrid.ColumnType.Text, True, "", "", "", "")

        win.WindowStartupLocation = WindowStartupLocation.CenterScreen
        res = win.ShowDialog()
        If res Then
            For Each row In win.Elements
                DBLayerATV.InsertAssignedGroups(m_BereichId, row.Item("ID"))
            Next
            ' Unlike the other Add methods, only the groups grid is reloaded afterwards.
            LoadAssignedGroups()
        End If

    End Sub


    Private Sub AddDefaultVaule()
        DBLayerATV.InsertAssignedFillDefaultValues(m_BereichId)
    End Sub


    ''' <summary>
    ''' Keeps at most one ticket type per area. For example, choosing one type while none is
    ''' assigned inserts it. Choosing one while one is already assigned warns and stops. Choosing
    ''' two, or none, warns and opens the dialog again.
    ''' </summary>
    Private Sub AddCreateATV()
        Dim row As DataRow
        Dim win As ucSelectionWindow
        Dim res As Boolean?
        Dim blnInsert As Boolean
        Dim blnMultiSelect As Boolean
        Dim dt As DataTable

        win = New ucSelectionWindow("ATT2ATVBe", m_BereichId, False, "", "")
        win.Title = "Auftrag """ & DirectCast(DataContext, DataRowView)("NAME") & """ Tickettypen zuweisen"
        win.DataGrid.AddColumn("ID", "TYPE_UID", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        win.DataGrid.AddColumn("Name", "NAME", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        win.DataGrid.AddColumn("Standard", "IsDefault", ucDataGrid.ColumnType.CheckBox, True, "", "", "", "")
        win.DataGrid.AddColumn("Sortierung", "SORT", ucDataGrid.ColumnType.Text, True, "", "", "", "")


        win.WindowStartupLocation = WindowStartupLocation.CenterScreen
        res = win.ShowDialog()
        If res Then

            blnInsert = False
            blnMultiSelect = False
            ' With exactly one chosen row, an insert is allowed only when the area has no ticket
            ' type yet. With one already assigned, dt has a row, blnInsert stays False and the
            ' warning is shown without reopening.
            If win.Elements.Count = 1 Then
                dt = DBLayerATV.SelectAssignedTicketTypes(m_BereichId)
                If (dt IsNot Nothing) AndAlso (dt.Rows.Count = 0) Then
                    blnInsert = True
                End If
            Else
                ' Zero or several chosen rows count as a multi-select. After the warning the
                ' dialog reopens through recursion, until the user picks one row or cancels.
                blnMultiSelect = True
            End If

            If blnInsert Then
                For Each row In win.Elements
                    ' The key column here is TYPE_UID, the same as in DelCreateATV.
                    DBLayerATV.InsertAssignedCreateATV(m_BereichId, row.Item("TYPE_UID"))
                Next
            Else
                MsgBox("Es darf immer nur EIN Tickettyp zugewiesen sein!", MsgBoxStyle.Exclamation, "Tickettypen")
                If blnMultiSelect Then AddCreateATV()
                Exit Sub
            End If

            ' Reached only after a successful insert, because both warning paths leave through
            ' Exit Sub.
            LoadAssigns()
        End If

    End Sub


    Private Sub DelBereiche()
        Dim row As DataRow
        Dim win As ucSelectionWindow
        Dim res As Boolean?

        ' Mirrors AddBereiche with its own mode code: each chosen row's ID is unlinked from this
        ' area.
        win = New ucSelectionWindow("DBe2ATVBe", m_BereichId, False, "", "")
        win.Title = "Auftrag """ & DirectCast(DataContext, DataRowView)("NAME") & """ Bereich entfernen"
        win.DataGrid.AddColumn("ID", "Id", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        win.DataGrid.AddColumn("Name", "Name", ucDataGrid.ColumnType.Text, True, "", "", "", "")

        win.WindowStartupLocation = WindowStartupLocation.CenterScreen
        res = win.ShowDialog()
        If res Then
            For Each row In win.Elements
                DBLayerATV.DeleteAssignedBereiche(m_BereichId, row.Item("ID"))
            Next
            LoadAssigns()
        End If

    End Sub


    Private Sub DelColumns()
        Dim row As DataRow
        Dim win As ucSelectionWindow
        Dim res As Boolean?

        ' Mirrors AddColumns: each chosen column ID is removed from this area, along with its
        ' per-column values as far as the delete call removes them.
        win = New ucSelectionWindow("DCol2ATVBe", m_BereichId, False, "", "")
        win.Title = "Auftrag """ & DirectCast(DataContext, DataRowView)("NAME") & """ Spalten entfernen"
        win.DataGrid.AddColumn("ID", "ID", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        win.DataGrid.AddColumn("ColumnName", "ColumnName", ucDataGrid.ColumnType.Text, True, "", "", "", "")

        win.WindowStartupLocation = WindowStartupLocation.CenterScreen
        res = win.ShowDialog()
        If res Then
            For Each row In win.Elements
                DBLayerATV.DeleteAssignedColumns(m_BereichId, row.Item("ID"))
            Next
            LoadAssigns()
        End If

    End Sub


    Private Sub DelKategorien()
        Dim row As DataRow
        Dim win As ucSelectionWindow
        Dim res As Boolean?

        ' Mirrors AddKategorien, deleting by each chosen row's ID.
        win = New ucSelectionWindow("DKat2ATVBe", m_BereichId, False, "", "")
        win.Title = "Auftrag """ & DirectCast(DataContext, DataRowView)("NAME") & """ Kategorien entfernen"
        win.DataGrid.AddColumn("ID", "ID", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        win.DataGrid.AddColumn("Kategorie", "Kategorie", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        win.DataGrid.AddColumn("IsPos", "IsPos", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        win.DataGrid.AddColumn("OKategorie", "OKategorie", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        win.DataGrid.AddColumn("IsOKategorie", "IsOKategorie", ucDataGrid.ColumnType.Text, True, "", "", "", "")

        win.WindowStartupLocation = WindowStartupLocation.CenterScreen
        res = win.ShowDialog()
        If res Then
            For Each row In win.Elements
                DBLayerATV.DeleteAssignedKategorien(m_BereichId, row.Item("ID"))
            Next
            LoadAssigns()
        End If

    End Sub


    Private Sub DelStatus()
        Dim row As DataRow
        Dim win As ucSelectionWindow
        Dim res As Boolean?

        ' Mirrors AddStatus, so removal is also keyed by StatusNum.
        win = New ucSelectionWindow("DSt2ATVBe", m_BereichId, False, "", "")
        win.Title = "Auftrag """ & DirectCast(DataContext, DataRowView)("NAME") & """ Status entfernen"
        win.DataGrid.AddColumn("StatusNum", "StatusNum", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        win.DataGrid.AddColumn("StatusText", "StatusText", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        win.DataGrid.AddColumn("Geschloßen", "ClosedState", ucDataGrid.ColumnType.CheckBox, True, "", "", "", "")
        win.DataGrid.AddColumn("Gedruckt", "PrintedState", ucDataGrid.ColumnType.CheckBox, True, "", "", "", "")
        win.DataGrid.AddColumn("Farbe", "Color", ucDataGrid.ColumnType.Text, True, "", "", "", "")

        win.WindowStartupLocation = WindowStartupLocation.CenterScreen
        res = win.ShowDialog()
        If res Then
            For Each row In win.Elements
                DBLayerATV.DeleteAssignedStatus(m_BereichId, row.Item("StatusNum"))
            Next
            LoadAssigns()
        End If

    End Sub


    Private Sub DelSubAuftraege()
        Dim row As DataRow
        Dim win As ucSelectionWindow
        Dim res As Boolean?

        ' Mirrors AddSubAuftraege, deleting by each chosen row's ID.
        win = New ucSelectionWindow("DSau2ATVBe", m_BereichId, False, "", "")
        win.Title = "Auftrag """ & DirectCast(DataContext, DataRowView)("NAME") & """ Subaufträge entfernen"
        win.DataGrid.AddColumn("ID", "Id", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        win.DataGrid.AddColumn("Auftragsnummer", "Auftragsnummer", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        win.DataGrid.AddColumn("Kurztitel", "Kurztitel", ucDataGrid.ColumnType.Text, True, "", "", "", "")

        win.WindowStartupLocation = WindowStartupLocation.CenterScreen
        res = win.ShowDialog()
        If res Then
            For Each row In win.Elements
                DBLayerATV.DeleteAssignedSubAuftraege(m_BereichId, row.Item("ID"))
            Next
            LoadAssigns()
        End If

    End Sub


    Private Sub DelGroup()
        Dim row As DataRow
        Dim win As ucSelectionWindow
        Dim res As Boolean?

        ' Mirrors AddGroup, and likewise reloads only the groups grid afterwards.
        win = New ucSelectionWindow("DGrp2ATVBe", m_BereichId, False, "", "")
        win.Title = "Auftrag """ & DirectCast(DataContext, DataRowView)("NAME") & """ Gruppen entfernen"
        win.DataGrid.AddColumn("ID", "Id", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        win.DataGrid.AddColumn("Name", "Name", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        win.DataGrid.AddColumn("Remark", "Remark", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        win.DataGrid.AddColumn("LDAPGroup", "LDAPGroup", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        win.DataGrid.AddColumn("ForceLDAPAssign", "ForceLDAPAssign", ucDataGrid.ColumnType.Text, True, "", "", "", "")

        win.WindowStartupLocation = WindowStartupLocation.CenterScreen
        res = win.ShowDialog()
        If res Then
            For Each row In win.Elements
                DBLayerATV.DeleteAssignedGroups(m_BereichId, row.Item("ID"))
            Next
            LoadAssignedGroups()
        End If

    End Sub


    Private Sub DelDefaultValue()
        DBLayerATV.DeleteAssignedFillDefaultValues(m_BereichId)
    End Sub


    Private Sub DelCreateATV()
        Dim row As DataRow
        Dim win As ucSelectionWindow
        Dim res As Boolean?

        ' Unlike AddCreateATV, removal has no single-type check: every chosen TYPE_UID is deleted
        ' for this area.
        win = New ucSelectionWindow("DTT2ATVBe", m_BereichId, False, "", "")
        win.Title = "Auftrag """ & DirectCast(DataContext, DataRowView)("NAME") & """ Tickettypen entfernen"
        win.DataGrid.AddColumn("ID", "TYPE_UID", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        win.DataGrid.AddColumn("Name", "NAME", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        win.DataGrid.AddColumn("Standard", "IsDefault", ucDataGrid.ColumnType.CheckBox, True, "", "", "", "")
        win.DataGrid.AddColumn("Sortierung", "SORT", ucDataGrid.ColumnType.Text, True, "", "", "", "")

        win.WindowStartupLocation = WindowStartupLocation.CenterScreen
        res = win.ShowDialog()
        If res Then
            For Each row In win.Elements
                DBLayerATV.DeleteAssignedCreateATV(m_BereichId, row.Item("TYPE_UID"))
            Next
            LoadAssigns()
        End If

    End Sub


    ''' <summary>
    ''' Writes an edited column row to the database as soon as the user ends a row edit in
    ''' dgColumns.
    ''' </summary>
    Private Sub dgColumns_RowEditEnding1(sender As Object, e As ISH.Wpf.Controls.DataGridRowEditEndingEventArgs) Handles dgColumns.RowEditEnding
        Dim row As DataRow

        ' e.Row.Item is the DataRowView from the bound default view. Its Row carries asID, ID and
        ' BereichId as keys, plus the editable fields.
        row = CType(e.Row.Item.Row, DataRow)
        Try
            ' ToString turns a DBNull value into an empty string for the text fields, while
            ' FilterColumn is passed unconverted.
            DBLayerATV.UpdateBereichAssignColumns(row.Item("asID"), row.Item("ID"), row.Item("BereichId"), row.Item("BDisplayname").ToString, row.Item("FilterColumn"), row.Item("Sort").ToString, row.Item("FilterSort").ToString, row.Item("CopyExclude").ToString)
            ' Marks the row unchanged, so its current values become the accepted state. If the
            ' save throws, RejectChanges in the catch restores the last accepted values, so the
            ' grid goes back to the stored state.
            row.AcceptChanges()
        Catch ex As Exception
            MsgBox("Fehler beim Speichern!" & vbNewLine & vbNewLine & ex.ToString, MsgBoxStyle.Exclamation)
            If (row IsNot Nothing) Then
                row.RejectChanges()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Handles clicks on a setting check box. IsChecked already holds the new state: checked
    ''' inserts a setting row named by the Tag for this area, and unchecked or indeterminate deletes
    ''' it. Click is raised by user interaction, not by the IsChecked assignments in Loaded.
    ''' </summary>
    Private Sub cbFillDefaultValues_Click(sender As Object, e As RoutedEventArgs)
        Dim chkBox As CheckBox
        If TypeOf sender Is CheckBox Then
            chkBox = CType(sender, CheckBox)

            If chkBox.IsChecked Then
                DBLayerATV.InsertAssignSetting(chkBox.Tag, m_BereichId)
            Else
                DBLayerATV.DeleteAssignSetting(chkBox.Tag, m_BereichId)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The stored key (an ID) of a combo setting, or Nothing when the area has none.
    ''' </summary>
    Private Function GetSettingKey(typeName As String) As Object
        ' Reads the ID field of the setting named by the combo's Tag for this area.
        Dim key As String = FMAuftragsverwaltung.GetBereichAssignedKey(Database.m_DataSource, typeName, "ID", m_BereichId)
        ' Converted to Integer before it is used as SelectedValue. Any non-numeric key gives
        ' Nothing, so the combo shows no choice.
        Return If(IsNumeric(key), CObj(CInt(key)), Nothing)
    End Function

    ''' <summary>
    ''' Shared SelectionChanged handler of the two combos: the chosen ID replaces the stored one.
    ''' </summary>
    Private Sub cmbSetting_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim cmb As ComboBox = CType(sender, ComboBox)
        ' Delete-then-insert keeps at most one stored value per setting Tag. A Nothing selection,
        ' such as when the item list is replaced, writes nothing.
        If m_EnableCheckEvent AndAlso cmb.SelectedValue IsNot Nothing Then
            DBLayerATV.DeleteAssignSetting(cmb.Tag, m_BereichId)
            DBLayerATV.InsertAssigned(cmb.Tag, "ID", cmb.SelectedValue.ToString, m_BereichId)
        End If
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        If TypeOf sender Is Button Then
            ' Saves the four text settings in array order and then confirms. If a database call
            ' throws, the remaining boxes are not saved and no confirmation appears.
            Array.ForEach(m_TextFields, AddressOf UpdateTextSetting)
            MessageBox.Show("Die Änderungen wurden gespeichert.", "Gespeichert", MessageBoxButton.OK, MessageBoxImage.Information)
        End If
    End Sub


    ''' <summary>
    ''' Replaces rather than updates: the old row for the Tag is deleted and a new one is inserted
    ''' with the box's text, so an area that had no such setting gets one.
    ''' </summary>
    Private Sub UpdateTextSetting(txtbox As TextBox)
        DBLayerATV.DeleteAssignSetting(txtbox.Tag, m_BereichId)
        DBLayerATV.InsertAssignSetting(txtbox.Tag, m_BereichId, txtbox.Text)
    End Sub

End Class
