' Hosts four ucDataGrid tables (users, groups, application spaces, commands), one per tab, and
' builds them only when not running in the designer. The groups and commands grids can be edited,
' and their save and reject buttons share two routed commands whose handlers walk m_ucDataGrids
' and compare the event's original source with each grid's buttons to find the grid concerned.
' Each grid gets a row-details template whose Grid is filled with a new details control whenever a
' row's details load. A context-menu entry on the groups grid runs a wizard that inserts a copy of
' the selected group, copies the chosen associations to it, then reloads the grids.
Imports System.Data
Imports System.ComponentModel
Imports ISH.Wpf.Controls
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class ucDOXRights


    ''' <summary>
    ''' Shared by every grid whose buttons are bound to them; the bindings added in the constructor
    ''' catch these commands as they bubble up from the grids inside the tabs.
    ''' </summary>
    Public Shared ReadOnly cmdSave As New RoutedCommand("Save", GetType(Window))
    Public Shared ReadOnly cmdReject As New RoutedCommand("Reject", GetType(Window))

#Region "Declarations"

    Dim m_User As ucDataGrid
    Dim m_Groups As ucDataGrid
    Dim m_AppSpaces As ucDataGrid
    Dim m_Commands As ucDataGrid

    ''' <summary>
    ''' Filled in the constructor in the order users, groups, app spaces, commands; the command
    ''' handlers search it to map a clicked button back to its grid, so a grid missing from it can
    ''' never enable or run save or reject.
    ''' </summary>
    Dim m_ucDataGrids As New List(Of ucDataGrid)


#End Region

#Region "Constructor"

    ''' <summary>
    ''' In design mode nothing below runs, not even InitializeComponent, so the designer shows an
    ''' empty control.
    ''' </summary>
    Public Sub New()
        ' Dieser Aufruf ist für den Designer notwendig.
        If DesignerProperties.GetIsInDesignMode(Me) = False Then
            InitializeComponent()

            ' Grids anlegen
            CreateUserGrid()
            CreateGroupGrid()
            CreateAppSpaceGrid()
            CreateCommandGrid()

            ' The grids must exist before they are listed here, because each Create method is what
            ' assigns the field being added.
            m_ucDataGrids.Add(m_User)
            m_ucDataGrids.Add(m_Groups)
            m_ucDataGrids.Add(m_AppSpaces)
            m_ucDataGrids.Add(m_Commands)

            CommandBindings.Add(New CommandBinding(cmdSave, AddressOf OnExecuteSave, AddressOf OnCanExecuteSave))
            CommandBindings.Add(New CommandBinding(cmdReject, AddressOf OnExecuteReject, AddressOf OnCanExecuteReject))

        End If

    End Sub

#End Region

#Region "Create Grids"

    ''' <summary>
    ''' The user grid is display-only: the data grid is read-only and its save, reject, new and
    ''' delete controls are collapsed, so no command binding is needed for it.
    ''' </summary>
    Private Sub CreateUserGrid()

        m_User = New ucDataGrid("User", "", "")
        m_User.dgDataGrid.IsReadOnly = True

        m_User.AddColumn("ID", "Id", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_User.AddColumn("Name", "Name", ucDataGrid.ColumnType.Text, False, "", "", "", "")
        m_User.AddColumn("Status", "Status", ucDataGrid.ColumnType.ComboBox, True, "", "", "", "")
        m_User.AddColumn("Loginname", "User", ucDataGrid.ColumnType.Text, False, "", "", "", "")
        m_User.AddColumn("OIDC_Loginname", "OIDC_LoginName", ucDataGrid.ColumnType.Text, False, "", "", "", "")
        m_User.AddColumn("PNR", "PNR", ucDataGrid.ColumnType.Text, False, "", "", "", "")
        m_User.AddColumn("Dienststelle", "DSTNRZK", ucDataGrid.ColumnType.ComboBox, False, "", "", "", "")
        m_User.AddColumn("Organisation", "Organisation", ucDataGrid.ColumnType.Text, False, "", "", "", "")
        m_User.AddColumn("E-Mail", "Email", ucDataGrid.ColumnType.Text, False, "", "", "", "")
        m_User.AddColumn("SMS-Paket (ixFMS)", "ixFMS", ucDataGrid.ColumnType.CheckBox, False, "", "", "", "")
        m_User.AddColumn("Workstation", "Workstation", ucDataGrid.ColumnType.Text, False, "", "", "", "")
        m_User.AddColumn("Notebook", "Notebook", ucDataGrid.ColumnType.Text, False, "", "", "", "")
        m_User.AddColumn("IT-Koordinator", "IT-Koordinator", ucDataGrid.ColumnType.Text, False, "", "", "", "")
        m_User.AddColumn("Letzter Login", "LastLogin", ucDataGrid.ColumnType.Text, True, "yyyy.MM.dd HH:mm:ss", "", "", "")
        m_User.AddColumn("Erinnerungssystem", "Remind", ucDataGrid.ColumnType.CheckBox, False, "", "", "", "")

        m_User.btnReject.Visibility = Visibility.Collapsed
        m_User.btnSave.Visibility = Visibility.Collapsed
        m_User.lblBer.Visibility = Visibility.Collapsed
        m_User.cmbBereich.Visibility = Visibility.Collapsed
        m_User.mnuNew.Visibility = Visibility.Collapsed
        m_User.mnuDel.Visibility = Visibility.Collapsed

        ' The details handlers cast the details element to Grid, so this resource must yield a
        ' Grid; FindResource throws if the key is missing.
        m_User.dgDataGrid.RowDetailsTemplate = Me.FindResource("DOXRowDetailsDummy")
        AddHandler m_User.dgDataGrid.LoadingRowDetails, AddressOf UserDetailsLoad

        tabUser.Content = m_User
        m_User.ApplyLayout()

    End Sub

#Region "ContextMenu"

    ''' <summary>
    ''' Created with the control, so the Handles clause on the click handler is wired before the
    ''' groups grid adds this item to its context menu.
    ''' </summary>
    Private WithEvents m_mnuCopyGroup As New MenuItem()
    Private WithEvents m_mnuGetLGRights As New MenuItem()

#End Region

    ''' <summary>
    ''' Groups is the only grid that keeps its new and delete menu entries and save and reject
    ''' buttons, and the only one given the copy-group menu entry.
    ''' </summary>
    Private Sub CreateGroupGrid()

        m_Groups = New ucDataGrid("DOXGruppen", "", "")

        m_Groups.AddColumn("ID", "ID", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_Groups.AddColumn("Name", "NAME", ucDataGrid.ColumnType.Text, False, "", "", "", "")
        m_Groups.AddColumn("Beschreibung", "DESCRIPTION", ucDataGrid.ColumnType.Text, False, "", "", "", "")
        m_Groups.AddColumn("Gruppentyp", "GROUPTYPE", ucDataGrid.ColumnType.ComboBox, False, "", "", "ID", "")

        ' Binding the buttons to the shared commands lets OnCanExecuteSave and OnCanExecuteReject
        ' decide their enabled state from this grid's pending changes.
        m_Groups.btnSave.Command = cmdSave
        m_Groups.btnReject.Command = cmdReject

        m_Groups.lblBer.Visibility = Visibility.Collapsed
        m_Groups.cmbBereich.Visibility = Visibility.Collapsed

        m_mnuCopyGroup.Header = "Gruppe kopieren"
        m_Groups.dgDataGrid.ContextMenu.Items.Add(m_mnuCopyGroup)

        m_Groups.dgDataGrid.RowDetailsTemplate = Me.FindResource("DOXRowDetailsDummy")
        AddHandler m_Groups.dgDataGrid.LoadingRowDetails, AddressOf GroupDetailsLoad

        tabGroups.Content = m_Groups
        m_Groups.ApplyLayout()

    End Sub
    Private Sub CreateAppSpaceGrid()
        m_AppSpaces = New ucDataGrid("Anwendungsbereiche", "", "")
        m_AppSpaces.dgDataGrid.IsReadOnly = True
        m_AppSpaces.AddColumn("ID", "APPSPACE_UID", ucDataGrid.ColumnType.Text, False, "", "", "", "")
        m_AppSpaces.AddColumn("Name", "NAME", ucDataGrid.ColumnType.Text, False, "", "", "", "")
        m_AppSpaces.mnuNew.Visibility = Visibility.Collapsed
        m_AppSpaces.mnuDel.Visibility = Visibility.Collapsed
        m_AppSpaces.btnReject.Visibility = Visibility.Collapsed
        m_AppSpaces.btnSave.Visibility = Visibility.Collapsed
        m_AppSpaces.lblBer.Visibility = Visibility.Collapsed
        m_AppSpaces.cmbBereich.Visibility = Visibility.Collapsed

        m_AppSpaces.dgDataGrid.RowDetailsTemplate = Me.FindResource("DOXRowDetailsDummy")
        AddHandler m_AppSpaces.dgDataGrid.LoadingRowDetails, AddressOf AppSpaceDetailsLoad

        tabAppSpaces.Content = m_AppSpaces
        m_AppSpaces.ApplyLayout()
    End Sub
    ''' <summary>
    ''' Commands can be edited in existing rows and saved or rejected, but rows cannot be added or
    ''' deleted because the new and delete entries are collapsed.
    ''' </summary>
    Private Sub CreateCommandGrid()
        m_Commands = New ucDataGrid("Commands", "", "")
        m_Commands.AddColumn("ID", "ID", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_Commands.AddColumn("Info", "TOOLTIP", ucDataGrid.ColumnType.Text, False, "", "", "", "")
        m_Commands.AddColumn("Text", "TEXT", ucDataGrid.ColumnType.Text, False, "", "", "", "")
        m_Commands.AddColumn("Systemname", "NAME", ucDataGrid.ColumnType.Text, True, "", "", "", "")

        m_Commands.btnReject.Command = cmdReject
        m_Commands.btnSave.Command = cmdSave

        m_Commands.mnuNew.Visibility = Visibility.Collapsed
        m_Commands.mnuDel.Visibility = Visibility.Collapsed

        m_Commands.lblBer.Visibility = Visibility.Collapsed
        m_Commands.cmbBereich.Visibility = Visibility.Collapsed

        m_Commands.dgDataGrid.RowDetailsTemplate = Me.FindResource("DOXRowDetailsDummy")
        AddHandler m_Commands.dgDataGrid.LoadingRowDetails, AddressOf CommandDetailsLoad

        tabCommands.Content = m_Commands
        m_Commands.ApplyLayout()
    End Sub

#End Region

#Region "Rowdetails"

    ''' <summary>
    ''' A fresh row-details control is created each time a user row's details load and is added to
    ''' the template's Grid without clearing it first.
    ''' </summary>
    Private Sub UserDetailsLoad(sender As Object, e As ISH.Wpf.Controls.DataGridRowDetailsEventArgs)
        Dim grid = CType(e.DetailsElement, Grid)
        Dim userdetails As New ucTORRANORUserRowDetails
        grid.Children.Add(userdetails)
    End Sub

    ''' <summary>
    ''' The handler is attached before the control goes into the tree, so a finished rights load on
    ''' any group's details refreshes both affected grids.
    ''' </summary>
    Private Sub GroupDetailsLoad(sender As Object, e As ISH.Wpf.Controls.DataGridRowDetailsEventArgs)
        Dim grid = CType(e.DetailsElement, Grid)
        Dim ctrl As New ucDOXGroupRowDetails
        AddHandler ctrl.GetLiegRightsFinished, AddressOf GetLiegRightsFinished

        ' A reused details element still holds the control of its earlier row.
        grid.Children.Clear()
        grid.Children.Add(ctrl)
    End Sub

    ''' <summary>
    ''' Reloads groups and users; the other two grids are left as they are.
    ''' </summary>
    Private Sub GetLiegRightsFinished()
        m_Groups.Reload()
        m_User.Reload()
    End Sub

    Private Sub AppSpaceDetailsLoad(sender As Object, e As ISH.Wpf.Controls.DataGridRowDetailsEventArgs)
        Dim grid = CType(e.DetailsElement, Grid)
        Dim appspacedetails As New ucDOXAppSpacesRowDetails
        grid.Children.Add(appspacedetails)
    End Sub

    Private Sub CommandDetailsLoad(sender As Object, e As ISH.Wpf.Controls.DataGridRowDetailsEventArgs)
        Dim grid = CType(e.DetailsElement, Grid)
        Dim commanddetails As New ucDOXCommandsRowDetails
        grid.Children.Add(commanddetails)
    End Sub

#End Region

#Region "Command handler"

    ''' <summary>
    ''' The owning ucDataGrid is found by its save button. Save is enabled only when
    ''' that grid's table has added or modified rows, so deletions alone never enable it.
    ''' </summary>
    Private Sub OnCanExecuteSave(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)

        ' Only the grid whose save button raised the query can set CanExecute; if none matches or
        ' no rows are pending, CanExecute stays at its default of False. GetChanges returns
        ' Nothing when no row is in a requested state, hence the Nothing test.
        For Each myUCGrid In m_ucDataGrids
            'ucDOX.dgDataGrid beinhaltet Groups oder Commands
            If e.OriginalSource Is myUCGrid.btnSave Then
                'Übergeordne ucDatagrid in Changes auf Veränderungen überprüfen
                If CType(myUCGrid.dgDataGrid.ItemsSource, DataView).Table.GetChanges(DataRowState.Added Or DataRowState.Modified) Is Nothing = False Then
                    e.CanExecute = True
                    e.Handled = True
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Only the groups and commands buttons lead to a save; the user and app-space save buttons are
    ''' collapsed and never bound to cmdSave.
    ''' </summary>
    Private Sub OnExecuteSave(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        'Changes speichern
        If e.OriginalSource Is m_Groups.btnSave Then
            Save_Groups()
        End If

        If e.OriginalSource Is m_Commands.btnSave Then
            Save_Commands()
        End If

    End Sub

    ''' <summary>
    ''' Uses the same added-or-modified test as save, so reject is enabled under exactly the same
    ''' conditions.
    ''' </summary>
    Private Sub OnCanExecuteReject(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)

        For Each myUCGrid In m_ucDataGrids
            'ucDOX.dgDataGrid beinhaltet Groups oder Commands
            If e.OriginalSource Is myUCGrid.btnReject Then
                'Übergeordne ucDatagrid in Changes auf Veränderungen überprüfen
                If CType(myUCGrid.dgDataGrid.ItemsSource, DataView).Table.GetChanges(DataRowState.Added Or DataRowState.Modified) Is Nothing = False Then
                    e.CanExecute = True
                    e.Handled = True
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' RejectChanges undoes every pending change in the whole table behind the view, not just the
    ''' visible or selected rows. ItemsSource must be a DataView or the cast throws.
    ''' </summary>
    Private Sub OnExecuteReject(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        'Changes verwerfen, in der Tabelle, die das Grid zeigt
        For Each myUCGrid In m_ucDataGrids
            If e.OriginalSource Is myUCGrid.btnReject Then
                CType(myUCGrid.dgDataGrid.ItemsSource, DataView).Table.RejectChanges()
            End If
        Next
    End Sub
#End Region

#Region "Save"

    ''' <summary>
    ''' Validation runs before the save, so if FelderPruefen throws, m_Groups.Save is skipped and
    ''' the pending changes stay in the table. The ApplicationException clause must stay ahead of
    ''' the general one, because Visual Basic uses the first Catch whose type matches.
    ''' </summary>
    Private Sub Save_Groups()
        Try
            ' Only modified and new rows are passed in, and NAME and DESCRIPTION are the columns
            ' checked; the field names shown by SaveError below match these two.
            FelderPruefen({m_Groups.ModRows, m_Groups.NewRows}, Nothing, New String() {"NAME", "DESCRIPTION"})
            m_Groups.Save()
        Catch ex As ApplicationException
            Dim FeldNamen = """Name"" und ""Beschreibung"""
            SaveError(ex, FeldNamen, "")
        Catch ex As Exception
            MsgBox("Es ist ein Fehler aufgetreten!" & vbCr & ex.Message, vbCritical, "Fehler...")
        End Try
    End Sub
    ''' <summary>
    ''' Same flow as Save_Groups, checking TEXT and TOOLTIP, which the message names by their column
    ''' headers Text and Info.
    ''' </summary>
    Private Sub Save_Commands()
        Try
            FelderPruefen({m_Commands.ModRows, m_Commands.NewRows}, Nothing, New String() {"TEXT", "TOOLTIP"})
            m_Commands.Save()
        Catch ex As ApplicationException
            Dim FeldNamen = """Text"" und ""Info"""
            SaveError(ex, FeldNamen, "")
        Catch ex As Exception
            MsgBox("Es ist ein Fehler aufgetreten!" & vbCr & ex.Message, vbCritical, "Fehler...")
        End Try
    End Sub

#End Region

#Region "Contextmenu copy Group"

    ''' <summary>
    ''' TypeOf on Nothing yields False, so this also exits when no row is selected or the selection
    ''' is not a DataRowView, for example the grid's new-item row.
    ''' </summary>
    Private Sub m_mnuCopyGroup_Click(sender As Object, e As RoutedEventArgs) Handles m_mnuCopyGroup.Click
        'Bearbeiter Gruppe Menüeintrag gefunden...
        If Not TypeOf m_Groups.dgDataGrid.SelectedItem Is DataRowView Then Exit Sub

        Dim doxData As New DOXGroupdata
        'Daten aus der markierten Zeile abgleichen
        doxData.Name = m_Groups.dgDataGrid.SelectedItem("NAME").ToString()
        doxData.Beschreibung = m_Groups.dgDataGrid.SelectedItem("DESCRIPTION").ToString()

        RunCopyGroupWizard(doxData, m_Groups.dgDataGrid.SelectedItem)

    End Sub

    ''' <summary>
    ''' The Name, Beschreibung and Copy flags are read from data only after the dialog closes, so
    ''' whatever the wizard leaves in that object is what gets inserted and copied. A False or
    ''' Nothing dialog result does nothing.
    ''' </summary>
    Private Sub RunCopyGroupWizard(ByVal data As DOXGroupdata, ByVal OriginalGroup As DataRowView)
        Dim wizard As New Wizard(data)
        If wizard.ShowDialog() Then
            Try
                Dim newRow = m_Groups.Table.NewRow
                newRow.Item("NAME") = data.Name
                newRow.Item("DESCRIPTION") = data.Beschreibung
                ' The row is built from the groups table's schema but written straight to the
                ' database, not added to m_Groups.Table; the grid sees it only after the reload
                ' further down.
                Database.InsertRow(newRow)

                ' Queried after the insert and passed as the target of every copy call, with the
                ' source group's ID as the first argument, so the insert must come first.
                Dim lastDOXGroupID As Integer = DBLayerDOX.GetLastDOXGroupID

                'Appspaces kopieren
                If data.CopyAppspaces Then
                    DBLayerDOX.CopyDOXAppspaces2Group(OriginalGroup.Item("ID"), lastDOXGroupID)
                End If
                'Commands kopieren
                If data.CopyCommands Then
                    DBLayerDOX.CopyDOXCommands2Group(OriginalGroup.Item("ID"), lastDOXGroupID)
                End If
                'Hidassigns kopieren
                If data.CopyHidAssigns Then
                    DBLayerDOX.CopyDOXHIDAssigns2Group(OriginalGroup.Item("ID"), lastDOXGroupID)
                End If
                'Users kopieren
                If data.CopyUser Then
                    DBLayerDOX.CopyDOXUsers2Group(OriginalGroup.Item("ID"), lastDOXGroupID)
                End If

                'Aktualisierte DOXGruppen-Liste an das Grid übergeben
                m_Groups.Table = Database.GetItemsSource(m_Groups.Type, "", "")
                m_Groups.ScrollToItem(lastDOXGroupID)

                m_User.Reload()
                m_AppSpaces.Reload()
                m_Commands.Reload()
            Catch ex As Exception
                ' The inner exception's message is preferred when present; it is put on the
                ' clipboard so the user can pass it on, and the dialog only says where it went.
                If ex.InnerException IsNot Nothing Then
                    My.Computer.Clipboard.SetText(ex.InnerException.Message)
                Else
                    My.Computer.Clipboard.SetText(ex.Message)
                End If
                MsgBox("Es ist ein Fehler aufgetreten!" & vbCr & "Die Fehlermeldung wurde in die Zwischenablage kopiert.", vbCritical, "Fehler...")
            End Try
        End If
    End Sub

#End Region

End Class
