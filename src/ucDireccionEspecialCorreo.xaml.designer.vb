'''<summary>
'''Clase ucDireccionEspecialCorreo.
'''</summary>
Partial Public Class ucDireccionEspecialCorreo
    Inherits System.Windows.Controls.UserControl

    '''<summary>
    '''Control dcDestinatariosComunicacion.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la declaración del campo, moverlo del diseñador al archivo de código subyacente.
    '''</remarks>
    Friend WithEvents dcDestinatariosComunicacion As System.Windows.FrameworkElement

    '''<summary>
    '''Control dcDestinatariosDepComunicacion.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la declaración del campo, moverlo del diseñador al archivo de código subyacente.
    '''</remarks>
    Friend WithEvents dcDestinatariosDepComunicacion As System.Windows.FrameworkElement

    '''<summary>
    '''Control grdDireccionesEspeciales.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la declaración del campo, moverlo del diseñador al archivo de código subyacente.
    '''</remarks>
    Friend WithEvents grdDireccionesEspeciales As DevExpress.Xpf.Grid.GridControl

    '''<summary>
    '''Control tableView.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la declaración del campo, moverlo del diseñador al archivo de código subyacente.
    '''</remarks>
    Friend WithEvents tableView As DevExpress.Xpf.Grid.TableView

    '''<summary>
    '''Control grdDestinatariosCom.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la declaración del campo, moverlo del diseñador al archivo de código subyacente.
    '''</remarks>
    Friend WithEvents grdDestinatariosCom As DevExpress.Xpf.Grid.GridControl

    '''<summary>
    '''Control tableView1.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la declaración del campo, moverlo del diseñador al archivo de código subyacente.
    '''</remarks>
    Friend WithEvents tableView1 As DevExpress.Xpf.Grid.TableView

    '''<summary>
    '''Control grdDestinatariosDepCom.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la declaración del campo, moverlo del diseñador al archivo de código subyacente.
    '''</remarks>
    Friend WithEvents grdDestinatariosDepCom As DevExpress.Xpf.Grid.GridControl

    '''<summary>
    '''Control tableView2.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la declaración del campo, moverlo del diseñador al archivo de código subyacente.
    '''</remarks>
    Friend WithEvents tableView2 As DevExpress.Xpf.Grid.TableView
End Class
