<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class ucCorreosRecibidosWeb
    Inherits tsWPF.tsUserControl
    Implements System.Windows.Markup.IComponentConnector

    Friend WithEvents lgFiltros As DevExpress.Xpf.LayoutControl.LayoutGroup

    Friend WithEvents cbPendientes As DevExpress.Xpf.Editors.CheckEdit

    Friend WithEvents deFechaCreacionInicio As DevExpress.Xpf.Editors.DateEdit

    Friend WithEvents deFechaCreacionFinal As DevExpress.Xpf.Editors.DateEdit

    Friend WithEvents teBusqueda As DevExpress.Xpf.Editors.TextEdit

    Friend WithEvents btBuscar As System.Windows.Controls.Button

    Friend WithEvents tbCamposBusqueda As System.Windows.Controls.TextBlock

    Friend WithEvents gcCorreos As tsWPF.tsGridControl

    Friend WithEvents gcEstado As tsWPF.tsGridColumn

    Friend WithEvents cbEstado As DevExpress.Xpf.Editors.Settings.ComboBoxEditSettings

    Friend WithEvents tvCorreos As tsWPF.tsTableView

    Private _contentLoaded As Boolean
    
    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As System.Uri = New System.Uri("/VelreRex;component/uccorreosrecibidosweb.xaml", System.UriKind.Relative)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub
    
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.lgFiltros = CType(target,DevExpress.Xpf.LayoutControl.LayoutGroup)
            Return
        End If
        If (connectionId = 2) Then
            Me.cbPendientes = CType(target,DevExpress.Xpf.Editors.CheckEdit)
            Return
        End If
        If (connectionId = 3) Then
            Me.deFechaCreacionInicio = CType(target,DevExpress.Xpf.Editors.DateEdit)
            Return
        End If
        If (connectionId = 4) Then
            Me.deFechaCreacionFinal = CType(target,DevExpress.Xpf.Editors.DateEdit)
            Return
        End If
        If (connectionId = 5) Then
            Me.teBusqueda = CType(target,DevExpress.Xpf.Editors.TextEdit)
            Return
        End If
        If (connectionId = 6) Then
            Me.btBuscar = CType(target,System.Windows.Controls.Button)
            AddHandler Me.btBuscar.Click, New System.Windows.RoutedEventHandler(AddressOf Me.btBuscar_Click)
            Return
        End If
        If (connectionId = 7) Then
            Me.tbCamposBusqueda = CType(target,System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 8) Then
            Me.gcCorreos = CType(target,tsWPF.tsGridControl)
            Return
        End If
        If (connectionId = 9) Then
            Me.gcEstado = CType(target,tsWPF.tsGridColumn)
            Return
        End If
        If (connectionId = 10) Then
            Me.cbEstado = CType(target,DevExpress.Xpf.Editors.Settings.ComboBoxEditSettings)
            Return
        End If
        If (connectionId = 11) Then
            Me.tvCorreos = CType(target,tsWPF.tsTableView)
            Return
        End If
        Me._contentLoaded = true
    End Sub
End Class
