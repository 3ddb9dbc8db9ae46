' Stand-in for MahApps.Metro: maps the XAML namespace the plug-in's views use to the stand-in's controls.
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://metro.mahapps.com/winfx/xaml/controls", "MahApps.Metro.Controls")>
<Assembly: XmlnsPrefix("http://metro.mahapps.com/winfx/xaml/controls", "mah")>
