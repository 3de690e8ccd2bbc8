Imports System.DirectoryServices
Imports ISH

Public Class LDAPRights

    '###################################
    'Private/internal members / properties
    '###################################
    'Informations about group/values

    Private m_Groups As Dictionary(Of String, String) = New Dictionary(Of String, String)
    Private m_CurrentUsers As Dictionary(Of String, List(Of String)) = New Dictionary(Of String, List(Of String))


    '###################################
    'Properties to access informations about groups
    '###################################


    Friend Shared Property Server As String
        Get
            Return PropertyService.Get("LDAPServer")
        End Get
        Set(value As String)
            PropertyService.Set("LDAPServer", value)
        End Set
    End Property

    ''' <summary>
    ''' The container whose direct children GetGroups scans; the search does not go into deeper
    ''' levels.
    ''' </summary>
    Friend Shared Property RootDN As String
        Get
            Return PropertyService.Get("LDAPRootDN")
        End Get
        Set(value As String)
            PropertyService.Set("LDAPRootDN", value)
        End Set
    End Property

    ''' <summary>
    ''' A VB Like pattern; for example "App*" matches "AppUsers" but not "Admins".
    ''' </summary>
    Friend Shared Property ElementPattern As String
        Get
            Return PropertyService.Get("ElementPattern")
        End Get
        Set(value As String)
            PropertyService.Set("ElementPattern", value)
        End Set
    End Property

    ''' <summary>
    ''' Compared exactly with each child's SchemaClassName, for example "group".
    ''' </summary>
    Friend Shared Property ElementType As String
        Get
            Return PropertyService.Get("ElementType")
        End Get
        Set(value As String)
            PropertyService.Set("ElementType", value)
        End Set
    End Property

    Friend Shared Property RootPath As String
        Get
            Return PropertyService.Get("RootPath")
        End Get
        Set(value As String)
            PropertyService.Set("RootPath", value)
        End Set
    End Property

    '###################################
    'Public functions
    '###################################
    Public Sub SetRights()
        ' The group map is replaced as a whole on each call.
        Me.m_Groups = GetGroups()

    End Sub


    ''' <summary>
    ''' Builds a new dictionary on each call. A second group with the same name makes Add throw, and
    ''' a child name with no "=" makes Split(...)(1) throw.
    ''' </summary>
    Private Function GetGroups() As Dictionary(Of String, String)
        Dim tmpGroups As Dictionary(Of String, String) = New Dictionary(Of String, String)

        Using root As New DirectoryEntry("LDAP://" + Server + "/" + RootDN)

        For Each gr As DirectoryEntry In root.Children
            Using gr
            ' The part between the first and second "=" of the relative name, e.g. "Admins" from
            ' "CN=Admins", is matched with VB Like wildcards.
            If gr.SchemaClassName = ElementType AndAlso gr.Name.Split("="c)(1) Like ElementPattern Then
                tmpGroups.Add(gr.Name.Split("="c)(1), gr.Path.Replace("LDAP://" + Server + "/", ""))
                For Each user As Object In gr.Properties("member")
                Next
            End If
            End Using
        Next
        End Using
        Return tmpGroups
    End Function

    '###################################
    'Internal Functions
    '###################################
    Private Sub AddUserToGroup(userDN As String, groupDN As String)
        Try
            ' groupDN is joined to the server prefix, so it must be a distinguished name without a
            ' scheme or host.
            Using objGroup As DirectoryEntry = New DirectoryEntry("LDAP://" + Server + "/" + groupDN)
            ' The new member stays local until CommitChanges writes it to the directory.
            objGroup.Properties("member").Add(userDN)  ' Path of User
            ' If the write fails, the exception reaches the caller unchanged through the rethrow.
            objGroup.CommitChanges()
            objGroup.Close()
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Private Sub RemoveUserFromGroup(userDN As String, groupDN As String)
        Try
            Using objGroup As DirectoryEntry = New DirectoryEntry("LDAP://" + Server + "/" + groupDN)
            ' userDN must equal the stored member value for Remove to find it.
            objGroup.Properties("member").Remove(userDN)  ' Path of User
            objGroup.CommitChanges()
            objGroup.Close()
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Sub

End Class
