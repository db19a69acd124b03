' Lists every processing state in a grid, ordered by code, in a read-only consultation mode. It
' opens the single-state editor in a new tab, either for the grid's current row or empty for a new
' record. The shared context bd is only assigned in ObtieneBD, so the listing and the permission
' lookup rely on that call having run first.
Imports bdCOASVD
Imports tsWPF
Imports tsWPF.Comun
Imports tsl5
Public Class ucestadostramites
    Inherits tsWPF.tsUserControl


    Dim bd As COASVDEntities
    Public Sub New()

        ' La llamada a InitializeComponent() es necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub
    Public Overrides Sub Cargado()
        ContenedorAplicacion.btGuardar.IsVisible = True
        ContenedorAplicacion.siEstado.IsVisible = False
        ' Hands the grid to the base control as the grid its searches work on.
        GridBusqueda = gcTipos
    End Sub
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As EstadosAplicacion
        ' ToList loads the whole table at once, so changes saved from editor tabs only show up
        ' when this runs again.
        gcTipos.ItemsSource = bd.estadostramites.OrderBy(Function(x) x.Codigo).ToList
        Return EstadosAplicacion.Consulta
    End Function

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Estados Tramitaciones Licencias"
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "Estados Tramitaciones Licencias"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "estadostramites"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Estados Tramitaciones Licencias"
        End Get
    End Property

    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim r As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.CPP", bdCOASVD.Utilidades.idUsuario)
        Return r
    End Function


    Private Sub ucestadostramites_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        Dim Row As estadostramites = gcTipos.CurrentItem
        Dim col As String = Celda.Column.FieldName.ToLower
        ' The editor receives the id of the grid's current row, and a value there makes it load
        ' that record for editing.
        Dim ap As New ucEstadoTramitacionLicencia(Row.idEstado)
        FuncionesDinamicas.AbrirApEnPestaña(ap, "")
    End Sub

    Private Sub ucestadostramites_BotonNuevoPulsado() Handles Me.BotonNuevoPulsado
        ' Passing Nothing makes the editor start in new-record mode.
        Dim ap As New ucEstadoTramitacionLicencia(Nothing)
        FuncionesDinamicas.AbrirApEnPestaña(ap, "")
    End Sub
End Class
