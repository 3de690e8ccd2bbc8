' Stand-in for the MahApps.Metro.IconPacks library (not served by any registry): the XAML namespace of the icon controls.
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://metro.mahapps.com/winfx/xaml/iconpacks", "MahApps.Metro.IconPacks")>
