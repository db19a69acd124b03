' Edits a single invoice-series record through overrides of the tsUserControl base. The
' constructor stores an optional series id. ObtieneBD creates the entity context, and every other
' member that queries data depends on it running first. EstableceDCPrincipal then either builds a
' blank record in the Nuevo state or loads the stored id in the Modificado state. The title and
' the record key are built from that record's Codigo.
Imports bdCOASVD
Imports tsWPF
Imports tsl5
Imports DevExpress.Xpf.Grid
Public Class ucSerieFactura
    Inherits tsUserControl
    Dim bd As COASVDEntities
    ''' <summary>
    ''' Nothing means a new record; it is reset to Nothing whenever a new record is forced.
    ''' </summary>
    Dim _idSerie As Integer?
    Public Overrides Sub Cargado()
        Tipo_ucControlBusqueda = GetType(ucSeriesFacturas)
    End Sub
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion
        Dim Resultado As Comun.EstadosAplicacion
        Dim Datos As seriesfacturas
        ' FuerzaNuevo discards any stored id, so later calls also treat the record as new.
        If FuerzaNuevo OrElse _idSerie Is Nothing Then
            Datos = New seriesfacturas
            DataContext = Datos
            _idSerie = Nothing
            Resultado = Comun.EstadosAplicacion.Nuevo
        Else
            ' First throws when no row has this id.
            Datos = bd.seriesfacturas.First(Function(x) x.idSerie = _idSerie)
            Resultado = Comun.EstadosAplicacion.Modificado
        End If
        DataContext = Datos
        Return Resultado
    End Function

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
        cbTipo.ItemsSource = DescripcionValor.EnumADescripcionValor(GetType(seriesfacturas.TipoFacturaEnum), Nothing).ToList

        ' Each combo lists the enumeration rows whose group code matches; an unmatched code gives
        ' an empty list.
        cbTVF.ItemsSource = (From x In bd.Enumeraciones Where x.GruposEnumeraciones.Grupo = "TFVF").ToList
        cbTT.ItemsSource = (From x In bd.Enumeraciones Where x.GruposEnumeraciones.Grupo = "TTVF").ToList
        cbCOE.ItemsSource = (From x In bd.Enumeraciones Where x.GruposEnumeraciones.Grupo = "COOEVF").ToList
        ' Lists every series, including the one being edited, sorted by description.
        cbSerieR.ItemsSource = bd.seriesfacturas.OrderBy(Function(x) x.Descripcion).ToList


    End Sub
    Public Overrides Sub EstableceTitulo()
        If Estado = Comun.EstadosAplicacion.Modificado Then
            Dim Dato = CType(DataContext, seriesfacturas)
            docpanel.Caption = "Serie Factura " & Dato.Codigo
            docpanel.Tag = "Serie Factura." & Dato.Codigo
        Else
            docpanel.Caption = "Serie Factura Nueva"
            docpanel.Tag = "Serie Factura.Nueva"
        End If
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            ' For Codigo "A1" this returns "Serie Factura.A1", the same text EstableceTitulo puts
            ' in the Tag.
            If Estado = Comun.EstadosAplicacion.Nuevo Then
                Return "Serie Factura.Nuevo"
            Else
                Dim Dato = CType(DataContext, seriesfacturas)
                Return "Serie Factura." & Dato.Codigo
            End If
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
        ' Builds a new context on each call, replacing the one held in bd.
        bd = Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Permissions are read for the current user under "AP.CONTABILIDAD".
        Dim p = bdCOASVD.permisos.ObtienePermisos(bd, "AP.CONTABILIDAD", Utilidades.idUsuario)
        p.Eliminar = False ' Por ahora, provinientes de la aplicacion de facturacion, mientras todavia se puedan crear facturas alli, no se podra eliminar
        Return p
    End Function

    Public Sub New(Optional idSerieFactura As Nullable(Of Integer) = Nothing)
        InitializeComponent()
        ' Only stores the id; the record is read later in EstableceDCPrincipal.
        _idSerie = idSerieFactura
    End Sub
End Class
