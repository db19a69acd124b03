' Shows one cash movement record and its detail lines, filling hooks of a base data-entry control.
' ObtieneBD creates the entity context held in bd, and EstableceDCPrincipal then either makes a
' blank movement or loads the one named by _idMovimiento. The loaded entity becomes the
' DataContext and its detail collection feeds gcDetalle. The title, the record key and the links
' all read that DataContext back. Permissions are loaded for the current user, then creating,
' modifying and deleting are switched off.
Imports DevExpress.Xpf.Grid
Imports tsl5
Imports tsWPF
Imports bdCOASVD

Public Class ucMovimientoCaja
    Private bd As COASVDEntities
    ''' <summary>
    ''' Nothing means no stored movement is chosen, so EstableceDCPrincipal builds a new one.
    ''' </summary>
    Friend _idMovimiento As Integer?
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion
        Dim e As Comun.EstadosAplicacion
        Dim f As movimientoscaja
        ' For example, with _idMovimiento = 5, state Normal and FuerzaNuevo False, the record is
        ' queried; with _idMovimiento Nothing a new entity is made and the state becomes Nuevo.
        If (Estado = Comun.EstadosAplicacion.Nuevo OrElse Not _idMovimiento.HasValue) Or FuerzaNuevo Then
            f = New movimientoscaja
            Me.DataContext = f
            ' Cleared so later calls keep treating the form as new until an id is set again.
            _idMovimiento = Nothing
            e = Comun.EstadosAplicacion.Nuevo
        Else
            ' Needs bd from ObtieneBD first; First throws if no row has this id.
            f = (From x In bd.movimientoscaja Where x.idMovimiento = _idMovimiento.Value).First
            e = Comun.EstadosAplicacion.Normal
        End If
        Me.DataContext = f
        gcDetalle.ItemsSource = f.detallesmovimientoscaja
        Return e
    End Function

    Public Overrides Function ObtieneBD() As Object
        bd = Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "movimientoscaja"
        End Get
    End Property
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Estado = Comun.EstadosAplicacion.Nuevo Then Return "Movimiento Caja.Nuevo"
            ' Gives the same key that EstableceTitulo stores in docPanel.Tag.
            Return "Movimiento Caja." & DirectCast(Me.DataContext, movimientoscaja).Codigo
        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Movimiento Caja"
        End Get
    End Property
    Sub New(Optional idMovimiento As Integer? = Nothing)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _idMovimiento = idMovimiento
    End Sub

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
        cbTipo.ItemsSource = DescripcionValor.EnumADescripcionValor(GetType(movimientoscaja.TipoMovimientoEnum), Nothing)
    End Sub

    Public Overrides Sub EstableceTitulo()
        Dim f As movimientoscaja

        If Estado = Comun.EstadosAplicacion.Normal Then
            f = Me.DataContext
            docPanel.Caption = "Movimiento Caja " & f.Codigo
            docPanel.Tag = "Movimiento Caja." & f.Codigo.ToString
        Else
            docPanel.Caption = "Movimiento Caja Nuevo"
            docPanel.Tag = "Movimiento Caja.Nuevo"
        End If

    End Sub
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ObtienePermisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.CONTAPAR", Utilidades.dsc.idUsuario, "C:\jalberen.tfs\Clientes\Cliente\VelreRex\Contabilidad\ucMovimientoCaja.xaml.vb")

        ' Overrides whatever the lookup granted, so the form is read-only.
        ObtienePermisos.Nuevos = False
        ObtienePermisos.Modificar = False
        ObtienePermisos.Eliminar = False


    End Function

    Public Overrides Sub Cargado()
        ' Sets the type of the search control tied to this form.
        Tipo_ucControlBusqueda = GetType(ucMovimientosCaja)
    End Sub
    Private Sub ucCaja_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion
        Select Case idAccion
            Case 1
        End Select
    End Sub

    Private Sub HlAsiento_Click(sender As Object, e As Windows.RoutedEventArgs)
        Dim mc As movimientoscaja = Me.DataContext

        ' Opens the journal entry linked by idAsiento in a new tab.
        AbrirApEnPestaña(New ucDiario(mc.idAsiento), OtrosParametros)
    End Sub

    Private Sub ucMovimientoCaja_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        ' The field name is lowercased, so the match does not depend on the column's casing.
        Select Case Celda.Column.FieldName.ToLower
            Case "facturasemitidas.numerofactura"
                ' Takes the grid's current row, which is taken to be the clicked row.
                Dim dmc As detallesmovimientoscaja = gcDetalle.CurrentItem
                AbrirApEnPestaña(New ucFacturaEmitida(dmc.idFacturaEmitida), Me.OtrosParametros)
        End Select
    End Sub

End Class
