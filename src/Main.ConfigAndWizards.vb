' Sets up the configuration folder and logging for the main window at startup. It also handles the
' window's group and user filter combo boxes, the grid sorting, the e-mail collection list, the
' Excel export and the wizards that create or copy users, groups and rights. InitializeProperties
' picks a folder beside the executable, creates it if needed, hands it to ISH.PropertyService and
' keeps the choice in shared fields. The wizard methods act on the result of a Wizard dialog. On
' success they refresh the grid that changed, scroll to the new row and reload the other two of
' m_User, m_Groups and m_Rights so all three stay consistent.
Option Explicit On

Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports ISH.Wpf.Controls
Imports ISH.BLL

Partial Public Class Main
	Inherits Window

#Region " Member "

	''' <summary>
	''' Folder chosen by InitializeProperties when Config is False; it stays unset if the service
	''' was already initialized or the Config flag is set.
	''' </summary>
	Private Shared ConfigDir As String
	''' <summary>
	''' Set to True right before the application is asked to shut down because no configuration
	''' folder could be resolved.
	''' </summary>
	Private Shared m_NoConfig As Boolean
	''' <summary>
	''' True when InitializeProperties had to create the chosen configuration folder, meaning the
	''' folder is used for the first time.
	''' </summary>
	Private Shared m_FirstConfig As Boolean

#End Region


#Region " InitAssemblies "

	Private Sub InitAssemblies()

		Dim oTmp As Xceed.Wpf.Toolkit.AutoSelectTextBox

		'---- Forcing usage of these assemblies -----
		oTmp = New Xceed.Wpf.Toolkit.AutoSelectTextBox

		Dim oDBLayer As New DOX.Module.Common.DBLayer

		Dim oDBLayerITDoc As New DOX.Framework.Core.ModuleLayers.ITDoc.DBLayerITDoc

	End Sub

#End Region


	''' <summary>
	''' With Config True, the fixed "Config" folder is created if missing, and the service is
	''' initialized and loaded again regardless of PropertyService.Initialized. With Config False,
	''' nothing happens once the service is initialized.
	''' </summary>
	Friend Shared Sub InitializeProperties(Config As Boolean, Optional selectConfig As String = Nothing)
		' ### wenn selectConfig vom Shell vorgegeben wird, aber nicht Nothing ist, dann wird versucht dieses auszuwählen
		' ### oder wenn nur ein Eintrag in der Config Liste vorhanden ist, ist auch keine Auswahl nötig und es wird dieses eine genommen
		' ### wir wenn keine Einträge vorhanden sind, dann wird als Fallback "Config" genutzt, um auch bei Defaultinstallation zu funktionieren
		' ### liegt das Verzeichnis nicht vor dann wird dieses neu angelegt, um doch wieder arbeiten zu können
		If Not Config Then
			If Not ISH.PropertyService.Initialized Then
				Dim srcDir As IO.DirectoryInfo
				Dim appConfig() As IO.DirectoryInfo

				srcDir = New IO.DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
				appConfig = srcDir.GetDirectories("Config_*")

				Dim DefaultConfig As String = ""
				Dim DefaultConfigFromEx = True
				' In VB a Nothing string compares equal to "", so an omitted selectConfig skips
				' this block and the automatic choice below runs. For example, "Test" matches
				' "Config_Test" in any letter case. No match leaves DefaultConfig empty, so the
				' combined path is the base directory itself and the shutdown branch below is
				' taken.
				If selectConfig <> String.Empty Then
					DefaultConfigFromEx = False
					DefaultConfig = appConfig.Where(Function(tDir) EndsWithIgnoreCase(tDir.Name, selectConfig)).Select(Function(tDir) tDir.Name).FirstOrDefault
					If DefaultConfig Is Nothing Then
						DefaultConfig = ""
					End If
					DefaultConfig = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, DefaultConfig)
				End If

				If DefaultConfigFromEx Then
					If appConfig.Count > 0 Then
						If appConfig.Count = 1 Then
							DefaultConfig = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, appConfig(0).Name)
						Else
							Dim configList As Dictionary(Of String, String) = New Dictionary(Of String, String)
							For Each Directory In appConfig
								' The key drops the first seven characters, the length of
								' "Config_", so "Config_Test" (11 characters) is offered as
								' "Test". The full folder name stays the value used after the
								' selection.
								configList.Add(Microsoft.VisualBasic.Right(Directory.Name, Directory.Name.Length - 7), Directory.Name)

							Next
							Dim test = New WConfigSelector(configList)
							' ShowDialog blocks until the selector closes, and its SelectedConfig
							' is then joined to the base directory. An empty selection therefore
							' equals the base directory and ends in the shutdown branch.
							test.ShowDialog()
							DefaultConfig = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, test.SelectedConfig)
						End If
					Else
						' With no Config_* folder at all, the code falls back to "Config", which
						' is created below if it does not exist.
						DefaultConfig = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Config")
					End If

				End If

				' Path.Combine with an empty second part returns the base directory unchanged, so
				' this comparison detects that no folder name was resolved.
				If DefaultConfig <> AppDomain.CurrentDomain.BaseDirectory Then
					If Not IO.Directory.Exists(DefaultConfig) Then
						m_FirstConfig = True
						IO.Directory.CreateDirectory(DefaultConfig)
					End If
					ConfigDir = DefaultConfig
					' The same folder is passed for both directory arguments, and Load is called
					' only after InitializeService has set up the service.
					ISH.PropertyService.InitializeService(DefaultConfig, DefaultConfig, "Rechteverwaltung")
					ISH.PropertyService.Load()
				Else
					MsgBox("Es wurde keine Konfigurationsdatei angegeben." & vbNewLine &
						   "Das Programm wird geschlossen.", vbExclamation)
					m_NoConfig = True
					My.Application.Shutdown()
				End If
			End If
		Else
			Dim path = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Config")

			If Not IO.Directory.Exists(path) Then
				IO.Directory.CreateDirectory(path)
			End If
			ISH.PropertyService.InitializeService(path, path, "Rechteverwaltung")
			ISH.PropertyService.Load()
		End If


	End Sub

#Region " Logging "
	''' <summary>
	''' Any exception during setup is caught and discarded, so a logging problem cannot stop
	''' startup.
	''' </summary>
	Private Shared Sub InitLogging()
		Try
			Dim PfadDatei As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LogSettings.xml")
			If IO.File.Exists(PfadDatei) Then
				log4net.Config.XmlConfigurator.Configure(New IO.FileInfo(PfadDatei))
				' Only file appenders are changed. Each keeps just the file name of its configured
				' path, dropping any directory part, and ActivateOptions runs again so the new
				' file takes effect.
				For Each ap In log4net.LogManager.GetRepository.GetAppenders
					If TypeOf ap Is log4net.Appender.FileAppender Then
						Dim t As log4net.Appender.FileAppender = DirectCast(ap, log4net.Appender.FileAppender)
						t.File = IO.Path.Combine(IO.Path.GetFileName(t.File))
						t.ActivateOptions()
					End If
				Next
			Else
				' Without a settings file, one file appender writes "DefaultLog.txt" with date,
				' level, calling class and message per line, appending across runs. The repository
				' threshold is raised to Error so lower levels are dropped. The layout and
				' appender are each activated before use, as log4net requires for options set in
				' code.
				Dim layout As New log4net.Layout.PatternLayout("%d, %p, %C - [%m]%n")
				Dim appender As New log4net.Appender.FileAppender
				layout.ActivateOptions()
				appender.Layout = layout
				appender.File = IO.Path.Combine("DefaultLog.txt")
				appender.AppendToFile = True
				appender.ActivateOptions()
				log4net.LogManager.GetRepository.Threshold = log4net.Core.Level.Error
				log4net.Config.BasicConfigurator.Configure(appender)
			End If
		Catch ex As Exception

		End Try

	End Sub

#End Region

#Region " MenuItems "

	Private Sub mnuConfig_Click(sender As Object, e As RoutedEventArgs) Handles mnuConfig.Click
		OpenFConfig()
	End Sub

	''' <summary>
	''' RestoreValues is called before ShowDialog, so whatever it sets is already in place when the
	''' modal form opens.
	''' </summary>
	Private Sub OpenFConfig()
		Dim fEinstellungen As New FConfig
		fEinstellungen.RestoreValues()
		fEinstellungen.ShowDialog()
	End Sub

#End Region

#Region " Sorting "

	''' <summary>
	''' User, Groups and Rights
	''' </summary>
	Private Sub UserSorting(sender As Object, e As ISH.Wpf.Controls.DataGridSortingEventArgs)
		' For every column except Name, this replaces the grid's own sort: it toggles the
		' direction, adds Name ascending as a tie-breaker and marks the event handled. A click on
		' Name falls through to the grid's default sorting. Example: the first click on a column
		' with no direction sorts it ascending, then by Name. The next click makes it descending,
		' still with Name ascending second.
		Dim tmpdg As ISH.Wpf.Controls.DataGrid = DirectCast(sender, ISH.Wpf.Controls.DataGrid)

		If e.Column.Header <> "Name" Then
			If e.Column.SortDirection Is Nothing OrElse e.Column.SortDirection = ListSortDirection.Descending Then
				e.Column.SortDirection = ListSortDirection.Ascending
			ElseIf e.Column.SortDirection = ListSortDirection.Ascending Then
				e.Column.SortDirection = ListSortDirection.Descending
			End If

			' Clearing first discards the previous column's sort, so only the clicked column and
			' Name apply.
			tmpdg.Items.SortDescriptions.Clear()
			tmpdg.Items.SortDescriptions.Add(New SortDescription(e.Column.SortMemberPath, e.Column.SortDirection))
			tmpdg.Items.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))
			e.Handled = True
		End If
	End Sub

#End Region

#Region " Group "

	Private Sub GroupChanged(sender As Object, e As SelectionChangedEventArgs)
		' Reacts only when exactly one item was added. The group type text is translated to its
		' short code and combined with the application space UID currently selected.
		If e.AddedItems.Count = 1 Then
			m_Groups.FilterGruppen(GetGroupShort(e.AddedItems(0)), m_cmbGrpAppSpaces.SelectedValue.ToString)
		End If
	End Sub

	''' <summary>
	''' Maps a group type display text to the short code the group filter expects, ignoring case.
	''' For example, "Kombinierte Gruppe" becomes "CG", and any text not listed is returned
	''' unchanged.
	''' </summary>
	Private Function GetGroupShort(groupLong As String)
		Dim ret = groupLong
		Select Case groupLong.ToLower
			Case "liegenschaftsgruppe"
				ret = "LG"
			Case "kontextgruppe"
				ret = "KG"
			Case "obergruppe"
				ret = "OG"
			Case "kombinierte gruppe"
				ret = "CG"
			Case "systemgruppe"
				ret = "SG"
			Case "alle"
				ret = "Alle"
			Case "standard"
				ret = "IX"
			Case "dox"
				ret = "DOX"
			Case "dox kombiniert"
				ret = "DOXK"
			Case "dox hid"
				ret = "DOXH"
		End Select
		Return ret
	End Function

	Private Sub LoadGrpAppSpaces()
		Dim dtTmp As DataTable = Database.SelectDoxAppSpaces()
		' A synthetic "Alle" row is inserted at index 0 with the empty GUID text as its UID. It is
		' then selected by that same text, so the combo box starts on the unfiltered choice.
		Dim Row As DataRow = dtTmp.NewRow

		Row("APPSPACE_UID") = Guid.Empty.ToString
		Row("NAME") = "Alle"
		dtTmp.Rows.InsertAt(Row, 0)

		m_cmbGrpAppSpaces.ItemsSource = dtTmp.DefaultView
		m_cmbGrpAppSpaces.SelectedValuePath = "APPSPACE_UID"
		m_cmbGrpAppSpaces.DisplayMemberPath = "NAME"

		m_cmbGrpAppSpaces.SelectedValue = Guid.Empty.ToString
	End Sub

	Private Sub GroupAppSpaceChanged(sender As Object, e As SelectionChangedEventArgs)
		' Applies the same filter as GroupChanged but reads the group type from m_cmbGroups
		' instead of the event. A change in either combo box therefore re-filters with both
		' current values.
		m_Groups.FilterGruppen(GetGroupShort(m_cmbGroups.SelectedValue), m_cmbGrpAppSpaces.SelectedValue.ToString)
	End Sub

#End Region

#Region " UserComboBoxes "

	Private Sub UserGroupChanged(sender As Object, e As SelectionChangedEventArgs)
		' The Nothing checks in these handlers skip selection changes that leave no value
		' selected.
		If m_cmbUserGroups.SelectedValue IsNot Nothing Then
			m_User.GruppeChanged(m_cmbUserGroups.SelectedValue)
		End If
	End Sub

	Private Sub UserStatusChanged(sender As Object, e As SelectionChangedEventArgs)
		If m_cmbUserStatus.SelectedValue IsNot Nothing Then
			m_User.UserStatusChanged(m_cmbUserStatus.SelectedValue)
		End If
	End Sub

	Private Sub UserBereichChanged(sender As Object, e As SelectionChangedEventArgs)
		' Loads the groups of the newly selected area, prepends an "Alle Gruppen" row with Id 0
		' and selects it, so the group filter resets whenever the area changes.
		If e.AddedItems.Count > 0 Then
			Dim dtGroups As DataTable
			Dim dr As DataRow

			dtGroups = Database.GetGroupList(e.AddedItems(0))

			dr = dtGroups.NewRow
			dr("Id") = 0
			dr("Name") = "Alle Gruppen"
			dtGroups.Rows.InsertAt(dr, 0)

			m_cmbUserGroups.ItemsSource = dtGroups.DefaultView
			m_cmbUserGroups.SelectedValue = 0
		End If
	End Sub

#End Region

#Region " Wizards "

#Region " NewUser "

	''' <summary>
	''' On cancel, the record identified by data.NewId is deleted, so this must be called with the
	''' id of a user that is already stored.
	''' </summary>
	Private Sub RunNewUserWizard(data As Userdata)
		Dim w As Wizard

		w = New Wizard(data, m_User.Table)
		If w.ShowDialog Then
			' User birgt immer nur eine Row, daher immer neu einlesen
			m_User.Table = Database.GetItemsSource(m_User.Type, "", "")
			m_User.ScrollToItem(DirectCast(w.Data, Userdata).NewId)

			' Wenn die neue Row nicht in der ItemSource vorhanden ist, den Fall auswerten
			If Not m_User.BereichContainsElement(DirectCast(w.Data, Userdata).NewId) Then
				MsgBox("Der neue User wird nicht angezeigt," & vbCr &
					   "da er dem ausgewählten Bereich nicht zugeordnet ist!",
					   vbInformation, "Achtung!")
			End If

			m_Groups.Reload()
			m_Rights.Reload()
		Else
			Database.DeleteItem(data.NewId, "User")
		End If
	End Sub

#End Region
	' Dox
#Region " CopyGroup "

	''' <summary>
	''' The new DOX group row is inserted first, and the copies use the id that GetLastDOXGroupID
	''' returns after that insert. Each selected option (appspaces, commands, HID assignments,
	''' users) copies that part from OriginalGroup's ID. On error, the inner exception's message,
	''' when there is one, goes to the clipboard and a notice is shown.
	''' </summary>
	Private Sub RunCopyGroupWizard(data As DOXGroupdata, OriginalGroup As DataRowView)
		Dim w As Wizard

		w = New Wizard(data)
		If w.ShowDialog Then
			Try
				Dim row As DataRow

				row = m_Groups.Table.NewRow
				row("Name") = data.Name
				row("Remark") = data.Beschreibung
				row("TypeName") = "dox"
				row("GroupType") = data.GruppenTyp

				Database.InsertRow(row)

				Dim NewGroupId As Integer = DBLayerDOX.GetLastDOXGroupID()

				If data.CopyAppspaces = True Then
					DBLayerDOX.CopyDOXAppspaces2Group(CInt(OriginalGroup("ID")), NewGroupId)
				End If

				If data.CopyCommands = True Then
					DBLayerDOX.CopyDOXCommands2Group(CInt(OriginalGroup("ID")), NewGroupId)
				End If

				If data.CopyHidAssigns = True Then
					DBLayerDOX.CopyDOXHIDAssigns2Group(CInt(OriginalGroup("ID")), NewGroupId)
				End If

				If data.CopyUser = True Then
					DBLayerDOX.CopyDOXUsers2Group(CInt(OriginalGroup("ID")), NewGroupId)
				End If

				m_Groups.Table = Database.GetItemsSource(m_Groups.Type, "", "")
				m_Groups.ScrollToItem(NewGroupId)

				m_User.Reload()
				m_Rights.Reload()
			Catch ex As Exception
				If ex.InnerException IsNot Nothing Then
					My.Computer.Clipboard.SetText(ex.InnerException.Message)
				Else
					My.Computer.Clipboard.SetText(ex.Message)
				End If
				MsgBox("Es ist ein Fehler aufgetreten!" & vbCr &
					   "Die Fehlermeldung wurde in die Zwischenablage kopiert.",
					   vbCritical, "Fehler...")
			End Try
		End If
	End Sub
#End Region

#Region " NewGroup "

	''' <summary>
	''' NewGroup is passed to the Wizard and also blocks copying. Users, rights and projects are
	''' copied from OriginalGroup only when it is given and NewGroup is False.
	''' </summary>
	Private Sub RunNewGroupWizard(data As Groupdata, Optional NewGroup As Boolean = False, Optional OriginalGroup As DataRowView = Nothing)
		Dim w As Wizard

		w = New Wizard(data, NewGroup)
		If w.ShowDialog Then
			Try
				Dim row As DataRow

				row = m_Groups.Table.NewRow
				row("Typ") = data.Type
				row("Name") = data.Name
				row("Remark") = data.Bezeichnung
				' Example: Type "DOX" or "dox" gives TypeName "dox", anything else gives "ix", and
				' a missing GroupType is stored as 1. TypeName is later passed to GetLastGroupId
				' to find the id of the row just inserted.
				row("TypeName") = If(data.Type.ToLower = "dox", "dox", "ix")
				row("GroupType") = If(data.GroupType Is Nothing, 1, data.GroupType)

				Database.InsertRow(row)

				If OriginalGroup IsNot Nothing AndAlso Not NewGroup Then
					If data.CopyUser Then
						Database.CopyUsers2Group(CInt(OriginalGroup("ID")), Database.GetLastGroupId(row("TypeName")))
					End If
					If data.CopyRights Then
						Database.CopyRights2Group(CInt(OriginalGroup("ID")), Database.GetLastGroupId(row("TypeName")))
					End If
					If data.CopyProjects Then
						Database.CopyProjects2Group(CInt(OriginalGroup("ID")), Database.GetLastGroupId(row("TypeName")))
					End If
				End If

				m_Groups.Table = Database.GetItemsSource(m_Groups.Type, "", "")
				m_Groups.ScrollToItem(Database.GetLastGroupId(row("TypeName")))

				' Wenn die neue Row nicht in der ItemSource vorhanden ist, den Fall auswerten
				If Not m_Groups.BereichContainsElement(Database.GetLastGroupId(row("TypeName"))) Then
					MsgBox("Die neue Gruppe wird nicht angezeigt," & vbCr &
						   "da sie dem ausgewählten Bereich nicht zugeordnet ist!",
						   vbInformation, "Achtung!")
				End If

				m_User.Reload()
				m_Rights.Reload()
			Catch ex As Exception
				If ex.InnerException IsNot Nothing Then
					My.Computer.Clipboard.SetText(ex.InnerException.Message)
				Else
					My.Computer.Clipboard.SetText(ex.Message)
				End If
				MsgBox("Es ist ein Fehler aufgetreten!" & vbCr &
					   "Die Fehlermeldung wurde in die Zwischenablage kopiert.",
					   vbCritical, "Fehler...")
			End Try
		End If
	End Sub

#End Region

#Region " CopyRight "

	''' <summary>
	''' Inserts a right with the wizard's area, read and write flags, group level and description.
	''' If chosen, it copies the original right's group assignments to the id from GetLastRightId,
	''' then refreshes rights and reloads users and groups.
	''' </summary>
	Private Sub RunCopyRightWizard(data As Rightdata, OriginalRight As DataRowView)
		Dim w As Wizard

		w = New Wizard(data)
		If w.ShowDialog Then
			Try
				Dim row As DataRow

				row = m_Rights.Table.NewRow
				row("ProvidedName") = data.Bereich
				row("AllowRead") = data.Read
				row("AllowWrite") = data.Write
				row("GroupLevel") = data.GroupLevel
				row("Description") = data.Beschreibung

				Database.InsertRow(row)

				If data.CopyGroups Then
					Database.CopyGroups2Right(CInt(OriginalRight("ID")), Database.GetLastRightId)
				End If

				m_Rights.Table = Database.GetItemsSource(m_Rights.Type, "", "")
				m_Rights.ScrollToItem(Database.GetLastRightId)

				m_User.Reload()
				m_Groups.Reload()
			Catch ex As Exception
				If ex.InnerException IsNot Nothing Then
					My.Computer.Clipboard.SetText(ex.InnerException.Message)
				Else
					My.Computer.Clipboard.SetText(ex.Message)
				End If
				MsgBox("Es ist ein Fehler aufgetreten!" & vbCr &
					   "Die Fehlermeldung wurde in die Zwischenablage kopiert.",
					   vbCritical, "Fehler...")
			End Try
		End If
	End Sub

#End Region

#End Region


#Region " EmailList "

	''' <summary>
	''' Builds the e-mail list controls in code: a label and m_cmbEmailList appended to m_stPanUser.
	''' It also adds a context menu whose two items either clear the list or copy it to the
	''' clipboard.
	''' </summary>
	Private Sub CreateEmailList()
		Dim lbl As Label

		lbl = New Label
		lbl.Margin = New Thickness(10, 0, 0, 0)
		lbl.Content = "Email-Liste:"
		m_stPanUser.Children.Add(lbl)

		m_cmbEmailList.Width = 200
		m_cmbEmailList.Margin = New Thickness(10, 0, 0, 0)
		m_cmbEmailList.IsEditable = False
		m_stPanUser.Children.Add(m_cmbEmailList)

		Dim cmnuCmailListe As New ContextMenu
		Dim mnuCleaEMailList As New MenuItem

		mnuCleaEMailList.Header = "E-Mail-Liste leeren"
		AddHandler mnuCleaEMailList.Click, AddressOf ClearEmailList
		cmnuCmailListe.Items.Add(mnuCleaEMailList)

		Dim mnuEmailListTo2Clipboard As New MenuItem

		mnuEmailListTo2Clipboard.Header = "E-Mail-Liste in die Zwischenablage kopieren"
		AddHandler mnuEmailListTo2Clipboard.Click, AddressOf EmailList2Clipboard
		cmnuCmailListe.Items.Add(mnuEmailListTo2Clipboard)

		m_cmbEmailList.ContextMenu = cmnuCmailListe
	End Sub

	Private Sub EmailList2Clipboard(sender As Object, e As RoutedEventArgs)
		Dim text As String = ""

		If m_cmbEmailList.Items.Count > 0 Then
			For Each item As String In m_cmbEmailList.Items
				text &= item & My.Settings.EmailSeperator
			Next
			text = text.TrimEnd(My.Settings.EmailSeperator)
			Clipboard.SetText(text)
		End If
	End Sub

	Private Sub ClearEmailList(sender As Object, e As RoutedEventArgs)
		m_cmbEmailList.Items.Clear()
	End Sub

	Private Sub FillEmailList(sender As Object, e As RoutedEventArgs)
		Dim row As DataRowView

		If m_User.dgDataGrid.SelectedItems.Count > 0 Then
			For Each row In m_User.dgDataGrid.SelectedItems
				If row("Email").ToString <> "" Then
					If Not m_cmbEmailList.Items.Contains(row("Email").ToString.ToLower) Then
						m_cmbEmailList.Items.Add(row("Email").ToString.ToLower)
					End If
				End If
			Next
		End If
	End Sub
#End Region


	''' <summary>
	''' Finds which grid's context menu holds the clicked item by comparing the item's parent, then
	''' reloads the other grids. A click from the rights grid also reloads the area list.
	''' </summary>
	Private Sub DeleteItem(sender As Object, e As RoutedEventArgs)
		If sender.parent Is m_User.dgDataGrid.ContextMenu Then
			m_Groups.Reload()
			m_Rights.Reload()
		ElseIf sender.parent Is m_Groups.dgDataGrid.ContextMenu Then
			m_User.Reload()
			m_Rights.Reload()
		ElseIf sender.parent Is m_Rights.dgDataGrid.ContextMenu Then
			m_Groups.Reload()
			m_User.Reload()
			ReloadBereiche()
		End If
	End Sub

	''' <summary>
	''' Exports only the selected user rows. The grid's DataView table is cloned for its columns,
	''' each selected row is imported, and the result is passed to ExcelExport. Any error, including
	''' an items source that is not a DataView, is shown with its full text.
	''' </summary>
	Private Sub UserExcelExport(sender As Object, e As RoutedEventArgs)
		Dim ExportDatenTab As DataTable
		Dim dg As ISH.Wpf.Controls.DataGrid = m_User.dgDataGrid
		Try
			If m_User.dgDataGrid.HasItems And dg.SelectedItems.Count > 0 Then
				ExportDatenTab = DirectCast(m_User.dgDataGrid.ItemsSource, DataView).Table.Clone
				For Each row As DataRowView In m_User.dgDataGrid.SelectedItems
					ExportDatenTab.ImportRow(row.Row)
				Next
				Dim tows = New ISH.BLL.DatenExport.ExcelExport(ExportDatenTab)
				tows.ExportData()
			End If
		Catch ex As Exception
			MsgBox("Fehler beim ExcelExport der User. " & vbNewLine & ex.ToString, vbExclamation)
		End Try
	End Sub

End Class
