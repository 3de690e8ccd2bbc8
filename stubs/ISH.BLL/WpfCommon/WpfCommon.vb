' Stand-in for the ISH.Wpf.Common library (not served by any registry): the extension methods the program uses
' (String.IsEmpty in ISH.Wpf.Common, IEnumerable.IsEmpty in ISH.Wpf.Common.Extensions) and the
' ISH.Wpf.Common.UserSecurity namespace.
Imports System.Runtime.CompilerServices

Namespace ISH.Wpf.Common

    Public Module CommonExtensions
        ''' <summary>True for Nothing and "".</summary>
        <Extension>
        Public Function IsEmpty(value As String) As Boolean
            Return String.IsNullOrEmpty(value)
        End Function
    End Module
End Namespace

Namespace ISH.Wpf.Common.Extensions

    Public Module EnumerableExtensions
        ''' <summary>True when the sequence has no item.</summary>
        <Extension>
        Public Function IsEmpty(Of T)(items As IEnumerable(Of T)) As Boolean
            Return Not items.Any()
        End Function
    End Module
End Namespace

Namespace ISH.Wpf.Common.UserSecurity
    ' The program only imports this namespace.
    Friend Class UserSecurityNamespace
    End Class
End Namespace
