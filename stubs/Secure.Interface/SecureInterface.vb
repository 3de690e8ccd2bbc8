' Stand-in for the Secure.Interface library (not served by any registry): the security provider contract that
' AdminStudioSecProvider implements, with its user, policy and group interfaces and the SecurityPolicy class.
Namespace Secure.[Interface]

    ''' <summary>A security policy. The program only passes policies around.</summary>
    Public Interface ISecurityPolicy
    End Interface

    ''' <summary>A user group. The program only names it as a dictionary value type.</summary>
    Public Interface IGroup
    End Interface

    ''' <summary>The signed-in user as the security provider describes it.</summary>
    Public Interface IUser
        Property MandantId As Integer?
        Property ID As Integer
        Property User As String
        Property Name As String
        Property PNR As String
        Property DSTNRZK As String
        Property EMail As String
        Property Organisation As String
        Property Benutzerhandbuch As String
        Property RZ As Boolean
        Property ixFMS As Boolean
        Property Tip As Integer
        Property LastLogin As String
        Property Group As Integer
        Property Page As String
        Property Commands As String
        Property Password As String
    End Interface

    ''' <summary>Answers who the current user is and which security policies apply.</summary>
    Public Interface ISecurityProvider
        ReadOnly Property CurrentUser As IUser
        ReadOnly Property SecPolicesProjectDependend As Dictionary(Of String, ISecurityPolicy)
        Property IsInitialized As Boolean
        ReadOnly Property Groups As Dictionary(Of Integer, IGroup)
        ReadOnly Property SecPolices As Dictionary(Of Integer, ISecurityPolicy)
        Function IsUserSGAdmin() As Boolean
        Sub Initialize()
        Function GetSecurityPoliciesProjectDependend(providedName As String, rkvId As String) As Dictionary(Of Integer, ISecurityPolicy)
        Function GetSecurityPoliciesProjectDependend(providedName As String) As Dictionary(Of Integer, ISecurityPolicy)
        Function GetInheritedSecPolicyProjectDependend(providedName As String) As ISecurityPolicy
        Function GetInheritedSecPolicyProjectDependend(providedName As String, rkvId As String) As ISecurityPolicy
        Function GetInheritedSecPolicyProjectDependend(providedName As String, rkvIds As String()) As ISecurityPolicy
        Function GetSecurityPolicies(providedName As String) As Dictionary(Of Integer, ISecurityPolicy)
        Function GetInheritedSecPolicy(providedName As String) As ISecurityPolicy
        Function GetInheritedSecPolicy(policies As Dictionary(Of Integer, ISecurityPolicy)) As ISecurityPolicy
    End Interface

    ''' <summary>A security policy built from its values; the program only passes it around, so it keeps none of them.</summary>
    Public Class SecurityPolicy
        Implements ISecurityPolicy

        Public Sub New(id As Integer, name As String, canRead As Boolean, canWrite As Boolean, level As Integer, description As String, parent As ISecurityPolicy)
        End Sub
    End Class
End Namespace
