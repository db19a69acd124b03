' Compile-level stand-in for DevExpress (DevExpress.Xpf.LayoutControl.v23.2): the layout control XAML namespace mapped to this assembly.
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/layoutcontrol", "DevExpress.Xpf.LayoutControl")>
