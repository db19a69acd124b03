' Lists invoice series in a read-only grid and opens a ucSerieFactura tab for a new or selected
' series. ObtieneBD creates the entity context kept in bd, which EstableceDCPrincipal,
' ObtienePermisos and ap_Enlazar all query, so it must run first. Toggling the checkbox reloads
' the grid with or without deactivated series.
Imports System.Data.Objects
Imports System.Linq.Dynamic
Imports bdCOASVD
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports tsWPF

Public Class ucSeriesFacturas
    Inherits tsUserControl

#Region "tsUserControl"
    ''' <summary>
    ''' Assigned only in ObtieneBD; Nothing until then.
    ''' </summary>
    Private bd As COASVDEntities

    Public Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub

    Public Overrides Sub Cargado()
        ' Hooks the container's shared New button to open a blank editor tab.
        AddHandler CType(ContenedorAplicacion.btNuevo, BarItem).ItemClick, AddressOf Nuevo
    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion

        ' An unset checkbox counts as unchecked, so rows with a FechaBaja stay hidden by default.
        If cbIncluirBajas.IsChecked.GetValueOrDefault() Then
            gcSeries.ItemsSource = bd.seriesfacturas.OrderBy(Function(x) x.Codigo).ToList
        Else
            gcSeries.ItemsSource = bd.seriesfacturas.Where(Function(x) x.FechaBaja Is Nothing).OrderBy(Function(x) x.Codigo).ToList
        End If

        ' Always read-only; changes happen in the editor tabs.
        Return Comun.EstadosAplicacion.SoloLectura

    End Function

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Series Facturas"
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            ' Appending OtrosParametros gives each parameter value its own identifier.
            Return "SeriesFacturas-" & OtrosParametros
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "seriesfacturas"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro() As String
        Get
            Return "Serie Factura"
        End Get
    End Property

    Public Overrides Function ObtieneBD() As Object
        bd = Utilidades.NuevoContextoCOASVD
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Return bdCOASVD.permisos.ObtienePermisos(bd, "AP.CONTABILIDAD", Utilidades.dsc.idUsuario)
    End Function
#End Region

    Private Sub Nuevo(sender As Object, e As ItemClickEventArgs)
        FuncionesDinamicas.AbrirApEnPestaña(New ucSerieFactura(), OtrosParametros)
    End Sub

    Private Sub ap_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles MyBase.Enlazar
        ' Opening a series checks the AP.PROCESOS key, not the AP.CONTABILIDAD key used for the
        ' list; without Consultar the click does nothing.
        Dim permisosProcesos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.PROCESOS", Utilidades.dsc.idUsuario)

        If permisosProcesos.Consultar Then
            Dim idSerie As Integer = CType(gcSeries.CurrentItem, seriesfacturas).idSerie

            FuncionesDinamicas.AbrirApEnPestaña(New ucSerieFactura(idSerie), OtrosParametros)
        End If
    End Sub

    Private Sub cbIncluirBajas_EditValueChanged(sender As Object, e As EditValueChangedEventArgs)
        ' Reloads with default flags; the returned state is discarded.
        EstableceDCPrincipal(False, False, False)
    End Sub
End Class
