''' <summary>
''' Hosts the ATV tabs (areas, categories, status, templates, edit masks); the logic lives in the
''' hosted controls.
''' </summary>
Public Class ucATV

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
