' Edits one procedure record (tramite) in a WPF user control. The record can be new, loaded live
' by id, or rebuilt read-only from XML snapshots stored in log rows. ObtieneBD creates the shared
' context `bd`; EstableceDCPrincipal then builds or loads the entity `ra` on it, fills the combos
' and action menu, and binds the grids through RefrescaRegistros, which rebuilds the linked entry,
' exit and internal-communication rows and their attachments from `ra`'s collections. Cell clicks
' in the grids open the linked records, or download their PDFs over FTP to a temporary folder and
' open them. The action menu attaches new or existing registers. Before a save, the state and
' closing date are reconciled and per-department "seen" marks are written; after a save, the ids
' are reset so later reloads fetch the stored procedure.
Imports System.Data.Entity
Imports tsl5
Imports tsl5.Extensiones
Imports bdCOASVD
Imports System.ComponentModel
Imports System.Data.Entity.Validation
Imports tsWPF
Imports ComunSolderel
Imports tsFluentFTP
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports FluentFTP
Imports PKICOAS
Imports ZipForge
Imports BBDDServidor
Imports VelreRex.FuncionesDinamicas
Imports DevExpress.Xpf.Grid.TreeList
Imports VelreRex.Comun


Public Class ucTramite
    Inherits tsUserControl
    ''' <summary>
    ''' Id of the procedure to load. When this and _idLog are both Nothing, EstableceDCPrincipal
    ''' builds a new record instead.
    ''' </summary>
    Dim _idTramite As Integer?
    ''' <summary>
    ''' Entry register to attach when a new procedure is created; DespuesGuardar clears it so a
    ''' reload does not attach it again.
    ''' </summary>
    Dim _idRegistroEntrada As Integer?
    ''' <summary>
    ''' Exit register to attach when a new procedure is created; DespuesGuardar clears it just like
    ''' the entry register id.
    ''' </summary>
    Dim _idRegistroSalida As Integer?
    ''' <summary>
    ''' Log row whose XML snapshot is displayed instead of the live row. When set, it takes
    ''' precedence over _idTramite and over FuerzaNuevo, and it adds an "R.C." suffix to the window
    ''' identifier and the panel title.
    ''' </summary>
    Dim _idLog As Integer?
    ''' <summary>
    ''' Entity being edited, also used as DataContext. Only EstableceDCPrincipal assigns it, so
    ''' every other member that reads it depends on that call having run first.
    ''' </summary>
    Dim ra As tramites
    ''' <summary>
    ''' Context returned by ObtieneBD. Every query, lookup and attachment in this control goes
    ''' through it, so the links added to or removed from `ra` are tracked and saved together.
    ''' </summary>
    Dim bd As COASVDEntities

    ''' <summary>
    ''' Key for this window, e.g. procedure 57 opened from log 12 gives "tramite.57 R.C.:12".
    ''' Outside the Nuevo state it casts DataContext, so it needs the data context to be set
    ''' already.
    ''' </summary>
    Public Overrides ReadOnly Property idRegistroAplicacionActual() As String
        Get
            If Estado = tsWPF.Comun.EstadosAplicacion.Nuevo Then
                Return "tramite.Nuevo"
            Else
                If _idLog IsNot Nothing Then
                    Return "tramite." & CType(DataContext, tramites).idTramite.ToString() & " R.C.:" & _idLog.ToString()
                Else
                    Return "tramite." & CType(DataContext, tramites).idTramite.ToString()
                End If

            End If
        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro() As String
        Get
            Return "Trámite"
        End Get
    End Property
    Public Overrides ReadOnly Property NombreTablaBase() As String
        Get
            Return "tramites"
        End Get
    End Property
    ''' <summary>
    ''' Only the Modificado state shows the id; every other state is titled "Trámite Nuevo". For
    ''' example, procedure 57 from log 12 gets the caption "Trámite 57 RC: 12".
    ''' </summary>
    Public Overrides Sub EstableceTitulo()
        If Estado = tsWPF.Comun.EstadosAplicacion.Modificado Then
            If _idLog IsNot Nothing Then
                Me.docpanel.Caption = "Trámite " & ra.idTramite & " RC: " & _idLog.ToString()
                Me.docpanel.Tag = "Trámite RC." & ra.idTramite & "RC: " & _idLog.ToString()

            Else
                Me.docpanel.Caption = "Trámite " & ra.idTramite.ToString()
                Me.docpanel.Tag = "Trámite RC." & ra.idTramite.ToString()
            End If

        Else
            Me.docpanel.Caption = "Trámite Nuevo"
            Me.docpanel.Tag = "Tramite.Nuevo"
        End If

    End Sub
    Public Overrides Sub Cargado()
        ' Sets ucTramites as the search control type for this window.
        Tipo_ucControlBusqueda = GetType(ucTramites)
    End Sub
    ''' <summary>
    ''' All ids are optional and are only stored here; nothing is loaded until EstableceDCPrincipal
    ''' runs.
    ''' </summary>
    Sub New(Optional ByVal idTramite As Integer? = Nothing, Optional ByVal idRegistroEntrada As Integer? = Nothing, Optional ByVal idRegistroSalida As Integer? = Nothing, Optional ByVal idLog As Integer? = Nothing)
        MyBase.New()
        _idTramite = idTramite
        _idRegistroEntrada = idRegistroEntrada
        _idRegistroSalida = idRegistroSalida
        _idLog = idLog
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' After a save, the saved id becomes the source for reloads and the register ids are dropped,
    ''' so the next EstableceDCPrincipal loads the stored row instead of creating a new one. The log
    ''' grid is queried again because a new procedure only gets its idTramite when it is saved.
    ''' </summary>
    Private Sub ucTramite_DespuesGuardar(ByVal sender As Object, ByVal e As ItemClickEventArgs, ByVal OpcionGuardado As Integer) Handles Me.DespuesGuardar
        _idTramite = ra.idTramite
        _idRegistroEntrada = Nothing
        _idRegistroSalida = Nothing
        ' The grid receives the query itself rather than a list, so the rows are read through `bd`
        ' when the grid enumerates them.
        gcLogs.ItemsSource = (From x In bd.Logs Where x.idRelacionado = ra.idTramite And x.Aplicacion = "TRAMITES")
    End Sub

    ''' <summary>
    ''' Returns Nuevo when it builds a fresh entity and Modificado when it loads a row or a
    ''' snapshot. Any failure is rethrown wrapped, with the same message.
    ''' </summary>
    Overrides Function EstableceDCPrincipal(Optional ByVal Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional ByVal Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        Dim ea As tsWPF.Comun.EstadosAplicacion
        Try
            ' A new record is built only without a log id, and then either when forced or when
            ' there is no procedure id.
            If _idLog Is Nothing AndAlso (FuerzaNuevo OrElse _idTramite Is Nothing) Then
                ea = tsWPF.Comun.EstadosAplicacion.Nuevo
                ra = New tramites
                ra.FechaApertura = Now
                'por defecto
                ra.Estado = tramites.EstadoTramiteEnum.Abierto
                ra.Tipo = tramites.TipoTramiteEnum.Ordinario
                'Si tenemos idRegistroEntrada lo adjuntamos
                If _idRegistroEntrada Is Nothing = False Then
                    ra.Estado = tramites.EstadoTramiteEnum.Registrado
                    Dim reg = bd.RegistroEntrada.First(Function(x) x.idRegistroEntrada = _idRegistroEntrada)
                    ra.RegistroEntrada.Add(reg)
                    'Podría llegar un trámite de tipo reposición
                    ra.Tipo = reg.Tipo
                    ra.Descripcion = reg.Contenido
                End If
                'Si tenemos idRegistroSalida lo adjuntamos
                If _idRegistroSalida Is Nothing = False Then
                    Dim reg = bd.RegistroSalida.First(Function(x) x.idRegistroSalida = _idRegistroSalida)

                    ra.RegistroSalida.Add(reg)
                    ra.Tipo = tramites.TipoTramiteEnum.REPOSICION
                    ra.Descripcion = reg.Contenido
                End If
            Else
                ea = tsWPF.Comun.EstadosAplicacion.Modificado
                ' Snapshot mode: the log XML is deserialized into a tramites object. Its exit,
                ' entry and internal-communication lists are kept in further log rows whose
                ' idRelacionado is this log's id, told apart by Aplicacion. Each list is added
                ' only when its row exists.
                If _idLog IsNot Nothing Then
                    Try
                        Dim btu = bd.Logs.First(Function(x) x.idLog = _idLog)
                        ra = CType(deserializar(btu.LogXML, GetType(tramites)), tramites)
                        Dim btuRsXML = bd.Logs.FirstOrDefault(Function(x) x.idRelacionado = btu.idLog AndAlso x.Aplicacion = "REGISTROSALIDA")
                        If btuRsXML IsNot Nothing Then
                            Dim listaRS As List(Of RegistroSalida) = CType(deserializar(btuRsXML.LogXML, GetType(List(Of RegistroSalida))), List(Of RegistroSalida))
                            For Each rs In listaRS
                                ra.RegistroSalida.Add(rs)
                            Next
                        End If
                        Dim btuReXML = bd.Logs.FirstOrDefault(Function(x) x.idRelacionado = btu.idLog AndAlso x.Aplicacion = "REGISTROENTRADA")
                        If btuReXML IsNot Nothing Then
                            Dim listaRE As List(Of RegistroEntrada) = CType(deserializar(btuReXML.LogXML, GetType(List(Of RegistroEntrada))), List(Of RegistroEntrada))
                            For Each re In listaRE
                                ra.RegistroEntrada.Add(re)
                            Next
                        End If
                        Dim btuCIXML = bd.Logs.FirstOrDefault(Function(x) x.idRelacionado = btu.idLog AndAlso x.Aplicacion = "COMUNICACIONESINTERNAS")
                        If btuCIXML IsNot Nothing Then
                            Dim listaCI As List(Of comunicacionesinternas) = CType(deserializar(btuCIXML.LogXML, GetType(List(Of comunicacionesinternas))), List(Of comunicacionesinternas))
                            For Each ci In listaCI
                                ra.comunicacionesinternas.Add(ci)
                            Next
                        End If
                    Catch ex As Exception
                        Throw New Exception("No ha sido posible mostrar el registro del cambio.")
                    End Try

                Else
                    ' Live mode: First throws when no procedure has this id.
                    ra = (From r In bd.tramites Select r).Where(Function(r) r.idTramite = _idTramite).First

                    Dim aux As New List(Of tramites)
                    aux.Add(ra)
                End If
            End If
            ' Builds the grid lists from `ra`, so it must come after `ra` is assigned on every
            ' path.
            RefrescaRegistros()

            ' Runs only while the combo is still empty, so reloads of the same control do not
            ' rebuild the lists or reset the chosen action. DENUNCIA and ESTUDIOPREVIO are left
            ' out of the type list.
            If cbTipo.ItemsSource Is Nothing Then
                Dim tipos = (DescripcionValor.EnumADescripcionValor(GetType(tramites.TipoTramiteEnum)).Where(Function(x) x.Valor <> tramites.TipoTramiteEnum.DENUNCIA AndAlso x.Valor <> tramites.TipoTramiteEnum.ESTUDIOPREVIO).ToList)
                cbTipo.ItemsSource = tipos
                Dim estados = DescripcionValor.EnumADescripcionValor(GetType(tramites.EstadoTramiteEnum))
                ' State values above 99 are collected and passed to EnumADescripcionValor along
                ' with the enum type.
                Dim estadosSalida = (From x In estados Where x.Valor > 99).Select(Function(x) x.Valor).ToList
                cbEstado.ItemsSource = DescripcionValor.EnumADescripcionValor(GetType(tramites.EstadoTramiteEnum), estadosSalida).ToList
                ' These idAccion values are the Case numbers handled in ucTramite_EjecutarAccion;
                ' the first one is preselected.
                Dim acciones As New List(Of Accion)
                acciones.Add(New Accion With {.idAccion = 1, .Descripcion = "ADJUNTAR NUEVO REGISTRO DE SALIDA AL TRÁMITE"})
                acciones.Add(New Accion With {.idAccion = 2, .Descripcion = "ADJUNTAR NUEVA COMUNICACIÓN INTERNA AL TRÁMITE"})
                acciones.Add(New Accion With {.idAccion = 3, .Descripcion = "ADJUNTAR NUEVO REGISTRO DE ENTRADA AL TRÁMITE"})
                acciones.Add(New Accion With {.idAccion = 4, .Descripcion = "ADJUNTAR REGISTROS EXISTENTES DE SALIDA AL TRÁMITE"})
                acciones.Add(New Accion With {.idAccion = 5, .Descripcion = "ADJUNTAR REGISTROS EXISTENTES DE ENTRADA AL TRÁMITE"})
                ContenedorAplicacion.cbAcciones.ItemsSource = acciones
                ContenedorAplicacion.beAcciones.EditValue = acciones.First.idAccion
            End If
            ' Lists the log rows of application "TRAMITES" whose idRelacionado is this procedure's
            ' id.
            gcLogs.ItemsSource = (From x In bd.Logs Where x.idRelacionado = ra.idTramite And x.Aplicacion = "TRAMITES")
            ' DataContext is set last, so the bindings only see the fully built entity.
            Me.DataContext = ra
            Return ea
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Must run before EstableceDCPrincipal and ObtienePermisos, since both read `bd`. OtrosDatos
    ''' gets the same pipe-separated application names that the snapshot log rows use.
    ''' </summary>
    Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(True, Me, Nothing)
        bd.OtrosDatos = "REGISTROSALIDA|REGISTROENTRADA"
        Return bd
    End Function
    Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Permissions are read under the key "AP.REGISTROENTRADA" for the current user.
        Dim perm As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.REGISTROENTRADA", bdCOASVD.Utilidades.idUsuario)
        Return perm
    End Function

    ''' <summary>
    ''' Handles clicks on link cells, selected by the lower-cased field name. Any exception is
    ''' logged and shown rather than rethrown, so a failed click leaves the editor as it was.
    ''' </summary>
    Private Sub ucTramite_Enlazar(ByVal Celda As EditGridCellData, ByVal Defecto As Boolean) Handles Me.Enlazar
        Try
            Select Case Celda.Column.FieldName.ToLower
                Case "numeroregistro"
                    Dim idRegistro As Integer
                    Dim Tipo As String
                    ' The same column exists in both grids. The view name picks which grid's
                    ' current row supplies the register id and type.
                    If Celda.View.Name.ToLower = "tvficheros" Then
                        Dim reg = CType(gcFicheros.CurrentItem, tramites.ArchivoAdjuntoES)
                        idRegistro = reg.idRegistro
                        Tipo = reg.TipoES
                    Else
                        Dim reg = CType(gcRegistros.CurrentItem, tramites.RegistroES)
                        idRegistro = reg.idRegistro
                        Tipo = reg.Tipo
                    End If
                    ' Type strings must match exactly, accent included; any other type does
                    ' nothing.
                    Select Case Tipo
                        Case "ENTRADA"
                            Dim apcont = New ucRegistroEnt(idRegistro, Nothing, Nothing)
                            AbrirApEnPestaña(apcont, OtrosParametros)
                        Case "SALIDA"
                            Dim apcont = New ucRegistroSalida()
                            ' Exit registers open through FuncionesDinamicas in the host window's
                            ' document group, which requires the host window to be a dxwInicio.
                            Dim dxwi As dxwInicio = CType(System.Windows.Window.GetWindow(Me), dxwInicio)
                            FuncionesDinamicas.AbrirUcCL(apcont, dxwi.grupodoc, Nothing, dcfg, dcn, 0, dsc, Comun.OtrosParametros, idRegistro, True)
                        Case "COMUNICACIÓN INTERNA"
                            Dim apcont = New ucComunicacionInterna(idRegistro, Nothing, Nothing)
                            AbrirApEnPestaña(apcont, OtrosParametros)
                    End Select
                Case "idlog"
                    Dim log = CType(gcLogs.CurrentItem, Logs)
                    Dim idLog As Integer = log.idLog
                    ' Opens another ucTramite for the chosen log row, which therefore loads that
                    ' snapshot.
                    Dim apcont = New ucTramite(Nothing, Nothing, Nothing, idLog)
                    AbrirApEnPestaña(apcont, "")
                Case "verdocumentooriginal"
                    Dim btv = CType(gcFicheros.CurrentItem, tramites.ArchivoAdjuntoES)
                    Select Case btv.TipoES
                        Case "ENTRADA"
                            Dim re As RegistroEntrada
                            ' Below Version 2, btv.id is the register id and the file follows the
                            ' register; from Version 2 it is the id of a separate attachment row.
                            If btv.Version < 2 Then
                                re = bd.RegistroEntrada.First(Function(x) x.idRegistroEntrada = btv.id)
                                VisualizaArchivoAdjuntoRE(re, True)
                            Else
                                Dim rf As archivosadjuntosre = bd.archivosadjuntosre.First(Function(x) x.idArchivo = btv.id)
                                ucRegistroEnt.VisualizaArchivoAdjunto(bd, rf, True)
                            End If
                        Case "SALIDA"
                            Dim rs As RegistroSalida = bd.RegistroSalida.First(Function(x) x.idRegistroSalida = btv.id)
                            ' Exit registers have no per-file attachments; the original PDF is
                            ' looked up by register id.
                            ucTramite.VisualizaDocumentoOriginalRS(bd, rs)
                        Case "COMUNICACIÓN INTERNA"
                            Dim rf As archivosadjuntosci = bd.archivosadjuntosci.First(Function(x) x.idArchivo = btv.id)
                            ucComunicacionInterna.VisualizaArchivoAdjunto(bd, rf)
                    End Select
                Case "verdocumentosellado"
                    Dim btv = CType(gcFicheros.CurrentItem, tramites.ArchivoAdjuntoES)
                    Select Case btv.TipoES
                        Case "ENTRADA"
                            Dim re As RegistroEntrada
                            ' Same lookups as the original view, but with Original False so the
                            ' stamped "_REGISTRADO" copy is downloaded.
                            If btv.Version < 2 Then
                                re = bd.RegistroEntrada.First(Function(x) x.idRegistroEntrada = btv.id)
                                VisualizaArchivoAdjuntoRE(re, False)
                            Else
                                Dim rf As archivosadjuntosre = bd.archivosadjuntosre.First(Function(x) x.idArchivo = btv.id)
                                ucRegistroEnt.VisualizaArchivoAdjunto(bd, rf, False)
                            End If
                        Case "SALIDA"
                            Dim rs As RegistroSalida = bd.RegistroSalida.First(Function(x) x.idRegistroSalida = btv.id)
                            ucTramite.VisualizaDocumentoRS(bd, rs)
                        Case "COMUNICACIÓN INTERNA"
                            Dim rf As archivosadjuntosci = bd.archivosadjuntosci.First(Function(x) x.idArchivo = btv.id)
                            ' Internal communications use the same viewer call for both columns.
                            ucComunicacionInterna.VisualizaArchivoAdjunto(bd, rf)
                    End Select
            End Select
        Catch ex As Exception

            ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")

        End Try
    End Sub


    ''' <summary>
    ''' Fills no messages, so saving goes ahead. It first repeats the state/closing-date rule of
    ''' CampoActualizado so that the saved pair stays consistent even when it was edited some other
    ''' way.
    ''' </summary>
    Private Sub ucTramite_AntesGuardar(ByVal sender As Object, ByVal e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, ByVal EliminacionManual As Integer) Handles Me.AntesGuardar
        Dim mensajes As New Hashtable
        Dim listaregistros = CType(gcRegistros.ItemsSource, List(Of tramites.RegistroES))

        If mensajes.Count = 0 Then
            'añadimos evento cierre
            If ra.FechaCierre IsNot Nothing Then
                ' With a closing date, any state below Cerrado other than Archivado is promoted to
                ' Cerrado; states at or above Cerrado are kept.
                If ra.Estado < tramites.EstadoTramiteEnum.Cerrado AndAlso ra.Estado <> tramites.EstadoTramiteEnum.Archivado Then
                    ra.Estado = tramites.EstadoTramiteEnum.Cerrado
                End If
            Else
                ' Without a closing date, a closed or archived procedure is reopened from its
                ' latest registers. Example: latest entry on day 10 and latest exit on day 5 gives
                ' Registrado; an exit on day 12 or no entry at all gives Abierto. If either date
                ' is Nothing the comparison is not True, so the result is Abierto.
                If ra.Estado >= tramites.EstadoTramiteEnum.Cerrado OrElse ra.Estado = tramites.EstadoTramiteEnum.Archivado Then
                    Dim reg = ra.RegistroEntrada.OrderByDescending(Function(x) x.FechaRegistro).FirstOrDefault
                    Dim res = ra.RegistroSalida.OrderByDescending(Function(x) x.FechaRegistro).FirstOrDefault
                    If reg IsNot Nothing AndAlso (res Is Nothing OrElse res.FechaRegistro < reg.FechaRegistro) Then
                        ra.Estado = tramites.EstadoTramiteEnum.Registrado
                    Else
                        ra.Estado = tramites.EstadoTramiteEnum.Abierto
                    End If
                End If
            End If

            ' Only rows whose seen flag was toggled are handled, and only destinatario rows of the
            ' user's departments (idDepartamentos). Checking keeps an existing date or stamps the
            ' current time; unchecking clears it. Rows of type SALIDA are never touched.
            Dim registros = listaregistros.Where(Function(x) x.VisualizadoCambiado).ToList
            For Each r In registros
                Select Case r.Tipo
                    Case "ENTRADA"
                        Dim ldr = bd.DestinatariosRegEnt.Where(Function(x) x.idRegistroEntrada = r.idRegistro AndAlso x.idDepartamento.HasValue AndAlso idDepartamentos.Contains(x.idDepartamento)).ToList
                        For Each dr In ldr
                            If r.Visualizado Then
                                If dr.FechaVistoDepartamento Is Nothing Then dr.FechaVistoDepartamento = Now
                            Else
                                dr.FechaVistoDepartamento = Nothing
                            End If
                        Next
                    Case "COMUNICACIÓN INTERNA"
                        Dim ldr = bd.destinatarioscomunicacioninterna.Where(Function(x) x.idComunicacion = r.idRegistro AndAlso x.idDepartamento.HasValue AndAlso idDepartamentos.Contains(x.idDepartamento)).ToList
                        For Each dr In ldr
                            If r.Visualizado Then
                                If dr.FechaVistoDepartamento Is Nothing Then dr.FechaVistoDepartamento = Now
                            Else
                                dr.FechaVistoDepartamento = Nothing
                            End If
                        Next
                End Select
            Next
            ' The stored state is read through a separate, short-lived context, because `bd`
            ' already holds the edited `ra`. A notification is generated only when the state
            ' differs, and a positive return is the number of comunicantes without a CIF who could
            ' not be notified.
            If Estado = tsWPF.Comun.EstadosAplicacion.Modificado Then
                Using bdaux = NuevoContextoCOASVD(False, Nothing, Nothing)
                Dim rAntes As bdCOASVD.tramites = bdaux.tramites.First(Function(x) x.idTramite = ra.idTramite)
                If ra.Estado <> rAntes.Estado Then
                    Dim numeronoti = notificaciones.GeneraNotificacionTramite(ra.idTramite, ra.Estado)
                    If numeronoti > 0 Then
                        DXMessageBox.Show("Atención, hay " & numeronoti.ToString & " comunicantes sin cif a los que no se les puede generar la notificación de cambio de estado.")
                    End If
                End If
                End Using
            End If
        Else
            MensajesError = mensajes
            Cancelar = True
        End If
    End Sub

    ''' <summary>
    ''' Runs the action chosen from the menu built in EstableceDCPrincipal. Errors are shown to the
    ''' user and not rethrown.
    ''' </summary>
    Private Sub ucTramite_EjecutarAccion(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByVal idAccion As Integer) Handles Me.EjecutarAccion
        Try
            Select Case idAccion
                Case 1
                    ' Actions 1 to 3 call Guardar first and stop when it returns True. The new
                    ' record is then opened with ra.idTramite so it links to this procedure, which
                    ' needs the saved id.
                    If Guardar(Nothing, Nothing, False, True, 0) Then Exit Sub
                    Dim apcont = New ucRegistroSalida(ra.idTramite)
                    Dim dxwi As dxwInicio = CType(System.Windows.Window.GetWindow(Me), dxwInicio)
                    FuncionesDinamicas.AbrirUcCL(apcont, dxwi.grupodoc, Nothing, dcfg, dcn, 0, dsc, Comun.OtrosParametros, Nothing, True)
                Case 2
                    If Guardar(Nothing, Nothing, False, True, 0) Then Exit Sub
                    Dim apcont = New ucComunicacionInterna(Nothing, Nothing, ra.idTramite)
                    AbrirApEnPestaña(apcont, "")
                Case 3
                    If Guardar(Nothing, Nothing, False, True, 0) Then Exit Sub
                    Dim apcont = New ucRegistroEnt(Nothing, Nothing, ra.idTramite)
                    AbrirApEnPestaña(apcont, "")
                Case 4
                    ' The dialog receives the ids already linked. The chosen registers are only
                    ' added to `ra` in memory and are stored with the next save.
                    Dim dxwrs As New dxwRegistrosSalida(bd, ra.RegistroSalida.Select(Function(x) x.idRegistroSalida).ToList)
                    If dxwrs.ShowDialog Then
                        For Each rs In dxwrs.RegistrosSeleccionados
                            ra.RegistroSalida.Add(rs)
                        Next
                        RefrescaRegistros()
                    End If
                Case 5
                    Dim dxwnt As New dxwRegistrosEntrada(bd, ra.RegistroEntrada.Select(Function(x) x.idRegistroEntrada).ToList)
                    If dxwnt.ShowDialog Then
                        For Each re In dxwnt.RegistrosSeleccionados
                            ra.RegistroEntrada.Add(re)
                        Next
                        RefrescaRegistros()
                    End If
            End Select
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Downloads an entry register file to a random temporary PDF name and opens it with the
    ''' default viewer. The current gcFicheros row must be the attachment being shown, because its
    ''' Version and id pick the path.
    ''' </summary>
    Friend Sub VisualizaArchivoAdjuntoRE(ByVal re As RegistroEntrada, ByVal Original As Boolean)
        Dim btv = CType(gcFicheros.CurrentItem, tramites.ArchivoAdjuntoES)

        Try
            Dim archivodestino As String = tsl5.Utilidades.ObtieneFicheroAleatorio(Comun.RutaTemporal, "pdf")

            Dim NombreArchivo As String = ""
            Dim sufijo As String = ""
            If Original Then
                sufijo = ""
            Else
                sufijo = "_REGISTRADO"
            End If
            Dim r As tsFluentFTP.ServidorFTP
            ' Old-style files: a numbered register with number "E1-15" resolves to
            ' "REGISTRO/ENTRADA/E1/E1-15.pdf", or "E1-15_REGISTRADO.pdf" for the stamped copy. An
            ' unnumbered register uses its id as the file name.
            If btv.Version < 2 Then
                If re.FechaRegistro IsNot Nothing Then
                    NombreArchivo = "REGISTRO/ENTRADA/" & re.NumeroRegistro.Split("-")(0) & "/" & re.NumeroRegistro & sufijo & ".pdf"
                Else
                    NombreArchivo = "REGISTRO/ENTRADA/" & re.idRegistroEntrada.ToString & sufijo & ".pdf"
                End If
            Else
                Dim rf As archivosadjuntosre = bd.archivosadjuntosre.First(Function(x) x.idArchivo = btv.id)
                sufijo = ""
                If Not Original Then
                    sufijo = "_REGISTRADO"
                End If
                ' From Version 2, the original keeps its own name inside a folder per register,
                ' e.g. "escrito.docx" becomes "REGISTRO/ENTRADA/E1/E1-15/escrito.docx", while the
                ' stamped copy stays a single PDF per register. An unnumbered register raises
                ' TSException.
                If re.FechaRegistro IsNot Nothing Then
                    If Original Then
                        NombreArchivo = "REGISTRO/ENTRADA/" & re.NumeroRegistro.Split("-")(0) & "/" & re.NumeroRegistro & "/" & IO.Path.GetFileNameWithoutExtension(rf.NombreArchivo) & sufijo & IO.Path.GetExtension(rf.NombreArchivo)
                    Else
                        NombreArchivo = "REGISTRO/ENTRADA/" & re.NumeroRegistro.Split("-")(0) & "/" & re.NumeroRegistro & sufijo & ".pdf"
                    End If
                Else
                    Throw New PKICOAS.TSException("Registro no numerado", "REGISTRO_ENTRADA.NO_NUMERADO", Nothing)
                End If


            End If
            r = ConfiguraFTPREGES(bd)
            DescargaFichero(archivodestino, NombreArchivo, r, Nothing, FtpVerify.None)
            Process.Start(archivodestino)
        Catch ex As PKICOAS.TSException
            DXMessageBox.Show(ex.Message, "Atención")

        Catch ex As Exception
            Comun.GeneraRegistroCorreoExcepcion(Nothing, ex, "ucRegistroEntrada", Nothing)
            DXMessageBox.Show(ex.Message, "Atención")

        End Try
    End Sub

    ''' <summary>
    ''' Shows an exit register's stamped PDF and refuses when no file hash has been recorded. For
    ''' "S1-8", the remote path is "REGISTRO/SALIDA/S1/S1-8_REGISTRADO.pdf" and the local name is
    ''' "S1S1-8_REGISTRADO.pdf" in RutaTemporal. A prepared but unregistered register uses its id on
    ''' both sides, and one that is neither registered nor prepared fails.
    ''' </summary>
    Friend Shared Sub VisualizaDocumentoRS(ByVal bd As COASVDEntities, ByVal ra As RegistroSalida)

        Try
            If ra.SHA256FicheroPendienteFirma.NothingAVacio = "" Then
                Throw New PKICOAS.TSException("Aún no se ha añadido ningún fichero al registro", "ERROR_SIMPLE.FICHERO_NO_AÑADIDO", Nothing)
            End If
            Dim destino As String
            Dim origen As String
            If ra.FechaRegistro IsNot Nothing Then
                destino = Comun.RutaTemporal & ra.NumeroRegistro.Split("-")(0) & ra.NumeroRegistro & "_REGISTRADO.pdf"
                origen = "REGISTRO/SALIDA/" & ra.NumeroRegistro.Split("-")(0) & "/" & ra.NumeroRegistro & "_REGISTRADO.pdf"
            Else
                If ra.FechaPreparacion IsNot Nothing Then
                    destino = Comun.RutaTemporal & ra.idRegistroSalida.ToString & ".pdf"
                    origen = "REGISTRO/SALIDA/" & ra.idRegistroSalida.ToString & ".pdf"
                Else
                    Throw New Exception("El registro aún no se ha preparado")
                End If
            End If
            ' The local name is fixed, so an older copy is deleted first. If the delete fails, the
            ' file is taken to be open in a viewer and the user is asked to close it.
            If IO.File.Exists(destino) Then
                Try
                    IO.File.Delete(destino)
                Catch ex As Exception
                    Throw New PKICOAS.TSException("El fichero que quiere visualizar ya está abierto. Ciérrelo e inténtelo de nuevo", "FICHERO_ABIERTO", Nothing)
                End Try

            End If
            Dim r As tsFluentFTP.ServidorFTP = ConfiguraFTPREGES(bd)
            DescargaFichero(destino, origen, r, Nothing, FtpVerify.None)
            Process.Start(destino)
        Catch ex As PKICOAS.TSException
            DXMessageBox.Show(ex.Message, "Atención")

        Catch ex As Exception
            Comun.GeneraRegistroCorreoExcepcion(Nothing, ex, "ucRegistroSalida", Nothing)
            DXMessageBox.Show(ex.Message, "Atención")

        End Try
    End Sub

    ''' <summary>
    ''' Shows the exit register's PDF without the "_REGISTRADO" suffix. The local file is always
    ''' named by register id and there is no hash check, unlike VisualizaDocumentoRS.
    ''' </summary>
    Friend Shared Sub VisualizaDocumentoOriginalRS(ByVal bd As COASVDEntities, ByVal ra As RegistroSalida)

        Try
            Dim destino As String = Comun.RutaTemporal & ra.idRegistroSalida.ToString & ".pdf"
            Dim origen As String
            If ra.FechaRegistro IsNot Nothing Then
                origen = "REGISTRO/SALIDA/" & ra.NumeroRegistro.Split("-")(0) & "/" & ra.NumeroRegistro & ".pdf"
            Else
                If ra.FechaPreparacion IsNot Nothing Then
                    origen = "REGISTRO/SALIDA/" & ra.idRegistroSalida.ToString & ".pdf"
                Else
                    Throw New Exception("El registro aún no se ha preparado")
                End If
            End If

            If IO.File.Exists(destino) Then
                Try
                    IO.File.Delete(destino)
                Catch ex As Exception
                    Throw New PKICOAS.TSException("El fichero que quiere visualizar ya está abierto. Ciérrelo e inténtelo de nuevo", "FICHERO_ABIERTO", Nothing)
                End Try

            End If
            Dim r As tsFluentFTP.ServidorFTP = ConfiguraFTPREGES(bd)
            DescargaFichero(destino, origen, r, Nothing, FtpVerify.None)
            Process.Start(destino)

        Catch ex As PKICOAS.TSException
            DXMessageBox.Show(ex.Message, "Atención")

        Catch ex As Exception
            Comun.GeneraRegistroCorreoExcepcion(Nothing, ex, "ucRegistroSalida", Nothing)
            DXMessageBox.Show(ex.Message, "Atención")

        End Try
    End Sub

    ''' <summary>
    ''' On entering Modificado, snapshot views call EstableceSoloLectura(False). Coming from Nuevo,
    ''' meaning right after the first save, the read-only fields are refreshed from the saved
    ''' entity.
    ''' </summary>
    Private Sub ucTramite_EstadoCambiado(ByVal EstadoAnterior As tsWPF.Comun.EstadosAplicacion, ByVal EstadoNuevo As tsWPF.Comun.EstadosAplicacion) Handles Me.EstadoCambiado
        Select Case EstadoNuevo
            Case tsWPF.Comun.EstadosAplicacion.Modificado
                If _idLog IsNot Nothing Then
                    EstableceSoloLectura(False)
                End If
                If EstadoAnterior = tsWPF.Comun.EstadosAplicacion.Nuevo Then
                    ra.RefrescaCamposSoloLectura()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' `sender.parent` is resolved late-bound to the layout item whose field name selects the rule.
    ''' Errors are shown and not rethrown.
    ''' </summary>
    Private Sub ucTramite_CampoActualizado(ByVal sender As Object, ByVal e As System.Windows.Data.DataTransferEventArgs) Handles Me.CampoActualizado
        Try
            Dim lim As tsLayoutItem = CType(sender.parent, tsLayoutItem)
            Select Case lim.PropiedadesTS.NombreCampo.ToLower
                ' Same closing-date rule that ucTramite_AntesGuardar applies at save time.
                Case "fechacierre"
                    If ra.FechaCierre IsNot Nothing Then
                        If ra.Estado < tramites.EstadoTramiteEnum.Cerrado AndAlso ra.Estado <> tramites.EstadoTramiteEnum.Archivado Then
                            ra.Estado = tramites.EstadoTramiteEnum.Cerrado
                        End If

                    Else
                        If ra.Estado >= tramites.EstadoTramiteEnum.Cerrado OrElse ra.Estado = tramites.EstadoTramiteEnum.Archivado Then
                            Dim reg = ra.RegistroEntrada.OrderByDescending(Function(x) x.FechaRegistro).FirstOrDefault
                            Dim res = ra.RegistroSalida.OrderByDescending(Function(x) x.FechaRegistro).FirstOrDefault
                            If reg IsNot Nothing AndAlso (res Is Nothing OrElse res.FechaRegistro < reg.FechaRegistro) Then
                                ra.Estado = tramites.EstadoTramiteEnum.Registrado
                            Else
                                ra.Estado = tramites.EstadoTramiteEnum.Abierto
                            End If
                        End If
                    End If
                Case "estado"
                    ' The closing date is stamped with the current time only when it is empty and
                    ' the new state is Archivado, Cerrado, REGISTROESPERA, Timeout or REPOSICION.
                    ' Any state outside that list clears the date and reopens the case.
                    If (Not (ra.Estado <> tramites.EstadoTramiteEnum.Archivado AndAlso ra.Estado <> tramites.EstadoTramiteEnum.Cerrado AndAlso ra.Estado <> tramites.EstadoTramiteEnum.REGISTROESPERA AndAlso ra.Estado <> tramites.EstadoTramiteEnum.Timeout) OrElse ra.Estado = tramites.EstadoTramiteEnum.REPOSICION) Then
                        If ra.FechaCierre Is Nothing Then ra.FechaCierre = Now
                    Else
                        ra.FechaCierre = Nothing
                    End If
            End Select
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error apcl_CampoActualizado")

        End Try
    End Sub
    ''' <summary>
    ''' No secondary data contexts; everything is bound in EstableceDCPrincipal and
    ''' RefrescaRegistros.
    ''' </summary>
    Overrides Sub EstableceDataContextSecundarios(Optional ByVal Background As Boolean = False)

    End Sub
    Private Sub gcRegistros_AntesEliminar(ByVal gc As tsGridControl, ByRef Cancelar As Boolean) Handles gcRegistros.AntesEliminar
        ' The grid's own delete is always cancelled, and the link is removed from the entity
        ' collection before the grid is rebuilt. SALIDA rows are looked up among the exit
        ' entries, and other types are left linked.
        Cancelar = True
        Dim registrosd = CType(gcRegistros.CurrentItem, tramites.RegistroES)
        If registrosd.Tipo = "ENTRADA" Then
            ra.RegistroEntrada.Remove(ra.RegistroEntrada.First(Function(x) x.idRegistroEntrada = registrosd.idRegistro))
        ElseIf registrosd.Tipo = "SALIDA" Then
            ra.RegistroSalida.Remove(ra.RegistroSalida.First(Function(x) x.idRegistroSalida = registrosd.idRegistro))
        End If
        RefrescaRegistros()
    End Sub

    ''' <summary>
    ''' Rebuilds the register and attachment lists from `ra`'s collections and rebinds both grids.
    ''' It must be called after any change to `ra`'s links, otherwise the grids keep showing the old
    ''' rows.
    ''' </summary>
    Private Sub RefrescaRegistros()
        Try
            ra.RefrescaCamposSoloLectura()
            ra.ReiniciaRegistrosESC()
            ra.ReiniciaArchivosAdjuntosES()
            ra.RellenaComunicantes(bd)
            ra.RellenaDestinatariosSOLDEREL(bd)
            gcRegistros.ItemsSource = ra.RegistrosESC
            gcFicheros.ItemsSource = ra.ArchivosAdjuntosESC
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub


    ''' <summary>
    ''' The seen checkbox is editable only on rows that belong to the current user.
    ''' </summary>
    Private Sub tvRegistros_ShowingEditor(sender As Object, e As ShowingEditorEventArgs) Handles tvRegistros.ShowingEditor
        Dim reg = CType(gcRegistros.GetRow(e.RowHandle), tramites.RegistroES)
        Select Case e.Column.FieldName.ToLower
            Case "visualizado"
                If reg.PerteneceAlUsuario = False Then
                    e.Cancel = True
                    e.Handled = True
                End If

        End Select
    End Sub

    ''' <summary>
    ''' VistoPor must start with a count followed by a space, e.g. "3 de 5" becomes "4 de 5" when
    ''' checked and "2 de 5" when unchecked. Only the count changes, and the rest after the first
    ''' space is kept.
    ''' </summary>
    Private Sub tvRegistros_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles tvRegistros.CellValueChanged
        Dim reg = CType(gcRegistros.CurrentItem, tramites.RegistroES)

        Select Case e.Column.FieldName.ToLower
            Case "visualizado"
                Dim l() As String = reg.VistoPor.Split(" ".ToCharArray(), 2)
                If reg.Visualizado Then
                    reg.VistoPor = (CInt(l(0)) + 1).ToString & " " & l(1)
                Else
                    reg.VistoPor = (CInt(l(0)) - 1).ToString & " " & l(1)
                End If

        End Select
    End Sub

End Class
