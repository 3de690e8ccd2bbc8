' Builds the three ucDataGrid tables of the Main window (groups, users and rights). Each Init
' method defines the columns, hides the grid's own save and reject buttons, calls ApplyLayout, and
' then attaches a row-details template and event handlers to the new grid. The menus of these
' grids are bound to the shared routed commands declared here. The settings properties read and
' write keys in ISH.PropertyService. ShowIpaIdent and ShowPMFinish must be set before InitUsers
' runs, and AllowRights before InitRights, because each value is read only once, while the grid is
' built.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Microsoft.Practices.Prism.Commands

Partial Public Class Main
    Inherits Window

    '| ----------------------------------------------------------------------- |
    '| Main                                                                    |
    '| ----------------------------------------------------------------------- |


#Region "Member vars"
    'LoginDialog
    'Grids
    'SubWindows for Selection

    'context menu elements
    'User
    'Group
    'RightsSpacesAssign


    'Infos for connect to the BL-Server
    Private Shared m_AllowRights As Boolean


    'Commands

    'Controls

#End Region

#Region "Properties"
    ''' <summary>
    ''' Shared list. Every Main instance and every caller of ReloadCommands sees the same list,
    ''' and assigning ReloadCommands replaces it for all of them.
    ''' </summary>
    Private Shared m_ReloadButtons As New List(Of Object)

    ''' <summary>
    ''' Shared across all Main instances. A value set from one window decides the rights grid of
    ''' every window whose InitRights runs afterwards.
    ''' </summary>
    Public Shared Property AllowRights() As Boolean
        Get
            ' Returns the shared field and raises no change notification, so a grid already built
            ' by InitRights keeps its read-only state until it is built again.
            Return m_AllowRights
        End Get
        Set(ByVal value As Boolean)
            m_AllowRights = value
        End Set
    End Property

    ''' <summary>
    ''' Instance property over m_Baselink, with no checks on the assigned value.
    ''' </summary>
    Public Property Baselink() As String
        Get
            Return m_Baselink
        End Get
        Set(ByVal value As String)
            m_Baselink = value
        End Set
    End Property
    ''' <summary>
    ''' The setter replaces the shared list reference. Code that kept the old list keeps working on
    ''' that old list, and assigning Nothing makes the getter return Nothing.
    ''' </summary>
    Public Shared Property ReloadCommands() As List(Of Object)
        Get
            Return m_ReloadButtons
        End Get
        Set(ByVal value As List(Of Object))
            m_ReloadButtons = value
        End Set
    End Property
#End Region
#Region "Rights"
    ''' <summary>
    ''' These routed commands are shared by all instances and owned by the Window type. They do
    ''' nothing until a CommandBinding handles them. The grid menus below are bound to cmdNewGroup,
    ''' cmdNewUser and cmdRight.
    ''' </summary>
    Public Shared ReadOnly cmdCopyUser As New RoutedCommand("CopyUser", GetType(Window))          'CopyUser-Command
    Public Shared ReadOnly cmdCopyGroup As New RoutedCommand("CopyGroup", GetType(Window))        'CopyGroup-Command
    Public Shared ReadOnly cmdCreateLG As New RoutedCommand("CreateLG", GetType(Window))          'CreateLG-Command
    Public Shared ReadOnly cmdCopyRight As New RoutedCommand("CopyRight", GetType(Window))        'CopyRight-Command
    Public Shared ReadOnly cmdConvertGroup As New RoutedCommand("ConvertGroup", GetType(Window))        'ConvertGroup-Command
    Public Shared ReadOnly cmdGetEMail As New RoutedCommand("GetEMail", GetType(Window))          'GetEmail-Command
    Public Shared ReadOnly cmdCancelEvent As New RoutedCommand("CancelEvent", GetType(Window))          'CancelEvent-Command
    Public Shared ReadOnly cmdNewUser As New RoutedCommand("NewUser", GetType(Window))    'New User-Command
    Public Shared ReadOnly cmdNewGroup As New RoutedCommand("NewGroup", GetType(Window))    'New Group-Command
    ''' <summary>
    ''' The command is named "NewRight", but InitRights binds it to both the new and the delete menu
    ''' item of the rights grid.
    ''' </summary>
    Public Shared ReadOnly cmdRight As New RoutedCommand("NewRight", GetType(Window))  'New Right-Command
    Public Shared ReadOnly cmdReject As New RoutedCommand("Reject", GetType(Window))  'Reject Changes
    Public Shared ReadOnly cmdSave As New RoutedCommand("Save", GetType(Window))  'Save Changes
    Public Shared ReadOnly cmdReload As New RoutedCommand("Reload", GetType(Window))    'Reload-Command
#End Region

#Region "Initialization"

    ''' <summary>
    ''' Each call creates a new ucDataGrid and replaces m_Groups. Handlers are attached only to the
    ''' new instance, so any earlier grid keeps its own handlers.
    ''' </summary>
    Private Sub InitGroups()
        m_Groups = New ucDataGrid("Gruppen")

        m_Groups.AddColumn("ID", "ID", ucDataGrid.ColumnType.Text, True)
        m_Groups.AddColumn("Typ", "Typ", ucDataGrid.ColumnType.Text, True)
        m_Groups.AddColumn("Name", "NAME", ucDataGrid.ColumnType.Text)
        m_Groups.AddColumn("Bezeichnung", "Remark", ucDataGrid.ColumnType.Text)
        m_Groups.AddColumn("LDAPGroup", "LDAPGroup", ucDataGrid.ColumnType.Text)
        ' A CheckBox column bound to ForceLDAPAssign.
        m_Groups.AddColumn("Dateisystemrechte immer zuweisen", "ForceLDAPAssign", ucDataGrid.ColumnType.CheckBox)
        m_Groups.AddColumn("Gruppentyp", "GROUPTYPE", ucDataGrid.ColumnType.ComboBox, True, , , "ID")
        m_Groups.AddColumn("im WEB ausnehmen", "ExcludeWeb", ucDataGrid.ColumnType.CheckBox)

        ' Sets the context menu's "new" entry to German text and binds it to cmdNewGroup, so a
        ' CommandBinding for that command decides what happens.
        m_Groups.mnuNew.Header = "Neue Gruppe"
        m_Groups.mnuNew.Command = cmdNewGroup
        ' Saving and rejecting are not offered through the grid's own buttons for groups. The same
        ' two buttons are hidden in all three grids.
        m_Groups.btnReject.Visibility = Visibility.Collapsed
        m_Groups.btnSave.Visibility = Visibility.Collapsed

        ' Runs after the last AddColumn, so the layout covers every column defined above.
        m_Groups.ApplyLayout()

        ' The details layout (Main.xaml) holds the parts that GroupDetailsLoad fills by name.
        m_Groups.dgDataGrid.RowDetailsTemplate = FindResource("GroupDetailsTemplate")
        ' FindResource throws if the key cannot be found in the resource lookup chain, so both
        ' keys must exist.
        m_Groups.dgDataGrid.AlternatingRowBackground = FindResource("DefaultListControlAlternatingRowBrush")
        ' LoadingRowDetails fires each time a row's details are generated, so GroupDetailsLoad
        ' runs for every row whose details open, not once per grid.
        AddHandler m_Groups.dgDataGrid.LoadingRowDetails, AddressOf GroupDetailsLoad

        ' The delete entries of all three grids go to the same DeleteItem handler.
        AddHandler m_Groups.mnuDel.Click, AddressOf DeleteItem


        ' GroupContextOpening runs before the grid's context menu is shown.
        AddHandler m_Groups.dgDataGrid.ContextMenuOpening, AddressOf GroupContextOpening
    End Sub

    ''' <summary>
    ''' Builds the user grid. The optional columns depend on ShowIpaIdent and ShowPMFinish as they
    ''' are at call time; changing either setting later does not change an existing grid.
    ''' </summary>
    Private Sub InitUsers()
        m_User = New ucDataGrid("User")
        m_User.AddColumn("ID", "Id", ucDataGrid.ColumnType.Text, True)
        m_User.AddColumn("Name", "Name", ucDataGrid.ColumnType.Text, , , , )
        m_User.AddColumn("Status", "Status", ucDataGrid.ColumnType.ComboBox, , , , )
        ' With ShowIpaIdent False, the IDENT column is not added and Loginname directly follows
        ' Status.
        If ShowIpaIdent Then
            m_User.AddColumn("IPA-Name", "IDENT", ucDataGrid.ColumnType.Text, True, , , )
        End If
        m_User.AddColumn("Loginname", "User", ucDataGrid.ColumnType.Text, , , , )
        m_User.AddColumn("OIDC_Loginname", "OIDC_LoginName", ucDataGrid.ColumnType.Text, , , , )
        m_User.AddColumn("PNR", "PNR", ucDataGrid.ColumnType.PersonSelect, , , )
        m_User.AddColumn("Dienststelle", "DSTNRZK", ucDataGrid.ColumnType.ComboBox, , , , )
        m_User.AddColumn("Organisation", "Organisation", ucDataGrid.ColumnType.Text, , , , )
        m_User.AddColumn("E-Mail", "Email", ucDataGrid.ColumnType.Text, , , , )
        m_User.AddColumn("Aktenzahl", "Aktenzahl", ucDataGrid.ColumnType.Text, , , , )
        m_User.AddColumn("SMS-Paket (ixFMS)", "ixFMS", ucDataGrid.ColumnType.CheckBox, , , , )
        m_User.AddColumn("Workstation", "Workstation", ucDataGrid.ColumnType.Text, , , , )
        m_User.AddColumn("Notebook", "Notebook", ucDataGrid.ColumnType.Text, , , , )
        m_User.AddColumn("IT-Koordinator", "IT-Koordinator", ucDataGrid.ColumnType.Text, , , , )
        ' The last argument carries a German description of the column; the same pattern is used
        ' for the Gleich and Logins columns.
        m_User.AddColumn("PNR Vorhanden", "ExistsInT_FMS_Person", ucDataGrid.ColumnType.CheckBox, True, , , ,
                         "Zeigt an, ob der User auch als Person in der Personaldatenverwaltung existiert")
        m_User.AddColumn("Gleich", "EqualWithPersonen", ucDataGrid.ColumnType.CheckBox, True, , , ,
                         "Zeigt an, ob der Name und der Status mit den Personaldaten übereinstimmen")
        ' A custom .NET date format with dots between the date parts and a 24-hour clock.
        m_User.AddColumn("Letzter Login", "LastLogin", ucDataGrid.ColumnType.Text, True, "yyyy.MM.dd HH:mm:ss", , )
        m_User.AddColumn("Mandant", "Mandant_ID", ucDataGrid.ColumnType.ComboBox, True, , "Mandant", "MANDANT_ID", )
        m_User.AddColumn("Erinnerungssystem", "Remind", ucDataGrid.ColumnType.CheckBox, , , )
        ' The Abwesend column, bound to EventId, exists only while ShowPMFinish is True at build
        ' time.
        If ShowPMFinish Then
            m_User.AddColumn("Abwesend", "EventId", ucDataGrid.ColumnType.CheckBox, True, , , , )
        End If
        m_User.AddColumn("Lizenz", "LizenzType", ucDataGrid.ColumnType.ComboBox, True, , "Display", "LizenzType", )
        m_User.AddColumn("SG Admin", "IsSGAdmin", ucDataGrid.ColumnType.Text, True, , , )
        m_User.AddColumn("Gruppen - Gesamt", "GroupsGes", ucDataGrid.ColumnType.Text, True, , , )
        m_User.AddColumn("Ticketrecht", "HasTicketrecht", ucDataGrid.ColumnType.Text, True, , , )
        m_User.AddColumn("Auftragsrecht", "HasAuftragsrecht", ucDataGrid.ColumnType.Text, True, , , )
        m_User.AddColumn("Rechte - Gesamt", "RightsGes", ucDataGrid.ColumnType.Text, True, , , )
        m_User.AddColumn("Rechte - Schreibrechte", "RightsWrite", ucDataGrid.ColumnType.Text, True, , , )
        m_User.AddColumn("Anz. Liegenschaften", "LiegGes", ucDataGrid.ColumnType.Text, True, , , )
        m_User.AddColumn("Logins 7 T.", "LoginsLast7Days", ucDataGrid.ColumnType.Text, True, , , ,
                         "Wie oft sich der User in den letzten 7 Tagen angemeldet hat")
        m_User.AddColumn("Logins 30 T.", "LoginsLast30Days", ucDataGrid.ColumnType.Text, True, , , ,
                         "Wie oft sich der User in den letzten 30 Tagen angemeldet hat")
        m_User.AddColumn("Logins 365 T.", "LoginsLast365Days", ucDataGrid.ColumnType.Text, True, , , ,
                         "Wie oft sich der User in den letzten 365 Tagen angemeldet hat")
        ' The password columns end the column list, with only the date format for
        ' PasswordExpireDate.
        m_User.AddColumn("Passwort gesetzt", "PasswordSet", ucDataGrid.ColumnType.CheckBox, True, , , , )
        m_User.AddColumn("Passwort Ablaufdatum", "PasswordExpireDate", ucDataGrid.ColumnType.Text, True, "yyyy.MM.dd", , , )

        m_User.mnuNew.Header = "Neuer Benutzer"
        m_User.mnuNew.Command = cmdNewUser
        m_User.btnReject.Visibility = Visibility.Collapsed
        m_User.btnSave.Visibility = Visibility.Collapsed

        ' Both loaders run after every column exists and before ApplyLayout. This order should be
        ' kept when steps are moved.
        LoadLizenzCMS()
        LoadPasswortAblaufIntervalle()
        m_User.ApplyLayout()

        ' UserSorting is attached only to the user grid; the other two grids keep their default
        ' sorting.
        AddHandler m_User.dgDataGrid.Sorting, AddressOf UserSorting
        ' The details layout (Main.xaml) holds the parts that UserDetailsLoad fills by name.
        m_User.dgDataGrid.RowDetailsTemplate = FindResource("UserDetailsTemplate")
        m_User.dgDataGrid.AlternatingRowBackground = FindResource("DefaultListControlAlternatingRowBrush")
        AddHandler m_User.dgDataGrid.LoadingRowDetails, AddressOf UserDetailsLoad
        AddHandler m_User.mnuDel.Click, AddressOf DeleteItem
        ' cmbBereich belongs to the grid control, and its selection changes go to
        ' UserBereichChanged.
        AddHandler m_User.cmbBereich.SelectionChanged, AddressOf UserBereichChanged
        AddHandler m_User.dgDataGrid.ContextMenuOpening, AddressOf UserContextOpening
        ' OnUserBeginningEdit receives each edit attempt before the cell enters edit mode, and WPF
        ' lets it set Cancel to stop that edit.
        AddHandler m_User.dgDataGrid.BeginningEdit, AddressOf OnUserBeginningEdit

    End Sub


    ''' <summary>
    ''' Builds the rights grid. Whether it can be edited comes from the shared AllowRights flag at
    ''' this moment.
    ''' </summary>
    Private Sub InitRights()
        m_Rights = New ucDataGrid("Rechte")
        m_Rights.AddColumn("ID", "ID", ucDataGrid.ColumnType.Text, True)
        m_Rights.AddColumn("Bereich", "ProvidedName", ucDataGrid.ColumnType.ComboBox)
        m_Rights.AddColumn("Lesen", "AllowRead", ucDataGrid.ColumnType.CheckBox)
        m_Rights.AddColumn("Schreiben", "AllowWrite", ucDataGrid.ColumnType.CheckBox)
        m_Rights.AddColumn("Gruppenlevel", "GroupLevel", ucDataGrid.ColumnType.Text)
        m_Rights.AddColumn("Beschreibung", "Description", ucDataGrid.ColumnType.Text)

        ' The new and delete entries raise the same command, so a handler of cmdRight only sees
        ' that command.
        m_Rights.mnuNew.Command = cmdRight
        m_Rights.mnuDel.Command = cmdRight

        ' Sets the whole grid read-only, including the check box columns, when AllowRights is
        ' False.
        If AllowRights Then
            m_Rights.dgDataGrid.IsReadOnly = False
        Else
            m_Rights.dgDataGrid.IsReadOnly = True
        End If

        m_Rights.btnReject.Visibility = Visibility.Collapsed
        m_Rights.btnSave.Visibility = Visibility.Collapsed

        m_Rights.ApplyLayout()

        ' The details layout (Main.xaml) holds the parts that RightDetailsLoad fills by name.
        m_Rights.dgDataGrid.RowDetailsTemplate = FindResource("RightsDetailsTemplate")
        m_Rights.dgDataGrid.AlternatingRowBackground = FindResource("DefaultListControlAlternatingRowBrush")
        AddHandler m_Rights.dgDataGrid.LoadingRowDetails, AddressOf RightDetailsLoad
        ' mnuDel has both a command and this Click handler, so both paths run when it is used.
        AddHandler m_Rights.mnuDel.Click, AddressOf DeleteItem

    End Sub

#End Region

#Region "LDAP"
    'Properties for the LDAP-Connection
    Friend Shared Property ShowLDAPButton As Boolean

        Get
            ' The value lives in ISH.PropertyService under "ShowLDAPButton", so it is shared by
            ' every reader of that key, not held per window. False is passed as the second
            ' argument.
            Return ISH.PropertyService.Get(Of Boolean)("ShowLDAPButton", False)
        End Get
        Set(ByVal value As Boolean)
            ISH.PropertyService.Set(Of Boolean)("ShowLDAPButton", value)
        End Set
    End Property

#End Region

#Region "Properties"
    Friend Shared Property MyTitle As String
        Get
            ' Uses the non-generic Get without a second argument, unlike the other getters.
            Return ISH.PropertyService.Get("MainTitle")
        End Get
        Set(ByVal value As String)
            ISH.PropertyService.Set(Of String)("MainTitle", value)
        End Set
    End Property

    Friend Shared Property ShowIpaIdent As Boolean
        Get
            ' Read by InitUsers to decide whether the IPA-Name column is added.
            Return ISH.PropertyService.Get(Of Boolean)("ShowIpaIdent", False)
        End Get
        Set(ByVal value As Boolean)
            ISH.PropertyService.Set(Of Boolean)("ShowIpaIdent", value)
        End Set
    End Property

    Friend Shared Property ShowPMFinish As Boolean
        Get
            ' Read by InitUsers to decide whether the Abwesend column is added.
            Return ISH.PropertyService.Get(Of Boolean)("ShowPMFinish", False)
        End Get
        Set(ByVal value As Boolean)
            ISH.PropertyService.Set(Of Boolean)("ShowPMFinish", value)
        End Set
    End Property


    Friend Shared Property RKVView As String

        Get
            ' Passes an empty string as the second argument.
            Return ISH.PropertyService.Get(Of String)("RKVView", "")
        End Get
        Set(value As String)
            ISH.PropertyService.Set(Of String)("RKVView", value)
        End Set
    End Property

    ''' <summary>
    ''' The setter is empty, so assignments are discarded. The value comes only from the
    ''' "RKVView.Weblogin" key in the property service.
    ''' </summary>
    Friend Shared Property RKVView_Weblogin As String

        Get
            Return ISH.PropertyService.Get(Of String)("RKVView.Weblogin", "")
        End Get
        Set(value As String)

        End Set
    End Property

    Friend Shared Property CloudUser As String

        Get
            Return ISH.PropertyService.Get(Of String)("CloudUser", "")
        End Get
        Set(value As String)
            ISH.PropertyService.Set(Of String)("CloudUser", value)
        End Set
    End Property

    Friend Shared Property CloudPasswort As String

        Get
            ' Stored and returned as a plain string through the same property service as the other
            ' settings.
            Return ISH.PropertyService.Get(Of String)("CloudPasswort", "")
        End Get
        Set(value As String)
            ISH.PropertyService.Set(Of String)("CloudPasswort", value)
        End Set
    End Property

    Friend Shared Property CloudUrl As String

        Get
            Return ISH.PropertyService.Get(Of String)("CloudUrl", "")
        End Get
        Set(value As String)
            ISH.PropertyService.Set(Of String)("CloudUrl", value)
        End Set
    End Property
    ''' <summary>
    ''' Like RKVView_Weblogin, assigning this property does not change the stored
    ''' "RKVView.WebloginPfad" value.
    ''' </summary>
    Friend Shared Property RKVView_WebloginPfad As String

        Get
            Return ISH.PropertyService.Get(Of String)("RKVView.WebloginPfad", "")
        End Get
        Set(value As String)

        End Set
    End Property

    Friend Shared Property ChangeLogFullPath As String

        Get
            ' Passes an empty string as the second argument, like the other string settings here.
            Return ISH.PropertyService.Get(Of String)("ChangeLogFullPath", "")
        End Get
        Set(value As String)
            ISH.PropertyService.Set(Of String)("ChangeLogFullPath", value)
        End Set
    End Property
#End Region


End Class
