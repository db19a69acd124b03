' Shows one existing telematic payment read-only, filling in the hooks of a base user control. The
' constructor stores the payment key. ObtieneBD creates the entity context in bd, which
' EstableceDCPrincipal, ObtienePermisos and EstableceDataContextSecundarios all read, so it must
' run before them. The loaded record is kept in ra and also bound as DataContext. Two link
' handlers open the payment's first cash movement or first issued invoice in a new tab.
Imports bdCOASVD
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Docking
Imports System.ComponentModel
Imports System.Data
Imports System.Data.Entity
Imports tsWPF
Imports tsWPF.Comun
Imports DevExpress.Xpf.Bars
Imports bdCOASVD.pagostelematicos
Imports tsWPF.tsUserControl

Partial Public Class ucPagoTelematico

    ''' <summary>
    ''' Passing no key makes EstableceDCPrincipal throw, so this view can only open a payment that
    ''' already exists.
    ''' </summary>
    Public Sub New(Optional ByVal idPago As Integer? = Nothing)
        _idPago = idPago

        ' Llamada necesaria para inicializar el diseñador.
        Me.InitializeComponent()
    End Sub
    Private bd As COASVDEntities
    Private _idPago As Integer?  'Representa el PK del registro a mostrar al abrir la aplicación
    Private ra As pagostelematicos
    Public Overrides Function EstableceDCPrincipal(Optional ByVal Background As Boolean = false, Optional ByVal FuerzaNuevo As Boolean = false, Optional ByVal Refrescar As Boolean = false) As tsWPF.Comun.EstadosAplicacion
        ' Requests for a new record, or calls with no key, are refused because the view only
        ' displays payments.
        If FuerzaNuevo Orelse Not _idPago.HasValue Then
            Throw New Exception("Aplicación de solo lectura")
        End If

        ' First throws if no payment has this key.
        ra = bd.pagostelematicos.First(Function(x) x.idPago = _idPago)
        ' The state is Modificar even though editing is switched off in ObtienePermisos; it only
        ' selects the numbered title and record id.
        Estado = EstadosAplicacion.Modificar
        DataContext = ra
        ' The email list shows this group's DataContext, the payment's email, as its one row.
        lgDatosCorreo.DataContext = ra.Correos
        Return EstadosAplicacion.Modificar
    End Function
    Public Overrides Sub EstableceTitulo()

        ' For payment 57 the caption is "Pago Telemático Nº 57" and the tag "PagoTelematico.57".
        If Estado = EstadosAplicacion.Modificar Then
            docpanel.Caption = "Pago Telemático Nº " + ra.idPago.ToString
            docpanel.Tag = "PagoTelematico." + ra.idPago.ToString

        Else
            docpanel.Caption = "Pago Telemático Nuevo"
            docpanel.Tag = "PagoTelematico.Nuevo"
        End If

    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get

            If Estado = EstadosAplicacion.Nuevo Then
                Return "PagoTelematico.Nuevo"
            Else
                ' Reads the key from DataContext, which EstableceDCPrincipal sets to the same
                ' object as ra.
                Return "PagoTelematico." + CType(Me.DataContext, pagostelematicos).idPago.ToString
            End If

        End Get
    End Property
    Public Overrides ReadOnly Property NombreTablaBase() As String
        Get
            Return "pagostelematicos"
        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro() As String
        Get
            Return "PagoTelemático"
        End Get
    End Property

    Public Overrides Function ObtieneBD() As Object
        bd = Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim Permiso As tsWPF.Permisos
        ' Rights come from the accounting key for the current user, then modify and delete are
        ' forced off whatever is stored.
        Permiso = bdCOASVD.permisos.ObtienePermisos(bd, "AP.CONTABILIDAD", Utilidades.idUsuario)
        Permiso.Modificar = False
        Permiso.Eliminar = False

        Return Permiso
    End Function

    Private Sub ucConsultaWeb_DespuesGuardar(sender As Object, e As ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar
        ' Keeps the stored key equal to the saved record so a later reload fetches the same
        ' payment.
        _idPago = ra.idPago
    End Sub

    Public Overrides Sub Cargado()

    End Sub

    Public Overrides Sub EstableceDataContextSecundarios(Optional ByVal Background As Boolean = False)
        ' Address types are the enumeration rows of group "TD", sorted by description.
        cbTipoDomicilio.ItemsSource = bd.Enumeraciones.Where(Function(x) x.GruposEnumeraciones.Grupo = "TD").OrderBy(Function(x) x.Descripcion).ToList
        ' The remaining lists are built from enums declared on pagostelematicos.
        cbTipoPago.ItemsSource = tsl5.DescripcionValor.EnumADescripcionValor(GetType(pagostelematicos.TipoPagoEnum), Nothing)
        cbTipoAplicacion.ItemsSource = tsl5.DescripcionValor.EnumADescripcionValor(GetType(pagostelematicos.TipoAplicacionEnum), Nothing)
        cbOrigenPago.ItemsSource = tsl5.DescripcionValor.EnumADescripcionValor(GetType(pagostelematicos.OrigenPagoEnum), Nothing)
    End Sub

    Private Sub hlMovimiento_Click(sender As Object, e As Windows.RoutedEventArgs)

        ' Nothing opens when there is no movement; with several, only the first is shown.
        If ra.MovimientosCaja IsNot Nothing AndAlso ra.MovimientosCaja.Count > 0 Then
            If ra.MovimientosCaja IsNot Nothing AndAlso ra.MovimientosCaja.Count > 0 Then
                Dim idMovimiento = ra.MovimientosCaja.First.idMovimiento
                FuncionesDinamicas.AbrirApEnPestaña(New ucMovimientoCaja(idMovimiento), OtrosParametros)
            End If
        End If
    End Sub

    Private Sub hlFactura_Click(sender As Object, e As Windows.RoutedEventArgs)
        ' As with movements, only the first invoice opens and none means no action.
        If ra.FacturasEmitidas IsNot Nothing AndAlso ra.FacturasEmitidas.Count > 0 Then
            Dim idFactura = ra.FacturasEmitidas.First.idFactura
            FuncionesDinamicas.AbrirApEnPestaña(New ucFacturaEmitida(idFactura), OtrosParametros)
        End If
    End Sub
End Class
