' Copies settings between this window's controls and shared settings holders. RestoreValues loads
' the stored values into the controls, and cmdOK_Click writes them back, calls
' ISH.PropertyService.Save and closes the window. The database connection string is kept as four
' semicolon-separated parts (server, database, user, password), which both methods depend on by
' position. The change-log path decides whether the update button is enabled, and that check runs
' again on text change, on browse and on click.
Imports System.Windows
Imports System.Windows.Controls


Class FConfig

    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs)

        Login.AdminPassword = pwdLogPass.Password
        ' The parts are joined in a fixed order because RestoreValues reads them back by index 0
        ' to 3. An empty user field leaves an empty third part.
        Database.ConnStr = txtServer.Text & ";" & txtDB.Text & ";" & txtUser.Text & ";" & pwdPass.Password
        MyTitle = txtTitle.Text
        ShowLDAPButton = chkLDAPRights.IsChecked

        FLDAPRights.Server = txtLDAPServer.Text
        FLDAPRights.RootDN = txtRootDN.Text
        FLDAPRights.RootPath = txtRootPath.Text
        FLDAPRights.ElementPattern = txtelPattern.Text
        FLDAPRights.ElementType = txtelType.Text
        FLDAPRights.AllUserGroups = txtAllUserGroups.Text

        ShowIpaIdent = chkIpaIdent.IsChecked
        ShowPMFinish = chkPMFinish.IsChecked
        RKVView = txtRKVView.Text
        CloudUser = txtCloudUser.Text
        CloudPasswort = pwdCloudPass.Password
        CloudUrl = txtCloudUrl.Text
        ChangeLogFullPath = txtChangeLog.Text

        ' The default is applied after the text box value is assigned, so blank or whitespace-only
        ' input is replaced before saving.
        If String.IsNullOrWhiteSpace(CloudUrl) Then
            CloudUrl = "http://www.vendor.example/RKVViewWeb/CloudServices/CloudServices/"
        End If
        ' Save runs only after every assignment, including the default cloud URL, has been made.
        ISH.PropertyService.Save()
        Me.Close()
    End Sub

    ''' <summary>
    ''' This only fills the text box; the path is stored only when OK is pressed.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As RoutedEventArgs) Handles Button1.Click
        Dim Findlg As New Forms.FolderBrowserDialog
        If Findlg.ShowDialog() = Forms.DialogResult.OK Then
            txtRootPath.Text = Findlg.SelectedPath
        End If
    End Sub

    Private Sub cmdTestSQL_Click(sender As Object, e As RoutedEventArgs) Handles cmdTestSQL.Click

        Try
            Dim dbh As ISH.XMLStructure.ISHSqlServerDS
            dbh = New ISH.XMLStructure.ISHSqlServerDS(txtServer.Text, txtDB.Text)
            ' An empty user name selects integrated security, and placeholder credentials are
            ' still set on the handler.
            If txtUser.Text = String.Empty Then
                dbh.IntegratedSecurityBool = True
                dbh.User = "xxx"
                dbh.PassWd = "xxx" & ControlChars.Quote
            Else
                dbh.IntegratedSecurityBool = False
                dbh.User = txtUser.Text
                dbh.PassWd = pwdPass.Password
            End If
            ' When OpenConnection returns False, opening the connection directly surfaces the
            ' exception message for the user. If that open succeeds, the connection is closed
            ' again without any message.
            If Not dbh.OpenConnection() Then
                Try
                    dbh.Connection.Open()
                    dbh.Connection.Close()
                Catch ex As Exception
                    MsgBox("Fehler beim Verbinden." & vbNewLine & ex.Message, MsgBoxStyle.Exclamation, "Verbinden...")
                End Try
            Else
                dbh.Connection.Close()
                MsgBox("Erfolgreich .", MsgBoxStyle.Information)
            End If

        Catch ex As Exception
            ' This outer handler covers failures while building or configuring the handler, and it
            ' shows the full exception text.
            MsgBox("Fehler beim Verbinden." & vbNewLine & ex.ToString, MsgBoxStyle.Exclamation, "Verbinden...")
        End Try

    End Sub
    ''' <summary>
    ''' This is the reverse of cmdOK_Click: each stored value is copied into its matching control.
    ''' </summary>
    Public Sub RestoreValues()

        pwdLogPass.Password = Login.AdminPassword

        Dim cs() As String = Nothing
        ' The split expects at least four parts. For example, "srv;db;;" gives an empty user and
        ' password, while fewer parts make the indexing throw.
        If Database.ConnStr <> String.Empty Then
            cs = Database.ConnStr.Split(";"c)
            txtServer.Text = cs(0)
            txtDB.Text = cs(1)
            txtUser.Text = cs(2)
            pwdPass.Password = cs(3)
        End If


        txtTitle.Text = MyTitle

        chkLDAPRights.IsChecked = ShowLDAPButton

        txtLDAPServer.Text = FLDAPRights.Server
        txtRootDN.Text = FLDAPRights.RootDN
        txtRootPath.Text = FLDAPRights.RootPath
        txtelPattern.Text = FLDAPRights.ElementPattern
        txtelType.Text = FLDAPRights.ElementType
        txtAllUserGroups.Text = FLDAPRights.AllUserGroups


        chkIpaIdent.IsChecked = ShowIpaIdent
        chkPMFinish.IsChecked = ShowPMFinish
        txtRKVView.Text = RKVView
        txtCloudUser.Text = CloudUser
        pwdCloudPass.Password = CloudPasswort
        txtCloudUrl.Text = CloudUrl
        txtChangeLog.Text = ChangeLogFullPath

        ' Evaluated after the change-log path has been filled in, so the button reflects whether
        ' that file exists.
        btnUpdateChangeLog.IsEnabled = GetShouldUpdateLogButtonBeEnabled()
    End Sub

    Private Sub Button2_Click(sender As Object, e As RoutedEventArgs) Handles Button2.Click
        Dim OpenFileDlg As New System.Windows.Forms.OpenFileDialog
        Dim Response As System.Windows.Forms.DialogResult
        OpenFileDlg.Filter = "RKV-View|RKV-View.exe"
        Response = OpenFileDlg.ShowDialog
        If Response = System.Windows.Forms.DialogResult.OK Then
            ' The chosen path is appended on a new line instead of replacing the text, so the
            ' field can hold several paths.
            txtRKVView.Text &= vbNewLine & OpenFileDlg.FileName
        End If
    End Sub

    Private Sub btnInternalUpdateCheckFindDialogue_Click(sender As Object, e As RoutedEventArgs) Handles btnChangeLogFind.Click
        Dim openFileDlg = New System.Windows.Forms.OpenFileDialog()
        openFileDlg.Filter = "ChangeLog|ChangeLog.txt"
        Dim response As System.Windows.Forms.DialogResult = openFileDlg.ShowDialog()
        If response = System.Windows.Forms.DialogResult.OK Then
            txtChangeLog.Text = openFileDlg.FileName
        End If
        ' Evaluated again even if the dialog was cancelled.
        btnUpdateChangeLog.IsEnabled = GetShouldUpdateLogButtonBeEnabled()
    End Sub

    Private Sub btnUpdateChangeLog_Click(sender As Object, e As RoutedEventArgs) Handles btnUpdateChangeLog.Click
        ' Existence is checked again at click time; if the file is missing, the button is disabled
        ' and a message is shown.
        btnUpdateChangeLog.IsEnabled = GetShouldUpdateLogButtonBeEnabled()
        If btnUpdateChangeLog.IsEnabled Then

            Dim x = New AddToChangeLog(txtChangeLog.Text)
            ' The new entry starts with today's date in dd.MM.yyyy format followed by a space.
            x.txtNewEnry.Text = Now.Date.ToString("dd.MM.yyyy") & " "
            ' The preview holds the whole current contents of the change-log file.
            x.txtPreview.Text = My.Computer.FileSystem.ReadAllText(txtChangeLog.Text)
            x.Show()
        Else
            System.Windows.MessageBox.Show("Die Datei wurde nicht gefunden.", "Fehler", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End If


    End Sub

    Private Sub txtChangeLog_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtChangeLog.TextChanged
        btnUpdateChangeLog.IsEnabled = GetShouldUpdateLogButtonBeEnabled()
    End Sub

    ''' <summary>
    ''' Returns True only for non-empty text that names an existing file; whitespace-only text falls
    ''' through to the FileExists check.
    ''' </summary>
    Private Function GetShouldUpdateLogButtonBeEnabled() As Boolean
        Dim shouldupdatebebutton As Boolean = False
        If txtChangeLog.Text = "" Then
            Return shouldupdatebebutton
        Else
            If My.Computer.FileSystem.FileExists(txtChangeLog.Text) Then
                shouldupdatebebutton = True
            Else
                shouldupdatebebutton = False
            End If
        End If
        Return shouldupdatebebutton
    End Function
End Class
