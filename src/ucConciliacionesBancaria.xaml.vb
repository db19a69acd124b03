' Lists bank reconciliations in a grid that can be filtered by search text and date range, and
' opens single reconciliations in new tabs. ObtieneBD creates the entity context kept in bd, and
' both the query and the permission lookup read that field, so it has to run first. A load starts
' from the search button or from EstableceDCPrincipal. It goes through ObtieneConciliacionesAsync,
' which reads the filter controls, calls ObtieneConciliaciones to build and run the query, and
' binds the result. The new and link events open ucConciliacionBancaria, either empty or with the
' selected row's id.
Imports tsWPF
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Core
Imports System.Linq.Dynamic
Imports ComunSOLDEREL

Public Class ucConciliacionesBancarias
    Inherits tsUserControl
    Dim bd As bdCOASVD.COASVDEntities

    Public Overrides Sub EstableceTitulo()
        Me.docpanel.Caption = "Conciliaciones Bancarias"
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual() As String
        Get
            Return "ConciliacionesBancarias"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro() As String
        Get
            Return "Conciliación Bancaria"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase() As String
        Get
            Return "conciliacionesbancarias"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional ByVal Background As Boolean = False)

    End Sub
    ''' <summary>
    ''' Enables refresh and sets a default filter window from four months ago up to the current
    ''' moment.
    ''' </summary>
    Public Overrides Sub Cargado()
        MyBase.HabilitarRefresco = True
        Me.deFechaInicio.EditValue = Now.AddMonths(-4)
        Me.deFechaFin.EditValue = Now
    End Sub

    ''' <summary>
    ''' The list is loaded only on a refresh or a background call; otherwise the grid keeps what it
    ''' holds. The application state returned is always Explorador.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional ByVal Background As Boolean = False, Optional ByVal FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion

        If Refrescar Or Background Then
            ObtieneConciliacionesAsync(bd, Background)
        End If

        Return Comun.EstadosAplicacion.Explorador

    End Function

    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    ''' <summary>
    ''' Reads the shared bd field, so it returns a usable result only after ObtieneBD has set that
    ''' field.
    ''' </summary>
    Public Overrides Function ObtienePermisos() As Permisos
        Dim Permisos As Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.CONTABILIDAD", bdCOASVD.Utilidades.dsc.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\Contabilidad\ucConciliacionesBancaria.xaml.vb")

        Return Permisos
    End Function

    Public Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Filters on the bd field, with the cajas navigation included so the grid and the search
    ''' expression can use it.
    ''' </summary>
    Public Function ObtieneConciliaciones(ByRef DataContext As Object, BackGround As Boolean, TextoBusqueda As String, FechaInicio As Date?, FechaFin As Date?) As List(Of bdCOASVD.conciliacionesbancarias)
        Dim EntityQ As IQueryable(Of bdCOASVD.conciliacionesbancarias)
        Dim NumError As Integer = 0
2:      Try
            EntityQ = bd.conciliacionesbancarias.Include("cajas").AsQueryable

            ' For non-empty text, the helper returns a Dynamic LINQ predicate string covering
            ' idConciliacion and the related caja fields, and Where parses it.
            If TextoBusqueda <> "" Then
                Dim Params(0) As Object
                Dim Expresion As String = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda,
                                                                             {"idConciliacion"},
                                                                             {"cajas.Descripcion", "cajas.IBAN"}, Nothing, Nothing, "and")
                EntityQ = EntityQ.Where(Expresion, Params)
            End If

            If FechaInicio.HasValue Then
                EntityQ = EntityQ.Where(Function(x) x.FechaInicio >= FechaInicio.Value)
            End If
            If FechaFin.HasValue Then
                ' Both bounds filter on FechaInicio, and this one takes in the whole chosen last
                ' day.
                Dim FechaHasta As Date = FechaFin.Value.Date.AddDays(1)
                EntityQ = EntityQ.Where(Function(x) x.FechaInicio < FechaHasta)
            End If

        Catch ex As Exception
            NumError = NumError + 1
            ' The query is built at most four times (the first try plus three retries). After the
            ' fourth failure the error goes to the caller.
            If NumError > 3 Then
                Throw
            End If
            GoTo 2
        End Try

        ' The query runs here, outside the retry block, so a database error at this point is not
        ' retried.
        If Not EntityQ Is Nothing Then
            Return EntityQ.ToList
        Else
            Return Nothing
        End If
    End Function

    Private Sub Nuevo() Handles MyBase.BotonNuevoPulsado
        FuncionesDinamicas.AbrirApEnPestaña(New ucConciliacionBancaria(Nothing), OtrosParametros)

    End Sub

    ''' <summary>
    ''' The current grid row is cast directly to a reconciliation, so this expects a row to be
    ''' selected.
    ''' </summary>
    Private Sub ApLineas_Enlazar(ByVal Celda As EditGridCellData, Defecto As Boolean) Handles MyBase.Enlazar
        Dim id As Integer = DirectCast(gc.CurrentItem, bdCOASVD.conciliacionesbancarias).idConciliacion
        FuncionesDinamicas.AbrirApEnPestaña(New ucConciliacionBancaria(id), OtrosParametros)
    End Sub

    Private Sub BtBuscar_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ObtieneConciliacionesAsync(bd, False)
    End Sub

    ''' <summary>
    ''' Control values are read on the UI thread before any Task.Run, because the worker thread must
    ''' not touch WPF controls.
    ''' </summary>
    Public Async Sub ObtieneConciliacionesAsync(bd As bdCOASVD.COASVDEntities, Background As Boolean)
        Try
            Dim Lista As New List(Of bdCOASVD.conciliacionesbancarias)
            Dim TextoBusqueda As String = teBusqueda.Text.Trim
            Dim FechaInicio As Date? = CType(deFechaInicio.EditValue, Date?)
            Dim FechaFin As Date? = CType(deFechaFin.EditValue, Date?)

            ' A background load disables the container and queries on a worker thread. A
            ' foreground load shows a splash screen and queries on the UI thread.
            If Background Then
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub() Lista = ObtieneConciliaciones(bd, Background, TextoBusqueda, FechaInicio, FechaFin))
            Else
                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)()
                DXSplashScreen.SetState("Buscando Extractos ...")
                Lista = ObtieneConciliaciones(bd, Background, TextoBusqueda, FechaInicio, FechaFin)
            End If

            gc.ItemsSource = Lista
            Me.DataContext = Lista
        Catch ex As Exception
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try
    End Sub

End Class
