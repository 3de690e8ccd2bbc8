' Stand-in for the ISH.BLL library (not served by any registry): FMWebLayer, the settings of the web application
' (table WebConfig, columns Name and Value) and the web password of a user.
Imports System.ComponentModel
Imports System.Security.Cryptography
Imports ISH.XMLStructure

Namespace ISH.BLL

    Public Class FMWebLayer

        ''' <summary>The names of the WebConfig settings, each with its description.</summary>
        Public Class WebConfig
            <Description("Basis-URL der RKVView-Webanwendung; Links aus der Rechteverwaltung werden daran angehängt.")>
            Public Const RKVView_URL As String = "RKVView_URL"

            <Description("True: Passwörter werden nur als Hash gespeichert.")>
            Public Const RKVView_HashPasswords As String = "RKVView_HashPasswords"
        End Class

        ''' <summary>The value of the WebConfig setting name; defaultValue when it is missing or NULL.</summary>
        Public Shared Function GetWebConfigProperty(ds As ISHDataSource, name As String, defaultValue As Object) As Object
            Return ds.GetValue("SELECT TOP 1 [Value] FROM WebConfig WHERE [Name] = @name ORDER BY ID", ds.GetNewParameter("@name", name), defaultValue)
        End Function

        ''' <summary>Stores the password of the user as its SHA-256 hash (hex) in ixUser.Password.</summary>
        Public Shared Sub SetPassword(ds As ISHDataSource, userId As Integer, password As String)
            Dim hash As Byte()
            Using sha As SHA256 = SHA256.Create()
                hash = sha.ComputeHash(Text.Encoding.UTF8.GetBytes(If(password, "")))
            End Using
            Dim hex As String = BitConverter.ToString(hash).Replace("-", "")
            ds.ExcecuteNonQuery("UPDATE ixUser SET [Password] = @password WHERE Id = @id", ds.GetNewParameter("@password", hex), ds.GetNewParameter("@id", userId))
        End Sub
    End Class
End Namespace
