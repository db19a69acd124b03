' Compile-level stand-in for DevExpress (DevExpress.Xpf.Docking.v23.2): the docking XAML namespace mapped to this assembly.
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/docking", "DevExpress.Xpf.Docking")>
