''' <summary>
''' Holds one user record: new and old IDs, name, login names, personnel and organisation fields,
''' status, licence type and Mandant.
''' </summary>
Public Class Userdata
    Public Property NewId As Integer
    Public Property OldId As Integer
    Public Property Name As String
    Public Property Loginname As String
    Public Property OIDCLoginname As String
    Public Property PNR As String
    Public Property Dienststelle As String
    Public Property Organisation As String
    ''' <summary>
    ''' New records start as Aktiv, with the prompt text until a licence type is picked.
    ''' </summary>
    Public Property Status As UserStates = UserStates.Aktiv
    Public Property LizenzType As String = "Bitte wählen"
    Public Property Mandant As Integer

End Class
