' A modal WPF window asks for a user name and password and checks them against an admin password
' stored encrypted in ISH.PropertyService under "Password". GetNameAndPass opens it, the login
' button or Enter copies the inputs into fields and closes it, and the name must then equal
' "admin", ignoring case.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls


Public Class Login

    ' Namen und Passwort für Login
    Private m_Result As String = ""
    Private m_Name As String = ""
    Private m_Pass As String = ""
    Private m_Valid As Boolean = False

    ''' <summary>
    ''' Get decrypts and Set encrypts with the same two fixed arguments, so a stored value reads
    ''' back unchanged.
    ''' </summary>
    Friend Shared Property AdminPassword As String
        Get
            Return ISH.Crypto.AESCrypto.DecryptByPassword(ISH.PropertyService.Get(Of String)("Password", ""), "abcdef", "zyxwvu")
        End Get
        Set(value As String)
            ISH.PropertyService.Set(Of String)("Password", ISH.Crypto.AESCrypto.EncryptByPassword(value, "abcdef", "zyxwvu"))
        End Set
    End Property

    Private Sub Login_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        txtName.Focus()
    End Sub

    Private Sub cmdExit_Click(sender As Object, e As RoutedEventArgs) Handles cmdExit.Click
        m_Result = False
        Close()
    End Sub

    Private Sub cmdLogin_Click(sender As Object, e As RoutedEventArgs) Handles cmdLogin.Click
        m_Name = txtName.Text
        m_Pass = pwbPass.Password
        Close()
    End Sub

    ''' <summary>
    ''' ShowDialog blocks until a handler closes the window; after Exit the name stays empty, cannot
    ''' match "admin", and Result gets the error text.
    ''' </summary>
    Public Function GetNameAndPass(ByRef Result As String) As Boolean
        ShowDialog()
        Dim AP As String = AdminPassword
        ' So, Eingabe ausgewertet, also ist das Login fertig... oder auch nicht.
        If m_Name.ToLower = "admin" AndAlso m_Pass = AP Then
            m_Valid = True
        Else
            Result = "Die von Ihnen eingegebenen Logindaten sind nicht korrekt!"
        End If
        Return m_Valid
    End Function

    Private Sub txtName_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtName.TextChanged

    End Sub

    ''' <summary>
    ''' Enter in either box submits the inputs, just as the login button does.
    ''' </summary>
    Private Sub pwbPass_KeyDown(sender As Object, e As KeyEventArgs) Handles txtName.KeyDown, pwbPass.KeyDown
        If e.Key = Key.Enter Then
            cmdLogin_Click(sender, New System.Windows.RoutedEventArgs)
        End If
    End Sub
End Class
