' Stand-in for the Microsoft.Practices.Prism library (not served by any registry): the Bootstrapper base class that
' starts an application (src's subclass myBoot is created and Run in ATVEditViewModel).
Namespace Global.Microsoft.Practices.Prism

    ''' <summary>Run creates the shell through the subclass and then lets the subclass set it up.</summary>
    Public MustInherit Class Bootstrapper

        ''' <summary>The shell made by CreateShell.</summary>
        Protected Property Shell As DependencyObject

        Public Sub Run()
            Shell = CreateShell()
            If Shell IsNot Nothing Then InitializeShell()
        End Sub

        Protected MustOverride Function CreateShell() As DependencyObject

        Protected Overridable Sub InitializeShell()
        End Sub
    End Class

End Namespace
