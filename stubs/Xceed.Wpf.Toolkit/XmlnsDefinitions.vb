' Stand-in for the Xceed Extended WPF Toolkit and Xceed DataGrid (not served by any registry): their XAML namespaces.
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/toolkit", "Xceed.Wpf.Toolkit")>
<Assembly: XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/datagrid", "Xceed.Wpf.DataGrid")>
