' Lists outgoing registrations (RegistroSalida) from the COASVD entity context in a grid, filtered
' by permission, pending state, dates, search text and confidentiality. EstableceDCPrincipal first
' fixes the two cached flags SoloPendientes and EsValidador. ObtieneRegistrosSalidaAsync then
' reads the filter editors and runs the shared query ObtieneRegistrosSalida, either on a worker
' thread or under a splash screen. In pending mode a validator gets two batch actions: stamping
' their own validation on the selected rows, or attaching those rows to a trámite. Both actions
' save through the context bd that ObtieneBD creates. Cell links open the detail control
' ucRegistroSalida or its document.
Imports System.Windows
Imports DevExpress.Xpf.Grid
Imports tsWPF
Imports DevExpress.Xpf.Core
Imports System.Windows.Controls
Imports InformesSOLDEREL
Imports bdCOASVD
Imports System.Data.Objects.DataClasses
Imports System.Data.Entity
Imports System.Threading.Tasks
Imports System.Linq.Dynamic
Imports VelreRex.FuncionesDinamicas
Public Class ucRegistrosSalida

#Region "Propiedades"

    Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            ' The value comes from the pipe-separated OtrosParametros through Rutinas.Ttagi with
            ' the IDAP tag; without an "IDAP=" entry the fixed id "RegistrosSalida" is used.
            If OtrosParametros.Contains("IDAP=") Then Return Rutinas.Ttagi(OtrosParametros, "IDAP", "|") Else Return "RegistrosSalida"
        End Get
    End Property

#End Region

#Region "Variables"
    Private bd As COASVDEntities
    ''' <summary>
    ''' Nullable so that Nothing means "not yet computed"; EstableceDCPrincipal sets both flags
    ''' once, and ObtieneRegistrosSalidaAsync reads them with .Value, so it must run after that.
    ''' </summary>
    Dim SoloPendientes As Boolean?
    Private EsValidador As Boolean?
    ''' <summary>
    ''' Shared by every instance of this control and by the Shared query method; ObtienePermisos
    ''' overwrites it, and ObtieneRegistrosSalida fills it only while it is still Nothing.
    ''' </summary>
    Shared perm As tsWPF.Permisos
#End Region

    Public Sub New()
        InitializeComponent()
    End Sub

#Region "Sobreescribir"

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return ""
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "RegistroSalida"
        End Get
    End Property


    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
        ' And on two Boolean? values yields Nothing if either flag is unset, and If treats Nothing
        ' as False, so the actions appear only when both flags are True; ids 1 and 2 match the
        ' cases in ap_EjecutarAccion.
        If SoloPendientes And EsValidador Then
            Dim l As New List(Of Accion)
            l.Add(New Accion With {.idAccion = 1, .Descripcion = "VALIDAR REG. SALIDA SELECCIONADOS"})

            l.Add(New Accion With {.idAccion = 2, .Descripcion = "ASIGNAR TRÁMITE A REG. SALIDA  SELECCIONADOS"})

            ContenedorAplicacion.cbAcciones.ItemsSource = l
            ContenedorAplicacion.beAcciones.EditValue = l.First.idAccion
        End If
    End Sub

    Public Overrides Sub EstableceTitulo()
        If SoloPendientes Then
            docpanel.Caption = "Registros Salida Pendientes"
        Else
            docpanel.Caption = "Registros Salida"
        End If
    End Sub

    Public Overrides Sub Cargado()
        If bdCOASVD.Utilidades.PermisoConfidenciales Then gcConfidencial.Visible = True
        ' Only validators in pending mode get the checkbox column for multi-selection; everyone
        ' else is limited to single selection, and the date filters are shown only outside pending
        ' mode.
        If SoloPendientes Then
            If EsValidador Then
                tv.ShowCheckBoxSelectorColumn = True
            Else
                tv.ShowCheckBoxSelectorColumn = False
                gc.DeshabilitaSeleccionMultiple()
            End If
            FiltrosAvanzados.Visibility = Visibility.Collapsed
        Else
            FiltrosAvanzados.Visibility = Visibility.Visible
            tv.ShowCheckBoxSelectorColumn = False
            gc.DeshabilitaSeleccionMultiple()
        End If
        ContenedorAplicacion.btNuevo.IsVisible = True
        ContenedorAplicacion.btGuardar.IsVisible = False
        ContenedorAplicacion.siEstado.IsVisible = False
    End Sub

    Private Sub Nuevo() Handles Me.BotonNuevoPulsado
        Dim uc As New ucRegistroSalida
        Dim dw As dxwInicio = Window.GetWindow(Me)
        ' Nothing sits in the argument where ap_Enlazar passes the record id, so the detail
        ' control opens empty; the host window is assumed to be a dxwInicio.
        AbrirUcCL(uc, dw.grupodoc, Nothing, Comun.dcfg, Comun.dcn, 0, bdCOASVD.Utilidades.dsc, Comun.OtrosParametros, Nothing, True)
    End Sub


    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        Try
            ' Pending mode is on when the OPAR tag contains SOLOPENDIENTES in any letter case.
            If Not SoloPendientes.HasValue Then SoloPendientes = Rutinas.Ttagi(OtrosParametros, "OPAR", "|").ToUpper.Contains("SOLOPENDIENTES")
            ' A validator is a person with an active FirmantesRegistro row (no FechaBaja); with no
            ' idPersona the flag is False. bd must already be set by ObtieneBD.
            If Not EsValidador.HasValue Then EsValidador = If(bdCOASVD.Utilidades.idPersona.HasValue, bd.FirmantesRegistro.Any(Function(x) x.idPersona = bdCOASVD.Utilidades.idPersona.Value And x.FechaBaja Is Nothing), False)

            If Not SoloPendientes Then
                ' Outside pending mode the filter defaults to the last 15 days.
                teFechaInicio.EditValue = DateTime.Now.AddDays(-15)
                teFechaFin.EditValue = DateTime.Now

                ' And binds tighter than Or, so this reads (Background And grid already filled) Or
                ' Refrescar; a first foreground display with Refrescar False leaves the grid empty
                ' until Buscar is pressed.
                If Background And gc.ItemsSource IsNot Nothing Or Refrescar Then
                    ObtieneRegistrosSalidaAsync(Background)
                End If
            Else
                ObtieneRegistrosSalidaAsync(Background)
            End If
            Return tsWPF.Comun.EstadosAplicacion.ListaRegistros
        Catch ex As Exception
            ' The exception is rewrapped with the same message and the original as inner
            ' exception.
            Throw New Exception(ex.Message, ex)
        End Try
    End Function

    Public Overrides Function ObtieneBD() As Object
        Me.bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Stored in the shared field so that later queries reuse these AP.REGISTROSALIDA
        ' permissions.
        perm = bdCOASVD.permisos.ObtienePermisos(bd, "AP.REGISTROSALIDA", bdCOASVD.Utilidades.idUsuario)
        perm.Eliminar = False 'Solo posible por MNT.REGISTROSSALIDA intencioada y podra borrar cualquier registro

        Return perm
    End Function


    ''' <summary>
    ''' Shared and parameter-driven so it can run inside Task.Run. A foreground failure is rethrown
    ''' at once, while a background one is retried: stop_ counts failures, and the fourth raises
    ''' stop_ to 4 and is rethrown, so up to four attempts are made.
    ''' </summary>
    Friend Shared Function ObtieneRegistrosSalida(ByVal bd As COASVDEntities, ByRef Background As Boolean, ByVal SoloPendientes As Boolean,
                                           ByVal EsValidador As Boolean, ByVal FechaInicio As Date?, _
                                            ByVal FechaFin As Date?, ByVal TextoBusqueda As String) As List(Of RegistroSalida)
        Dim ListaRegistrosSalida As List(Of RegistroSalida) = Nothing
        Dim q As IQueryable(Of RegistroSalida) = Nothing
        Dim stop_ As Integer = 0
        Do
            Try
                q = bd.RegistroSalida.Include("Correos").AsQueryable

                If perm Is Nothing Then perm = bdCOASVD.permisos.ObtienePermisos(bd, "AP.REGISTROSALIDA", bdCOASVD.Utilidades.idUsuario)
                ' Users with Otros see every department; all other users are limited to the
                ' departments in lp.
                If perm.Otros Then
                    If SoloPendientes Then
                        If EsValidador Then
                            ' Pending for the current validator means prepared, not yet finally
                            ' validated, and still holding an unsigned ValidadoresRegistroSalida
                            ' row for this person; the oldest preparation comes first.
                            q = q.Where(Function(x) x.FechaPreparacion IsNot Nothing And x.FechaValidacion Is Nothing And x.ValidadoresRegistroSalida.Any(Function(v) v.FechaValidacion Is Nothing And v.FirmantesRegistro.idPersona = bdCOASVD.Utilidades.idPersona)).OrderBy(Function(x) x.FechaPreparacion)
                        Else
                            q = q.Where(Function(x) x.FechaValidacion Is Nothing).OrderBy(Function(x) x.FechaPreparacion)
                        End If
                    Else
                        ' Rows without FechaRegistro fall back to FechaCreacion for the date test.
                        If FechaInicio.HasValue Then q = q.Where(Function(x) x.FechaRegistro >= FechaInicio OrElse (x.FechaRegistro Is Nothing AndAlso x.FechaCreacion >= FechaInicio))
                        If FechaFin.HasValue Then
                            ' Example: a FechaFin of 10 March 17:30 gives an exclusive bound of 11
                            ' March 00:00, so the whole of 10 March is included whatever the time.
                            Dim FechaFinExclusiva As Date = FechaFin.Value.Date.AddDays(1)
                            q = q.Where(Function(x) x.FechaRegistro < FechaFinExclusiva OrElse (x.FechaRegistro Is Nothing AndAlso x.FechaCreacion < FechaFinExclusiva))
                        End If
                    End If
                Else 'Si no es otros sólo puede ver los de sus departamentos
                    ' Materialized as a list so the query can test department membership with
                    ' Contains; if it is empty, the department-restricted views return no rows.
                    Dim lp As List(Of Integer) = (From x In bd.PersonasDepartamento
                                                  Where x.idPersona = bdCOASVD.Utilidades.dsc.idUsuario AndAlso x.idDepartamento.HasValue
                                                  Select x.idDepartamento.Value).ToList
                    If SoloPendientes Then
                        If EsValidador Then
                            q = q.Where(Function(x) x.FechaPreparacion IsNot Nothing And x.FechaValidacion Is Nothing And x.ValidadoresRegistroSalida.Any(Function(v) v.FechaValidacion Is Nothing And v.FirmantesRegistro.idPersona = bdCOASVD.Utilidades.idPersona)).OrderBy(Function(x) x.FechaPreparacion)
                        Else
                            q = q.Where(Function(x) x.FechaValidacion Is Nothing AndAlso lp.Contains(x.idDepartamento)).OrderBy(Function(x) x.FechaPreparacion)
                        End If
                    Else
                        q = q.Where(Function(x) lp.Contains(x.idDepartamento)).OrderByDescending(Function(x) x.NumeroRegistro)
                        ' In this branch each date filter repeats the department test and the
                        ' ordering, compares against FechaRegistro only, and treats FechaFin
                        ' inclusively as the raw value.
                        If FechaInicio.HasValue Then q = q.Where(Function(x) x.FechaRegistro >= FechaInicio AndAlso lp.Contains(x.idDepartamento)).OrderByDescending(Function(x) x.NumeroRegistro)
                        If FechaFin.HasValue Then q = q.Where(Function(x) x.FechaRegistro <= FechaFin AndAlso lp.Contains(x.idDepartamento)).OrderByDescending(Function(x) x.NumeroRegistro)

                    End If
                End If

                ' The same PermisoConfidenciales flag that reveals the gcConfidencial column in
                ' Cargado decides here whether confidential rows are dropped.
                If Not bdCOASVD.Utilidades.PermisoConfidenciales Then q = q.Where(Function(x) x.Confidencial = False)
                Dim keywords() As Object = Nothing
                If TextoBusqueda <> "" Then
                    Dim fieldnames() As String = {"NumeroRegistro", "Contenido", "Colegiados.Apellidos", "Colegiados.Nombre", "Colegiados.NumeroColegiado", "Entidades.RazonSocial"}
                    ' GeneraExpresionBusqueda builds a System.Linq.Dynamic condition over the
                    ' listed field paths, joined with "and"; keywords is passed so it can receive
                    ' the parameter values that the Where below consumes.
                    Dim fc As String = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, Nothing, Nothing, fieldnames, Nothing, keywords, Nothing, "and")
                    q = q.Where(fc, keywords)
                End If


                ' Colegiados and Entidades are eager-loaded alongside Correos, and ToList runs the
                ' query; a non-Nothing result ends the retry loop.
                ListaRegistrosSalida = q.Include(Function(x) x.Colegiados).Include(Function(x) x.Entidades).ToList
            Catch ex As Exception
                If Not Background Then Throw New Exception(ex.Message, ex)
                stop_ += 1
                If stop_ > 3 Then Throw New Exception(ex.Message, ex)
            End Try
        Loop Until stop_ > 3 Or ListaRegistrosSalida IsNot Nothing
        Return ListaRegistrosSalida
    End Function

#End Region

#Region "Eventos"


    Private Sub ap_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        Dim rs As RegistroSalida = gc.CurrentItem
        ' The verdocumento column shows the record's document without opening it; any other linked
        ' cell opens the detail control for the current row's id.
        Select Case Celda.Column.FieldName.ToLower
            Case "verdocumento"
                ucRegistroSalida.VisualizaDocumento(bd, rs)
                Exit Sub
            Case Else
        End Select
        Dim uc As New ucRegistroSalida
        Dim dw As dxwInicio = Window.GetWindow(Me)
        AbrirUcCL(uc, dw.grupodoc, Nothing, Comun.dcfg, Comun.dcn, 0, bdCOASVD.Utilidades.dsc, Comun.OtrosParametros, rs.idRegistroSalida, True)
    End Sub

#End Region

    Private Sub ap_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion
        Select Case idAccion
            Case 1
                ' Action 1 validates, for the current person, every selected row.
                Dim Lista As List(Of RegistroSalida) = gc.SelectedItems.Cast(Of RegistroSalida).ToList
                If Lista.Count > 0 Then
                    If DevExpress.Xpf.Core.DXMessageBox.Show("Esta opción no se podrá deshacer ¿Está seguro de validar los registros seleccionados?", "Atención", MessageBoxButton.YesNo) = System.Windows.MessageBoxResult.Yes Then
                        For Each _r As RegistroSalida In Lista
                            ' First throws if a row has no validator entry for this person; the
                            ' pending-validator query only returns rows that have one.
                            Dim vr As ValidadoresRegistroSalida = _
                                _r.ValidadoresRegistroSalida.First(Function(x) x.FirmantesRegistro.idPersona = bdCOASVD.Utilidades.idPersona)

                            ' The timestamp comes from the database server through AhoraSqlServer
                            ' rather than from the local clock.
                            vr.FechaValidacion = bdCOASVD.Utilidades.AhoraSqlServer(bd)
                            vr.ip = bd.ip
                        Next

                        ' A single SaveChanges commits all the rows together, and the refresh then
                        ' drops the validated rows from the pending list.
                        bd.SaveChanges()
                        RefrescaUC(False, False)
                    End If
                Else
                    DXMessageBox.Show("Seleccione antes los registros que quiere validar", "Atención")
                End If
            Case 2
                ' Action 2 needs a selection and refuses if any selected row already has an
                ' idTramite, so existing assignments are never overwritten.
                If Me.gc.ElementosSeleccionados Is Nothing OrElse Me.gc.ElementosSeleccionados.Count = 0 Then
                    DXMessageBox.Show("Antes seleccione los registros de entrada a los que asignar un trámite.", "Atención")
                    Exit Sub
                End If
                Dim Lista As List(Of RegistroSalida) = gc.SelectedItems.Cast(Of RegistroSalida).ToList
                If Lista.Any(Function(x) x.idTramite IsNot Nothing) Then
                    DXMessageBox.Show("Ya Existen algunos registros de entrada asignados a un trámite.", "Atención")
                    Exit Sub
                End If
                ' The dialog receives the same context, so the Tramite it returns belongs to bd;
                ' ShowDialog returns Boolean?, and Nothing counts as not accepted.
                Dim w As New dxwTramites(bd)

                If w.ShowDialog Then
                    For Each rs As RegistroSalida In Lista
                        rs.idTramite = w.Tramite.idTramite
                    Next

                    bd.SaveChanges()
                    DXMessageBox.Show("Se han asignado " & Lista.Count.ToString & " al trámite nº " & w.Tramite.idTramite.ToString)
                End If
        End Select


    End Sub

    Private Sub btBuscar_Click(sender As Object, e As RoutedEventArgs) Handles btBuscar.Click
        ObtieneRegistrosSalidaAsync(False)
    End Sub

    ''' <summary>
    ''' In background mode the container is disabled and the query runs on the thread pool with the
    ''' same bd. Otherwise it runs on the UI thread behind a splash screen. Either way the result
    ''' becomes both the grid source and the DataContext.
    ''' </summary>
    Public Async Sub ObtieneRegistrosSalidaAsync(ByVal Background As Boolean)
        Try
            Dim FechaInicio As Date? = Nothing
            Dim FechaFin As Date? = Nothing
            Dim TextoBusqueda As String = teBusqueda.Text.Trim
            Dim RegistrosSalida As New List(Of RegistroSalida)

            ' EditValue is converted to Date? only when the editor has a value, so an empty editor
            ' means no bound on that side.
            If teFechaInicio.EditValue IsNot Nothing Then FechaInicio = teFechaInicio.EditValue
            If teFechaFin.EditValue IsNot Nothing Then FechaFin = teFechaFin.EditValue
            If Background Then
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub() RegistrosSalida = ObtieneRegistrosSalida(bd, Background, SoloPendientes.Value, EsValidador.Value, FechaInicio, FechaFin, TextoBusqueda))
            Else
                If Not DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Show(Of SplashScreenJalberen)(startupLocation:=System.Windows.WindowStartupLocation.CenterScreen)
                DevExpress.Xpf.Core.DXSplashScreen.SetState("Buscando Registros de Salida ...")
                RegistrosSalida = ObtieneRegistrosSalida(bd, Background, SoloPendientes.Value, EsValidador.Value, FechaInicio, FechaFin, TextoBusqueda)
            End If
            gc.ItemsSource = RegistrosSalida
            DataContext = RegistrosSalida
        Catch ex As Exception
            Dim ee = ex
            ' The splash is closed before the error box is shown, and errors from either mode end
            ' here instead of propagating out of the Async Sub.
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
            DevExpress.Xpf.Core.DXMessageBox.Show(ee.Message, "Error")
        Finally
            ' Re-enables the container on every path, including the foreground path that never
            ' disabled it.
            ContenedorAplicacion.IsEnabled = True
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
        End Try
    End Sub

End Class
