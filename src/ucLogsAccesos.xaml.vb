' Shows access log records in a grid, filtered by a date range and a free-text search. A click on
' the search button, or a host call to EstableceDCPrincipal, runs ObtienelogsaccesosAsync. That
' method creates a new context, reads the filter controls and passes their values to
' Obtienelogsaccesos. The query runs on a worker task with the container disabled, or on the UI
' thread behind a splash screen. The resulting list becomes both the grid source and the control's
' DataContext. The field bd is shared: ObtieneBD and ObtienelogsaccesosAsync replace it, while
' ObtienePermisos and Obtienelogsaccesos read it.
Imports System.Data.Entity
Imports System.Linq.Dynamic
Imports System.Windows
Imports bdCOASVD
Imports DevExpress.Xpf.Core
Imports tsWPF

Public Class ucLogsAccesos
    Inherits tsUserControl

    Dim bd As COASVDEntities
    ''' <summary>
    ''' When true, the host's first EstableceDCPrincipal call starts a search at once; otherwise the
    ''' grid stays empty until a search is requested.
    ''' </summary>
    Private _IniciarBuscando As Boolean = False

    Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

    End Sub
    Sub New(IniciarBuscando As Boolean)

        _IniciarBuscando = IniciarBuscando
        ' Llamada necesaria para el diseñador.
        InitializeComponent()

    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "logsaccesosLlamadas"
        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Log acceso"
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

        docpanel.Caption = "Logs de Acceso"

    End Sub

    Public Overrides Sub Cargado()

        GridSeleccion = gcLogs
        ' Default filter covers the last month up to the current moment.
        teFechaInicio.EditValue = Now.AddMonths(-1)
        teFechaFin.EditValue = Now

    End Sub

    Private Sub Nuevo() Handles MyBase.BotonNuevoPulsado

        Dim c As New ucConsultaLlamada
        FuncionesDinamicas.AbrirApEnPestaña(New ucConsultaLlamada, "")

    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion

        Try

            ' ObtienelogsaccesosAsync is an Async Sub and is not awaited, so Buscando is returned
            ' before any results arrive.
            If _IniciarBuscando Or Background Then

                ObtienelogsaccesosAsync(Background)

            End If

            Return Comun.EstadosAplicacion.Buscando

        Catch ex As Exception

            Throw New Exception(ex.Message, ex)

        End Try

    End Function

    Public Overrides Function ObtieneBD() As Object

        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD
        Return bd

    End Function
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos

        ' Rights come from the administrators' permission set, but the log is read-only, so
        ' creating, modifying and deleting are always switched off.
        Dim permisosestándar = bdCOASVD.permisos.ObtienePermisos(bd, "AP.ADMINISTRADORES", bdCOASVD.Utilidades.idUsuario)

        Dim permisosAplicacion As New tsWPF.Permisos

        With permisosAplicacion
            .Nuevos = False
            .Modificar = False
            .Eliminar = False
            .Consultar = permisosestándar.Consultar
            .Exportar = permisosestándar.Exportar
            .Impresion = permisosestándar.Impresion
            .Otros = permisosestándar.Otros
        End With

        Return permisosAplicacion

    End Function

    Public Function Obtienelogsaccesos(ByRef Background As Boolean, TextoBusqueda As String, FechaInicio As Date?, FechaFin As Date?) As List(Of logsaccesos)

        Dim logsaccesosLocal As List(Of logsaccesos) = Nothing

        Dim Logs As IQueryable(Of logsaccesos) = Nothing

        Dim Intentos = 0
Reintento:
        Try

            ' Date filters are composed on the database query; the text filter is applied later,
            ' in memory.
            Logs = bd.logsaccesos.AsQueryable

            If FechaInicio.HasValue Then

                Logs = Logs.Where(Function(x) x.HoraUtc >= FechaInicio.Value)

            End If

            If FechaFin.HasValue Then

                ' Makes the end date inclusive: FechaFin of 10 March 00:00 keeps rows up to but
                ' not including 11 March 00:00. Any time part of FechaFin shifts this bound by the
                ' same amount.
                Dim DiaSiguienteFin = FechaFin.Value.AddDays(1)

                Logs = Logs.Where(Function(x) x.HoraUtc < DiaSiguienteFin)

            End If

            ' Rows are materialised here, sorted oldest first.
            logsaccesosLocal = Logs.OrderBy(Function(x) x.HoraUtc).ToList

            Dim Parámetros As Object() = Nothing

            ' A Nothing text also skips this block, because VB treats Nothing as equal to "".
            If TextoBusqueda <> "" Then

                Dim Campos() As String = {"Usuario", "NombreUsuario", "IP"}

                Dim Expresión As String = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, , , Campos, , Parámetros, , "and")
                ' The generated expression string and its Parámetros are evaluated by
                ' System.Linq.Dynamic's Where over the already loaded list.
                logsaccesosLocal = logsaccesosLocal.AsQueryable.Where(Expresión, Parámetros).ToList()


            End If


        Catch ex As Exception

            If Not Background Then

                Throw New Exception(ex.Message, ex)

            Else

                ' Only background calls retry. The fourth consecutive failure is rethrown, so at
                ' most four attempts run in total.
                Intentos += 1

                If Intentos > 3 Then

                    Throw New Exception(ex.Message, ex)

                Else

                    GoTo Reintento

                End If
            End If
        End Try

        Return logsaccesosLocal

    End Function

    Private Sub btBuscar_Click(sender As Object, e As RoutedEventArgs) Handles btBuscar.Click

        ObtienelogsaccesosAsync(False)

    End Sub

    Public Async Sub ObtienelogsaccesosAsync(ByVal Background As Boolean)

        Try

            ' Each search uses a new context, also published as Contexto, so entities tracked by
            ' earlier searches are not reused.
            bd = bdCOASVD.Utilidades.NuevoContextoCOASVD
            Contexto = bd

            Dim logsaccesosLocal As New List(Of logsaccesos)
            ' Filter values are read here, on the UI thread, because the worker task below cannot
            ' touch WPF controls.
            Dim TextoBusqueda = teBusqueda.Text.Trim
            Dim FechaInicio As Date? = Nothing
            Dim FechaFin As Date? = Nothing

            If teFechaInicio.EditValue IsNot Nothing Then FechaInicio = teFechaInicio.EditValue

            If teFechaFin.EditValue IsNot Nothing Then FechaFin = teFechaFin.EditValue

            If Background Then

                ' Blocks user input while the query runs off the UI thread; Finally re-enables it.
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub()

                                   logsaccesosLocal = Obtienelogsaccesos(Background, TextoBusqueda, FechaInicio, FechaFin)

                               End Sub)
            Else

                ' A foreground search runs synchronously on the UI thread, so the splash screen is
                ' the only feedback.
                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen)

                DXSplashScreen.SetState("Buscando logsaccesos ...")


                logsaccesosLocal = Obtienelogsaccesos(Background, TextoBusqueda, FechaInicio, FechaFin)


            End If

            ' After the Await, execution is back on the UI thread, so assigning ItemsSource here
            ' is permitted.
            gcLogs.ItemsSource = logsaccesosLocal
            Me.DataContext = logsaccesosLocal

        Catch ex As Exception

            ' Closes the splash before showing the error so that the message box is not hidden
            ' behind it.
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")

        Finally

            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()

        End Try

    End Sub

End Class
