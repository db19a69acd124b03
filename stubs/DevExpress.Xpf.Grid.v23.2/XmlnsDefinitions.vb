' Compile-level stand-in for DevExpress (DevExpress.Xpf.Grid.v23.2): the grid XAML namespace mapped to this assembly.
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/grid", "DevExpress.Xpf.Grid")>
<Assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/grid", "DevExpress.Xpf.Grid.LookUp")>
