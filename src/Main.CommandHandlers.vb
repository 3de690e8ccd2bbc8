' Handlers for the main window's user, group and rights commands, both WPF routed commands and
' Prism DelegateCommands. Each CanExecute handler sets CanExecute and Handled only when the
' command should be enabled and otherwise leaves CanExecute false. Execute handlers read the
' current grid selection, call Database, DBLayerDOX or PMClient, and then reload the affected
' grids so they show the stored state. Saving runs users, groups and rights in that order, and
' DoSupressRequestSaveChanges works with OnRequestSaveChanges to decide whether the grids'
' DoRequestSaveChanges flags are switched off during a save. The copy commands share m_SelWindow:
' SelWindowCommons sets it up, and SelWindowClearAll runs after the dialog closes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports ISH.Crypto
Imports ISH.PM.Runtime.ClientInterface
Imports Microsoft.Practices.Prism.Commands

Partial Public Class Main
	Inherits Window

#Region "Commands"

#Region "Usermanagement"

	Private Sub OnExecuteGetEMail(sender As Object, e As ExecutedRoutedEventArgs)
		' The Email writes loop over a snapshot of the selection rather than over the live
		' SelectedItems collection, which editing the rows could change.
		Dim selectedrows As New List(Of DataRowView)

		For Each row As DataRowView In m_User.dgDataGrid.SelectedItems
			selectedrows.Add(row)
		Next

		For Each row As DataRowView In selectedrows
			' A DBNull PNR also gives "" from ToString, so rows with a missing PNR are skipped as
			' well as rows with an empty one.
			If row("PNR").ToString = "" Then Continue For
			Dim mail As String = Database.GetEmailFromPNR(row("PNR"))
			row("Email") = mail
		Next
	End Sub


	''' <summary>
	''' The command is enabled only if at least one row is selected and every selected row has an
	''' EventId. The first DBNull returns early and leaves CanExecute false. For example, with three
	''' rows selected and the second lacking an EventId, the command stays disabled.
	''' </summary>
	Private Sub OnCanExecuteCancelEvent(sender As Object, e As CanExecuteRoutedEventArgs)

		If m_User.dgDataGrid.SelectedItems.Count > 0 Then
			For Each item As DataRowView In m_User.dgDataGrid.SelectedItems
				If IsDBNull(item("EventId")) Then Return
			Next

			e.CanExecute = True
			e.Handled = True
		End If
	End Sub

	''' <summary>
	''' Each selected event is aborted separately, and the grid is reloaded once after the loop so
	''' that it shows the aborted state.
	''' </summary>
	Private Sub OnExecuteCancelEvent(sender As Object, e As ExecutedRoutedEventArgs)
		For Each item As DataRowView In m_User.dgDataGrid.SelectedItems
			Call PMClient.AbortEvent(Database.m_DataSource, item("EventId"))
		Next

		m_User.Reload()
	End Sub


	Private Sub OnCanExecuteNewUser(sender As Object, e As CanExecuteRoutedEventArgs)
		e.CanExecute = True
		e.Handled = True
	End Sub
	Private Sub OnExecuteNewUser(sender As Object, e As ExecutedRoutedEventArgs)
		RunNewUserWizard(New Userdata())
	End Sub

#End Region

#Region "Groupmanagement"


	Private Sub OnCanExecuteNewGroup(sender As Object, e As CanExecuteRoutedEventArgs)
		e.CanExecute = True
		e.Handled = True
	End Sub
	Private Sub OnExecuteNewGroup(sender As Object, e As ExecutedRoutedEventArgs)
		RunNewGroupWizard(New Groupdata(), True, Nothing)
	End Sub

#End Region

#Region "Rightsmanagement"

	''' <summary>
	''' The rights commands are enabled only when AllowRights is set.
	''' </summary>
	Private Sub OnCanExecuteRight(sender As Object, e As CanExecuteRoutedEventArgs)
		If AllowRights Then
			e.CanExecute = True
			e.Handled = True
		End If
	End Sub
	Private Sub OnExecuteRight(sender As Object, e As ExecutedRoutedEventArgs)
		' Nothing to do here: cmdRight sits on both the "Neu" and the "Löschen" item of the rights
		' grid and only enables them (OnCanExecuteRight). WPF raises Click before it executes the
		' command, so ucDataGrid.mnuNew_Click has already added the new row (the item keeps its
		' header "Neu") and mnuDel_Click has already deleted; Save_Rights stores the new right.
	End Sub


#End Region

#Region "Savemanagement"

	''' <summary>
	''' The command is enabled if any grid's table has added or modified rows. Pending deletions
	''' alone do not count: when GetChanges with Added Or Modified finds nothing, it returns Nothing
	''' and the command stays disabled.
	''' </summary>
	Private Sub OnCanExecuteReject(sender As Object, e As CanExecuteRoutedEventArgs)
		For Each dg In m_ucDataGrids
			If DirectCast(DirectCast(dg.dgDataGrid, ItemsControl).ItemsSource, DataView).Table.GetChanges(DataRowState.Added Or DataRowState.Modified) IsNot Nothing Then
				e.CanExecute = True
				e.Handled = True
			End If
		Next
	End Sub
	Private Sub OnExecuteReject(sender As Object, e As ExecutedRoutedEventArgs)
		' This reverts the pending edits of each grid in m_ucDataGrids.
		For Each dg In m_ucDataGrids
			DirectCast(DirectCast(dg.dgDataGrid, ItemsControl).ItemsSource, DataView).Table.RejectChanges()
			DirectCast(DirectCast(dg.dgDataGrid, ItemsControl).ItemsSource, DataView).Table.AcceptChanges()
		Next
	End Sub

	''' <summary>
	''' This uses the same test as Reject, so pending deletions alone do not enable Save.
	''' </summary>
	Private Sub OnCanExecuteSave(sender As Object, e As CanExecuteRoutedEventArgs)
		For Each dg In m_ucDataGrids
			If DirectCast(DirectCast(dg.dgDataGrid, ItemsControl).ItemsSource, DataView).Table.GetChanges(DataRowState.Added Or DataRowState.Modified) IsNot Nothing Then
				e.CanExecute = True
				e.Handled = True
			End If
		Next
	End Sub
	''' <summary>
	''' When DoSupressRequestSaveChanges is true, the three grids' DoRequestSaveChanges flags are
	''' turned off around the saves and restored afterwards. When the call comes from
	''' OnRequestSaveChanges, the flag is false and the grids' flags are left unchanged.
	''' </summary>
	Private Sub OnExecuteSave(sender As Object, e As ExecutedRoutedEventArgs)
		If DoSupressRequestSaveChanges Then
			m_User.DoRequestSaveChanges = False
			m_Groups.DoRequestSaveChanges = False
			m_Rights.DoRequestSaveChanges = False
		End If

		Save_User()
		Save_Groups()
		Save_Rights()

		If DoSupressRequestSaveChanges Then
			m_User.DoRequestSaveChanges = True
			m_Groups.DoRequestSaveChanges = True
			m_Rights.DoRequestSaveChanges = True
		End If

	End Sub

	''' <summary>
	''' This handles the RequestSaveChanges event of the user, group and rights grids. On Yes it
	''' clears DoSupressRequestSaveChanges for the duration of the save and then sets it back to
	''' True. The event args are passed as Nothing because OnExecuteSave does not read them.
	''' </summary>
	Private Sub OnRequestSaveChanges(sender As Object, e As EventArgs) Handles m_User.RequestSaveChanges, m_Groups.RequestSaveChanges, m_Rights.RequestSaveChanges
		Dim dg As ucDataGrid = CType(sender, ucDataGrid)

		If Microsoft.Windows.Controls.MessageBox.Show("Sollen ungespeicherte Änderungen gespeichert werden?", "Es bestehen ungespeicherte Änderungen!", MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.Yes Then
			DoSupressRequestSaveChanges = False
			OnExecuteSave(Me, Nothing)
			DoSupressRequestSaveChanges = True
		End If
	End Sub

	Private Sub OnCanExecuteReload(sender As Object, e As CanExecuteRoutedEventArgs)
		e.CanExecute = True
		e.Handled = True
	End Sub
	Private Sub OnExecuteReload(sender As Object, e As ExecutedRoutedEventArgs)
		For Each dg In m_ucDataGrids
			dg.Reload()
		Next
	End Sub

#End Region

#Region "MailCommand"
	''' <summary>
	''' The command is exposed as a property so the view can bind to it.
	''' </summary>
	Public ReadOnly Property CommandSendMail() As DelegateCommand(Of Object)
		Get
			Return m_CommandSendMail
		End Get
	End Property

	''' <summary>
	''' The parameter is converted with CType, so it must be convertible to Integer.
	''' </summary>
	Private Sub OnSendMail(param As Object)
		SendMailToUser(CType(param, Integer))
	End Sub
	Private Function OnCanSendMail(param As Object) As Boolean
		Return True
	End Function
#End Region

#Region "Set Cloud Password"
	Public ReadOnly Property CommandSetCloudPassword() As DelegateCommand(Of Object)
		Get
			Return m_CommandSetCloudPassword
		End Get
	End Property

	''' <summary>
	''' Cancelling the InputBox returns an empty string, so cancelling, like whitespace-only input,
	''' stores nothing. GetHashPasswords decides whether the password goes through
	''' FMWebLayer.SetPassword or DBLayerDOX.UpdatePassword. Any exception is shown with its full
	''' text instead of being passed on.
	''' </summary>
	Private Sub OnSetCloudPassword(param As Object)
		Try
			Dim pwd = InputBox("Geben Sie das Passwort ein!", "Cloudpasswort festlegen...")

			If Not String.IsNullOrWhiteSpace(pwd) Then
				If DBLayerDOX.GetHashPasswords Then
					ISH.BLL.FMWebLayer.SetPassword(Database.m_DataSource, CInt(param), pwd)
				Else
					DBLayerDOX.UpdatePassword(CInt(param), pwd)
				End If
			End If
		Catch ex As Exception
			MsgBox("Fehler beim setzten des Passwort. " & vbCrLf & ex.ToString, MsgBoxStyle.Exclamation)
		End Try
	End Sub
	Private Function OnCanSetCloudPassword(param As Object) As Boolean
		Return True
	End Function
#End Region

	''' <summary>
	''' The DelegateCommands' CanExecute depends on the grid selection, which they do not watch, so
	''' each listed command is asked to re-query when the context menu opens.
	''' </summary>
	Private Sub UserContextOpening(sender As Object, e As RoutedEventArgs)
		m_CommandSendMail.RaiseCanExecuteChanged()
		m_CommandStartRKVView.RaiseCanExecuteChanged()
		m_CommandStartRKVViewClipboard.RaiseCanExecuteChanged()
		m_CommandStartRKVViewWebClipboard.RaiseCanExecuteChanged()
		m_CommandCopyToAssigns.RaiseCanExecuteChanged()
		m_cmdChangeLizenz.RaiseCanExecuteChanged()
		m_cmdPasswortAblaufdatum.RaiseCanExecuteChanged()
	End Sub

#Region "StartUpRKVView"
	Public ReadOnly Property CommandStartRKVView() As DelegateCommand(Of Object)
		Get
			Return m_CommandStartRKVView
		End Get
	End Property
	''' <summary>
	''' RKVView holds candidate executable paths. Splitting on both CR and LF with
	''' RemoveEmptyEntries turns "a" CR LF "b" into "a" and "b" without the empty entry between
	''' them, and the first path that exists on disk is started with the encrypted user ID.
	''' </summary>
	Private Sub OnStartRKVView(param As Object)
		Dim uid As String = AESCrypto.EncryptByPassword(m_User.dgDataGrid.SelectedItem("ID"), "abcdef", "zyxwvu")
		Dim paths As String() = RKVView.Split(vbCrLf.ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
		Dim path As String = ""
		For Each itm As String In paths
			If System.IO.File.Exists(itm) Then
				path = itm
				Exit For
			End If
		Next
		Dim processStarter As New ProcessStartInfo(path, "-multiinstance ""abc"" -showprojects ""abc"" -uid " & uid)
		System.Diagnostics.Process.Start(processStarter)
	End Sub
	''' <summary>
	''' The command is enabled only for exactly one selected row whose Status is Aktiv, and only if
	''' at least one RKVView path exists. This is the same lookup that OnStartRKVView performs.
	''' </summary>
	Private Function OnCanStartRKVView(param As Object) As Boolean
		If m_User.dgDataGrid.SelectedItems.Count = 1 AndAlso m_User.dgDataGrid.SelectedItem("Status") = UserStates.Aktiv Then
			For Each itm As String In RKVView.Split(vbCrLf.ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
				If System.IO.File.Exists(itm) Then
					Return True
				End If
			Next
		End If
		Return False
	End Function
#End Region

#Region "StartUpRKVViewClipboard"
	Public ReadOnly Property CommandStartRKVViewClipboard() As DelegateCommand(Of Object)
		Get
			Return m_CommandStartRKVViewClipboard
		End Get
	End Property

	''' <summary>
	''' Instead of starting a process, this copies the uid argument, built the same way as in
	''' OnStartRKVView, to the clipboard.
	''' </summary>
	Private Sub OnStartRKVViewClipboard(param As Object)
		Dim uid As String = AESCrypto.EncryptByPassword(m_User.dgDataGrid.SelectedItem("ID"), "abcdef", "zyxwvu")
		System.Windows.Clipboard.SetText("-uid " & uid)
	End Sub
	Private Function OnCanStartRKVViewClipboard(param As Object) As Boolean
		If m_User.dgDataGrid.SelectedItems.Count = 1 AndAlso m_User.dgDataGrid.SelectedItem("Status") = UserStates.Aktiv Then
			Return True
		End If
		Return False
	End Function
#End Region

#Region "StartUpRKVViewWebClipboard"
	Public ReadOnly Property CommandStartRKVViewWebClipboard() As DelegateCommand(Of Object)
		Get
			Return m_CommandStartRKVViewWebClipboard
		End Get
	End Property

	Private Sub OnStartRKVViewWebClipboard(param As Object)
		Dim uid As String = AESCrypto.EncryptByPassword(m_User.dgDataGrid.SelectedItem("ID"), "abcdef", "zyxwvu")
		' The characters +, / and = are percent-encoded so the token can be used as a query value,
		' and other characters stay as they are. For example, "ab+c/d==" becomes
		' "ab%2Bc%2Fd%3D%3D".
		uid = uid.Replace("+", "%2B")
		uid = uid.Replace("/", "%2F")
		uid = uid.Replace("=", "%3D")

		System.Windows.Clipboard.SetText(Baselink & "?globalLoginKey=" & uid)
	End Sub
	Private Function OnCanStartRKVViewWebClipboard(param As Object) As Boolean
		' Besides the single active selection, an empty Baselink also disables the command.
		If m_User.dgDataGrid.SelectedItems.Count = 1 AndAlso m_User.dgDataGrid.SelectedItem("Status") = UserStates.Aktiv AndAlso Baselink <> String.Empty Then
			Return True
		End If
		Return False
	End Function
#End Region

#Region "CopyToAssigns"
	Public ReadOnly Property CommandCopyToAssigns() As DelegateCommand(Of Object)
		Get
			Return m_CommandCopyToAssigns
		End Get
	End Property

	''' <summary>
	''' The selected user's assignments are copied to each user picked in the dialog. The selected
	''' user is passed first and each picked row second.
	''' </summary>
	Private Sub OnCopyToAssigns(param As Object)
		Dim filter = "SelectUser"
		SelWindowCommons(filter, m_User.dgDataGrid.SelectedItem("Id"), False)
		m_SelWindow.Title = "Benutzer auswählen"
		m_SelWindow.DataGrid.AddColumn("ID", "Id", ucDataGrid.ColumnType.Text, True, "", "", "", "")
		m_SelWindow.DataGrid.AddColumn("Name", "Name", ucDataGrid.ColumnType.Text, True, "", "", "", "")
		m_SelWindow.DataGrid.AddColumn("Loginname", "User", ucDataGrid.ColumnType.Text, True, "", "", "", "")
		m_SelWindow.DataGrid.AddColumn("Dienststelle", "DSTNRZK", ucDataGrid.ColumnType.Text, True, "", "", "", "")

		' If the dialog is cancelled, no copying or reloading happens, but SelWindowClearAll still
		' runs.
		If m_SelWindow.ShowDialog Then
			For Each row In m_SelWindow.Elements
				Database.CopyToUserAssigns(m_User.dgDataGrid.SelectedItem("id"), row("id"))
			Next
			m_User.Reload()
			m_Groups.Reload()
			m_Rights.Reload()
		End If
		SelWindowClearAll()
	End Sub
	Private Function OnCanCopyToAssigns(param As Object) As Boolean
		Return True
	End Function
#End Region
#Region "CopyFromAssigns"
	Public ReadOnly Property CommandCopyFromAssigns() As DelegateCommand(Of Object)
		Get
			Return m_CommandCopyFromAssigns
		End Get
	End Property

	''' <summary>
	''' This mirrors OnCopyToAssigns with the arguments swapped: each picked user is passed first
	''' and the selected user second, so assignments flow into the selected user.
	''' </summary>
	Private Sub OnCopyFromAssigns(param As Object)
		Dim filter = "SelectUser"
		SelWindowCommons(filter, m_User.dgDataGrid.SelectedItem("Id"), False)
		m_SelWindow.Title = "Benutzer auswählen"
		m_SelWindow.DataGrid.AddColumn("ID", "Id", ucDataGrid.ColumnType.Text, True, "", "", "", "")
		m_SelWindow.DataGrid.AddColumn("Name", "Name", ucDataGrid.ColumnType.Text, True, "", "", "", "")
		m_SelWindow.DataGrid.AddColumn("Loginname", "User", ucDataGrid.ColumnType.Text, True, "", "", "", "")
		m_SelWindow.DataGrid.AddColumn("Dienststelle", "DSTNRZK", ucDataGrid.ColumnType.Text, True, "", "", "", "")

		If m_SelWindow.ShowDialog = True Then
			For Each row In m_SelWindow.Elements
				Database.CopyToUserAssigns(row("id"), m_User.dgDataGrid.SelectedItem("id"))
			Next
			m_User.Reload()
			m_Groups.Reload()
			m_Rights.Reload()
		End If
		SelWindowClearAll()
	End Sub
	Private Function OnCanCopyFromAssigns(param As Object) As Boolean
		Return True
	End Function

#End Region

#Region "CopyToGroupAssigns"
	Public ReadOnly Property CommandCopyToGroupAssigns() As DelegateCommand(Of Object)
		Get
			Return m_CommandCopyToGroupAssigns
		End Get
	End Property

	Private Sub OnCopyToGroupAssigns(param As Object)
		' The lowercased TypeName of the selected group chooses both the dialog filter and the
		' copy routine. Any type other than "ix" or "dox" shows all groups and copies nothing,
		' although the grids are still reloaded.
		Dim type As String = m_Groups.dgDataGrid.SelectedItem("TypeName").ToLower
		Dim filtering As String = ""
		Dim filter = "SelectGruppen"

		SelWindowCommons(filter, m_Groups.dgDataGrid.SelectedItem("Id"), False)

		m_SelWindow.Title = "Gruppe auswählen"
		m_SelWindow.DataGrid.AddColumn("ID", "ID", ucDataGrid.ColumnType.Text, True, "", "", "", "")
		m_SelWindow.DataGrid.AddColumn("Typ", "Typ", ucDataGrid.ColumnType.Text, True, "", "", "", "")
		m_SelWindow.DataGrid.AddColumn("Name", "NAME", ucDataGrid.ColumnType.Text, True, "", "", "", "")
		m_SelWindow.DataGrid.AddColumn("Bezeichnung", "Remark", ucDataGrid.ColumnType.Text, True, "", "", "", "")
		m_SelWindow.DataGrid.AddColumn("LDAPGroup", "LDAPGroup", ucDataGrid.ColumnType.Text, True, "", "", "", "")
		m_SelWindow.DataGrid.AddColumn("Dateisystemrechte immer zuweisen", "ForceLDAPAssign", ucDataGrid.ColumnType.CheckBox, True, "", "", "", "")
		m_SelWindow.DataGrid.AddColumn("Gruppentyp", "GROUPTYPE", ucDataGrid.ColumnType.ComboBox, True, "", "", "ID", "")

		' The filter limits the candidate groups to the selected group's TypeName. For example, a
		' "DOX" group becomes "dox" and produces the filter TypeName = 'dox'.
		If type = "ix" Then
			filtering = "TypeName = '" & type & "'"
		ElseIf type = "dox" Then
			filtering = "TypeName = '" & type & "'"
		End If

		' The RowFilter is set on the table's DefaultView, and the table is then assigned back to
		' the selection grid.
		If filtering <> "" Then
			Dim dv = CType(m_SelWindow.DataGrid.Table.DefaultView, DataView)
			dv.RowFilter = filtering
			m_SelWindow.DataGrid.Table = dv.Table
		End If


		If m_SelWindow.ShowDialog = True Then
			For Each row In m_SelWindow.Elements
				If type = "ix" Then
					Database.CopyUsers2Group(row("ID"), m_Groups.dgDataGrid.SelectedItem("ID"))
					' For "ix" groups, rights are copied as well unless the selected group's Typ
					' is "sg" or "lg". The comparison ignores case because of ToLower.
					If m_Groups.dgDataGrid.SelectedItem("Typ").ToLower <> "sg" AndAlso m_Groups.dgDataGrid.SelectedItem("Typ").ToLower <> "lg" Then
						Database.CopyRights2Group(row("ID"), m_Groups.dgDataGrid.SelectedItem("ID"))
					End If
				ElseIf type = "dox" Then
					' For "dox" groups, users, commands, appspaces and HID assignments are copied,
					' each from the picked group to the selected group.
					DBLayerDOX.CopyDOXUsers2Group(row("ID"), m_Groups.dgDataGrid.SelectedItem("ID"))
					DBLayerDOX.CopyDOXCommands2Group(row("ID"), m_Groups.dgDataGrid.SelectedItem("ID"))
					DBLayerDOX.CopyDOXAppspaces2Group(row("ID"), m_Groups.dgDataGrid.SelectedItem("ID"))
					DBLayerDOX.CopyDOXHIDAssigns2Group(row("ID"), m_Groups.dgDataGrid.SelectedItem("ID"))
				End If
			Next
			m_User.Reload()
			m_Groups.Reload()
			m_Rights.Reload()
		End If
		SelWindowClearAll()
	End Sub
	Private Function OnCanCopyToGroupAssigns(param As Object) As Boolean
		Return True
	End Function


#End Region

#Region "CopyFromGroupAssigns"
	''' <summary>
	''' This exposes m_CommandCopyFromGroupAssigns for binding under the property name as it stands.
	''' </summary>
	Public ReadOnly Property CommandCopFromyGroupAssigns() As DelegateCommand(Of Object)
		Get
			Return m_CommandCopyFromGroupAssigns
		End Get
	End Property

#End Region

#End Region

End Class
