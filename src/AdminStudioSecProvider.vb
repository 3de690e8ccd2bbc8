' Implements ISecurityProvider with fixed answers instead of real user and policy data. A single
' shared provider, created lazily through Instance, hands out one lazily created user whose ID is
' -1 and one lazily created policy. Every policy lookup returns that same policy, whatever name or
' ids it receives, either directly or wrapped in a fresh dictionary under key 0. IsUserSGAdmin
' always reports True, while Initialize, IsInitialized, Groups, SecPolices and
' SecPolicesProjectDependend throw NotImplementedException, so callers must not rely on them.
Imports Secure.Interface
Public Class AdminStudioSecProvider
    Implements ISecurityProvider
    ''' <summary>
    ''' User object returned by CurrentUser. Only MandantId and the ID getter answer. Reading or
    ''' writing any other member, and setting ID, throws NotImplementedException, so code that
    ''' receives this user must limit itself to those two.
    ''' </summary>
    Private Class AdmStudUser
        Implements IUser

        ''' <summary>
        ''' Always reads as Nothing. The setter is empty, so assigned values are discarded: a write
        ''' never fails, but it also never sticks.
        ''' </summary>
        Public Property MandantId As Integer? Implements IUser.MandantId
            Get
                Return Nothing
            End Get
            Set(value As Integer?)
            End Set
        End Property
        ''' <summary>
        ''' The getter always returns -1 while the setter throws, so the id can be read but never
        ''' changed.
        ''' </summary>
        Public Property ID As Integer Implements IUser.ID
            Get
                Return -1
            End Get
            Set(value As Integer)
                Throw New NotImplementedException()
            End Set
        End Property

        Public Property User As String Implements IUser.User
            Get
                Throw New NotImplementedException()
            End Get
            Set(value As String)
                Throw New NotImplementedException()
            End Set
        End Property

        Public Property Name As String Implements IUser.Name
            Get
                Throw New NotImplementedException()
            End Get
            Set(value As String)
                Throw New NotImplementedException()
            End Set
        End Property

        Public Property PNR As String Implements IUser.PNR
            Get
                Throw New NotImplementedException()
            End Get
            Set(value As String)
                Throw New NotImplementedException()
            End Set
        End Property

        Public Property DSTNRZK As String Implements IUser.DSTNRZK
            Get
                Throw New NotImplementedException()
            End Get
            Set(value As String)
                Throw New NotImplementedException()
            End Set
        End Property

        Public Property EMail As String Implements IUser.EMail
            Get
                Throw New NotImplementedException()
            End Get
            Set(value As String)
                Throw New NotImplementedException()
            End Set
        End Property

        Public Property Organisation As String Implements IUser.Organisation
            Get
                Throw New NotImplementedException()
            End Get
            Set(value As String)
                Throw New NotImplementedException()
            End Set
        End Property

        Public Property Benutzerhandbuch As String Implements IUser.Benutzerhandbuch
            Get
                Throw New NotImplementedException()
            End Get
            Set(value As String)
                Throw New NotImplementedException()
            End Set
        End Property

        Public Property RZ As Boolean Implements IUser.RZ
            Get
                Throw New NotImplementedException()
            End Get
            Set(value As Boolean)
                Throw New NotImplementedException()
            End Set
        End Property

        Public Property ixFMS As Boolean Implements IUser.ixFMS
            Get
                Throw New NotImplementedException()
            End Get
            Set(value As Boolean)
                Throw New NotImplementedException()
            End Set
        End Property

        Public Property Tip As Integer Implements IUser.Tip
            Get
                Throw New NotImplementedException()
            End Get
            Set(value As Integer)
                Throw New NotImplementedException()
            End Set
        End Property

        Public Property LastLogin As String Implements IUser.LastLogin
            Get
                Throw New NotImplementedException()
            End Get
            Set(value As String)
                Throw New NotImplementedException()
            End Set
        End Property

        Public Property Group As Integer Implements IUser.Group
            Get
                Throw New NotImplementedException()
            End Get
            Set(value As Integer)
                Throw New NotImplementedException()
            End Set
        End Property

        Public Property Page As String Implements IUser.Page
            Get
                Throw New NotImplementedException()
            End Get
            Set(value As String)
                Throw New NotImplementedException()
            End Set
        End Property

        Public Property Commands As String Implements IUser.Commands
            Get
                Throw New NotImplementedException()
            End Get
            Set(value As String)
                Throw New NotImplementedException()
            End Set
        End Property

        Public Property Password As String Implements IUser.Password
            Get
                Throw New NotImplementedException()
            End Get
            Set(value As String)
                Throw New NotImplementedException()
            End Set
        End Property
    End Class


    ''' <summary>
    ''' Backing store for Instance; it stays Nothing until Instance is first read.
    ''' </summary>
    Private Shared Property m_Instance As AdminStudioSecProvider
    ''' <summary>
    ''' Creates the provider on first access and returns the same object afterwards. It is typed as
    ''' ISecurityProvider, so members outside the interface, such as SecPol, need the concrete type.
    ''' </summary>
    Public Shared ReadOnly Property Instance As ISecurityProvider
        Get
            If m_Instance Is Nothing Then m_Instance = New AdminStudioSecProvider
            Return m_Instance
        End Get
    End Property
    ''' <summary>
    ''' Filled lazily by SecPol and then kept for the lifetime of this provider.
    ''' </summary>
    Private Property m_SecPol As ISecurityPolicy
    Public ReadOnly Property SecPol As ISecurityPolicy
        Get
            ' Built once with fixed constructor arguments. Because Instance keeps a single
            ' provider, all lookups below share this one policy object.
            If m_SecPol Is Nothing Then m_SecPol = New SecurityPolicy(0, "AdminStudioPolicy", True, True, 0, "", Nothing)
            Return m_SecPol
        End Get
    End Property

    ''' <summary>
    ''' Holds the single AdmStudUser; it stays Nothing until CurrentUser is first read.
    ''' </summary>
    Private m_CurrentUser As IUser

    ''' <summary>
    ''' Lazily creates the user on first read, so repeated reads return the same object.
    ''' </summary>
    Public ReadOnly Property CurrentUser As IUser Implements ISecurityProvider.CurrentUser
        Get
            If m_CurrentUser Is Nothing Then
                m_CurrentUser = New AdmStudUser()
            End If
            Return m_CurrentUser
        End Get
    End Property

    'NOT NEEDED FOR ADMINSTUDIO

    Public ReadOnly Property SecPolicesProjectDependend As Dictionary(Of String, ISecurityPolicy) Implements ISecurityProvider.SecPolicesProjectDependend
        Get
            ' Reading this throws NotImplementedException; project-dependent policies can only be
            ' obtained through GetSecurityPoliciesProjectDependend.
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' Both the getter and the setter throw NotImplementedException, so no caller can query or
    ''' change the initialized state.
    ''' </summary>
    Public Property IsInitialized As Boolean Implements ISecurityProvider.IsInitialized
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Boolean)
            Throw New NotImplementedException()
        End Set
    End Property

    ''' <summary>
    ''' Reading throws NotImplementedException, as SecPolices below does.
    ''' </summary>
    Public ReadOnly Property Groups As Dictionary(Of Integer, IGroup) Implements ISecurityProvider.Groups
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property SecPolices As Dictionary(Of Integer, ISecurityPolicy) Implements ISecurityProvider.SecPolices
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' Builds a new dictionary on every call, holding one entry with key 0 mapped to SecPol.
    ''' Callers may add or remove entries in their copy without affecting anyone else, but the
    ''' policy object inside is shared.
    ''' </summary>
    Private Function GetSecPolDic() As Dictionary(Of Integer, ISecurityPolicy)
        Return New Dictionary(Of Integer, ISecurityPolicy) From {
            {0, SecPol}
        }
    End Function

    ''' <summary>
    ''' Unconditionally True, so any admin check routed through this provider passes.
    ''' </summary>
    Public Function IsUserSGAdmin() As Boolean Implements ISecurityProvider.IsUserSGAdmin
        Return True
    End Function

    ''' <summary>
    ''' Throws NotImplementedException. SecPol and CurrentUser do not depend on it, because they
    ''' create their values lazily on first read.
    ''' </summary>
    Public Sub Initialize() Implements ISecurityProvider.Initialize
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Both arguments are ignored. For example, ProvidedName "X" with RKVId "7" yields the same {0:
    ''' SecPol} dictionary as any other pair.
    ''' </summary>
    Public Function GetSecurityPoliciesProjectDependend(ProvidedName As String, RKVId As String) As Dictionary(Of Integer, ISecurityPolicy) Implements ISecurityProvider.GetSecurityPoliciesProjectDependend
        Return GetSecPolDic()
    End Function

    ''' <summary>
    ''' ProvidedName is ignored, and the result is a fresh dictionary from GetSecPolDic.
    ''' </summary>
    Public Function GetSecurityPoliciesProjectDependend(ProvidedName As String) As Dictionary(Of Integer, ISecurityPolicy) Implements ISecurityProvider.GetSecurityPoliciesProjectDependend
        Return GetSecPolDic()
    End Function

    ''' <summary>
    ''' Each GetInheritedSecPolicyProjectDependend overload ignores its arguments and returns the
    ''' shared SecPol, so no inheritance across names or ids is computed.
    ''' </summary>
    Public Function GetInheritedSecPolicyProjectDependend(ProvidedName As String) As ISecurityPolicy Implements ISecurityProvider.GetInheritedSecPolicyProjectDependend
        Return SecPol
    End Function

    Public Function GetInheritedSecPolicyProjectDependend(ProvidedName As String, RKVId As String) As ISecurityPolicy Implements ISecurityProvider.GetInheritedSecPolicyProjectDependend
        Return SecPol
    End Function

    Public Function GetInheritedSecPolicyProjectDependend(ProvidedName As String, RKVIds() As String) As ISecurityPolicy Implements ISecurityProvider.GetInheritedSecPolicyProjectDependend
        Return SecPol
    End Function

    ''' <summary>
    ''' Returns the same single-entry dictionary as the project-dependent variants, regardless of
    ''' ProvidedName.
    ''' </summary>
    Public Function GetSecurityPolicies(ProvidedName As String) As Dictionary(Of Integer, ISecurityPolicy) Implements ISecurityProvider.GetSecurityPolicies
        Return GetSecPolDic()
    End Function

    Public Function GetInheritedSecPolicy(ProvidedName As String) As ISecurityPolicy Implements ISecurityProvider.GetInheritedSecPolicy
        Return SecPol
    End Function

    ''' <summary>
    ''' The passed Policies dictionary is ignored too, even when it is null or empty, and the result
    ''' is always SecPol.
    ''' </summary>
    Public Function GetInheritedSecPolicy(Policies As Dictionary(Of Integer, ISecurityPolicy)) As ISecurityPolicy Implements ISecurityProvider.GetInheritedSecPolicy
        Return SecPol
    End Function
End Class
