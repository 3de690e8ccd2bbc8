' Builds the main window: loads assemblies and settings, starts logging, opens the first-time
' configuration dialog if needed, and then, only when a configuration exists, connects to the
' database and builds most of the user interface in code. If the connection points to no database
' or to "master", the user picks a database in a dialog and the connection string is rebuilt
' before anything else reads the data source. The users, groups and rights grids get extra
' toolbars, filter combo boxes and context-menu entries; routed commands are bound on the window,
' while the Prism DelegateCommand fields are attached directly to menu items. The fields below are
' created before the constructor body runs, so every control and command they hold already exists
' when it is configured here. All setup runs inside one Try, so a failure shows a message box and
' leaves the window partly built.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Data
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports Microsoft.Win32
Imports System.ComponentModel
Imports Microsoft.Practices.Prism.Commands

Partial Public Class Main
    Inherits Window

    ''' <summary>
    ''' Every step sits in one Try block, so any exception skips all remaining setup, including the
    ''' grid flags and the reload registration at the end. The window is still constructed and can
    ''' open with only part of its content.
    ''' </summary>
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

        Try
            ' Assemblies are loaded before the first property load. The later steps depend on that
            ' load.
            InitAssemblies()
            ' Properties are loaded once before logging starts, and the flags m_FirstConfig and
            ' m_NoConfig are only read after this call.
            Call InitializeProperties(False, Nothing)

            InitLogging()

            ' On a first run the configuration dialog opens, and the properties are loaded again
            ' so the values entered there take effect before the database setup below.
            If m_FirstConfig Then
                OpenFConfig()
                InitializeProperties(False, Nothing)
            End If

            ' Without a configuration, everything tied to the database, the grids and the extra
            ' tabs is skipped. Only the status filter call, the save-request flags and the reload
            ' registration after End If still run.
            If Not m_NoConfig Then

                ' Builds m_DataSource from the current Database.ConnStr. Everything below reads
                ' it, so this must come before the database check.
                Database.InitializeDatasource()

                ' A connection with no database, or one pointing at "master", counts as having no
                ' application database chosen. The user then picks one from the dictionary
                ' returned by GetRKVViewDB.
                If Database.m_DataSource.Connection.Database Is Nothing OrElse Database.m_DataSource.Connection.Database = "master" Then
                    Dim RVDB As New Dictionary(Of String, String)
                    Dim ConfigSel As New WConfigSelector(Nothing)
                    RVDB = Database.GetRKVViewDB
                    ConfigSel.cmbConfigs.ItemsSource = RVDB
                    ConfigSel.ShowDialog()
                    ' The connection string is split on ";" and its second segment is replaced as
                    ' a whole by the selected entry. For example "A=x;B=master;C=y" becomes
                    ' "A=x;<selection>;C=y", so the selection must itself be a complete segment. A
                    ' string with only one segment throws here, and the outer Catch handles it.
                    Dim arstrConnStr As String() = Database.ConnStr.Split(";")
                    arstrConnStr(1) = ConfigSel.SelectedConfig
                    Database.ConnStr = Join(arstrConnStr, ";")
                    ' The selected entry also becomes the window title suffix applied further
                    ' down.
                    MyTitle = ConfigSel.SelectedConfig
                    ' Rebuilds the data source from the new connection string, so that
                    ' AdminStudioDoxInfrastructure and every later database call use the chosen
                    ' database.
                    Database.InitializeDatasource()
                End If
                AdminStudioDoxInfrastructure.Initialize(Database.m_DataSource)

                ' Reads the "RKVView_URL" entry from the web configuration. Baselink is only
                ' overwritten when a non-null, non-DBNull value comes back.
                Dim sBaselink = ISH.BLL.FMWebLayer.GetWebConfigProperty(Database.m_DataSource, "RKVView_URL", Nothing)
                If Not sBaselink Is Nothing AndAlso sBaselink IsNot DBNull.Value AndAlso sBaselink IsNot String.Empty Then
                    Baselink = sBaselink
                    ' A missing trailing slash is added, so "abc" becomes "abc/". Paths can then
                    ' be appended directly.
                    If Not sBaselink.ToString.LastOrDefault = "/" Then
                        Baselink += "/"
                    End If
                End If

                ' Without a selected or configured title, the XAML title stays unchanged.
                If MyTitle <> "" Then
                    Title = "Rechteverwaltung - " + MyTitle
                End If

                ' The three buttons are shown or collapsed together by the single ShowLDAPButton
                ' flag.
                cmdLDAPRights.Visibility = IIf(ShowLDAPButton, Visibility.Visible, Visibility.Collapsed)
                cmdDeleteUsers.Visibility = IIf(ShowLDAPButton, Visibility.Visible, Visibility.Collapsed)
                cmdUserPreview.Visibility = IIf(ShowLDAPButton, Visibility.Visible, Visibility.Collapsed)

                ' The saved size is restored only when both width and height are nonzero. A zero
                ' in either one keeps the size from XAML.
                If My.Settings.LastWidth <> 0 AndAlso My.Settings.LastHeight <> 0 Then
                    Width = My.Settings.LastWidth
                    Height = My.Settings.LastHeight
                End If
                WindowStartupLocation = WindowStartupLocation.CenterScreen


                ' These toolbar buttons get routed commands, whose CommandBindings are added
                ' further down. Until then their CanExecute is not evaluated by any handler on
                ' this window.
                btnSaveAll.Command = cmdSave
                btnRejectAll.Command = cmdReject
                btnReload.Command = cmdReload

                ' InitUsers, InitGroups and InitRights run before m_User, m_Groups and m_Rights
                ' are used below.
                InitUsers()
                InitGroups()
                InitRights()

                ' A stored zoom of 0 leaves the slider at its XAML value.
                If My.Settings.ZoomValue <> 0 Then
                    ZoomSlider.Value = My.Settings.ZoomValue
                End If

                ' m_ucDataGrids keeps the three grids in the order users, groups, rights.
                m_ucDataGrids.Add(m_User)
                m_ucDataGrids.Add(m_Groups)
                m_ucDataGrids.Add(m_Rights)
                dockUser.Children.Add(m_User)
                dockGroups.Children.Add(m_Groups)
                dockRights.Children.Add(m_Rights)


                'User
                m_stPanUser.Height = 23
                ' NaN is WPF's Auto size, so the panel grows to fit its buttons.
                m_stPanUser.Width = Double.NaN
                ' With a top margin of 27 and a height of 23, this button row ends at 50. That
                ' fits above the grid, whose top margin is 54.
                m_stPanUser.Margin = New Thickness(0, 27, 0, 0)
                m_stPanUser.VerticalAlignment = VerticalAlignment.Top
                m_stPanUser.Orientation = Orientation.Horizontal

                ' The top margin of 54 clears the button row (27 + 23 = 50) with 4 units of space.
                ' The bottom margin of 34 is kept free below the grid.
                m_User.dgDataGrid.Margin = New Thickness(0, 54, 0, 34)
                m_User.Grid1.Children.Add(m_stPanUser)

                m_btnNewUser.Content = "Neuer Benutzer"
                m_btnNewUser.Padding = New Thickness(10, 0, 10, 0)
                m_btnNewUser.Command = cmdNewUser
                m_stPanUser.Children.Add(m_btnNewUser)

                m_btnCopyUser.Content = "Benutzer kopieren"
                m_btnCopyUser.Padding = New Thickness(10, 0, 10, 0)
                m_btnCopyUser.Margin = New Thickness(5, 0, 0, 0)
                m_btnCopyUser.Command = cmdCopyUser
                m_stPanUser.Children.Add(m_btnCopyUser)

                'Gruppe / Status

                m_stPanUser2.Height = 23
                m_stPanUser2.Width = Double.NaN
                ' This second row sits at the top edge (top 0), offset 550 to the right, and holds
                ' the group and status filters.
                m_stPanUser2.Margin = New Thickness(550, 0, 0, 0)
                m_stPanUser2.VerticalAlignment = VerticalAlignment.Top
                m_stPanUser2.Orientation = Orientation.Horizontal

                m_User.Grid1.Children.Add(m_stPanUser2)

                m_lblUserGroups.Content = "Gruppen:"
                m_lblUserGroups.Padding = New Thickness(5, 0, 10, 0)
                m_lblUserGroups.VerticalAlignment = VerticalAlignment.Center
                m_stPanUser2.Children.Add(m_lblUserGroups)

                m_cmbUserGroups.DisplayMemberPath = "NAME"
                m_cmbUserGroups.SelectedValuePath = "ID"

                ' The group filter lists the groups from the database plus a synthetic first row
                ' with ID 0 and the name "Alle Gruppen". Selecting value 0 then makes that row the
                ' initial choice.
                Dim tblGruppen As DataTable = Database.GetItemsSource("Gruppen", "", "")
                Dim trNewGruppen As DataRow = tblGruppen.NewRow()
                trNewGruppen("ID") = 0
                trNewGruppen("NAME") = "Alle Gruppen"
                tblGruppen.Rows.InsertAt(trNewGruppen, 0)
                m_cmbUserGroups.ItemsSource = tblGruppen.DefaultView

                ' The initial value is set before the SelectionChanged handler is attached, so it
                ' does not trigger UserGroupChanged.
                m_cmbUserGroups.SelectedValue = 0


                m_cmbUserGroups.IsEditable = False
                m_cmbUserGroups.Width = 200
                m_cmbUserGroups.Margin = New Thickness(5, 0, 0, 0)
                AddHandler m_cmbUserGroups.SelectionChanged, AddressOf UserGroupChanged
                m_stPanUser2.Children.Add(m_cmbUserGroups)

                m_lblUserStatus.Content = "Status:"
                m_lblUserStatus.Padding = New Thickness(5, 0, 10, 0)
                m_lblUserStatus.VerticalAlignment = VerticalAlignment.Center
                m_stPanUser2.Children.Add(m_lblUserStatus)

                ' The status filter table is built in memory with one row per UserStates value,
                ' holding its numeric value and enum name. A synthetic row with ID -1 and the name
                ' "Alle" is inserted at the top.
                Dim tblStatus As New DataTable("Stati")
                tblStatus.Columns.Add("ID", GetType(Integer))
                tblStatus.Columns.Add("Status", GetType(String))

                For Each i As Integer In [Enum].GetValues(GetType(UserStates))
                    tblStatus.Rows.Add(i, [Enum].GetName(GetType(UserStates), i))
                Next

                Dim trNewStatus = tblStatus.NewRow
                trNewStatus("ID") = -1
                trNewStatus("Status") = "Alle"
                tblStatus.Rows.InsertAt(trNewStatus, 0)

                ' AcceptChanges marks every row as unchanged, including the inserted "Alle" row.
                tblStatus.AcceptChanges()

                m_cmbUserStatus.DisplayMemberPath = "Status"
                m_cmbUserStatus.SelectedValuePath = "ID"
                m_cmbUserStatus.ItemsSource = tblStatus.DefaultView
                ' Preselects the row whose ID is 10. If no row has that ID, nothing is selected.
                ' As with the group filter, this is set before UserStatusChanged is attached, so
                ' it raises no event.
                m_cmbUserStatus.SelectedValue = 10
                m_cmbUserStatus.IsEditable = False
                m_cmbUserStatus.Width = 200
                m_cmbUserStatus.Margin = New Thickness(5, 0, 0, 0)
                AddHandler m_cmbUserStatus.SelectionChanged, AddressOf UserStatusChanged
                m_stPanUser2.Children.Add(m_cmbUserStatus)

                m_mnuCopyUser.Header = "Benutzer kopieren"
                m_mnuCopyUser.Command = cmdCopyUser
                ' These Insert positions count the items already in the grid's context menu,
                ' including the ones inserted just before. Each insert shifts later items down,
                ' and an index beyond the current count throws.
                m_User.dgDataGrid.ContextMenu.Items.Insert(1, m_mnuCopyUser)

                ' Renames the existing delete entry of the user grid for users.
                m_User.mnuDel.Header = "Benutzer löschen"

                m_mnuCopyToAssigns.Header = "Rechtezuweisungen zu selektiertem Benutzer kopieren (von einem Anderen)"
                m_mnuCopyToAssigns.Command = m_CommandCopyToAssigns
                m_User.dgDataGrid.ContextMenu.Items.Insert(3, m_mnuCopyToAssigns)

                m_mnuCopyFromAssigns.Header = "Rechtezuweisungen von selektiertem Benutzer kopieren (zu einem Anderen)"
                m_mnuCopyFromAssigns.Command = m_CommandCopyFromAssigns
                m_User.dgDataGrid.ContextMenu.Items.Insert(4, m_mnuCopyFromAssigns)

                ' The separator at index 5 closes the block of copy entries inserted at positions
                ' 1, 3 and 4.
                m_User.dgDataGrid.ContextMenu.Items.Insert(5, New Separator)

                m_User.dgDataGrid.ContextMenu.Items.Add(New Separator)

                ' Both export-style entries use Click handlers instead of commands, so no
                ' CanExecute logic affects their enabled state.
                Dim addMail As MenuItem = New MenuItem
                addMail.Header = "Ausgewählte Benutzer zur E-Mail-Liste hinzufügen"
                AddHandler addMail.Click, AddressOf FillEmailList
                m_User.dgDataGrid.ContextMenu.Items.Add(addMail)

                Dim toExcel As MenuItem = New MenuItem
                toExcel.Header = "Ausgewählte Benutzer in Excel exportieren"
                AddHandler toExcel.Click, AddressOf UserExcelExport
                m_User.dgDataGrid.ContextMenu.Items.Add(toExcel)

                m_User.dgDataGrid.ContextMenu.Items.Add(New Separator)

                m_mnuChangeLizenz.Header = "Lizenz ändern"
                m_mnuChangeLizenz.Command = m_cmdChangeLizenz
                m_User.dgDataGrid.ContextMenu.Items.Add(m_mnuChangeLizenz)

                m_mnuPasswortAblaufdatum.Header = "Passwort Ablaufdatum setzen"
                m_mnuPasswortAblaufdatum.Command = m_cmdPasswortAblaufdatum
                m_User.dgDataGrid.ContextMenu.Items.Add(m_mnuPasswortAblaufdatum)

                ' The absence entry is added only when ShowPMFinish is True. The binding for
                ' cmdCancelEvent further down is added either way.
                If ShowPMFinish = True Then
                    m_mnuCancelEvent.Header = "Abwesenheit bestätigt"
                    m_mnuCancelEvent.Command = cmdCancelEvent
                    m_User.dgDataGrid.ContextMenu.Items.Add(m_mnuCancelEvent)
                End If

                'Groups
                m_stPanGrpAppSpaces.Height = 23
                m_stPanGrpAppSpaces.Width = Double.NaN
                ' The application-area filter panel sits on the groups grid's top row, offset 550
                ' from the left.
                m_stPanGrpAppSpaces.Margin = New Thickness(550, 0, 0, 0)
                m_stPanGrpAppSpaces.VerticalAlignment = VerticalAlignment.Top
                m_stPanGrpAppSpaces.Orientation = Orientation.Horizontal

                m_Groups.Grid1.Children.Add(m_stPanGrpAppSpaces)


                m_lGrpAppSpaces.Content = "Anwendungsbereiche:"
                m_lGrpAppSpaces.Padding = New Thickness(5, 0, 10, 0)
                m_lGrpAppSpaces.VerticalAlignment = VerticalAlignment.Center
                m_stPanGrpAppSpaces.Children.Add(m_lGrpAppSpaces)
                ' The combo box is filled before GroupAppSpaceChanged is attached, so any
                ' selection made while loading raises no handler.
                LoadGrpAppSpaces()
                m_cmbGrpAppSpaces.IsEditable = False
                m_cmbGrpAppSpaces.Width = 150
                m_cmbGrpAppSpaces.Margin = New Thickness(5, 0, 0, 0)
                AddHandler m_cmbGrpAppSpaces.SelectionChanged, AddressOf GroupAppSpaceChanged
                m_stPanGrpAppSpaces.Children.Add(m_cmbGrpAppSpaces)

                m_stPanGroups.Height = 23
                m_stPanGroups.Width = Double.NaN
                ' The group-type filter and group buttons sit further right, at an offset of 850
                ' on the same top row.
                m_stPanGroups.Margin = New Thickness(850, 0, 0, 0)
                m_stPanGroups.VerticalAlignment = VerticalAlignment.Top
                m_stPanGroups.Orientation = Orientation.Horizontal

                m_Groups.Grid1.Children.Add(m_stPanGroups)

                m_lblGroups.Content = "Gruppen:"
                m_lblGroups.Padding = New Thickness(5, 0, 10, 0)
                m_lblGroups.VerticalAlignment = VerticalAlignment.Center
                m_stPanGroups.Children.Add(m_lblGroups)

                ' The group-type filter is a fixed list of strings, and "Alle" is the first entry.
                ' It is selected before GroupChanged is attached.
                m_cmbGroups.Items.Add("Alle")
                m_cmbGroups.Items.Add("Liegenschaftsgruppe")
                m_cmbGroups.Items.Add("Kontextgruppe")
                m_cmbGroups.Items.Add("Obergruppe")
                m_cmbGroups.Items.Add("Kombinierte Gruppe")
                m_cmbGroups.Items.Add("Systemgruppe")
                m_cmbGroups.Items.Add("Standard")
                m_cmbGroups.Items.Add("DOX")
                m_cmbGroups.Items.Add("DOX Kombiniert")
                m_cmbGroups.Items.Add("DOX HID")

                m_cmbGroups.SelectedItem = "Alle"

                m_cmbGroups.IsEditable = False
                m_cmbGroups.Width = 150
                m_cmbGroups.Margin = New Thickness(5, 0, 0, 0)
                AddHandler m_cmbGroups.SelectionChanged, AddressOf GroupChanged
                m_stPanGroups.Children.Add(m_cmbGroups)

                m_btnNewGroup.Content = "Neue Gruppe"
                m_btnNewGroup.Padding = New Thickness(10, 0, 10, 0)
                m_btnNewGroup.Margin = New Thickness(5, 0, 0, 0)
                m_btnNewGroup.Command = cmdNewGroup
                m_stPanGroups.Children.Add(m_btnNewGroup)

                m_btnCopyGroup.Content = "Gruppe kopieren"
                m_btnCopyGroup.Padding = New Thickness(10, 0, 10, 0)
                m_btnCopyGroup.Margin = New Thickness(5, 0, 0, 0)
                m_btnCopyGroup.Command = cmdCopyGroup
                m_stPanGroups.Children.Add(m_btnCopyGroup)

                m_btnCreateLG.Content = "Liegenschaftsgruppen erstellen"
                m_btnCreateLG.Padding = New Thickness(10, 0, 10, 0)
                m_btnCreateLG.Margin = New Thickness(5, 0, 0, 0)
                m_btnCreateLG.Command = cmdCreateLG
                m_stPanGroups.Children.Add(m_btnCreateLG)

                m_mnuCopyGroup.Header = "Gruppe kopieren"
                m_mnuCopyGroup.Command = cmdCopyGroup
                ' Index 1 places the copy entry right after the first item of the groups grid's
                ' existing menu.
                m_Groups.dgDataGrid.ContextMenu.Items.Insert(1, m_mnuCopyGroup)

                m_mnuGetEMail.Header = "E-Mail aus Personaldaten holen"
                m_mnuGetEMail.Command = cmdGetEMail
                ' This e-mail entry is added to the user grid's menu, even though it sits among
                ' the group setup.
                m_User.dgDataGrid.ContextMenu.Items.Add(m_mnuGetEMail)

                m_mnuConvertGroup.Header = "Gruppe konvertieren"
                m_mnuConvertGroup.Command = cmdConvertGroup
                m_Groups.dgDataGrid.ContextMenu.Items.Add(m_mnuConvertGroup)

                m_mnuCopyRight.Header = "Recht kopieren"
                m_mnuCopyRight.Command = cmdCopyRight
                m_Rights.dgDataGrid.ContextMenu.Items.Add(m_mnuCopyRight)

                ' The three start entries appear at the end of the user grid's menu in this order.
                ' Each is driven by its own DelegateCommand field.
                m_mnuStartRKVView.Header = "RKV-View mit diesem Benutzer starten."
                m_mnuStartRKVView.Command = m_CommandStartRKVView
                m_User.dgDataGrid.ContextMenu.Items.Add(m_mnuStartRKVView)

                m_mnuStartRKVViewClipboard.Header = "RKV-View mit diesem Benutzer starten in die Zwischenablage."
                m_mnuStartRKVViewClipboard.Command = m_CommandStartRKVViewClipboard
                m_User.dgDataGrid.ContextMenu.Items.Add(m_mnuStartRKVViewClipboard)

                m_mnuStartRKVViewWebClipboard.Header = "RKV-View-Web mit diesem Benutzer starten in die Zwischenablage."
                m_mnuStartRKVViewWebClipboard.Command = m_CommandStartRKVViewWebClipboard
                m_User.dgDataGrid.ContextMenu.Items.Add(m_mnuStartRKVViewWebClipboard)

                m_mnuCopyToGroupAssigns.Header = "Rechtezuweisungen zu selektierter Gruppe kopieren (von einer Anderen)"
                m_mnuCopyToGroupAssigns.Command = m_CommandCopyToGroupAssigns
                m_Groups.dgDataGrid.ContextMenu.Items.Add(m_mnuCopyToGroupAssigns)

                m_mnuCopyFromGroupAssigns.Header = "Rechtezuweisungen von selektierter Gruppe kopieren (zu einer Anderen)"
                m_mnuCopyFromGroupAssigns.Command = m_CommandCopyFromGroupAssigns
                m_Groups.dgDataGrid.ContextMenu.Items.Add(m_mnuCopyFromGroupAssigns)

                ' The separate-rights entry is the last item added to the groups grid's menu.
                m_mnuSeperateGrouppAssigns.Header = "Rechtetrennen"
                m_mnuSeperateGrouppAssigns.Command = m_CommandSeperateGroupAssigns
                m_Groups.dgDataGrid.ContextMenu.Items.Add(m_mnuSeperateGrouppAssigns)

                'Anfang Email
                CreateEmailList()
                'Ende Email

                CommandBindings.Add(New CommandBinding(cmdCopyUser, AddressOf OnExecuteCopyUser, AddressOf OnCanExecuteCopyUser))
                CommandBindings.Add(New CommandBinding(cmdGetEMail, AddressOf OnExecuteGetEMail, AddressOf OnCanExecuteGetEMail))
                CommandBindings.Add(New CommandBinding(cmdNewUser, AddressOf OnExecuteNewUser, AddressOf OnCanExecuteNewUser))
                CommandBindings.Add(New CommandBinding(cmdSave, AddressOf OnExecuteSave, AddressOf OnCanExecuteSave))
                CommandBindings.Add(New CommandBinding(cmdNewGroup, AddressOf OnExecuteNewGroup, AddressOf OnCanExecuteNewGroup))
                CommandBindings.Add(New CommandBinding(cmdCopyGroup, AddressOf OnExecuteCopyGroup, AddressOf OnCanExecuteCopyGroup))
                CommandBindings.Add(New CommandBinding(cmdCopyRight, AddressOf OnExecuteCopyRight, AddressOf OnCanExecuteCopyRight))
                CommandBindings.Add(New CommandBinding(cmdRight, AddressOf OnExecuteRight, AddressOf OnCanExecuteRight))
                CommandBindings.Add(New CommandBinding(cmdReject, AddressOf OnExecuteReject, AddressOf OnCanExecuteReject))
                CommandBindings.Add(New CommandBinding(cmdReload, AddressOf OnExecuteReload, AddressOf OnCanExecuteReload))
                CommandBindings.Add(New CommandBinding(cmdConvertGroup, AddressOf OnExecuteConvertGroup, AddressOf OnCanExecuteConvertGroup))
                CommandBindings.Add(New CommandBinding(cmdCancelEvent, AddressOf OnExecuteCancelEvent, AddressOf OnCanExecuteCancelEvent))
                CommandBindings.Add(New CommandBinding(cmdCreateLG, AddressOf OnCreateLG, AddressOf OnCanCreateLG))

                ' Each remaining tab gets a new instance of its user control, created only when a
                ' configuration exists.
                tabDOX.Content = New ucDOXAdmin()
                tabImEx.Content = New ucImportExport()
                tabRKVConfig.Content = New ucRKVConfig()
                tabRKVWebConfig.Content = New ucWebConfig()
                tabLocalization.Content = New ucLocalization()
                tabATV.Content = New ucATV()
                tabRH.Content = New ucRechteHistorie()
            End If

            ' Calls the status filter handler once with Nothing as sender and arguments. The
            ' preselection above raised no event, so this applies it. It also runs when there is
            ' no configuration.
            UserStatusChanged(Nothing, Nothing)
            ' Save-change prompts are switched on for all three grids only after the grids are
            ' built and the initial filter has run.
            m_User.DoRequestSaveChanges = True
            m_Groups.DoRequestSaveChanges = True
            m_Rights.DoRequestSaveChanges = True

            ' Registers cmdReload in ReloadCommands, the last step on the success path.
            ReloadCommands.Add(cmdReload)
        Catch ex As Exception
            ' The message shows ex.ToString, which includes the exception type and stack trace.
            ' Critical and OkOnly are combined into one MsgBoxStyle.
            MsgBox("Fehler beim starten." & vbNewLine & ex.ToString, CType(MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, MsgBoxStyle))
        End Try

    End Sub


    ''' <summary>
    ''' The field initializers below run before the constructor body, so every control and command
    ''' here exists when the constructor configures it.
    ''' </summary>
    Dim m_LoggedIn As Boolean = False
    ''' <summary>
    ''' Starts as an empty list of rows.
    ''' </summary>
    Dim m_Elements As New List(Of DataRow)()

    ''' <summary>
    ''' These user-grid controls are built in code and placed into m_User.Grid1 by the constructor,
    ''' not declared in XAML.
    ''' </summary>
    Dim m_stPanUser As New StackPanel()
    Dim m_stPanUser2 As New StackPanel()
    Dim m_lblUserGroups As New Label()
    Dim m_lblUserStatus As New Label()
    Dim m_cmbUserGroups As New ComboBox()
    Dim m_cmbUserStatus As New ComboBox()
    ''' <summary>
    ''' The e-mail list combo box; CreateEmailList is called in the constructor.
    ''' </summary>
    Dim m_cmbEmailList As New ComboBox()
    Dim m_btnNewUser As New Button()
    Dim m_btnCopyUser As New Button()
    Dim m_mnuCopyUser As New MenuItem()
    Dim m_mnuChangeLizenz As New MenuItem()
    Dim m_mnuGetEMail As New MenuItem()
    Dim m_mnuCancelEvent As New MenuItem()
    Dim m_mnuStartRKVView As New MenuItem()
    Dim m_mnuStartRKVViewClipboard As New MenuItem()
    Dim m_mnuStartRKVViewWebClipboard As New MenuItem()

    ''' <summary>
    ''' These menu entries are wired to the copy and separate DelegateCommand fields in the
    ''' constructor. The user-related pair goes into the user grid's menu, the group-related ones
    ''' into the groups grid's menu.
    ''' </summary>
    Dim m_mnuCopyToAssigns As New MenuItem()
    Dim m_mnuCopyFromAssigns As New MenuItem()
    Dim m_mnuCopyToGroupAssigns As New MenuItem()
    Dim m_mnuCopyFromGroupAssigns As New MenuItem()
    Dim m_mnuSeperateGrouppAssigns As New MenuItem()

    Dim m_mnuPasswortAblaufdatum As New MenuItem()

    Dim m_stPanGroups As New StackPanel()
    Dim m_btnNewGroup As New Button()
    Dim m_btnCopyGroup As New Button()
    Dim m_btnCreateLG As New Button()
    Dim m_mnuCopyGroup As New MenuItem()
    Dim m_mnuConvertGroup As New MenuItem()
    Dim m_lblGroups As New Label()
    ''' <summary>
    ''' Unlike its neighbours this combo box is Public, so code outside the class can read or change
    ''' the selected group type.
    ''' </summary>
    Public m_cmbGroups As New ComboBox()

    ''' <summary>
    ''' Starts as an empty string.
    ''' </summary>
    Private m_ConvertTo As String = ""

    Dim m_stPanGrpAppSpaces As New StackPanel()
    Dim m_lGrpAppSpaces As New Label()
    Dim m_cmbGrpAppSpaces As New ComboBox()

    Dim m_mnuCopyRight As New MenuItem()

    ''' <summary>
    ''' Shared, so the value is the same for every instance of the window.
    ''' </summary>
    Public Shared RKVViewExe As String
    Private m_Baselink As String = ""

    ''' <summary>
    ''' Starts as True for every new window.
    ''' </summary>
    Public DoSupressRequestSaveChanges As Boolean = True
    ''' <summary>
    ''' Filled by the constructor with the users, groups and rights grids in that order.
    ''' </summary>
    Dim m_ucDataGrids As New List(Of ucDataGrid)

#Region "Commands"
    ''' <summary>
    ''' Each DelegateCommand pairs an execute handler with a CanExecute predicate that receives the
    ''' command parameter as Object. Because they are field initializers, they exist before the
    ''' constructor assigns them to menu items.
    ''' </summary>
    Dim m_CommandSendMail As New DelegateCommand(Of Object)(New Action(Of Object)(AddressOf OnSendMail), New Func(Of Object, Boolean)(AddressOf OnCanSendMail))
    Dim m_CommandSetCloudPassword As New DelegateCommand(Of Object)(New Action(Of Object)(AddressOf OnSetCloudPassword), New Func(Of Object, Boolean)(AddressOf OnCanSetCloudPassword))

    ''' <summary>
    ''' These three back the start entries on the user grid's menu.
    ''' </summary>
    Dim m_CommandStartRKVView As New DelegateCommand(Of Object)(New Action(Of Object)(AddressOf OnStartRKVView), New Func(Of Object, Boolean)(AddressOf OnCanStartRKVView))
    Dim m_CommandStartRKVViewClipboard As New DelegateCommand(Of Object)(New Action(Of Object)(AddressOf OnStartRKVViewClipboard), New Func(Of Object, Boolean)(AddressOf OnCanStartRKVViewClipboard))
    Dim m_CommandStartRKVViewWebClipboard As New DelegateCommand(Of Object)(New Action(Of Object)(AddressOf OnStartRKVViewWebClipboard), New Func(Of Object, Boolean)(AddressOf OnCanStartRKVViewWebClipboard))

    ''' <summary>
    ''' These two back the user-to-user rights copy entries inserted at positions 3 and 4 of the
    ''' user grid's menu.
    ''' </summary>
    Dim m_CommandCopyToAssigns As New DelegateCommand(Of Object)(New Action(Of Object)(AddressOf OnCopyToAssigns), New Func(Of Object, Boolean)(AddressOf OnCanCopyToAssigns))
    Dim m_CommandCopyFromAssigns As New DelegateCommand(Of Object)(New Action(Of Object)(AddressOf OnCopyFromAssigns), New Func(Of Object, Boolean)(AddressOf OnCanCopyFromAssigns))

    ''' <summary>
    ''' These three back the copy and separate entries on the groups grid's menu.
    ''' </summary>
    Dim m_CommandCopyToGroupAssigns As New DelegateCommand(Of Object)(New Action(Of Object)(AddressOf OnCopyToGroupAssigns), New Func(Of Object, Boolean)(AddressOf OnCanCopyToGroupAssigns))
    Dim m_CommandCopyFromGroupAssigns As New DelegateCommand(Of Object)(New Action(Of Object)(AddressOf OnCopyFromGroupAssigns), New Func(Of Object, Boolean)(AddressOf OnCanCopyFromGroupAssigns))
    Dim m_CommandSeperateGroupAssigns As New DelegateCommand(Of Object)(New Action(Of Object)(AddressOf OnSeperateGroupAssigns), New Func(Of Object, Boolean)(AddressOf OnCanSeperateGroupAssigns))


    Dim m_cmdChangeMandant As New DelegateCommand(Of Object)(New Action(Of Object)(AddressOf OnChangeMandant), New Func(Of Object, Boolean)(AddressOf OnCanChangeMandant))
    ''' <summary>
    ''' This command drives the "Lizenz ändern" user menu entry; the next field drives the
    ''' password-expiry entry.
    ''' </summary>
    Dim m_cmdChangeLizenz As New DelegateCommand(Of Object)(New Action(Of Object)(AddressOf OnChangeLizenz), New Func(Of Object, Boolean)(AddressOf OnCanChangeLizenz))
    Dim m_cmdPasswortAblaufdatum As New DelegateCommand(Of Object)(New Action(Of Object)(AddressOf OnChangePasswortAblaufdatum), New Func(Of Object, Boolean)(AddressOf OnCanChangePasswortAblaufdatum))

#End Region

End Class
