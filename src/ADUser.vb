' ADUser bundles one directory user's numeric id, distinguished name, account name, DirectoryEntry
' and DataRow, and ADUserDictionary indexes the same instance three ways so a lookup by id, DN or
' account name returns one shared object. Add fills all three maps together and Clear empties all
' three together.
Imports System.Data
Imports System.DirectoryServices


Public Class ADUser
    Public Property UserId As Integer
    Public Property DN As String
    Public Property SamAccountName As String
    Public Property Entry As DirectoryEntry
    Public Property UserRow As DataRow
    Public Property Status As UserStates

    ''' <summary>
    ''' Status is not set here and keeps its default value until a caller assigns it.
    ''' </summary>
    Public Sub New(userId As Integer, dn As String, samAccountName As String, Entry As DirectoryEntry, row As DataRow)
        Me.UserId = userId
        Me.DN = dn
        Me.SamAccountName = samAccountName
        Me.Entry = Entry
        UserRow = row

    End Sub
End Class

Public Class ADUserDictionary


    Public Property ADUsersByDN As New Dictionary(Of String, ADUser)

    Public Property ADUsersBySamAccountName As New Dictionary(Of String, ADUser)
    ''' <summary>
    ''' UserId, UserEntry
    ''' </summary>
    Public Property ADUsersById As New Dictionary(Of Integer, ADUser)

    ''' <summary>
    ''' Duplicates are detected by UserId alone: a repeated id is ignored silently, so the first
    ''' user added under that id stays in all three maps.
    ''' </summary>
    Public Sub Add(user As ADUser)
        If Not ADUsersById.ContainsKey(user.UserId) Then
            ADUsersById.Add(user.UserId, user)
            ADUsersByDN.Add(user.DN, user)
            ADUsersBySamAccountName.Add(user.SamAccountName, user)
        End If
    End Sub


    Public Sub Clear()
        ADUsersById.Clear()
        ADUsersByDN.Clear()
        ADUsersBySamAccountName.Clear()
    End Sub

End Class
