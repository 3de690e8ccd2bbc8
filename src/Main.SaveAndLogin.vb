' Holds the save, validation, login and grid-command logic of the main window for its user, group
' and rights grids. Each Save_ method runs FelderPruefen over the grid's modified and new rows.
' Any blank or non-numeric field raises an ApplicationException whose @Fields/@NumFields
' placeholders SaveError fills in for the message box. Login and Logout flip m_LoggedIn and enable
' or hide the tabs, buttons and menus to match. The CanExecute/Execute pairs read the single
' selected grid row and hand its values to a wizard, or, for group conversion, rewrite its Typ
' column. The Click handler of each conversion menu item stores its target type in m_ConvertTo for
' the convert command to use.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports ISH.BLL
Imports ISH.Wpf.Controls
Imports ISHObjectLibrary

Partial Public Class Main
    Inherits Window

    ''' <summary>
    ''' Replaced with a new Login object on each call to Login() that does not skip the dialog.
    ''' </summary>
    Private m_Login As Login
    ''' <summary>
    ''' Declared WithEvents so handlers elsewhere in the class can react to the user grid;
    ''' Save_User, the copy-user command and UserGrid_SizeChanged all work on it.
    ''' </summary>
    Private WithEvents m_User As ucDataGrid
    Private WithEvents m_Groups As ucDataGrid
    Private WithEvents m_Rights As ucDataGrid

    ''' <summary>
    ''' The selection window is keyed by table name and the current detail row's id; after OK, each
    ''' chosen group is unassigned from userId.
    ''' </summary>
    Private Sub DelDOXGroup2User(ByVal userId As Integer)
        Dim strTab As String = "DDOXGr2Us"
        SelWindowCommons(strTab, m_Row.Item.row("id"), False)
        m_SelWindow.Title = "Benutzer """ & m_Row.Item.row("name") & """ DOX-Gruppen entfernen"
        m_SelWindow.DataGrid.AddColumn("ID", "ID")
        m_SelWindow.DataGrid.AddColumn("Name", "NAME")
        m_SelWindow.DataGrid.AddColumn("Gruppentyp", "GROUPTYPE", ucDataGrid.ColumnType.ComboBox, True, , , "ID")
        m_SelWindow.DataGrid.AddColumn("Beschreibung", "DESCRIPTION")
        If m_SelWindow.ShowDialog Then
            For Each m In m_SelWindow.Elements
                DBLayerDOX.UnAssignUser2DOXGroup(userId, m("ID"))
            Next
            ' Groups and rights are reloaded after the unassignments, and the detail pane is
            ' rebuilt from m_Row and m_DetailElem, so all three views show the new assignments.
            m_Groups.Reload()
            m_Rights.Reload()
            UserDetailsLoad(Nothing, New ISH.Wpf.Controls.DataGridRowDetailsEventArgs(m_Row, m_DetailElem))
        End If
    End Sub

    Private Sub Save_User()
        Try
            If m_User.ModRows IsNot Nothing Then
                ' Blank required fields throw an ApplicationException here, before the length and
                ' duplicate checks, and SaveError reports it.
                FelderPruefen({m_User.ModRows, m_User.NewRows}, Nothing, "Name", "User", "PNR", "DSTNRZK")

                Dim arrDuplicates As New List(Of String)
                Dim arrPNRs As New List(Of String)

                ' Each row is checked for length limits and duplicate PNRs before anything is
                ' saved; a plain Exception stops the loop and skips m_User.Save.
                For Each dtrow As DataRow In m_User.ModRows.Rows
                    If dtrow("PNR").ToString.Length > 10 Then
                        MsgBox("Eine PNR darf nicht länger als 10 Zeichen sein.", MsgBoxStyle.Exclamation, "Speichern...")
                        Throw New Exception
                    End If
                    If dtrow("DSTNRZK").ToString.Length > 200 Then
                        MsgBox("Eine Dienststelle darf nicht länger als 200 Zeichen sein.", MsgBoxStyle.Exclamation, "Speichern...")
                        Throw New Exception
                    End If

                    ' A PNR seen earlier in this batch is listed as a duplicate. For rows with
                    ' PNRs A, B, A, the second A is added.
                    If Not arrPNRs.Contains(dtrow("PNR")) Then
                        arrPNRs.Add(dtrow("PNR"))
                    Else
                        arrDuplicates.Add(dtrow("PNR"))
                    End If

                    ' Database.PNRExists is asked with both the PNR and the row's Id, so a PNR can
                    ' also be flagged by the database check, and the same value may be listed
                    ' twice.
                    If Database.PNRExists(dtrow("PNR"), dtrow("Id")) Then
                        arrDuplicates.Add(dtrow("PNR"))
                    End If
                Next

                If arrDuplicates.Count > 0 Then
                    'fehler...
                    arrDuplicates.Sort()

                    'alle duplicates in einem String ...
                    Dim dup As String = ""
                    ' Distinct removes repeats after sorting, so "A, A, B" becomes "A, B, " and
                    ' TrimEnd then drops the trailing comma and space.
                    For Each s In arrDuplicates.Distinct
                        dup &= s & ", "
                    Next
                    dup = dup.TrimEnd(",", " ")

                    MsgBox("Eine PNR darf nur einmal vorkommen." + vbCr + "Fehlerhafte PNRs:" + vbCr + dup, MsgBoxStyle.Exclamation, "Speichern...")
                    Throw New Exception
                End If

                m_User.Save()
            End If
        Catch ex As ApplicationException
            ' The field list passed here replaces @Fields in the FelderPruefen message.
            SaveError(ex, """Name"", ""Loginname"", ""PNR"" und ""Dienststelle""")
        Catch ex As Exception
            MsgBox("Beim Speichern ist ein unerwarteter Fehler aufgetreten!" & vbNewLine & ex.ToString, MsgBoxStyle.Critical, "Speichern...")
        End Try
    End Sub

    Private Sub Save_Groups()
        Try
            If m_Groups.ModRows IsNot Nothing Then
                ' The group query names the column "NAME"; FelderPruefen matches captions exactly.
                FelderPruefen({m_Groups.ModRows, m_Groups.NewRows}, Nothing, "NAME", "Remark")
                ' Reached only when no required group field is blank.
                m_Groups.Save()
            End If


        Catch ex As ApplicationException
            SaveError(ex, """Name"" und ""Beschreibung""")
        Catch ex As Exception
            MsgBox("Beim Speichern ist ein unerwarteter Fehler aufgetreten!" & vbNewLine & ex.ToString, MsgBoxStyle.Critical, "Speichern...")
        End Try
    End Sub

    Private Sub Save_Rights()
        Try
            If m_Rights.ModRows IsNot Nothing Then
                ' GroupLevel is both required and numeric-only. ReloadBereiche runs after each
                ' save so other grids pick up the changed rights.
                FelderPruefen({m_Rights.ModRows, m_Rights.NewRows}, {"GroupLevel"}, "ProvidedName", "GroupLevel", "Description")
                m_Rights.Save()
                ReloadBereiche()
            End If
            If m_Rights.NewRows IsNot Nothing Then
                FelderPruefen({m_Rights.NewRows, m_Rights.NewRows}, {"GroupLevel"}, "ProvidedName", "GroupLevel", "Description")
                m_Rights.Save()
                ReloadBereiche()
            End If
        Catch ex As ApplicationException
            ' The second argument fills @Fields and the third @NumFields, matching whichever
            ' FelderPruefen message was raised.
            SaveError(ex, """Bereich"", ""Gruppenlevel"" und ""Beschreibung""", """Gruppenlevel""")
        Catch ex As Exception
            MsgBox("Beim Speichern ist ein unerwarteter Fehler aufgetreten!" & vbNewLine & ex.ToString, MsgBoxStyle.Critical, "Speichern...")
        End Try
    End Sub

    ''' <summary>
    ''' Shared so other windows can reuse it. A message without the placeholders is shown unchanged.
    ''' </summary>
    Public Shared Sub SaveError(ByVal ex As Exception, Optional fields As String = "", Optional numfields As String = "")
        Dim message As String = ex.Message
        message = message.Replace("@Fields", fields)
        message = message.Replace("@NumFields", numfields)

        MsgBox("Die Daten konnten nicht gespeichert werden!" + vbCr + message, MsgBoxStyle.Exclamation, "Speichern...")
    End Sub

    'in pruefnum Felder angeben, die auf Ziffern geprüft werden sollen
    Public Shared Sub FelderPruefen(ByVal DataTables() As DataTable, ByVal pruefnum() As String, ByVal ParamArray pruef() As String)
        ' Null tables are skipped, so callers may pass NewRows or ModRows even when one of them is
        ' Nothing.
        For Each dt In DataTables
            If dt IsNot Nothing Then
                For Each dtrow As DataRow In dt.Rows
                    For Each dval As DataColumn In dt.Columns
                        If pruef IsNot Nothing Then
                            If pruef.Count > 0 Then
                                ' Columns are matched by Caption, and the same Caption is used as
                                ' the column name for the row lookup.
                                If pruef.Contains(dval.Caption) Then
                                    ' A DBNull value turns into "" through ToString, so a null
                                    ' counts as blank. The check stops at the first blank field in
                                    ' any row.
                                    If Trim(dtrow(dval.Caption).ToString) = "" Then
                                        Throw New ApplicationException("Die Felder @Fields müssen ausgefüllt sein!")
                                    End If
                                End If
                            End If
                        End If

                        If pruefnum IsNot Nothing Then
                            If pruefnum.Count > 0 Then
                                If pruefnum.Contains(dval.Caption) Then
                                    ' IsNumeric alone would accept decimals and exponents, so
                                    ' commas, points and lowercase "e" are rejected as well. "42"
                                    ' passes, while "4,2", "4.2" and "" fail.
                                    If Not IsNumeric(dtrow(dval.Caption).ToString) OrElse dtrow(dval.Caption).ToString.Contains(",") OrElse dtrow(dval.Caption).ToString.Contains(".") OrElse dtrow(dval.Caption).ToString.Contains("e") Then
                                        Throw New ApplicationException("Die Felder @NumFields dürfen nur Ziffern enthalten!")
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next
            End If
        Next
    End Sub

    Private Sub ReloadBereiche()
        ' Calls LoadBereiche on each grid in m_ucDataGrids so they match the rights just saved.
        For Each bereichControl In m_ucDataGrids
            bereichControl.LoadBereiche()
        Next
    End Sub

    Private Sub Main_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        ' As in Main.New, a size is applied only when both values were stored (first start: 0).
        If My.Settings.LastWidth <> 0 AndAlso My.Settings.LastHeight <> 0 Then
            Me.Width = My.Settings.LastWidth
            Me.Height = My.Settings.LastHeight
        End If
        ' The window state is restored whether or not a size was stored.
        Me.WindowState = My.Settings.WindowState
        ' Login runs before any import, so the import works with the login state just set.
        Login()

        'If /import was used start import and then exit the app
        If Not Application.ArgumentImport = String.Empty Then
            Try
                mGrid.IsEnabled = False
                ' The grid stays disabled for the whole import. On failure the catch shows the
                ' error, and the application shuts down in both cases.
                ImportFile(Application.ArgumentImport)
                mGrid.IsEnabled = True
            Catch ex As Exception
                MsgBox("Fehler beim Importieren! " + vbNewLine & ex.ToString, MsgBoxStyle.Exclamation)
            End Try

            My.Application.Shutdown()
        End If
    End Sub

    Private Sub ImportFile(importFile As String)
        If System.IO.File.Exists(importFile) Then
            ' The view model is taken from the import/export tab's DataContext; DirectCast throws
            ' if the content or DataContext is of another type.
            Dim viewModel = DirectCast(DirectCast(tabImEx.Content, ucImportExport).DataContext, ImportExportViewModel)
            viewModel.Import(importFile)
        Else
            ' Caught by Main_Loaded, which shows the message before shutting down.
            Throw New Exception($"Die angegebene Datei ({importFile}) für den Import konnte nicht gefunden werden!")
        End If
    End Sub

    Private Sub Login()
        ' A logged-in command-line argument skips the login dialog entirely.
        If Application.IsArgumentLoggedIn Then
            m_LoggedIn = True
        Else
            Dim Text As String = ""
            m_Login = New Login
            ' GetNameAndPass fills Text with any message to show; a false result with empty Text
            ' fails the login without a message box.
            If m_Login.GetNameAndPass(Text) = False Then
                If Text <> "" Then
                    MsgBox(Text, MsgBoxStyle.Exclamation, "Anmeldung...")
                End If
                m_LoggedIn = False
            Else
                m_LoggedIn = True
            End If
        End If
        If m_LoggedIn Then
            lblNotAllowed.Visibility = Visibility.Hidden
            tcMain.Visibility = Visibility.Visible
        Else
            lblNotAllowed.Visibility = Visibility.Visible
            tcMain.Visibility = Visibility.Hidden
        End If
        cmdLDAPRights.IsEnabled = m_LoggedIn
        cmdUserPreview.IsEnabled = m_LoggedIn
        cmdDeleteUsers.IsEnabled = m_LoggedIn
        ' cmdPrompts depends only on the data source configuration, not on m_LoggedIn.
        cmdPrompts.Visibility = If(Database.m_DataSource.IsLLLMConfigured(), Visibility.Visible, Visibility.Collapsed)
        cmdReport.IsEnabled = m_LoggedIn
        mnuItemLogout.IsEnabled = m_LoggedIn
        mnuConfig.IsEnabled = m_LoggedIn
        mnuItemLogin.IsEnabled = Not m_LoggedIn
        mnuItemDeleteDouble.IsEnabled = m_LoggedIn
        svMain.IsEnabled = m_LoggedIn
    End Sub

    Private Sub Logout()
        ' m_LoggedIn is cleared first, so each IsEnabled below is set from the new false value.
        m_LoggedIn = False
        mnuItemLogout.IsEnabled = m_LoggedIn
        mnuConfig.IsEnabled = m_LoggedIn
        mnuItemLogin.IsEnabled = Not m_LoggedIn
        mnuItemDeleteDouble.IsEnabled = m_LoggedIn
        cmdLDAPRights.IsEnabled = m_LoggedIn
        cmdUserPreview.IsEnabled = m_LoggedIn
        cmdDeleteUsers.IsEnabled = m_LoggedIn
        cmdReport.IsEnabled = m_LoggedIn
        tcMain.Visibility = Visibility.Hidden
        lblNotAllowed.Visibility = Visibility.Visible
    End Sub

    Private Sub mnuItemLogin_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles mnuItemLogin.Click
        Login()
    End Sub
    Private Sub mnuItemLogout_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles mnuItemLogout.Click
        Logout()
    End Sub
    ''' <summary>
    ''' Each grid's offset grows by 23 from user to groups to rights. At a height of 500 the caps
    ''' are 477, 454 and 431.
    ''' </summary>
    Private Sub UserGrid_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles UserGrid.SizeChanged
        If m_User IsNot Nothing Then
            m_User.MaxHeight = e.NewSize.Height - 23
        End If
        If m_Groups IsNot Nothing Then
            m_Groups.MaxHeight = e.NewSize.Height - 46
        End If
        If m_Rights IsNot Nothing Then
            m_Rights.MaxHeight = e.NewSize.Height - 69
        End If
    End Sub
    ''' <summary>
    ''' The copy-user command runs only for exactly one selected row; otherwise CanExecute keeps its
    ''' default false.
    ''' </summary>
    Private Sub OnCanExecuteCopyUser(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If m_User.dgDataGrid.SelectedItems.Count = 1 Then
            e.CanExecute = True
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Copies the selected user's data into a new Userdata with NewId 0 and opens the new-user
    ''' wizard with it. CInt and CType throw if Id or Status is DBNull.
    ''' </summary>
    Private Sub OnExecuteCopyUser(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Dim ud As Userdata = New Userdata()
        ud.OldId = CInt(m_User.dgDataGrid.SelectedItem("Id"))
        ud.NewId = 0
        ud.Dienststelle = m_User.dgDataGrid.SelectedItem("DSTNRZK").ToString
        ud.Organisation = m_User.dgDataGrid.SelectedItem("Organisation").ToString
        ud.Status = CType(m_User.dgDataGrid.SelectedItem("Status"), UserStates)
        ud.LizenzType = m_User.dgDataGrid.SelectedItem("LizenzType").ToString
        ' A missing client id becomes 0.
        If IsDBNull(m_User.dgDataGrid.SelectedItem("MANDANT_ID")) Then
            ud.Mandant = 0
        Else
            ud.Mandant = CInt(m_User.dgDataGrid.SelectedItem("MANDANT_ID"))
        End If
        ' An empty license type gets the wizard's placeholder text.
        If ud.LizenzType = "" Then
            ud.LizenzType = "Bitte wählen"
        End If
        RunNewUserWizard(ud)
    End Sub
    Private Sub OnCanExecuteCopyGroup(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If m_Groups.dgDataGrid.SelectedItems.Count = 1 Then
            e.CanExecute = True
            e.Handled = True
        End If
    End Sub
    Private Sub OnExecuteCopyGroup(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        ' DOX groups, compared without regard to case, go to the copy wizard together with the
        ' selected row. All other types use the new-group wizard with False.
        If m_Groups.dgDataGrid.SelectedItem("TypeName").ToString.ToLower = "dox" Then
            Dim gd As New DOXGroupdata()
            gd.Name = m_Groups.dgDataGrid.SelectedItem("NAME").ToString
            gd.Beschreibung = m_Groups.dgDataGrid.SelectedItem("Remark").ToString
            gd.GruppenTyp = m_Groups.dgDataGrid.SelectedItem("GroupType").ToString
            RunCopyGroupWizard(gd, m_Groups.dgDataGrid.SelectedItem)
        Else
            Dim gd As New Groupdata()
            gd.Type = m_Groups.dgDataGrid.SelectedItem("Typ").ToString
            gd.Name = m_Groups.dgDataGrid.SelectedItem("Name").ToString
            gd.Bezeichnung = m_Groups.dgDataGrid.SelectedItem("Remark").ToString
            If m_Groups.dgDataGrid.SelectedItem("TypeName").ToString.ToLower = "dox" Then
                gd.Type = "DOX"
                gd.GroupType = m_Groups.dgDataGrid.SelectedItem("GroupType")
            End If

            RunNewGroupWizard(gd, False, m_Groups.dgDataGrid.SelectedItem)
        End If
    End Sub

    Private Sub OnCanCreateLG(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        ' Always available, whatever the selection.
        e.CanExecute = True
        e.Handled = True
    End Sub

    Private Sub OnCreateLG(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)

        Dim dlg As New WCreateLG
        dlg.ShowDialog()
        ' The groups grid is reloaded whatever the dialog returned.
        m_Groups.Reload()

    End Sub


    Private Sub OnCanExecuteCopyRight(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If m_Rights.dgDataGrid.SelectedItems.Count = 1 Then
            e.CanExecute = True
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' CBool and CInt throw if AllowRead, AllowWrite or GroupLevel is DBNull.
    ''' </summary>
    Private Sub OnExecuteCopyRight(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Dim rd As Rightdata = New Rightdata
        rd.Bereich = m_Rights.dgDataGrid.SelectedItem("ProvidedName").ToString
        rd.Read = CBool(m_Rights.dgDataGrid.SelectedItem("AllowRead"))
        rd.Write = CBool(m_Rights.dgDataGrid.SelectedItem("AllowWrite"))
        rd.GroupLevel = CInt(m_Rights.dgDataGrid.SelectedItem("GroupLevel"))
        rd.Beschreibung = m_Rights.dgDataGrid.SelectedItem("Description")
        RunCopyRightWizard(rd, m_Rights.dgDataGrid.SelectedItem)
    End Sub

    Private Sub OnCanExecuteConvertGroup(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If m_Groups.dgDataGrid.SelectedItems.Count = 1 Then
            e.CanExecute = True
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' m_ConvertTo is the type stored by ConvertClick from the chosen menu item.
    ''' </summary>
    Private Sub OnExecuteConvertGroup(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            DirectCast(m_Groups.dgDataGrid.SelectedItem, DataRowView).BeginEdit()
            DirectCast(m_Groups.dgDataGrid.SelectedItem, DataRowView)("Typ") = m_ConvertTo
            ' EndEdit runs before the save, so the row is Modified and the new Typ is stored with it.
            DirectCast(m_Groups.dgDataGrid.SelectedItem, DataRowView).EndEdit()

            ' Only a confirmed conversion to KG deletes the group's ixXTab rows and saves. In
            ' every other case the edited Typ stays in the grid unsaved.
            If Microsoft.Windows.Controls.MessageBox.Show("Vor dem Konvertieren werden alle Daten gespiechert. Das Konvertieren kann nicht rückgängig gemacht werden.", "?", MessageBoxButton.OKCancel) = MessageBoxResult.OK AndAlso m_ConvertTo = "KG" Then
                'Delete Project to group assignments
                Dim id As Object = DirectCast(m_Groups.dgDataGrid.SelectedItem, DataRowView)("ID")
                'hier *muß* XTab genommen werden, da der Index ixXId nur die Werte Syncid und RK-ID enthält
                Dim Parameters As List(Of DbParameter) = New List(Of DbParameter)
                Parameters.Add(New SqlParameter("@Projekt", "Projekt"))
                Parameters.Add(New SqlParameter("@Gruppe", "Gruppe"))
                Dim Xid3 As Integer = 4
                ' Removes the rows whose Id2 is this group's ID and whose XId is Xid3.
                Dim sqlComVersion As String = "Delete From ixXTab Where Id2 = @t_id2 AND XId = @t_Xid"
                Dim pList As List(Of DbParameter) = New List(Of DbParameter)
                pList.Add(New SqlParameter("@t_id2", id))
                pList.Add(New SqlParameter("@t_Xid", Xid3))
                Database.m_DataSource.ExcecuteNonQuery(sqlComVersion, pList.ToArray)

                m_Groups.Save()
            End If

            ' The selected row is shaded light gray after the branch above, whether or not the
            ' save ran.
            Dim m As ISH.Wpf.Controls.DataGridRow = m_Groups.dgDataGrid.ItemContainerGenerator.ContainerFromItem(m_Groups.dgDataGrid.SelectedItem)
            m.Background = Media.Brushes.LightGray
        Catch ex As Exception
            MsgBox("Fehler beim Gruppe konvertieren!" & vbNewLine & ex.ToString)
        End Try
    End Sub
    Private Sub GroupContextOpening(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The convert submenu is rebuilt each time the menu opens, so it always matches the
        ' current selection.
        m_mnuConvertGroup.Items.Clear()

        If m_Groups.dgDataGrid.SelectedItems.Count = 1 Then
            ' Conversion is offered only when exactly one ix group is selected. For other group
            ' types the submenu is disabled.
            If m_Groups.dgDataGrid.SelectedItem("TypeName").ToString.ToLower = "ix" Then
                'vorerst geht das nur für ix-Gruppen
                'für andere muss das über eine Umschalrung der Config gegangen werden!
                Dim types As String() = New String() {"LG", "KG", "OG", "CG", "SG"}
                For Each t In types
                    ' The group's current type is left out. For a group with Typ "KG" the menu
                    ' lists LG, OG, CG and SG.
                    If m_Groups.dgDataGrid.SelectedItem("Typ") <> t Then
                        Dim mi As New MenuItem()
                        mi.Header = t
                        mi.Command = cmdConvertGroup
                        ' Each item carries both the convert command and this Click handler, which
                        ' records its header as the target type.
                        AddHandler mi.Click, AddressOf ConvertClick
                        m_mnuConvertGroup.Items.Add(mi)
                    End If
                Next
                m_mnuConvertGroup.IsEnabled = True
            Else
                m_mnuConvertGroup.IsEnabled = False
            End If
        Else
            m_mnuConvertGroup.IsEnabled = False
        End If
    End Sub

    Private Sub ConvertClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The header is the type string taken from the types array in GroupContextOpening.
        m_ConvertTo = CType(sender, MenuItem).Header
    End Sub

    Private Sub OnCanExecuteGetEMail(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        ' Unlike the copy commands, this allows any number of selected users above zero.
        If m_User.dgDataGrid.SelectedItems.Count > 0 Then
            e.CanExecute = True
            e.Handled = True
        End If
    End Sub
End Class
