' Stand-in for the ISH.Wpf.Controls library (not served by any registry): XAML namespace mapping of the assembly.
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.ishDocuSolutions.com/winfx/2010/xaml/presentation", "ISH.Wpf.Controls")>
