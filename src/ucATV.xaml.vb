''' <summary>
''' Hosts the areas tab; the logic lives in ucATVBereich.
''' </summary>
Public Class ucATV

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
