' Lists telematic payments filtered by a creation date range and a free-text search, shows them in
' the grid `gc`, and opens detail tabs from clickable cells. On load the date editors default to
' the last fifteen days. The search button calls `ObtienePagosAsync`, which reads the filter
' controls and runs `ObtienePagos` either on a background task or behind a splash screen.
' `ObtienePagos` and `ObtienePermisos` both use the context stored in `bd`, which only `ObtieneBD`
' assigns, so that call must come first.
Imports System.Linq.Dynamic
Imports System.Windows
Imports DevExpress.Xpf.Core

Public Class ucPagosTelematicos
    Inherits tsWPF.tsUserControl

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "PagosTelematicos"
        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Pago Telemático"
        End Get
    End Property
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "pagostelematicos"
        End Get
    End Property

    Dim bd As bdCOASVD.COASVDEntities
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Pagos Telemáticos"
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Overrides Sub Cargado()
        ContenedorAplicacion.btGuardar.IsVisible = True
        ContenedorAplicacion.siEstado.IsVisible = False
        ' Default window example: if today is the 20th, the range is the 5th to the 20th, and the
        ' whole of the 20th is included because `ObtienePagos` extends the end date by one day.
        Me.deFechaCreacionInicio.EditValue = Today.AddDays(-15)
        Me.deFechaCreacionFinal.EditValue = Today
        Me.HabilitarRefresco = False
        GridSeleccion = Me.gc
    End Sub
    Private Sub Nuevo() Handles Me.BotonNuevoPulsado
        Dim aplic As New ucPersona
        Dim dxw As dxwInicio = Window.GetWindow(Me)
        FuncionesDinamicas.AbrirUcCL(aplic, dxw.grupodoc, Nothing, Comun.dcfg, Comun.dcn, 0, bdCOASVD.Utilidades.dsc, "", Nothing, True)
    End Sub

    ''' <summary>
    ''' Returns OK without loading anything, so the grid stays empty until a search is run.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        Try
            Return tsWPF.Comun.EstadosAplicacion.ESTA_OK
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function
    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim p As tsWPF.Permisos
        ' Uses the accounting permission entry for the current user, so `bd` must already hold a
        ' context from `ObtieneBD`.
        p = bdCOASVD.permisos.ObtienePermisos(bd, "AP.CONTABILIDAD", bdCOASVD.Utilidades.idUsuario)
        ' Delete and modify are forced off whatever the user was granted, so the list stays
        ' read-only.
        p.Eliminar = False
        p.Modificar = False
        Return p
    End Function

    Private Sub ap_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        Dim pt As bdCOASVD.pagostelematicos
        ' The clicked cell is resolved against the grid's current row rather than the row passed
        ' in `Celda`.
        pt = gc.CurrentItem
        Select Case Celda.Column.FieldName.ToLower
            Case "idpago"
                Dim id As Integer
                id = pt.idPago
                FuncionesDinamicas.AbrirApEnPestaña(New ucPagoTelematico(id), OtrosParametros)

            Case "numerofacturasemitidas"
                ' When a payment has several invoices, only the first is opened; a null or empty
                ' collection opens nothing.
                If Not pt.FacturasEmitidas Is Nothing AndAlso pt.FacturasEmitidas.Count > 0 Then
                    Dim id As Integer
                    id = pt.FacturasEmitidas.First.idFactura
                    FuncionesDinamicas.AbrirApEnPestaña(New ucFacturaEmitida(id), OtrosParametros)
                End If
            Case "numeromovimientoscaja"
                If Not pt.MovimientosCaja Is Nothing AndAlso pt.MovimientosCaja.Count > 0 Then
                    Dim id As Integer
                    id = pt.MovimientosCaja.First.idMovimiento
                    FuncionesDinamicas.AbrirApEnPestaña(New ucMovimientoCaja(id), OtrosParametros)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Builds the query step by step from the optional filters and runs it with `ToList`.
    ''' `Background` only changes how errors are handled.
    ''' </summary>
    Public Function ObtienePagos(ByRef Background As Boolean, TextoBusqueda As String, FechaInicio As Nullable(Of Date), FechaFin As Nullable(Of Date)) As List(Of bdCOASVD.pagostelematicos)
        Dim rdo As List(Of bdCOASVD.pagostelematicos) = Nothing
        Dim qUcs As IQueryable(Of bdCOASVD.pagostelematicos) = Nothing
        Dim cont As Integer = 0
RehacerQuery:
        Try
            qUcs = bd.pagostelematicos.AsQueryable
            If FechaInicio.HasValue = True Then
                qUcs = qUcs.Where(Function(x) x.FechaCreacion >= FechaInicio.Value)
            End If
            If FechaFin.HasValue = True Then
                ' Makes the end date inclusive: an end of the 10th gives a limit of the 11th at
                ' midnight, so every time on the 10th passes the strict less-than.
                Dim FechaLimite As Date = FechaFin.Value.AddDays(1)
                qUcs = qUcs.Where(Function(x) x.FechaCreacion < FechaLimite)
            End If
            Dim valores() As Object = Nothing
            ' An empty text adds no filter. Otherwise the dynamic LINQ expression over `idPago`,
            ' `RazonSocial` and `DNI`, and its parameter array `valores`, are taken from
            ' `GeneraExpresionBusqueda` and combined with "and".
            If TextoBusqueda <> "" Then
                Dim camposBusqueda() = New String() {"RazonSocial", "DNI"}
                Dim camposBusqueda0() = New String() {"idPago"}
                Dim strFiltros As String
                strFiltros = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, camposBusqueda0, Nothing, camposBusqueda, Nothing, valores, Nothing, "and")
                qUcs = qUcs.Where(strFiltros, valores)
            End If
            rdo = qUcs.ToList
        Catch ex As Exception
            ' In background mode a failure is retried: `cont` reaches 1, 2 and 3 with retries, and
            ' the fourth failure (`cont` = 4) is rethrown. In foreground mode the first failure is
            ' rethrown at once.
            If Background = True Then
                cont += 1
                If cont > 3 Then
                    Throw New Exception(ex.Message, ex)
                Else
                    GoTo RehacerQuery
                End If
            Else
                Throw New Exception(ex.Message, ex)
            End If
        End Try
        Return rdo
    End Function

    Private Sub btBuscar_Click(sender As Object, e As RoutedEventArgs)
        ObtienePagosAsync(False)
    End Sub


    ''' <summary>
    ''' `Async Sub` is not awaited by callers, so all errors are caught here and shown in a message
    ''' box instead of propagating.
    ''' </summary>
    Public Async Sub ObtienePagosAsync(Background As Boolean)
        Try
            Dim pagos As List(Of bdCOASVD.pagostelematicos)
            pagos = New List(Of bdCOASVD.pagostelematicos)
            ' The filter values are read on the UI thread before `Task.Run`, so the background
            ' lambda never touches the controls.
            Dim TextoBusqeda As String = Me.teBusqueda.Text.Trim
            Dim FechaInicio As Nullable(Of Date) = Me.deFechaCreacionInicio.EditValue
            Dim FechaFin As Nullable(Of Date) = Me.deFechaCreacionFinal.EditValue
            If Background = True Then
                ' The container is disabled during a background load and re-enabled in `Finally`,
                ' whether or not the load fails.
                Me.ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub()
                                   pagos = ObtienePagos(Background, TextoBusqeda, FechaInicio, FechaFin)
                               End Sub)
            Else
                If DXSplashScreen.IsActive = False Then
                    DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
                End If
                DXSplashScreen.SetState("Buscando Pagos Telemáticos ...")
                pagos = ObtienePagos(Background, TextoBusqeda, FechaInicio, FechaFin)
            End If
            ' Runs after the await, back on the UI thread, so assigning the grid source is allowed
            ' in both modes.
            gc.ItemsSource = pagos
            Me.DataContext = pagos
        Catch ex As Exception
            ' The splash is closed before the error box so it does not cover it; `Finally` closes
            ' it on success as well.
            If DXSplashScreen.IsActive = True Then
                DXSplashScreen.Close()
            End If
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        Finally
            Me.ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive = True Then
                DXSplashScreen.Close()
            End If
        End Try
    End Sub

End Class
