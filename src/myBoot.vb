Imports Microsoft.Practices.Prism

''' <summary>
''' The bootstrapper of the ATV edit masks. Their view is hosted in the main window's ATV tab, so it
''' creates no shell of its own.
''' </summary>
Public Class myBoot
    Inherits Bootstrapper

    Protected Overrides Function CreateShell() As DependencyObject
        Return Nothing
    End Function
End Class
