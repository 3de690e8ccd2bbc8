' Compares directory group memberships with the project and group assignments stored in the
' database, and either previews per-user group counts or synchronises the directory groups. In
' sync mode the constructor first caches every database user found in the directory. GetGroups,
' GetAllUserGroups and GetOGroups then fill two dictionaries keyed by group DN: the members each
' group has now and the members it should have. The grid shows the differences, and the save
' commands use SaveGroup to remove and add members group by group. A cancel in the status window
' stops the remaining scans and closes the window once it has loaded.
Imports System.DirectoryServices
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Practices

Public Class FLDAPRights

    ''' <summary>
    ''' Current members per group DN, read from the group's member attribute. Only users present in
    ''' m_ADUsers are recorded, so members that were never cached do not appear here and SaveGroup
    ''' never removes them.
    ''' </summary>
    Private m_UsersToGroup As New Dictionary(Of String, ADUserDictionary)
    ''' <summary>
    ''' Target members per group DN, built from project assignments, the all-user groups and the
    ''' upper groups. SaveGroup compares it against m_UsersToGroup.
    ''' </summary>
    Private m_UsersAddToGroup As New Dictionary(Of String, ADUserDictionary)
    Private m_dg As New ucDataGrid
    Private m_UserPreview As Boolean
    Private m_Status As StatusWindow
    ''' <summary>
    ''' Set from the status window's Cancel flag in StoreGroupAndUsers. Every scan method checks it
    ''' before continuing, and the Loaded handler closes the window when it is set.
    ''' </summary>
    Private m_Cancel As Boolean = False
    ''' <summary>
    ''' Cache of the directory users that matched a database user, indexed by id, DN and
    ''' sAMAccountName. Every membership lookup in the scans goes through it.
    ''' </summary>
    Private m_ADUsers As New ADUserDictionary
    ''' <summary>
    ''' The shared settings are read from and written to the property service, so every instance
    ''' sees the same values.
    ''' </summary>
    Friend Shared Property Server As String
        Get
            Return ISH.PropertyService.Get("LDAPServer")
        End Get
        Set(value As String)
            ISH.PropertyService.Set("LDAPServer", value)
        End Set
    End Property
    Friend Shared ReadOnly Property FullServerPath As String
        Get
            Return "LDAP://" + Server
        End Get
    End Property
    Friend Shared Property RootDN As String
        Get
            Return ISH.PropertyService.Get("LDAPRootDN")
        End Get
        Set(value As String)
            ISH.PropertyService.Set("LDAPRootDN", value)
        End Set
    End Property
    ''' <summary>
    ''' Matched with the VB Like operator against the lower-cased group name, so wildcards such as *
    ''' and ? apply and case is ignored.
    ''' </summary>
    Friend Shared Property ElementPattern As String
        Get
            Return ISH.PropertyService.Get("ElementPattern")
        End Get
        Set(value As String)
            ISH.PropertyService.Set("ElementPattern", value)
        End Set
    End Property
    Friend Shared Property ElementType As String
        Get
            Return ISH.PropertyService.Get("ElementType")
        End Get
        Set(value As String)
            ISH.PropertyService.Set("ElementType", value)
        End Set
    End Property
    Friend Shared Property RootPath As String
        Get
            Return ISH.PropertyService.Get("RootPath")
        End Get
        Set(value As String)
            ISH.PropertyService.Set("RootPath", value)
        End Set
    End Property
    Friend Shared Property AllUserGroups As String
        Get
            Return ISH.PropertyService.Get("AllUserGroups")
        End Get
        Set(value As String)
            ISH.PropertyService.Set("AllUserGroups", value)
        End Set
    End Property
    ' Setting für den Benutzer-Faktor.
    Friend Shared Property Faktor As Integer
        Get
            ' Defaults to 1 when nothing is stored; it multiplies both group counts in the user
            ' preview.
            Return ISH.PropertyService.Get("Faktor", 1)
        End Get
        Set(value As Integer)
            ISH.PropertyService.Set("Faktor", value)
        End Set
    End Property

    ' Beim Einstellen der Rechte für alles wird zuerst der eigentliche Dialog geöffnet. Danach wird der Prozess gestartet und die Vorschau wird am Ende
    ' ausgefüllt.
    ' Beim Modus UserPreview wird von vornherein die Vorschau angezeigt, da es nichts zum Ausführen gibt.
    Public Sub New(ByVal UserPreview As Boolean)
        ' Setup errors are shown in a message box, but the window is still created, possibly with
        ' an empty grid.
        Try
            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            m_UserPreview = UserPreview
            LayoutRoot.Children.Add(m_dg)

            ' The command properties assigned to the buttons in the setup methods are field
            ' initialisers, which run before this body, so the buttons receive live commands.
            If UserPreview = False Then
                NewLDAPRights()
            Else
                NewUserPreview()
            End If

        Catch ex As Exception
            MsgBox(ex.ToString(), MsgBoxStyle.Critical, "Fehler...")
        End Try
    End Sub
    ' Vorschau der LDAP-Rechte anzeigen
    Private Sub NewUserPreview()
        m_dg.AddColumn("Benutzer", "Name", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_dg.AddColumn("Voraussichtliche Gruppenanzahl", "GroupCount", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_dg.AddColumn("Voraussichtliche Gruppenanzahl mit Obergruppe", "OGroupCount", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_dg.AddColumn("Projekte", "AllProjects", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_dg.AddColumn("Obergruppen", "OGroups", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_dg.dgDataGrid.Columns.Remove(m_dg.dgDataGrid.Columns(0))
        m_dg.dgDataGrid.RowDetailsVisibilityMode = ISH.Wpf.Controls.DataGridRowDetailsVisibilityMode.Collapsed
        m_dg.dgDataGrid.SelectionMode = ISH.Wpf.Controls.DataGridSelectionMode.Single
        m_dg.dgDataGrid.SelectionUnit = ISH.Wpf.Controls.DataGridSelectionUnit.FullRow
        m_dg.btnReject.Visibility = Windows.Visibility.Collapsed
        m_dg.btnSave.Content = "Schließen"
        m_dg.btnSave.Command = CommandClose
        m_dg.lblBer.Visibility = Windows.Visibility.Collapsed
        m_dg.cmbBereich.Visibility = Windows.Visibility.Collapsed

        Dim dt As DataTable
        ' Loads all database users; each row gets four computed columns for the preview.
        dt = Database.GetItemsSource("User", "", "")
        ' Die Spalten für die Ausgabe hinzufügen:
        dt.Columns.Add("GroupCount", GetType(Integer))
        dt.Columns.Add("OGroupCount", GetType(Integer))
        dt.Columns.Add("AllProjects", GetType(String))
        dt.Columns.Add("OGroups", GetType(String))
        For Each Row In dt.Rows
            GetProjectCountsForUser(Row)
        Next

        ' Marks the computed values as unchanged, so the bound grid does not treat every row as
        ' edited.
        dt.AcceptChanges()

        m_dg.Table = dt
    End Sub
    ' Projektzahl der einzelnen Benutzer mitzählen
    Private Sub GetProjectCountsForUser(ByVal dr As DataRow)
        Dim dtAllProjects As DataTable = Database.GetAssignedProjectsForUser(dr.Item("Id"))
        Dim dtCommonProjects As DataTable = Database.GetAssignedOGroupProjectsForUser(dr.Item("Id"))
        Dim dtOGroups As DataTable = Database.GetUsersOGroups(dr.Item("Id"))
        ' Example: 12 assigned projects with Faktor 2 give 24.
        dr.Item("GroupCount") = dtAllProjects.Rows.Count * Faktor
        ' Die Anzahl der gesamten Projekte zusammenrechnen.
        dr.Item("OGroupCount") = (dtAllProjects.Rows.Count - dtCommonProjects.Rows.Count + dtOGroups.Rows.Count) * Faktor


        Dim sb As New StringBuilder()
        Dim z As Integer = 0
        ' Joins the names with ", " and inserts a line break after every tenth name, because z
        ' resets once it reaches 10. The last name keeps its trailing separator.
        For Each row In dtAllProjects.Rows
            sb.Append(row("name").ToString())
            sb.Append(", ")
            z += 1
            If z > 9 Then
                sb.Append(vbCrLf)
                z = 0
            End If
        Next
        dr.Item("AllProjects") = sb.ToString()


        sb = New StringBuilder()
        z = 0

        ' Same formatting as above, applied to the upper group names.
        For Each row In dtOGroups.Rows
            sb.Append(row("name").ToString())
            sb.Append(", ")
            z += 1
            If z > 9 Then
                sb.Append(vbCrLf)
                z = 0
            End If
        Next
        dr.Item("OGroups") = sb.ToString()

    End Sub

    Private Sub NewLDAPRights()
        ' Das DataGrid mit den entsprechenden Spalten füllen
        ' Daraufhin entsprechend die Usernames aus dem AD suchen.
        ' Wenn ein Name doppelt vorkommt - Fehler!

        m_dg.AddColumn("Gruppe", "Gruppe", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_dg.AddColumn("Aktuelle Benutzer", "CurrentUsers", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_dg.AddColumn("Zukünftige Benutzer", "ProjectUsers", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        ' Die Spalte klappt bei der Tabelle nicht mehr rein -> Komplett ausblenden
        m_dg.dgDataGrid.Columns.Remove(m_dg.dgDataGrid.Columns(0))
        m_dg.dgDataGrid.RowDetailsVisibilityMode = ISH.Wpf.Controls.DataGridRowDetailsVisibilityMode.Collapsed
        m_dg.dgDataGrid.SelectionMode = ISH.Wpf.Controls.DataGridSelectionMode.Single
        m_dg.dgDataGrid.SelectionUnit = ISH.Wpf.Controls.DataGridSelectionUnit.FullRow
        m_dg.btnReject.Content = "Ausgewählte Gruppe durchführen"
        m_dg.btnReject.Margin = New Thickness(0, 0, 150, 5)
        m_dg.btnReject.Command = CommandSaveOne
        m_dg.btnSave.Content = "Durchführen"
        m_dg.btnSave.Command = CommandSave
        m_dg.lblBer.Visibility = Windows.Visibility.Collapsed
        m_dg.cmbBereich.Visibility = Windows.Visibility.Collapsed
        AddHandler m_dg.dgDataGrid.SelectionChanged, AddressOf DataGrid_SelectionChanged

        ' Zusätzlich einen Button für die Gruppenstruktur nötig!
        Dim btnDirToGroup As New Button
        btnDirToGroup.Margin = New Thickness(0, 0, 410, 5)
        btnDirToGroup.Content = "Gruppe zu Ordner"
        btnDirToGroup.Padding = New Thickness(30, 0, 30, 0)
        btnDirToGroup.HorizontalAlignment = Windows.HorizontalAlignment.Right
        btnDirToGroup.VerticalAlignment = Windows.VerticalAlignment.Bottom
        btnDirToGroup.Height = 23
        btnDirToGroup.Command = CommandDirToGroup
        LayoutRoot.Children.Add(btnDirToGroup)

        Dim dt As DataTable


        ' Alle Benutzer einmal cachen:
        m_ADUsers.Clear()
        ' The group dictionaries are filled with Add, which throws on a key already present, so
        ' all caches start empty for each scan.
        m_UsersToGroup.Clear()
        m_UsersAddToGroup.Clear()

        ' Shows progress during the scan; its Cancel flag is polled between groups.
        m_Status = New StatusWindow()
        m_Status.Show()

        ' Order matters here. The user cache and the cleared per-project caches must be ready
        ' before the group scans, because those scans look up users by DN and id and query the
        ' per-project flags.
        CacheADUsers()
        Database.ClearCachedUserProjectsFromOGroup()
        Database.ClearCachedUserProjectsForcedLDAPAssign()

        GetGroups()
        GetAllUserGroups()


        ' Runs last because GetOGroups merges users into target sets that already exist, while the
        ' earlier scans create their sets with Add.
        GetOGroups()

        m_Status.Close()

        ' After a cancel no table is built, and the Loaded handler closes the window.
        If Not m_Cancel Then

            ' nun alles in die Tabelle eintragen:
            dt = New DataTable

            dt.Columns.Add("Gruppe")
            dt.Columns.Add("CurrentUsers")
            dt.Columns.Add("ProjectUsers")
            For Each group In m_UsersToGroup.Keys
                Dim dr As DataRow = dt.NewRow
                Dim adUsers = m_UsersToGroup(group)
                Dim adAddUsers = If(m_UsersAddToGroup.ContainsKey(group), m_UsersAddToGroup(group), Nothing)
                ' Takes the first RDN of the DN and drops its first three characters. Example:
                ' "CN=G123456_R,OU=Groups" gives "G123456_R". OnSaveOne uses the same conversion
                ' to find the DN again.
                dr.Item("Gruppe") = group.Split(","c)(0).Substring(3)
                dr.Item("CurrentUsers") = ""
                dr.Item("ProjectUsers") = ""

                Dim i As Integer = 0
                ' Sized to the member count; a group without cached members gets an empty array
                ' with upper bound -1.
                Dim Names(0 To m_UsersToGroup(group).ADUsersById.Count - 1) As String
                For Each DU In adUsers.ADUsersById.Values
                    Names(i) = DU.UserRow.Item("Name")
                    i += 1
                Next
                Array.Sort(Names)
                dr.Item("CurrentUsers") = ""
                For i = 0 To Names.Length - 1
                    ' A break is added when i Mod 3 = 0, that is after the 1st, 4th and 7th name.
                    ' Example: A, B, C, D gives "A, " break "B, C, D, " break.
                    dr.Item("CurrentUsers") &= Names(i) & ", " & If(i Mod 3 = 0, vbCrLf, "")
                Next
                i = 0
                Dim NewUsers As String = ""
                Dim OldUsers As String = ""
                ' New users are target members that are not yet in the group. When no target set
                ' exists, there are none.
                If adAddUsers IsNot Nothing Then
                    For Each DU In m_UsersAddToGroup(group).ADUsersById.Values
                        If Not adUsers.ADUsersById.ContainsKey(DU.UserId) Then
                            ' The counter is incremented before the test, so a line break follows
                            ' every third listed name.
                            i += 1
                            NewUsers &= DU.UserRow.Item("Name") & ", " & If(i Mod 3 = 0, vbCrLf, "")
                        End If
                    Next
                End If
                i = 0
                For Each DU In adUsers.ADUsersById.Values
                    ' Lists members that are missing from the target set as users to remove; when
                    ' there is no target set, every member is listed.
                    If adAddUsers Is Nothing OrElse Not adAddUsers.ADUsersById.ContainsKey(DU.UserId) Then
                        i += 1
                        OldUsers &= DU.UserRow.Item("Name") & ", " & If(i Mod 3 = 0, vbCrLf, "")
                    End If
                Next

                ' Trims trailing commas and spaces first, then trailing CR/LF characters.
                NewUsers = NewUsers.TrimEnd(","c, " "c).TrimEnd(vbCrLf.ToCharArray)
                OldUsers = OldUsers.TrimEnd(","c, " "c).TrimEnd(vbCrLf.ToCharArray)
                dr.Item("ProjectUsers") = ""
                ' Groups whose membership already matches the target are left out of the grid.
                ' OnSave still visits them, but SaveGroup finds nothing to change there.
                If NewUsers <> String.Empty OrElse OldUsers <> String.Empty Then
                    If NewUsers <> String.Empty Then
                        dr.Item("ProjectUsers") = "Neue:" & vbCrLf & NewUsers & vbCrLf
                    End If
                    If OldUsers <> String.Empty Then
                        dr.Item("ProjectUsers") &= "zu Entfernende:" & vbCrLf & OldUsers & vbCrLf
                    End If
                    dt.Rows.Add(dr)
                End If
            Next
            dt.AcceptChanges()
            m_dg.Table = dt
        End If
    End Sub
    ''' <summary>
    ''' Alle Benutzer, die im AD gefunden werden, cachen!
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CacheADUsers()
        m_Status.lblCurrentGroup.Content = "Benutzer aus AD Abfragen."
        ' Pumps the message queue so the status label repaints during the long scan on the UI
        ' thread.
        System.Windows.Forms.Application.DoEvents()
        ' Die Benutzer, die in den Untergruppen vorhanden sind.
        Dim dtUsers As DataTable = Database.GetItemsSource("User", "", "")
        Dim doppelte As New List(Of String)
        ' Users without a directory account are skipped. When two database users resolve to the
        ' same sAMAccountName, the first one is cached and the later ones are collected for the
        ' warning.
        For Each uRow As DataRow In dtUsers.Rows
            Dim foundUser = GetADuser(uRow)
            If foundUser IsNot Nothing Then
                If m_ADUsers.ADUsersBySamAccountName.ContainsKey(foundUser.SamAccountName) Then
                    doppelte.Add(foundUser.UserRow.Item("NAME") & ", " & foundUser.SamAccountName)
                Else
                    m_ADUsers.Add(foundUser)
                End If
            End If
        Next
        If doppelte.Count > 0 Then
            MsgBox("Doppelte Benutzereinträge gefunden:" & vbCrLf & String.Join(vbCrLf, doppelte.ToArray()), MsgBoxStyle.Exclamation, "Doppelte Benutzer...")
        End If
    End Sub

    Private Function GetADuser(ByVal row As DataRow) As ADUser
        ' Reduces a "DOMAIN\name" login to the part after the first backslash.
        Dim sAMA As String = row.Item("User")
        If sAMA.Contains("\") Then
            sAMA = sAMA.Substring(sAMA.IndexOf("\") + 1)
        End If
        Dim pattern As String
        pattern = "(samaccountname=" & EscapeLdapFilterValue(sAMA) & ")"
        ' Searches from the server root with the searcher's default subtree scope and keeps the
        ' first match.
        Dim SearchADUsers As New DirectorySearcher(New DirectoryEntry(FullServerPath), pattern)
        Dim result As SearchResult = SearchADUsers.FindOne

        If result IsNot Nothing Then
            Dim UserDN As String = CType(result.Properties.Item("distinguishedName")(0), String)
            Dim retADUser As New ADUser(row.Item("ID"), UserDN, sAMA, result.GetDirectoryEntry(), row)
            ' The database status is copied, so the scans can keep only active users.
            retADUser.Status = row.Item("Status")
            Return retADUser
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Escapes the characters that are special in LDAP filter values. The backslash is replaced
    ''' first, so the escapes added afterwards are not escaped again. Example: "a*b" becomes
    ''' "a\2ab".
    ''' </summary>
    Private Shared Function EscapeLdapFilterValue(ByVal value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(Chr(0), "\00")
    End Function

    ''' <summary>
    ''' Walks only the direct children of RootDN and keeps those whose schema class equals
    ''' ElementType and whose name matches ElementPattern.
    ''' </summary>
    Private Sub GetGroups()
        If m_Cancel Then Exit Sub

        'Den Root-Pfad rausfinden
        Dim baseEntry As New DirectoryEntry(FullServerPath & "/" & RootDN)

        ' Alle Untergruppen ermitteln:
        Dim DNToTag As String
        For Each ae As DirectoryEntry In baseEntry.Children
            'Hat alle Untergruppen - jetzt mit PathName den Namen (DN) ermitteln und dann suchen:
            DNToTag = ae.Path.Replace(FullServerPath & "/", "")

            ' Drops the three-character prefix of the relative name before it is matched against
            ' the pattern.
            Dim CleanGroupName As String = ae.Name.Substring(3)
            If ae.SchemaClassName.ToLower() = ElementType.ToLower() AndAlso CleanGroupName.ToLower() Like ElementPattern.ToLower() Then
                StoreGroupAndUsers(DNToTag, ae.Path.Replace(FullServerPath & "/", ""), ae)
                If m_Cancel Then Exit Sub

                ' The project key is the six characters just before the last underscore in the DN.
                ' Example: "CN=G123456_R,OU=Groups,DC=corp" gives "123456". The DN needs at least
                ' six characters before that underscore; otherwise Substring throws.
                Dim pname As String = DNToTag.Substring(DNToTag.LastIndexOf("_") - 6, 6)
                Dim adusers As ADUserDictionary = Database.GetUsersForProject(pname, m_ADUsers)
                Dim adAddUsers As New ADUserDictionary
                For Each projectUser In adusers.ADUsersById.Values
                    If projectUser.Status = USERSTATES.Aktiv Then
                        ' Adds an active project user unless the project already reaches them
                        ' through an upper group. A forced LDAP assignment adds them in either
                        ' case.
                        If Not Database.HasUserProjectFromOGroup(projectUser.UserId, pname) OrElse Database.HasForcedLDAPAssign(projectUser.UserId, pname) Then
                            adAddUsers.Add(projectUser)
                        End If
                    End If
                Next
                ' Keyed by the same DN as m_UsersToGroup, so SaveGroup can find both sets.
                m_UsersAddToGroup.Add(DNToTag, adAddUsers)
            End If

        Next
    End Sub

    Private Sub GetOGroups()
        If m_Cancel Then Exit Sub
        ' The LDAPGroup column may hold several group names separated by semicolons. Empty entries
        ' and names that resolve to no DN are skipped.
        For Each GroupRow In Database.GetGroupsWithOGroup().Rows
            Dim Ogr As String = GroupRow("LDAPGroup").ToString
            Dim LdapGroups() As String = Ogr.Split(";"c)
            For Each GroupName In LdapGroups
                If GroupName <> String.Empty Then
                    Dim GroupDN As String = GetGroupDN(GroupName)
                    If GroupDN <> String.Empty Then
                        StoreGroupAndUsers(GroupName, GroupDN)
                        If m_Cancel Then Exit Sub

                        Dim adUsers As New ADUserDictionary
                        ' The database members of the group become the target set, as long as they
                        ' are cached and active.
                        For Each idRow As DataRow In Database.GetDataTableForRowDetails("Us2Gr", GroupRow("Id")).Rows
                            If m_ADUsers.ADUsersById.ContainsKey(idRow.Item("ID")) AndAlso m_ADUsers.ADUsersById.Item(idRow.Item("ID")).Status = USERSTATES.Aktiv Then
                                adUsers.Add(m_ADUsers.ADUsersById.Item(idRow.Item("ID")))
                            End If
                        Next
                        ' The DN may already have a target set from an earlier row or scan. In
                        ' that case the active users are merged in without duplicates.
                        If Not m_UsersAddToGroup.ContainsKey(GroupDN) Then
                            m_UsersAddToGroup.Add(GroupDN, adUsers)
                        Else
                            For Each user In adUsers.ADUsersById.Values
                                If user.Status = USERSTATES.Aktiv AndAlso Not m_UsersAddToGroup(GroupDN).ADUsersById.ContainsKey(user.UserId) Then
                                    m_UsersAddToGroup(GroupDN).Add(user)
                                End If

                            Next
                        End If
                    End If
                End If
            Next
        Next
    End Sub

    Private Sub StoreGroupAndUsers(ByVal GroupName As String, ByVal GroupDN As String, Optional ByVal GroupEntry As DirectoryEntry = Nothing)
        ' Each DN is read from the directory only once. Later calls for the same DN return at
        ' once, and cancel is polled only on the first call.
        If Not m_UsersToGroup.ContainsKey(GroupDN) Then
            m_Status.lblCurrentGroup.Content = GroupName
            System.Windows.Forms.Application.DoEvents()
            m_Cancel = m_Status.Cancel
            If Not m_Cancel Then
                m_UsersToGroup.Add(GroupDN, New ADUserDictionary)

                ' Welche Mitglieder sind schon zugeordnet?
                Dim gentry As DirectoryEntry = If(GroupEntry Is Nothing, New DirectoryEntry(FullServerPath & "/" & GroupDN), GroupEntry)
                Dim members As PropertyValueCollection = gentry.Properties.Item("member")
                For Each dn As String In members
                    Try
                        ' Members that are not cached users, such as nested groups or accounts
                        ' without a database user, are ignored.
                        If m_ADUsers.ADUsersByDN.ContainsKey(dn) Then
                            m_UsersToGroup(GroupDN).Add(m_ADUsers.ADUsersByDN(dn))
                        End If

                    Catch ex As Exception

                        'Den Namen heraussuchen und dann in die Fehlerdatei melden:
                        Dim user As New DirectoryEntry(FullServerPath & "/" & dn)
                        ' On failure, the member's sAMAccountName (or its name if it has none) is
                        ' appended with the exception to Log.txt in the working directory, and the
                        ' loop continues.
                        Dim sAMAccount As String = CType(If(user.Properties.Item("sAMAccountName").Count > 0, user.Properties.Item("sAMAccountName")(0), user.Properties.Item("Name")(0)), String)
                        Dim sw As IO.StreamWriter = IO.File.AppendText("Log.txt")
                        sw.WriteLine(ISH.BLL.FMCommon.ToX14Date(Now) & ": " & sAMAccount & ";" & ex.ToString())
                        sw.Flush()
                        sw.Close()
                        sw.Dispose()
                    End Try
                Next
            End If
        End If
    End Sub

    Private Sub GetAllUserGroups()
        If m_Cancel Then Exit Sub

        If AllUserGroups <> String.Empty Then
            ' AllUserGroups is a semicolon-separated list of group names; every active cached user
            ' becomes a target member of each of these groups.
            Dim usrGrArr() As String = AllUserGroups.Split(";"c)
            For Each grp In usrGrArr
                ' DN der Gruppe f.d. alle Untergruppen abrufen.
                Try
                    ' Any exception for one group, including a lookup failure or a duplicate key,
                    ' is swallowed, and the next group is processed.
                    Dim dnGrp As String = GetGroupDN(grp)
                    If dnGrp <> String.Empty Then
                        StoreGroupAndUsers(grp, dnGrp)
                        If m_Cancel Then Exit For

                        Dim adUsers As New ADUserDictionary
                        For Each activeUser In m_ADUsers.ADUsersById.Values
                            If activeUser.Status = USERSTATES.Aktiv Then
                                adUsers.Add(activeUser)
                            End If
                        Next
                        m_UsersAddToGroup.Add(dnGrp, adUsers)
                    End If
                Catch ex As Exception

                End Try
            Next
        End If
    End Sub

    Private Sub DataGrid_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Re-evaluates OnCanSaveOne, so the single-group button follows the current selection.
        CommandSaveOne.RaiseCanExecuteChanged()
    End Sub

    Private Sub AddUserToGroup(ByVal userDN As String, ByVal groupDN As String)
        If userDN <> String.Empty Then
            Try
                Using gentry As New DirectoryEntry(FullServerPath & "/" & groupDN)

                ' Adds the user only when they are not already a member, so repeated runs do not
                ' fail. Errors are logged to Log.txt and not rethrown, so a bulk save carries on.
                If Not gentry.Properties.Item("member").Contains(userDN) Then
                    gentry.Properties.Item("member").Add(userDN)
                    gentry.CommitChanges()
                    gentry.Close()
                End If
                End Using
            Catch ex As Exception
                Dim sw As IO.StreamWriter = IO.File.AppendText("Log.txt")
                sw.WriteLine(ISH.BLL.FMCommon.ToX14Date(Now) & ": " & userDN & ";" & groupDN & ";" & ex.ToString())
                sw.Flush()
                sw.Close()
                sw.Dispose()
            End Try
        End If
    End Sub

    Private Sub RemoveUserFromGroup(ByVal userDN As String, ByVal groupDN As String)
        If userDN <> String.Empty Then
            Try
                Using gentry As New DirectoryEntry(FullServerPath & "/" & groupDN)

                ' Removes the user only when they are currently a member. Errors are logged, not
                ' rethrown.
                If gentry.Properties.Item("member").Contains(userDN) Then
                    gentry.Properties.Item("member").Remove(userDN)
                    gentry.CommitChanges()
                    gentry.Close()
                End If
                End Using
            Catch ex As Exception
                Dim sw As IO.StreamWriter = IO.File.AppendText("Log.txt")
                sw.WriteLine(ISH.BLL.FMCommon.ToX14Date(Now) & " RemoveUserFromGroup: " & userDN & ";" & groupDN & ";" & ex.ToString())
                sw.Flush()
                sw.Close()
                sw.Dispose()
            End Try
        Else
            ' An empty DN only writes a log line.
            Dim sw As IO.StreamWriter = IO.File.AppendText("Log.txt")
            sw.WriteLine(ISH.BLL.FMCommon.ToX14Date(Now) & " RemoveUserFromGroup UserNotFound: " & userDN & ";" & groupDN & ";")
            sw.Flush()
            sw.Close()
            sw.Dispose()
        End If
    End Sub

    ' ######################################################################################
    ' ######################################################################################
    ' Button-Aktionen:
    ' Die Eigentliche Speicherung implementieren
    Private m_CommandSave As New Prism.Commands.DelegateCommand(Of String)(AddressOf OnSave)
    Public ReadOnly Property CommandSave() As Prism.Commands.DelegateCommand(Of String)
        Get
            Return m_CommandSave
        End Get
    End Property

    Private Sub OnSave(ByVal param As String)
        Try
            Database.CheckUpdateIxuserTip()
            Dim status As New StatusWindow()
            ' The cancel button is hidden, so a started save always runs through every group.
            status.btnCancel.Visibility = Windows.Visibility.Collapsed
            status.Show()
            Dim i As Integer = 0
            ' Visits every scanned group, including those not listed in the grid.
            For Each group In m_UsersToGroup.Keys
                i += 1
                status.lblCurrentGroup.Content = i & " von " & m_UsersToGroup.Count & ": " & group
                System.Windows.Forms.Application.DoEvents()
                SaveGroup(group)
            Next
            status.Close()

        Catch ex As Exception
            MsgBox("Fehler beim Hinzufügen der Benutzer!" & vbCrLf & ex.ToString(), MsgBoxStyle.Critical, "Fehler...")
        End Try
    End Sub

    Private m_CommandSaveOne As New Prism.Commands.DelegateCommand(Of String)(AddressOf OnSaveOne, AddressOf OnCanSaveOne)
    Public ReadOnly Property CommandSaveOne() As Prism.Commands.DelegateCommand(Of String)
        Get
            Return m_CommandSaveOne
        End Get
    End Property

    Private Sub OnSaveOne(ByVal param As String)
        Try
            ' Matches the selected row's name against the same shortened form of each DN and saves
            ' only the first match.
            Dim GroupName As String = CType(m_dg.dgDataGrid.SelectedItem, DataRowView).Item("Gruppe")
            For Each groupDN In m_UsersToGroup.Keys
                If groupDN.Split(","c)(0).Substring(3) = GroupName Then
                    SaveGroup(groupDN)
                    Exit For
                End If
            Next

        Catch ex As Exception
            MsgBox("Fehler beim Hinzufügen der Benutzer!", MsgBoxStyle.Critical, "Fehler...")
        End Try
    End Sub

    Private Function OnCanSaveOne(ByVal param As String) As Boolean
        ' Enabled only when exactly one row is selected; DataGrid_SelectionChanged refreshes this
        ' check.
        Return m_dg.dgDataGrid.SelectedItems.Count = 1
    End Function

    Private m_CommandDirToGroup As New Prism.Commands.DelegateCommand(Of String)(AddressOf OnDirToGroup)
    Public ReadOnly Property CommandDirToGroup() As Prism.Commands.DelegateCommand(Of String)
        Get
            Return m_CommandDirToGroup
        End Get
    End Property

    Private Sub OnDirToGroup(ByVal param As String)
        ' Passes the root path and every scanned group DN to the folder dialog.
        Dim dDirToGr As New FDirToGroup(RootPath, m_UsersToGroup.Keys.ToList())
        dDirToGr.ShowDialog()
    End Sub

    Private m_CommandClose As New Prism.Commands.DelegateCommand(Of String)(AddressOf OnClose)

    Public ReadOnly Property CommandClose()
        Get
            Return m_CommandClose
        End Get
    End Property

    Private Sub OnClose(ByVal param As String)
        Me.Close()
    End Sub

    Private Sub SaveGroup(ByVal group As String)
        ' Removals run before additions. Current members that are missing from the target are
        ' removed, except a user named rkvadmin in any letter case.
        For Each groupUser In m_UsersToGroup(group).ADUsersById.Values
            If Not m_UsersAddToGroup(group).ADUsersById.ContainsKey(groupUser.UserId) AndAlso groupUser.UserRow.Item("NAME").ToLower <> "rkvadmin" Then
                ' Alte Gruppe - Nicht mehr benötigt -> Entfernen
                RemoveUserFromGroup(groupUser.DN, group)
            End If
        Next
        ' Target members that are not yet in the group are added by their DN.
        For Each adAddUser In m_UsersAddToGroup(group).ADUsersById.Values
            If Not m_UsersToGroup(group).ADUsersById.ContainsKey(adAddUser.UserId) Then
                ' Neue Benutzer, die eingetragen werden müssen.
                AddUserToGroup(adAddUser.DN, group)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Looks up a group by cn anywhere below the server root and returns its DN. When nothing is
    ''' found it returns an empty string, which callers treat as a signal to skip.
    ''' </summary>
    Private Function GetGroupDN(ByVal Group As String) As String
        Dim pattern As String

        pattern = "(cn=" & EscapeLdapFilterValue(Group) & ")"

        Dim SearchGroup As New DirectorySearcher(New DirectoryEntry(FullServerPath), pattern)
        Dim res As SearchResult = SearchGroup.FindOne

        If res IsNot Nothing Then
            Return CType(res.Properties.Item("distinguishedName")(0), String)
        Else
            Return String.Empty
        End If
    End Function

    Private Sub FLDAPRights_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' A cancel during the constructor's scan can only take effect once the window has loaded,
        ' so the close happens here.
        If m_Cancel Then
            Me.Close()
        End If
    End Sub
End Class
