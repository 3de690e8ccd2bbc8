''' <summary>
''' Checks that ADUserDictionary keeps its lookups by id, DN and SamAccountName in step. A second
''' entry with an id already present is skipped without error. A DN already held under another id
''' throws, and Clear empties all three lookups.
''' </summary>
Public Class ADUserDictionaryTests

    Private Shared Function User(id As Integer, dn As String, sam As String) As ADUser
        Return New ADUser(id, dn, sam, Nothing, Nothing)
    End Function

    <Fact>
    Public Sub AddKeepsTheThreeLookupsInStepAndIgnoresARepeatedId()
        Dim users As New ADUserDictionary
        users.Add(User(1, "CN=a", "a"))
        users.Add(User(1, "CN=b", "b"))
        Assert.Equal(1, users.ADUsersById.Count)
        Assert.Same(users.ADUsersById(1), users.ADUsersByDN("CN=a"))
        Assert.Same(users.ADUsersById(1), users.ADUsersBySamAccountName("a"))
        ' The DN lookup is case-sensitive: "CN=a" was stored, so "cn=a" is not found.
        Assert.False(users.ADUsersByDN.ContainsKey("cn=a"))
    End Sub

    <Fact>
    Public Sub ARepeatedDNUnderAnotherIdThrowsAndClearEmptiesAll()
        Dim users As New ADUserDictionary
        users.Add(User(1, "CN=a", "a"))
        Assert.Throws(Of ArgumentException)(Sub() users.Add(User(2, "CN=a", "x")))
        users.Clear()
        Assert.Empty(users.ADUsersById)
        Assert.Empty(users.ADUsersByDN)
        Assert.Empty(users.ADUsersBySamAccountName)
    End Sub
End Class
