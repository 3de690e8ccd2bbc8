' Stand-in for the Xceed Extended WPF Toolkit (not served by any registry): its XAML namespace.
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/toolkit", "Xceed.Wpf.Toolkit")>
