' Stand-in for the ISHObjectLibrary / ISH.ObjectLibrary libraries (not served by any registry): the program only
' imports these namespaces.

Namespace ISHObjectLibrary
    Friend Class ObjectLibraryNamespace
    End Class
End Namespace

Namespace ISH.ObjectLibrary
    Friend Class ObjectLibraryNamespace
    End Class
End Namespace
