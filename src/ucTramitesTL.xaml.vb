' Lists licence processing records in a grid, in one of two modes fixed at construction. The
' general mode filters by opening dates, states and free text. The other mode shows only records
' with one action-type code whose latest management step is unfinished. ObtieneBD creates the
' entity context held in bd, which ObtienePermisos and every query in this class then use, and
' EstableceDCPrincipal fills the state selector and decides whether to load at once. All loading
' goes through ObtieneTramitacionesAsync, which reads the filter controls and calls the shared
' ObtieneTramitaciones, either on a worker task for background refreshes or on the UI thread
' behind a splash screen.
Imports System.Data.Entity
Imports System.Linq.Dynamic
Imports System.Windows
Imports DevExpress.Data
Imports DevExpress.Mvvm.Native
Imports DevExpress.Spreadsheet
Imports DevExpress.Utils
Imports DevExpress.Utils.CommonDialogs.Internal
Imports DevExpress.XtraPrinting.Native
Imports DevExpress.XtraRichEdit.Control
Imports DevExpress.XtraRichEdit.Layout
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Printing
Imports DevExpress.Xpf.Spreadsheet
Imports System.Windows.Media.Animation
Imports tsl5
Imports tsWPF
Imports tsWPF.Utilidades
Imports tsWPF.Utilidades.DXPopups
Imports tsWPF.Utilidades.Varias
Imports Constantes = ComunSolderel.Constantes
Imports lConstantes = tsl5.Constantes
Imports proSolderel = ProcesosServidor.ProcesosSolderelC


Public Class ucTramitesTL

    Inherits tsWPF.tsUserControl

    ' Se puede constuir con el parámetro SoloTramiteVisado que me indica si sólo quieto los trámites en los que el departamento de Visado participa
    Private bd As bdCOASVD.COASVDEntities
    Private Version2 As Boolean
    ''' <summary>
    ''' Set only by the parameterized constructor; the parameterless one leaves it False, which
    ''' selects the general mode.
    ''' </summary>
    Private _SoloTramitesVisado As Boolean

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get

            ' Appending the mode flag gives "TramitacionesLicenciasTrue" or
            ' "TramitacionesLicenciasFalse", so the two modes are told apart wherever this id is
            ' used.
            Return "TramitacionesLicencias" & _SoloTramitesVisado.ToString
        End Get
    End Property


    Public Overrides ReadOnly Property DescripcionRegistro() As String
        Get
            Return "Tramitaciones Licencias"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase() As String
        Get
            Return "tramites"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    Public Overrides Sub EstableceTitulo()
        If _SoloTramitesVisado Then
            docpanel.Caption = "Tramitaciones Licencias pendientes Dpto. Visado"
        Else
            docpanel.Caption = "Tramitaciones Licencias"
        End If
    End Sub

    Public Sub New(SoloTramitesVisado As Boolean)
        _SoloTramitesVisado = SoloTramitesVisado
        ' Llamada necesaria para diseñador.
        InitializeComponent()
    End Sub
    Public Sub New()

        ' Llamada necesaria para diseñador.
        InitializeComponent()
    End Sub


    ''' <summary>
    ''' Runs the same foreground search as the Buscar button, passing no sender or event arguments.
    ''' </summary>
    Function FuncionDelegadoActivacion()
        Me.btBuscar_Click(Nothing, Nothing)
    End Function

    Public Overrides Sub Cargado()
        DelegadoActivacion = AddressOf FuncionDelegadoActivacion
        HabilitarRefresco = True

        GridSeleccion = gcTramites

    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        Try


            ' The state list is built only on the first call, so later refreshes keep whatever
            ' states the user picked.
            If cbEstados.ItemsSource Is Nothing Then
                Dim l = tsl5.DescripcionValor.EnumADescripcionValor(GetType(bdCOASVD.tramites.EstadoTramiteEnum), Nothing).ToList
                cbEstados.ItemsSource = l

                ' Preselects every enum value below 100 except 5, stored as a List(Of Object),
                ' which is the first shape ObtieneTramitacionesAsync checks for.
                cbEstados.EditValue = l.Where(Function(x) x.Valor < 100 AndAlso x.Valor <> 5).Select(Function(x) CObj(x.Valor)).ToList
            End If

            ' Loads automatically only for a background refresh of an already filled grid, in the
            ' visado mode, or on a forced refresh; otherwise the general mode waits for the Buscar
            ' button.
            If (Background AndAlso gcTramites.ItemsSource IsNot Nothing) Or _SoloTramitesVisado Or Refrescar Then
                ObtieneTramitacionesAsync(Background)
            End If
            Return tsWPF.Comun.EstadosAplicacion.Reposo
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try

    End Function

    Public Overrides Function ObtieneBD() As Object
        ' Each call replaces bd with a new context, and the permission lookup and all later
        ' searches read this field.
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Reads bd, so ObtieneBD must have run first; whatever is stored, deleting and creating
        ' are then switched off for this list.
        Dim permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.CPP", bdCOASVD.Utilidades.dsc.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\registro\ucTramitesTL.xaml.vb")
        permisos.Eliminar = False
        permisos.Nuevos = False
        Return permisos
    End Function

    Friend Shared Function ObtieneTramitaciones(bd As bdCOASVD.COASVDEntities, Background As Boolean, FechaInicio As Date?, FechaFin As Date?, PosiblesEstados As List(Of Integer), TextoBusqueda As String, SoloTramitesVisado As Boolean) As List(Of bdCOASVD.tramitacioneslicencias)
        Dim aTramitaciones As List(Of bdCOASVD.tramitacioneslicencias) = Nothing

        ' Counts failed attempts; retries happen only for background loads.
        Dim c = 0
        While True
            Try
                If SoloTramitesVisado Then
                    ' Materializes every record with this action-type code, so the next filter
                    ' runs in memory.
                    Dim qry = bd.tramitacioneslicencias.Where(Function(x) x.tiposactuacionestramites.Codigo = "05.01").ToList
                    ' Keeps a record unless its latest management step (highest idGestion) has a
                    ' FechaFinalizacion; with no tramite or no gestiones the If yields False, so
                    ' the record is kept. Dates, states and search text are ignored in this mode.
                    aTramitaciones = qry.Where(Function(x) Not If(x.tramites?.gestionestramites?.OrderByDescending(Function(y) y.idGestion).FirstOrDefault?.FechaFinalizacion.HasValue, False)).ToList
                Else
                    Dim query = bd.tramitacioneslicencias.AsQueryable
                    If FechaInicio.HasValue Then
                        ' Filters are composed on the IQueryable, so they are applied by the
                        ' database query rather than in memory.
                        query = query.Where(Function(x) x.tramites.FechaApertura >= FechaInicio)
                    End If
                    If FechaFin.HasValue Then
                        ' Exclusive upper limit, paired with the one-day shift applied by the
                        ' caller.
                        query = query.Where(Function(x) x.tramites.FechaApertura < FechaFin)
                    End If


                    Dim parms() As Object = Nothing
                    ' Empty text adds no condition; the caller already trims whitespace.
                    If TextoBusqueda <> "" Then
                        Dim camposPropiedad() = {"ObjetoSolicitud", "ReferenciaCatastral", "DocumentoIdentidadSolicitante", "RazonSocialSolicitante", "Domicilio"}
                        Dim camposIntegers() = {"idTramite"}
                        ' Builds a System.Linq.Dynamic expression over the listed text fields and
                        ' idTramite, with terms joined by "and"; parms carries the values the
                        ' expression refers to.
                        Dim cadena = GeneraExpresionBusqueda(TextoBusqueda, camposIntegers, Nothing, camposPropiedad, Nothing, parms, Nothing, "and")
                        query = query.Where(cadena, parms)
                    End If

                    ' An empty state list means no state filter; Include loads each row's tramites
                    ' in the same query.
                    If PosiblesEstados.Count > 0 Then
                        aTramitaciones = query.Include(Function(x) x.tramites).Where(Function(x) PosiblesEstados.Contains(x.tramites.Estado)).ToList
                    Else
                        aTramitaciones = query.Include(Function(x) x.tramites).ToList
                    End If

                End If


                Exit While
            Catch ex As Exception
                ' Foreground loads fail at once. In the background, failures one to three loop
                ' again and the fourth (c = 4) is rethrown, so there are at most four attempts.
                If Not Background Then
                    Throw New Exception(ex.Message, ex)
                Else
                    c = c + 1
                    If c > 3 Then
                        Throw New Exception(ex.Message, ex)
                    End If
                End If


            End Try

        End While


        Return aTramitaciones
    End Function

    Private Sub uctramites_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        ' Opens the current row's idTramite in a new ucTramiteTL tab, passing this screen's
        ' OtrosParametros.
        Dim idTramite As Integer = DirectCast(gcTramites.CurrentItem, bdCOASVD.tramitacioneslicencias).idTramite
        FuncionesDinamicas.AbrirApEnPestaña(New ucTramiteTL(idTramite, Nothing, Nothing, Nothing), OtrosParametros)
    End Sub


    Private Sub btBuscar_Click(sender As Object, e As RoutedEventArgs) Handles btBuscar.Click
        ObtieneTramitacionesAsync(False)
    End Sub

    Private Sub ucTramites_BotonNuevoPulsado() Handles MyBase.BotonNuevoPulsado
        FuncionesDinamicas.AbrirApEnPestaña(New ucTramite(Nothing, Nothing, Nothing, Nothing), OtrosParametros)
    End Sub

    ''' <summary>
    ''' Errors are caught here because an Async Sub cannot be awaited by its caller.
    ''' </summary>
    Public Async Sub ObtieneTramitacionesAsync(Background As Boolean)
        Try
            Dim aTramitaciones As New List(Of bdCOASVD.tramitacioneslicencias)
            Dim PosiblesEstados As List(Of Integer)
            Dim FechaInicio As Date?
            Dim FechaFin As Date?


            FechaInicio = Nothing
            FechaFin = Nothing

            ' An empty date editor leaves its limit as Nothing, which skips that filter.
            If teFechaInicio.EditValue IsNot Nothing Then
                FechaInicio = teFechaInicio.EditValue
            End If
            If teFechaFin.EditValue IsNot Nothing Then
                FechaFin = teFechaFin.EditValue
                ' The end date is moved one day later so the whole chosen day matches the "<"
                ' filter. For example, choosing 10 March gives a limit of 11 March 00:00.
                FechaFin = FechaFin.Value.AddDays(1.0)
            End If

            PosiblesEstados = New List(Of Integer)

            If cbEstados.EditValue IsNot Nothing Then
                ' The List(Of Object) set in EstableceDCPrincipal is copied item by item into
                ' integers; any other value is tried as a List(Of Integer).
                If cbEstados.EditValue.GetType() Is GetType(List(Of Object)) Then
                    Dim l As List(Of Object) = cbEstados.EditValue
                    For Each i In l
                        PosiblesEstados.Add(i)
                    Next
                Else
                    PosiblesEstados = TryCast(cbEstados.EditValue, List(Of Integer))
                End If

            End If


            Dim textoBusqueda As String = teBusqueda.Text.Trim

            If Background Then
                ' The screen is disabled while the query runs on a worker task, and the Finally
                ' block re-enables it.
                Me.ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub()
                                   aTramitaciones = ObtieneTramitaciones(bd, Background, FechaInicio, FechaFin, PosiblesEstados, textoBusqueda, _SoloTramitesVisado)
                               End Sub)
            Else
                ' Reuses a splash screen that is already open instead of showing a second one.
                If Not DevExpress.Xpf.Core.DXSplashScreen.IsActive Then
                    DevExpress.Xpf.Core.DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
                End If

                DevExpress.Xpf.Core.DXSplashScreen.SetState("Buscando Trámitaciones de Licencias ...")

                ' Runs on the UI thread with retries off, so the first failure reaches the Catch
                ' below.
                aTramitaciones = ObtieneTramitaciones(bd, Background, FechaInicio, FechaFin, PosiblesEstados, textoBusqueda, _SoloTramitesVisado)
            End If


            ' The same list feeds both the grid and the control's DataContext.
            gcTramites.ItemsSource = aTramitaciones
            Me.DataContext = aTramitaciones
        Catch ex As Exception
            ' The splash is closed before the error box is shown, so it is gone when the message
            ' appears.
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then
                DevExpress.Xpf.Core.DXSplashScreen.Close()
            End If
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")

        Finally
            ' Runs on every outcome, including foreground loads that never disabled the screen.
            Me.ContenedorAplicacion.IsEnabled = True
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then
                DevExpress.Xpf.Core.DXSplashScreen.Close()
            End If
        End Try
    End Sub


End Class
