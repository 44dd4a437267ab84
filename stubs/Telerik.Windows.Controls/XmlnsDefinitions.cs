// Stand-in for Telerik UI for WPF: maps the library's XAML namespace URI to the stand-in's CLR namespaces,
// so that XAML written for the library compiles against this assembly.
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Controls")]
