' Stand-in for the Xceed Extended WPF Toolkit (not served by any registry): the Xceed.Wpf.Toolkit.PropertyGrid namespace,
' which src only imports (EditError.vb). The namespace needs one type to exist in the assembly.
Namespace Global.Xceed.Wpf.Toolkit.PropertyGrid

    Friend NotInheritable Class NamespacePlaceholder
    End Class

End Namespace
