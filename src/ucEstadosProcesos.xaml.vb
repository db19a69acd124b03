' Lists process states in the gcLogs grid, fetched from an internal WCF service client and
' optionally filtered by the text in teBusqueda. A search starts from btBuscar, or from
' EstableceDCPrincipal when the control was built with IniciarBuscando set or a background load is
' requested. ObtieneEstadosProcesosAsync drives each search: it renews the context in bd, runs
' ObtieneEstados on a worker thread or behind a splash screen, and binds the result.
' ObtienePermisos reads the user's rights through that same bd.
Imports System.ComponentModel
Imports System.Windows
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports tsWPF
Imports ComunSolderel
Imports bdCOASVD
Imports System.Data.Entity
Imports DevExpress.Xpf.Docking
Imports DevExpress.Mvvm.DataAnnotations
Imports System.Security.Cryptography
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraScheduler.Drawing.AppointmentDrawingInfo

Public Class ucEstadosProcesos
    Inherits tsWPF.tsUserControl
    ''' <summary>
    ''' Replaced by ObtieneBD and by every search; ObtienePermisos reads whichever context was set
    ''' last.
    ''' </summary>
    Dim bd As COASVDEntities

    ''' <summary>
    ''' Set only by the parameterised constructor; when false, EstableceDCPrincipal loads nothing
    ''' unless Background is true.
    ''' </summary>
    Private _IniciarBuscando As Boolean
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "ucEstadosProcesos"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Estados Procesos"
        End Get
    End Property
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "logsaccesos"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
    End Sub
    Public Overrides Sub EstableceTitulo()
        DirectCast(docpanel, BaseLayoutItem).Caption = "Estados Procesos"
    End Sub

    ''' <summary>
    ''' Registers gcLogs as the base class's selection grid.
    ''' </summary>
    Public Overrides Sub Cargado()
        MyBase.GridSeleccion = Me.gcLogs
    End Sub

    ''' <summary>
    ''' The new button opens a ucConsultaLlamada in a new tab with an empty title instead of
    ''' creating a record here.
    ''' </summary>
    Private Sub Nuevo() Handles Me.BotonNuevoPulsado
        Dim uc As New ucConsultaLlamada
        AbrirApEnPestaña(New ucConsultaLlamada, "")
    End Sub
    ''' <summary>
    ''' The search is an Async Sub and is not awaited, so this always reports Buscando, even when no
    ''' search starts or the search later fails.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion
        Try
            If Me._IniciarBuscando Or Background Then
                Me.ObtieneEstadosProcesosAsync(Background)
            End If
            Return Comun.EstadosAplicacion.Buscando
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function

    Public Overrides Function ObtieneBD() As Object
        bd = Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function
    ''' <summary>
    ''' Reads the current user's rights on "AP.ADMINISTRADORES" through bd, then forces new, modify
    ''' and delete off so this view stays read-only.
    ''' </summary>
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim pActual As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.ADMINISTRADORES", Utilidades.idUsuario)
        Dim p As New tsWPF.Permisos With {
        .Nuevos = False,
        .Modificar = False,
        .Eliminar = False,
        .Consultar = pActual.Consultar,
        .Exportar = pActual.Exportar,
        .Impresion = pActual.Impresion,
        .Otros = pActual.Otros
    }
        Return p
    End Function

    Public Function ObtieneEstados(ByRef Background As Boolean, TextoBusqueda As String) As ServicioWCFInterno.EstadoProcesos()

        Dim ws As ServicioWCFInterno.BrineTorClient = ComunSolderel.WCFInterno.ObtieneBrineTor()
        Dim aut() As Byte = ComunSolderel.WCFInterno.ObtieneAutenticador(ws, 1)
        Dim IntentosServidor As Integer = 0
        ' The service is called once, before the loop, so the loop only guards the filtering step.
        Dim Estados() = ws.ObtieneEstadoProcesos
        Do
            Try
                Dim parametros() As Object = Nothing

                ' Case-insensitive match on NombreProceso or Detalle; for example "copia" keeps a
                ' process whose Detalle is "Copia nocturna". An empty search keeps the whole
                ' array.
                If TextoBusqueda <> "" Then
                    Estados = Estados.Where(Function(x) x.NombreProceso.ToLower.Contains(TextoBusqueda.ToLower) OrElse x.Detalle.ToLower.Contains(TextoBusqueda.ToLower)).ToArray

                End If

                Exit Do
            Catch ex As Exception
                ' A foreground call rethrows at once; a background call loops and rethrows on the
                ' fourth failure, when IntentosServidor reaches 4.
                If Not Background Then
                    Throw New Exception(ex.Message, ex)
                End If
                IntentosServidor += 1
                If IntentosServidor > 3 Then Throw New Exception(ex.Message, ex)
            End Try
        Loop
        Return Estados
    End Function

    Private Sub btBuscar_Click(sender As Object, e As RoutedEventArgs) Handles btBuscar.Click
        ObtieneEstadosProcesosAsync(False)
    End Sub

    ''' <summary>
    ''' Errors are caught here and shown in a message box, because callers of an Async Sub cannot
    ''' observe them.
    ''' </summary>
    Public Async Sub ObtieneEstadosProcesosAsync(Background As Boolean)
        Try
            bd = Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
            Me.Contexto = bd
            Dim Estados() As ServicioWCFInterno.EstadoProcesos = Nothing
            ' Read on the UI thread before Task.Run, since WPF controls cannot be accessed from
            ' the worker thread.
            Dim TextoBusqueda As String = teBusqueda.Text.Trim
            If Background Then
                ' Blocks the container while the worker runs; Finally re-enables it on success or
                ' failure.
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub() Estados = ObtieneEstados(Background, TextoBusqueda))
            Else
                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen, Nothing, SplashScreenClosingMode.Default)
                DXSplashScreen.SetState("Buscando Estados Procesos ...")
                ' The foreground search runs on the UI thread behind the splash screen.
                Estados = ObtieneEstados(Background, TextoBusqueda)
            End If
            gcLogs.ItemsSource = Estados
            Me.DataContext = Estados
        Catch ex As Exception
            ' Closes the splash before showing the error; the guarded close in Finally then does
            ' nothing.
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try
    End Sub

    Public Sub New()
        ' Llamada necesaria para el diseñador.
        InitializeComponent()
        ' Agregue todas las inicializaciones después de la llamada InitializeComponent().
    End Sub
    Public Sub New(IniciarBuscando As Boolean)
        ' Llamada necesaria para el diseñador.
        InitializeComponent()
        ' Agregue todas las inicializaciones después de la llamada InitializeComponent().
        _IniciarBuscando = IniciarBuscando
    End Sub

End Class
