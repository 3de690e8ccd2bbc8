' Stand-in for the DOX.Framework.Core and DOX.Module.Common libraries (not served by any registry): the
' module layer classes the program creates only to load these assemblies, and the namespaces it imports.

Namespace DOX.Framework.Core.ModuleLayers.ITDoc
    ''' <summary>The ITDoc module's data layer; the program only creates it.</summary>
    Public Class DBLayerITDoc
    End Class
End Namespace

Namespace DOX.Module.Common
    ''' <summary>The common module's data layer; the program only creates it.</summary>
    Public Class DBLayer
    End Class
End Namespace

' Namespaces the program imports without using a type from them.
Namespace DOX.Framework.Core.Client
    Friend Module NamespaceMarker
    End Module
End Namespace

Namespace DOX.Framework.Core.Modules
    Friend Module NamespaceMarker
    End Module
End Namespace

Namespace DOX.Module.Common.Views
    Friend Module NamespaceMarker
    End Module
End Namespace

Namespace DOX.Module.Common.ViewModels
    Friend Module NamespaceMarker
    End Module
End Namespace

Namespace DOX.Module.Common.Views.Search
    Friend Module NamespaceMarker
    End Module
End Namespace
