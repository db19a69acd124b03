' Lists file-consultation records, filtered by an optional entry-date range, the selected
' procedure states and an optional text search over the linked entry registration.
' EstableceDCPrincipal fills the state selector once and decides whether to load. The search
' button, the activation delegate and refreshes all go through ObtieneConsultasAsync, which reads
' the editors and passes their values to the shared ObtieneConsultasAArchivo query. The bd context
' set by ObtieneBD is used by both the permission lookup and the queries. The Enlazar event opens
' the linked procedure in its own tab.
Imports System.ComponentModel
Imports System.Data.Entity
Imports System.Threading.Tasks
Imports System.Windows
Imports bdCOASVD.Utilidades
Imports bdCOASVD.tramites
Imports bdCOASVD
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports System.Linq.Dynamic
Imports tsl5
Imports tsWPF

Public Class ucTramitesCA
    Inherits tsUserControl
    ''' <summary>
    ''' Context stored by ObtieneBD; ObtienePermisos and every search pass it on, including the
    ''' background search, which runs on a worker thread.
    ''' </summary>
    Private bd As COASVDEntities
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "ConsultasAArchivo"
        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Consultas A Archivo"
        End Get
    End Property
    ''' <summary>
    ''' Matches the entity set queried below, bd.consultasaarchivo.
    ''' </summary>
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "consultasaarchivo"
        End Get
    End Property
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    Public Overrides Sub EstableceTitulo()
        MyBase.docpanel.Caption = "Consultas A Archivo"
    End Sub
    ''' <summary>
    ''' The flag is stored before InitializeComponent. The parameterless constructor leaves it
    ''' False.
    ''' </summary>
    Public Sub New(IniciarBuscando As Boolean)
        _IniciarBuscando = IniciarBuscando
        ' Llamada necesaria para (initializecomponent).
        InitializeComponent()
    End Sub

    Private Version2 As Boolean
    Private Sub uctramites_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        Dim consulta As consultasaarchivo = gcTramites.CurrentItem
        ' Uses the selected grid row's entry registration to open its procedure. idTramite.Value
        ' throws if that id is empty.
        FuncionesDinamicas.AbrirApEnPestaña(New ucTramiteCA(consulta.RegistroEntrada.idTramite.Value, Nothing, Nothing, Nothing), OtrosParametros)
    End Sub
    Private _IniciarBuscando As Boolean
    Public Sub New()
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Runs the same foreground search as the button. It declares no return type and returns
    ''' Nothing.
    ''' </summary>
    Public Function FuncionDelegadoActivacion()
        btBuscar_Click(Nothing, Nothing)
    End Function
    Public Overrides Sub Cargado()
        MyBase.DelegadoActivacion = AddressOf FuncionDelegadoActivacion
        MyBase.HabilitarRefresco = True
        MyBase.GridSeleccion = gcTramites
    End Sub


    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        ' Any failure is rethrown with the same message and the original as inner exception.
        Try

            ' Filling the selector only while ItemsSource is empty keeps the defaults from
            ' overwriting the user's choice on later calls.
            If cbEstados.ItemsSource Is Nothing Then
                Dim posiblesEstados As List(Of DescripcionValor) = DescripcionValor.EnumADescripcionValor(GetType(EstadoTramiteEnum)).ToList()
                cbEstados.ItemsSource = posiblesEstados
                If Not _IniciarBuscando Then
                    ' Without initial search, dates start 15 days back (for example, the 20th
                    ' gives the 5th) and every state is selected.
                    teFechaInicio.EditValue = Now.Date.AddDays(-15)
                    cbEstados.EditValue = posiblesEstados.Select(Function(x) CObj(x.Valor)).ToList
                Else
                    ' With initial search, only states whose value is below 100 are selected and
                    ' no start date is set.
                    cbEstados.EditValue = posiblesEstados.Where(Function(x) x.Valor < 100).Select(Function(x) CObj(x.Valor)).ToList
                End If
            End If
            ' Loads when a background refresh finds an already populated grid, when the control
            ' was built to search at once, or on explicit refresh. ObtieneConsultasAsync is not
            ' awaited, so the status below returns before the rows arrive.
            If (Background AndAlso gcTramites.ItemsSource IsNot Nothing) Or _IniciarBuscando Or Refrescar Then
                ObtieneConsultasAsync(Background)
            End If
            Return EstadosAplicacion.DatosPrincipalesCargados
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function
    Public Overrides Function ObtieneBD() As Object
        bd = NuevoContextoCOASVD()
        Return bd
    End Function


    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Passes the context stored by ObtieneBD. Delete and new are then forced off whatever the
        ' stored permissions grant.
        Dim per As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.TRAMITESCA", dsc.idUsuario)
        per.Eliminar = False
        per.Nuevos = False
        Return per
    End Function
    Friend Shared Function ObtieneConsultasAArchivo(bd As COASVDEntities, Background As Boolean, FechaInicio As Date?, FechaFin As Date?, PosiblesEstados As List(Of Integer), TextoBusqueda As String) As List(Of consultasaarchivo)
        Dim consultas As List(Of consultasaarchivo) = Nothing
        Dim t As Integer = 0
        ' Loops until a list is obtained. A foreground call throws on the first failure. A
        ' background call retries: t reaches 1, 2 and 3 with retries, and the fourth failure
        ' throws, so there are at most four attempts.
        While Not Consultas IsNot Nothing
            Try

                Dim Query = bd.consultasaarchivo.AsQueryable
                If FechaInicio IsNot Nothing Then
                    ' The start date is inclusive and the end date exclusive.
                    Query = Query.Where(Function(x) x.RegistroEntrada.FechaEntrada >= FechaInicio)
                End If
                If FechaFin IsNot Nothing Then
                    Query = Query.Where(Function(x) x.RegistroEntrada.FechaEntrada < FechaFin)
                End If


                Dim params As Object() = Nothing

                ' A Nothing text also compares equal to "" in VB, so both skip the text filter.
                If TextoBusqueda <> "" Then
                    Dim campos As String() = {"RegistroEntrada.NumeroRegistro", "RegistroEntrada.Contenido", "RegistroEntrada.Expone", "RegistroEntrada.Solicita", "RegistroEntrada.Observaciones", "RegistroEntrada.Colegiados.Apellidos", "RegistroEntrada.Colegiados.Nombre", "RegistroEntrada.Colegiados.NumeroColegiado", "RegistroEntrada.Entidades.RazonSocial"}
                    ' Builds a System.Linq.Dynamic predicate over the listed property paths,
                    ' joining terms with "and". params is handed in empty and then supplies the
                    ' values for the string Where.
                    Dim Where As String = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, Nothing, Nothing, campos, Nothing, params, Nothing, "and")

                    Query = Query.Where(Where, params)
                End If
                ' Include eager-loads the procedures. The Contains becomes a list test on the
                ' procedure state, so an empty state list returns no rows.
                consultas = (From consulta In Query.Include(Function(x) x.RegistroEntrada.tramites) Where PosiblesEstados.Contains(consulta.RegistroEntrada.tramites.Estado)).ToList()
                Exit While
            Catch ex As Exception
                If Not Background Then
                    Throw New Exception(ex.Message, ex)
                Else
                    t += 1
                    If t > 3 Then Throw New Exception(ex.Message, ex)
                End If
            End Try

        End While
        Return consultas
    End Function
    Private Sub btBuscar_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btBuscar.Click
        ObtieneConsultasAsync(False)
    End Sub
    Async Sub ObtieneConsultasAsync(Background As Boolean)
        Try
            Dim Consultas As New List(Of consultasaarchivo)
            Dim FechaInicio As Date? = Nothing
            Dim FechaFin As Date? = Nothing
            If teFechaInicio.EditValue IsNot Nothing Then
                FechaInicio = teFechaInicio.EditValue
            End If
            If teFechaFin.EditValue IsNot Nothing Then
                FechaFin = teFechaFin.EditValue
                ' Moves the end date forward one day so that entries timed during the chosen day
                ' still pass the < filter. For example, day 10 becomes day 11 at 00:00.
                FechaFin = FechaFin.Value.AddDays(1)
            End If

            Dim PosiblesEstados As New List(Of Integer)
            If cbEstados.EditValue IsNot Nothing Then
                ' The selector holds List(Of Object). Its items are converted one by one into the
                ' integer list. Any other type is taken as List(Of Integer) directly.
                If cbEstados.EditValue.GetType() Is GetType(List(Of Object)) Then
                    Dim l As System.Collections.Generic.List(Of Object) = cbEstados.EditValue
                    For Each r In l
                        PosiblesEstados.Add(r)
                    Next
                Else
                    PosiblesEstados = TryCast(cbEstados.EditValue, List(Of Integer))
                End If
            End If

            Dim TextoBusqueda As String = teBusqueda.Text.Trim
            ' A background search disables the container and runs the query off the UI thread.
            ' Consultas is assigned inside the lambda and read after the Await.
            If Background Then
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub() Consultas = ObtieneConsultasAArchivo(bd, Background, FechaInicio, FechaFin, PosiblesEstados, TextoBusqueda))
            Else
                ' The splash is shown only when one is not already open. The foreground query then
                ' runs on the UI thread.
                If Not DevExpress.Xpf.Core.DXSplashScreen.IsActive Then
                    DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation.CenterScreen,
                                                                       Nothing,
                                                                       SplashScreenClosingMode.Default
                                                                       )
                End If
                DXSplashScreen.SetState("Buscando Trámites ...")
                Consultas = ObtieneConsultasAArchivo(bd, Background, FechaInicio, FechaFin, PosiblesEstados, TextoBusqueda)
            End If
            ' The grid and the control's DataContext share the same list.
            gcTramites.ItemsSource = Consultas
            DataContext = Consultas
        Catch ex As Exception
            ' The splash is closed before the error box appears.
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then
                DevExpress.Xpf.Core.DXSplashScreen.Close()
            End If
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ' Re-enables the container on every path, including foreground searches that never
            ' disabled it.
            ContenedorAplicacion.IsEnabled = True
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then
                DevExpress.Xpf.Core.DXSplashScreen.Close()
            End If
        End Try
    End Sub

End Class
