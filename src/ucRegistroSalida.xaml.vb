' Provides the editing screen for outgoing registry records (RegistroSalida) hosted by an ApCabLin
' header/line container, which calls the IApCabLin members and raises the events handled here.
' ObtieneContexto creates the shared context bd, ObtieneDataContext loads, creates or rebuilds
' from a log the record ra, and EstableceOrigenDatosAuxiliares reads ra to fill the lookup combos,
' so it depends on ra already being set. Before a save, apCL_AntesGuardar validates the record and
' syncs its validators and e-mail. After a save, apCL_DespuesGuardar asks for a PDF, stamps it,
' uploads the chosen file by FTP and stores the returned hash. Actions and field-change handlers
' view documents, annul a record through a new one, and copy defaults from the record type.
Imports System.Data.Entity
Imports System.Data.Objects.DataClasses
Imports System.Windows
Imports System.Windows.Documents
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Validation
Imports DevExpress.Xpf.Grid
Imports FluentFTP
Imports ComunSolderel.Comun
Imports ComunSolderel.WCFInterno
Imports PKICOAS
Imports tsl5
Imports tsl5.Extensiones
Imports tsl5.Utilidades
Imports tsWPF
Imports bdCOASVD.Utilidades
Imports System.Data.Objects.SqlClient.SqlFunctions
Imports DevExpress.Xpf.Scheduler

Imports DevExpress.Mvvm
Imports SelladoPdf
Imports IVisadoDigitalRemoto
Imports System.IO
Imports VelreRex.FuncionesDinamicas

Public Class ucRegistroSalida
    Implements IApCabLin


#Region "Variables"
    ''' <summary>
    ''' Context used by every query in the control. ObtieneContexto replaces it, and it is also
    ''' passed to the dialogs and to the shared viewing methods.
    ''' </summary>
    Private bd As bdCOASVD.COASVDEntities
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below attach once EstableceApCabLin assigns it.
    ''' Until then it is Nothing, which is why several UI handlers check it first.
    ''' </summary>
    Dim WithEvents apCL As ApCabLin
    ''' <summary>
    ''' When set, the control shows a stored snapshot from Logs instead of the live row.
    ''' apCL_Enlazar sets it on a new instance before opening it, and the Modificacion state then
    ''' makes the view read-only.
    ''' </summary>
    Friend idLog As Integer?
    ''' <summary>
    ''' Entity list loaded in EstableceOrigenDatosAuxiliares and reused by the entity search dialog,
    ''' so the combo and the dialog offer the same set.
    ''' </summary>
    Dim Ents As List(Of bdCOASVD.EntidadReducida)
    ''' <summary>
    ''' Record being edited. ObtieneDataContext sets it and most handlers read it; apCL_AntesGuardar
    ''' and some click handlers shadow it with a local taken from apCL.DataContext.
    ''' </summary>
    Dim ra As bdCOASVD.RegistroSalida
#End Region


#Region "variables a rellenar"
    ''' <summary>
    ''' Used only by the first new record built in ObtieneDataContext, then cleared there, so later
    ''' new records in the same control do not inherit the trámite.
    ''' </summary>
    Private _idTramite As Integer?
    ''' <summary>
    ''' Shared, so every instance of the control reads the permissions that the most recent
    ''' ObtienePermisos call loaded.
    ''' </summary>
    Shared perm As Permisos
#End Region

#Region "Constructores"
    ''' <summary>
    ''' Stores the trámite before InitializeComponent so ObtieneDataContext can prefill the
    ''' addressee of the first new record from it.
    ''' </summary>
    Sub New(idTramite As Integer?)

        _idTramite = idTramite
        InitializeComponent()
    End Sub


    Sub New()
        InitializeComponent()
    End Sub

#End Region

#Region "Cablin"

    Public ReadOnly Property Titulo As String Implements IApCabLin.Titulo
        Get
            Return "Registro de Salida"
        End Get
    End Property

    ''' <summary>
    ''' Key column and base table reported to the IApCabLin host; they must match the
    ''' idRegistroSalida property used elsewhere in this control.
    ''' </summary>
    Public ReadOnly Property CampoIndice As String Implements IApCabLin.CampoIndice
        Get
            Return "idRegistroSalida"
        End Get
    End Property

    Public ReadOnly Property NombreTablaBase As String Implements IApCabLin.NombreTablaBase
        Get
            Return "RegistroSalida"
        End Get
    End Property

    ''' <summary>
    ''' Assigning the WithEvents field is what wires every apCL_ handler in this control.
    ''' </summary>
    Public Sub EstableceApCabLin(ApCabLin As ApCabLin) Implements IApCabLin.EstableceApCabLin
        apCL = ApCabLin
    End Sub

    ''' <summary>
    ''' Handles a link on the idlog column of the logs grid. It opens another instance in history
    ''' mode for the selected log, passing the log id both as index value and inside the parameter
    ''' string. For example, log 57 gives "idap=LOG-57".
    ''' </summary>
    Private Sub apCL_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles apCL.Enlazar
        Select Case Celda.Column.FieldName.ToLower()
            Case "idlog"
                Dim log As bdCOASVD.Logs = gcLogs.CurrentItem
                Dim idLogSel = log.idLog
                Dim uc As New ucRegistroSalida
                uc.idLog = log.idLog
                ' The cast throws if the control is hosted in any window other than dxwInicio.
                Dim w = DirectCast(Window.GetWindow(Me), dxwInicio)
                AbrirUcCL(uc, w.grupodoc, Nothing, apCL.dcfg, apCL.dcn, 0, apCL.dsc, "idap=LOG-" & idLogSel.ToString, log.idLog, True)

        End Select
    End Sub

    ''' <summary>
    ''' Each call builds a new context and replaces bd, so entities loaded through an earlier
    ''' context are no longer tracked by bd.
    ''' </summary>
    Function ObtieneContexto(dcn As tsl5.Datos.DatosConexionCliente) As System.Data.Objects.ObjectContext Implements IApCabLin.ObtieneContexto
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(True, Nothing, Nothing)
        bd.OtrosDatos = "REGISTROSALIDA"

        Return bd
    End Function

    ''' <summary>
    ''' Permissions come from the "AP.TRAMITES" entry for the current user. Eliminar is then forced
    ''' to False, so the returned set never allows deletion whatever is stored.
    ''' </summary>
    Function ObtienePermisos() As Permisos Implements IApCabLin.ObtienePermisos
        perm = bdCOASVD.permisos.ObtienePermisos(bd, "AP.TRAMITES", apCL.dsc.idUsuario, _
                                                 "C:\jalberen.tfs\Clientes\ClienteEjemplo\VelreRex\registro\ucRegistroSalida.xaml.vb")

        perm.Eliminar = False
        Return perm
    End Function

    ''' <summary>
    ''' Builds the tab caption from the bound record. For example, history log 12 of a record with
    ''' no number and id 40 gives "Histórico nº 12 id: 40", while a live record numbered "A-15"
    ''' gives " A-15".
    ''' </summary>
    Function ObtieneTituloPestaña() As String Implements IApCabLin.ObtieneTituloPestaña
        Dim Registro As bdCOASVD.RegistroSalida = apCL.DataContext
        Dim cadHist As String = ""
        If idLog.HasValue Then
            cadHist = "Histórico nº " & idLog.ToString
        End If
        If Registro.NumeroRegistro.NothingAVacio = "" Then
            Return cadHist & " id: " & Registro.idRegistroSalida.ToString
        Else
            Return cadHist & " " & Registro.NumeroRegistro
        End If


    End Function

    ''' <summary>
    ''' Each lookup keeps only active items, but also keeps the item the current record already
    ''' references, so an existing record still shows a value that has since been retired.
    ''' </summary>
    Sub EstableceOrigenDatosAuxiliares(Optional BackGround As Boolean = False) Implements IApCabLin.EstableceOrigenDatosAuxiliares
        ' First throws if no enumeration has code "CBA.F". Its id is used below to filter out
        ' colegiados with that cause of leaving.
        Dim idrem = (From x In bd.Enumeraciones Where x.Codigo = "CBA.F").First.idEnumeracion
        Dim idcol As Integer?

        If ra.Colegiados IsNot Nothing Then
            idcol = ra.Colegiados.idColegiado
        End If
        ' A colegiado is listed when it has no leaving cause, has a different cause, or is the one
        ' currently assigned to ra.
        Dim listacol = bd.V_Colegiados_DP.OrderBy(Function(X) X.ApellidosNombreNumeroColegiado).Where(Function(x) x.idCausaBaja Is Nothing OrElse x.idCausaBaja <> idrem OrElse (idcol IsNot Nothing AndAlso x.idColegiado = idcol)).ToList
        cbColegiado.ItemsSource = listacol

        ' The list is materialised before OrderBy, so sorting by ApellidosNombre runs in memory
        ' rather than in the query.
        Dim pers = (From x In bd.Personas Where (x.FechaBaja.HasValue = False) Or x.idPersona = ra.idPersona).ToList.OrderBy(Function(x) x.ApellidosNombre).ToList
        cbRemitente.ItemsSource = pers

        ' Only entities flagged EsComunicante are offered as recipients.
        Ents = bdCOASVD.EntidadReducida.ListadoEntidadesReducidas((From x In bd.Entidades Where x.EsComunicante).OrderBy(Function(x) x.RazonSocial))
        cbEntidad.ItemsSource = Ents
        cbOrgano.ItemsSource = (From x In bd.Agrupaciones Where (x.FechaBaja.HasValue = False) OrElse x.idAgrupacion = ra.idAgrupacion).ToList.OrderBy(Function(X) X.Nombre).ToList

        cbTipo.ItemsSource = (From x In bd.TiposRegistroSalida Where (x.FechaBaja.HasValue = False) OrElse x.idTipoRegistroSalida = ra.idTipoRegistroSalida).ToList.OrderBy(Function(X) X.Descripcion).ToList


    End Sub

    ''' <summary>
    ''' Three paths set ra. With idLog set, the record is rebuilt from logs; with no index value, a
    ''' new record is created; otherwise the stored row is loaded. Any failure is rethrown as a
    ''' plain Exception that keeps the original message and inner exception.
    ''' </summary>
    Function ObtieneDataContext(ValorCampoIndice As Object, Optional BackGround As Boolean = False) As Object Implements IApCabLin.ObtieneDataContext

        Try


            ' Actions 1 to 3 are always built, and action 4 is added only for existing records not
            ' yet annulled. The list reaches the actions combo only in the existing-record path.
            Dim acciones As New List(Of Accion)
            acciones.Add(New Accion With {.idAccion = 1, .Descripcion = "VISUALIZAR DOCUMENTO PDF"})
            acciones.Add(New Accion With {.idAccion = 2, .Descripcion = "VISUALIZAR DOCUMENTO PDF ORIGINAL"})
            acciones.Add(New Accion With {.idAccion = 3, .Descripcion = "CAMBIAR EL DOCUMENTO ADJUNTO (SI NO HA SIDO VALIDADO AÚN)"})

            ' Every signer is listed in the validators grid. The SeleccionadoTMP and
            ' FechaValidacionTMP flags on these objects mark which signers are validators of ra,
            ' and apCL_AntesGuardar reads them back from this same list.
            Dim fr = bd.FirmantesRegistro.ToList.OrderBy(Function(x) x.ApellidosNombre).ToList
            gcValidadores.ItemsSource = fr


            If idLog.HasValue Then
                Try

                    ' The log row's XML is deserialized into a RegistroSalida. Related logs whose
                    ' idRelacionado is this log's id supply the e-mail (Aplicacion "CORREO") and
                    ' validators ("VALIDADORESREGISTROSALIDA") snapshots. Any failure here is
                    ' reported as a single TSException.
                    Dim regs = (From x In bd.Logs Where x.idLog = idLog).First
                    ra = deserializar(regs.LogXML, GetType(bdCOASVD.RegistroSalida))
                    If ra.idCorreo IsNot Nothing Then
                        ' The e-mail snapshot must also match the record's idCorreo. If none
                        ' exists, ra.Correos keeps whatever the XML produced.
                        If (From x In bd.Logs Where (x.id = ra.idCorreo And x.idRelacionado = CInt(regs.idLog) And x.Aplicacion = "CORREO")).Any Then
                            Dim log = (From x In bd.Logs Where (x.id = ra.idCorreo And x.idRelacionado = CInt(regs.idLog) And x.Aplicacion = "CORREO")).First
                            ra.Correos = deserializar(log.LogXML, GetType(bdCOASVD.Correos))
                        End If

                    End If
                    If (From x In bd.Logs Where (x.idRelacionado = CInt(regs.idLog) And x.Aplicacion = "VALIDADORESREGISTROSALIDA")).Any Then
                        Dim log = (From x In bd.Logs Where (x.idRelacionado = CInt(regs.idLog) And x.Aplicacion = "VALIDADORESREGISTROSALIDA")).First
                        Dim val = deserializar(log.LogXML, GetType(List(Of bdCOASVD.ValidadoresRegistroSalida)))
                        ' The deserialized list is wrapped in an EntityCollection because the
                        ' navigation property takes that type.
                        Dim ev As New EntityCollection(Of bdCOASVD.ValidadoresRegistroSalida)
                        For Each r In val
                            ev.Add(r)
                        Next
                        ra.ValidadoresRegistroSalida = ev

                        ' First throws if a logged signer is no longer in fr. The catch below
                        ' turns that into the generic message.
                        For Each va In ra.ValidadoresRegistroSalida
                            Dim fre = (From x In fr Where x.idFirmante = va.idFirmante).First
                            fre.FechaValidacionTMP = va.FechaValidacion
                            fre.SeleccionadoTMP = True
                        Next
                    End If

                Catch ex As Exception
                    Throw New TSException("No ha sido posible mostrar el registro del cambio.", "ERROR_SIMPLE.PERMISOS", Nothing)
                End Try


            Else


                If ValorCampoIndice Is Nothing Then
                    'Nuevo registro
                    If idDepartamentos.Count = 0 Then
                        Throw New TSException("El usuario debe pertenercer a un departamento", "ERROR_SIMPLE.DEBE_PERTENECER_A_DEPARTAMENTO", Nothing)

                    End If
                    ' Users with the Otros permission, or with no linked person, see all
                    ' departments. Everyone else sees only departments linked to their person in
                    ' PersonasDepartamento.
                    If perm.Otros OrElse idPersona Is Nothing Then
                        cbDpto.ItemsSource = (From x In bd.Departamentos Order By x.Nombre).ToList
                    Else

                        Dim idperd = (From x In bd.PersonasDepartamento Where x.idPersona = idPersona.Value AndAlso x.idDepartamento.HasValue).Select(Function(x) x.idDepartamento.Value).ToList
                        cbDpto.ItemsSource = (From x In bd.Departamentos Where idperd.Contains(x.idDepartamento) Order By x.Nombre).ToList
                    End If


                    ' A new record starts with an empty Correos so the e-mail bindings and
                    ' ObtieneDireccion always have an object to write Destinatario into.
                    ra = New bdCOASVD.RegistroSalida
                    ra.Correos = New bdCOASVD.Correos

                    ' The addressee is prefilled from the trámite: first from its earliest
                    ' RegistroEntrada by FechaPreparacion, otherwise from its earliest
                    ' RegistroSalida by FechaCreacion. A colegiado selects rbColegiado; otherwise
                    ' the entity is used and rbOtros is selected. The source's e-mail becomes
                    ' Destinatario.
                    If _idTramite.HasValue Then
                        ra.idTramite = _idTramite
                        _idTramite = Nothing
                        Dim r = (From x In bd.RegistroEntrada Where x.idTramite = ra.idTramite.Value).OrderBy(Function(x) x.FechaPreparacion).FirstOrDefault
                        If r IsNot Nothing Then

                            If r.idColegiado.HasValue Then
                                ra.idColegiado = r.idColegiado
                                ra.Correos.Destinatario = r.Colegiados.Email

                                rbColegiado.IsChecked = True
                            Else
                                ra.idEntidad = r.idComunicante
                                ra.Correos.Destinatario = r.Entidades.Email
                                rbOtros.IsChecked = True
                            End If
                        Else

                            Dim rs = (From x In bd.RegistroSalida Where x.idTramite = ra.idTramite.Value).OrderBy(Function(x) x.FechaCreacion).FirstOrDefault

                            If rs IsNot Nothing Then
                                If rs.idColegiado.HasValue Then
                                    ra.idColegiado = rs.idColegiado
                                    ra.Correos.Destinatario = rs.Colegiados.Email

                                    rbColegiado.IsChecked = True
                                Else
                                    ra.idEntidad = rs.idEntidad
                                    ra.Correos.Destinatario = rs.Entidades.Email
                                    rbOtros.IsChecked = True
                                End If
                            End If

                        End If
                    End If


                    ' With exactly one department, it is assigned directly. With several, the user
                    ' picks one in a dialog, and cancelling the dialog aborts creation with the
                    ' same error as having none.
                    If bdCOASVD.Utilidades.idDepartamentos.Count = 1 Then 'Sólo hay un departamento
                        ra.idDepartamento = bdCOASVD.Utilidades.idDepartamentos.First
                        ra.idDepartamento_Nulable = ra.idDepartamento
                    Else
                        Dim deps = (From x In bd.Departamentos Where bdCOASVD.Utilidades.idDepartamentos.Contains(x.idDepartamento)).ToList
                        Dim dx As New dxwDepartamentos(deps)
                        If dx.ShowDialog Then
                            ra.idDepartamento = dx.Seleccionado

                        Else
                            Throw New TSException("El usuario debe pertenercer a un departamento", "ERROR_SIMPLE.DEBE_PERTENECER_A_DEPARTAMENTO", Nothing)
                        End If
                    End If

                    ' Both dates take the server's current time, so creation and document dates
                    ' are identical on a new record.
                    ra.FechaDocumento = bdCOASVD.Utilidades.AhoraSqlServer(bd)
                    ra.FechaCreacion = ra.FechaDocumento


                Else
                    ' CInt accepts the index value, and First throws if no row has that id.
                    Dim idRegistro As Integer = CInt(ValorCampoIndice)
                    ra = (From r In bd.RegistroSalida Select r Where r.idRegistroSalida = idRegistro).First

                    If perm.Otros OrElse idPersona Is Nothing Then
                        cbDpto.ItemsSource = (From x In bd.Departamentos Order By x.Nombre).ToList
                    Else
                        Dim idperd = (From x In bd.PersonasDepartamento Where x.idPersona = idPersona.Value AndAlso x.idDepartamento.HasValue).Select(Function(x) x.idDepartamento.Value).ToList
                        ' The record's current department is always added to the list, so a record
                        ' filed under a department the user is not linked to still displays it.
                        cbDpto.ItemsSource = (From x In bd.Departamentos Where idperd.Contains(x.idDepartamento) OrElse x.idDepartamento = ra.idDepartamento Order By x.Nombre).ToList
                    End If


                    ' Only rbOtros is set here. When the record has a colegiado, the radio state
                    ' is left as the XAML defines it.
                    If ra.idEntidad IsNot Nothing Then
                        rbOtros.IsChecked = True
                    End If


                    ' Marks the signers already attached as validators so the grid shows them
                    ' selected with their validation dates.
                    For Each va In ra.ValidadoresRegistroSalida
                        Dim fre = (From x In fr Where x.idFirmante = va.idFirmante).First
                        fre.FechaValidacionTMP = va.FechaValidacion
                        fre.SeleccionadoTMP = True

                    Next

                    ' Annulling is offered only once, while FechaAnulacion is still empty.
                    If Not ra.FechaAnulacion.HasValue Then
                        acciones.Add(New Accion With {.idAccion = 4, .Descripcion = "ANULAR REGISTRO ACTUAL CON UN REGISTRO NUEVO"})
                    End If

                    apCL.ContenedorCL.cbAcciones.ItemsSource = acciones
                    ' Preselects the first action, which is the id 1 PDF view.
                    apCL.ContenedorCL.beAcciones.EditValue = acciones.First.idAccion
                    ' Records saved without an e-mail get an empty Correos so the e-mail fields
                    ' bind. apCL_AntesGuardar deletes it again if it stays without a recipient.
                    If ra.idCorreo Is Nothing Then
                        ra.Correos = New bdCOASVD.Correos
                    End If

                End If

                ' Change history is the set of Logs rows whose id equals the record id with
                ' Aplicacion "REGISTROSALIDA". History mode skips this step.
                gcLogs.ItemsSource = (From x In bd.Logs Where x.id = ra.idRegistroSalida And x.Aplicacion = "REGISTROSALIDA")
            End If

            Return ra


        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try


    End Function

    ''' <summary>
    ''' After an uncheck, IsChecked is False, so the colegiado combo is disabled. The apCL check
    ''' skips events raised during loading, before EstableceApCabLin runs.
    ''' </summary>
    Private Sub rbColegiado_Unchecked(sender As Object, e As RoutedEventArgs)
        If apCL IsNot Nothing Then
            cbColegiado.IsEnabled = rbColegiado.IsChecked
        End If

    End Sub

    ''' <summary>
    ''' Leaving the Otros mode re-enables the colegiado combo.
    ''' </summary>
    Private Sub rbOtros_Unchecked(sender As Object, e As RoutedEventArgs)
        If apCL IsNot Nothing Then
            cbColegiado.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Validates and normalises the record before the host saves it. Setting Cancelar stops the
    ''' save, and errors are returned under the key "Almacenar-Excepcion". punto records the stage
    ''' reached, so a NullReferenceException message ends with the stage, for example " Punto:4".
    ''' </summary>
    Private Sub apCL_AntesGuardar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As System.Collections.Hashtable) Handles apCL.AntesGuardar
        Dim punto As Integer = 0
        Try
            Try

                Dim ra = DirectCast(apCL.DataContext, bdCOASVD.RegistroSalida)

                'Validadores
                Dim fre = gcValidadores.ItemsSource
                ' The cast relies on ObtieneDataContext having assigned a List(Of
                ' FirmantesRegistro) to the grid.
                Dim seleccionadas = (From X In CType(fre, List(Of bdCOASVD.FirmantesRegistro)) Where X.SeleccionadoTMP).ToList
                ' Loads the entity navigation property when only the id is set, so the e-mail
                ' check below can read Entidades.Email.
                If ra.idEntidad.HasValue Then
                    If ra.Entidades Is Nothing Then
                        ra.Entidades = (From x In bd.Entidades Where x.idEntidad = ra.idEntidad.Value).First
                    End If
                End If


                punto = 1


                'Correo

                If (ra.Correos IsNot Nothing AndAlso ra.Correos.Destinatario.NothingAVacio <> "") Then
                    If Not ra.Correos.Destinatario.EsListaEmailsValida Then
                        Throw New TSException("La dirección de correo de destinatario es inválido", "ERROR_SIMPLE.EMAILS_INVÁLIDOS", Nothing)
                    End If
                    ' An entity with no stored e-mail receives the recipient: the whole string if
                    ' it is 50 characters or fewer, otherwise the first ';' part only if it is
                    ' under 50. For example, a 60-character list whose first address has 20
                    ' characters stores that address, and a first part of 50 or more stores
                    ' nothing.
                    If ra.idEntidad.HasValue Then
                        If ra.Entidades.Email.NothingAVacio = "" Then
                            If ra.Correos.Destinatario.Length > 50 Then
                                Dim em As String = ra.Correos.Destinatario.Split(";")(0)
                                If em.Length < 50 Then
                                    ra.Entidades.Email = em
                                End If
                            Else
                                ra.Entidades.Email = ra.Correos.Destinatario
                            End If
                        End If

                    End If

                End If

                punto = 2


                ' Removes validators no longer selected in the grid. Iterating backwards keeps the
                ' remaining indexes valid if deleting a row also removes it from the collection.
                For i As Integer = ra.ValidadoresRegistroSalida.Count - 1 To 0 Step -1
                    Dim vr = ra.ValidadoresRegistroSalida.ElementAtOrDefault(i)
                    If seleccionadas.Any(Function(x) x.idFirmante = vr.idFirmante) = False Then
                        bd.ValidadoresRegistroSalida.DeleteObject(vr)

                    End If

                Next

                punto = 3

                ' Adds a validator row, with only idFirmante set, for each newly selected signer.
                ' Already attached signers keep their existing rows and validation dates.
                For Each f In seleccionadas
                    If ra.ValidadoresRegistroSalida.Any(Function(x) x.idFirmante = f.idFirmante) = False Then
                        Dim vex As New bdCOASVD.ValidadoresRegistroSalida
                        vex.idFirmante = f.idFirmante
                        ra.ValidadoresRegistroSalida.Add(vex)
                    End If
                Next

                punto = 4

                ' The radio buttons choose exactly one kind of recipient. The chosen one is
                ' required, and the other is cleared so a stale id is not saved alongside it.
                If rbColegiado.IsChecked Then
                    If ra.idColegiado Is Nothing Then
                        Throw New TSException("El Colegiado es Obligatorio", "ERROR_SIMPLE.CAMPOS_OBLIGATORIOS", Nothing)
                    End If

                    ra.idEntidad = Nothing
                    ra.Entidades = Nothing
                Else
                    If ra.idEntidad Is Nothing Then
                        Throw New TSException("El destinatario es Obligatorio", "ERROR_SIMPLE.CAMPOS_OBLIGATORIOS", Nothing)
                    End If

                    ra.idColegiado = Nothing
                    ra.Colegiados = Nothing
                End If


                punto = 5

                ' At least one of the sender person or the órgano (idAgrupacion) must be set.
                If ra.idPersona Is Nothing And ra.idAgrupacion Is Nothing Then
                    Throw New TSException("El Remitente o el órgano son obligatorios", "ERROR_SIMPLE.CAMPOS_OBLIGATORIOS", Nothing)
                End If

                ' idDepartamento is compared with 0, which is the value left when no department
                ' was assigned.
                If ra.idDepartamento = 0 Then
                    Throw New TSException("El Departamento es obligatorios", "ERROR_SIMPLE.CAMPOS_OBLIGATORIOS", Nothing)
                End If

                punto = 6
                If ra.Correos IsNot Nothing Then

                    ' E-mail fields are all-or-nothing: once any of recipient, subject or body is
                    ' non-blank, all three are required. For example, a subject alone raises the
                    ' error, while all three blank passes.
                    If ((ra.Correos.Destinatario.NothingAVacio & ra.Correos.Cuerpo.NothingAVacio & ra.Correos.Asunto.NothingAVacio).Trim <> "") AndAlso ((ra.Correos.Destinatario.NothingAVacio = "" Or ra.Correos.Cuerpo.NothingAVacio = "" Or ra.Correos.Asunto.NothingAVacio = "")) Then
                        Throw New TSException("El Destinatario, Asunto y Cuerpo del Correo Electónico son obligatorios", "ERROR_SIMPLE.CAMPOS_OBLIGATORIOS", Nothing)
                    End If

                End If

                ' For a record not yet registered and with no e-mail content, the user must
                ' confirm. Answering No cancels the save.
                If ra.FechaRegistro Is Nothing AndAlso (ra.Correos Is Nothing OrElse (ra.Correos IsNot Nothing AndAlso ra.Correos.Destinatario.NothingAVacio = "" And ra.Correos.Cuerpo.NothingAVacio = "" And ra.Correos.Asunto.NothingAVacio = "")) Then

                    Cancelar = (DXMessageBox.Show("¿Está seguro de no querer enviar un correo electrónico de este Registro?", "Atención", MessageBoxButton.YesNo) = Windows.MessageBoxResult.No)
                End If


                If Cancelar = False Then

                    punto = 7
                    ' Stamps the modifying user and IP. First throws if dsc.idUsuario has no
                    ' matching row, and that error is caught below and cancels the save.
                    Dim us = (From x In bd.usuarios Where x.idUsuario = dsc.idUsuario).First
                    ra.usuarios = us
                    ra.idUsuarioModificador = idUsuario


                    ra.ipUsuarioModificador = bd.ip
                    punto = 8
                    ' When editing, a separate context reads the stored row so the e-mail can be
                    ' compared with database values rather than with bd's pending changes.
                    If apCL.Estado = EstadosCablin.Modificacion Then
                        Using beg = NuevoContextoCOASVD(False, Nothing, Nothing)
                        Dim rt = (From x In beg.RegistroSalida Where x.idRegistroSalida = ra.idRegistroSalida).First

                        punto = 9

                        ' Clearing the recipient of an existing e-mail deletes that e-mail and
                        ' unlinks it from the record.
                        If ra.idCorreo.HasValue Then

                            If ra.Correos.Destinatario.NothingAVacio = "" Then
                                bd.Correos.DeleteObject(ra.Correos)
                                ra.idCorreo = Nothing
                                ra.Correos = Nothing

                            Else

                                punto = 10
                                ' An e-mail already sent (FechaEnvio set) is not altered. If
                                ' recipient, subject or body differ from the stored version, a new
                                ' Correos with the current values replaces it on the record.
                                If ra.Correos.FechaEnvio.HasValue Then
                                    If (rt.Correos.Destinatario <> ra.Correos.Destinatario OrElse rt.Correos.Asunto <> ra.Correos.Asunto) OrElse rt.Correos.Cuerpo <> ra.Correos.Cuerpo Then

                                        ' The sending account is taken from the first validator's
                                        ' signer, or from the account with code "DEFECTO" when the
                                        ' record has no validators.
                                        Dim cc As bdCOASVD.cuentascorreo
                                        If ra.ValidadoresRegistroSalida.Any Then
                                            cc = ra.ValidadoresRegistroSalida.First.FirmantesRegistro.cuentascorreo
                                        Else
                                            cc = (From x In bd.cuentascorreo Where x.Codigo = "DEFECTO").First
                                        End If


                                        punto = 11
                                        Dim cnew As New bdCOASVD.Correos
                                        With cnew
                                            .idcuenta = cc.idCuenta
                                            .Remitente = cc.Remitente
                                            .Destinatario = ra.Correos.Destinatario
                                            .Cuerpo = ra.Correos.Cuerpo
                                            .Asunto = ra.Correos.Asunto
                                            .idAplicacion = ra.Correos.idAplicacion
                                            .Tipo = ra.Correos.Tipo

                                        End With
                                        bd.Correos.AddObject(cnew)
                                        ra.Correos = cnew

                                        punto = 12
                                    End If


                                End If
                            End If

                        End If

                        End Using

                        ' Refreshes the history grid for the record being saved.
                        punto = 13
                        gcLogs.ItemsSource = (From x In bd.Logs Where x.id = ra.idRegistroSalida And x.Aplicacion = "REGISTROSALIDA")


                    Else
                        ' In any state other than Modificacion, an e-mail without a recipient is
                        ' discarded so no blank e-mail row is inserted.
                        If ra.Correos IsNot Nothing AndAlso ra.Correos.Destinatario.NothingAVacio = "" Then
                            bd.Correos.DeleteObject(ra.Correos)
                            ra.idCorreo = Nothing
                            ra.Correos = Nothing
                        End If

                    End If

                End If


            Catch ex2 As System.NullReferenceException
                ' Null references are rethrown with the stage appended. Other exceptions pass
                ' through unchanged; both reach the outer handler.
                Throw New Exception(ex2.Message & " Punto:" & punto, ex2)


            Catch ex As Exception
                Throw
            End Try

        Catch ex3 As Exception
            ' Errors not matching "ERROR_GENERICO.*" are also reported as unhandled. Every error
            ' cancels the save and returns its message.
            If Not TSException.Es(ex3, "ERROR_GENERICO.*", TSException.ModoBusquedaEnum.PATRON) Then
                Comun.ErrorNoControladoApCL(apCL, ex3)
            End If
            Cancelar = True
            MensajesError = New System.Collections.Hashtable
            MensajesError.Add("Almacenar-Excepcion", ex3.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Runs after a save, so a new record already has its idRegistroSalida for the upload path.
    ''' Only a record with no file hash is asked for a PDF, and the UI is refreshed in every case
    ''' except an exception.
    ''' </summary>
    Private Sub apCL_DespuesGuardar(sender As Object, e As ItemClickEventArgs, Cancelar As Boolean) Handles apCL.DespuesGuardar
        Try

            Dim r = DirectCast(apCL.DataContext, bdCOASVD.RegistroSalida)
            If r.SHA256FicheroPendienteFirma.NothingAVacio = "" Then
                'Pedimos el fichero
                DXMessageBox.Show("Seleccione ahora el fichero pdf para registrar", "Atención")
                Dim dlg As New Microsoft.Win32.OpenFileDialog()
                dlg.CheckPathExists = True

                dlg.Filter = "Documento pdf|*.pdf"
                Dim result = dlg.ShowDialog()
                If result Then
                    Dim nombrearch As String = dlg.FileName
                    ' The stamped copy goes to a random file under RutaTemporal, leaving the
                    ' selected PDF untouched.
                    Dim codigo = tsl5.Utilidades.ObtieneFicheroAleatorio(Comun.RutaTemporal, "pdf")

                    ' With validators, the stamp carries a signature block dated now. It lists
                    ' signers by Orden, each as "ApellidosNombre|Cargo|CERT_ID" using that
                    ' person's PFX certificate with the latest FechaCaducidad. First throws when a
                    ' signer has no PFX certificate.
                    If r.ValidadoresRegistroSalida.Count > 0 Then
                        Dim tx As String = "Firmado el " & FechaEnCastellano(Now, FormatoFechasEnum.FECHA_CORTA_Y_HORA) & " por:"

                        Dim ws = ObtieneBrineTor()
                        Dim aut = ObtieneAutenticador(ws, TipoACSolderelEnum.MTVSVC)

                        Dim listafirmas(r.ValidadoresRegistroSalida.Count - 1) As String
                        Dim cf As Integer = 0
                        For Each s In r.ValidadoresRegistroSalida.OrderBy(Function(x) x.FirmantesRegistro.Orden).ToList

                            Dim cer = ws.ObtieneListaCertificadosPersonal(aut, s.FirmantesRegistro.Personas.DocumentoIdentidad)
                            Dim cpfx As String = (From x In cer Where x.Tipo = "PFX").OrderByDescending(Function(x) x.FechaCaducidad).First.CERT_ID
                            listafirmas(cf) = s.FirmantesRegistro.Personas.ApellidosNombre & "|" & s.FirmantesRegistro.Cargo & "|" & cpfx
                            cf += 1
                        Next

                        ' A record that annuls another carries the annulled record's date and
                        ' number in the stamp; otherwise Nothing and "" are passed.
                        If r.idRegistroAlQueAnula IsNot Nothing Then
                            clSellado.SellaRegistro(nombrearch, codigo, My.Resources.SelloRegistroSalida, AhoraSqlServer(bd), "*Pendiente*", r.RegistroAlQueAnula.FechaRegistro, r.RegistroAlQueAnula.NumeroRegistro,
                                                    20, 10, clSellado.Esquinas.TopLeft, "Este documento incorpora firma electrónica conforme a la Ley 59/2003, de 19 de diciembre, de firma electrónica.",
                                                    tx, listafirmas, "Asociación Profesional Ejemplo. Calle Mayor, 1  -  00000 Villanueva  -  Tel 900 000 000 Fax 900 000 001  www.asociacion.example", "")
                        Else
                            clSellado.SellaRegistro(nombrearch, codigo, My.Resources.SelloRegistroSalida, AhoraSqlServer(bd), "*Pendiente*", Nothing, "",
                                      20, 10, clSellado.Esquinas.TopLeft, "Este documento incorpora firma electrónica conforme a la Ley 59/2003, de 19 de diciembre, de firma electrónica.", tx, listafirmas, "Asociación Profesional Ejemplo. Calle Mayor, 1  -  00000 Villanueva  -  Tel 900 000 000 Fax 900 000 001  www.asociacion.example", "")

                        End If
                    Else
                        If r.idRegistroAlQueAnula IsNot Nothing Then
                            clSellado.SellaRegistro(nombrearch, codigo, My.Resources.SelloRegistroSalida, AhoraSqlServer(bd), "*Pendiente*", r.RegistroAlQueAnula.FechaRegistro, r.RegistroAlQueAnula.NumeroRegistro, 20, 10, clSellado.Esquinas.TopLeft, "", "", Nothing, "", "")
                        Else
                            clSellado.SellaRegistro(nombrearch, codigo, My.Resources.SelloRegistroSalida, AhoraSqlServer(bd), "*Pendiente*", Nothing, "", 20, 10, clSellado.Esquinas.TopLeft, "", "", Nothing, "", "")
                        End If

                    End If
                    Dim dirtmp As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\VelreRex\tmp\"
                    CreaEstructuraDirectorio(dirtmp)
                    ' Opens the stamped copy with the system's default handler so the user can
                    ' review it before confirming.
                    Process.Start(codigo)


                    If DXMessageBox.Show("¿Desea guardar el documento para su Registro y firma?", "Atención", MessageBoxButton.YesNo) = Windows.MessageBoxResult.Yes Then


                        ' Remote path uses the record id, for example "REGISTRO/SALIDA/40.pdf" for
                        ' id 40. The file uploaded is the one the user selected, not the stamped
                        ' copy.
                        Dim direccion As String = "REGISTRO/SALIDA/" & r.idRegistroSalida.ToString & ".pdf"
                        Dim pag As Integer = 0

                        ' The value returned by the upload is stored as the hash. Once it is
                        ' non-blank, the check at the top of this method skips the file step on
                        ' later saves.
                        r.SHA256FicheroPendienteFirma = EnviaFicheroFTPRegES(bd, nombrearch, direccion)


                        r.FechaPreparacion = AhoraSqlServer(bd)

                        r.FechaError = Nothing
                        r.ErrorEnRegistro = ""

                        ' Saves at once because these changes are made after the host's own save.
                        bd.SaveChanges()

                        If r.idTramite IsNot Nothing Then

                            Dim t = (From x In bd.tramites Where x.idTramite = r.idTramite).First
                            ' Closing is offered only for a trámite with Estado below 100 and not
                            ' 5. Closing sets FechaCierre to local time and Estado to 101.
                            If t.Estado < 100 AndAlso t.Estado <> 5 Then
                                If DXMessageBox.Show("¿Desea cerrar el trámite asociado?", "Atención", MessageBoxButton.YesNo) = Windows.MessageBoxResult.Yes Then
                                    t.FechaCierre = Now
                                    t.Estado = 101
                                    bd.SaveChanges()
                                End If

                            End If
                        End If

                    End If

                End If

            End If

            apCL.RefrescaUC(False, False)

        Catch ex As Exception
            Comun.ErrorNoControladoApCL(apCL, ex)
            ' The splash screen is closed both here and in Finally, so it never stays open after
            ' an error.
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then
                DevExpress.Xpf.Core.DXSplashScreen.Close()
            End If
            DXMessageBox.Show(ex.Message, "Error")

        Finally
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive _
             Then
                DevExpress.Xpf.Core.DXSplashScreen.Close()
            End If
        End Try


    End Sub




    ''' <summary>
    ''' Action 1 shows the stamped or registered PDF, 2 the original, 3 detaches the file, and 4
    ''' annuls the record through a new one.
    ''' </summary>
    Private Sub apCL_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idAccion As Integer) Handles apCL.EjecutarAccion
        Try

            Select Case idAccion
                Case 1

                    VisualizaDocumento(bd, ra)

                Case 2
                    VisualizaDocumentoOriginal(bd, ra)

                Case 3

                    If ra.FechaValidacion.HasValue Then
                        DXMessageBox.Show("No es posible realizar esta opción si el registro ya ha sido validado", "Atención")
                        Return
                    End If
                    ' Clearing the hash makes apCL_DespuesGuardar ask for a PDF again when it next
                    ' runs. This is refused once the record is validated.
                    ra.FechaPreparacion = Nothing
                    ra.SHA256FicheroPendienteFirma = ""
                    apCL.Guardar(Nothing, Nothing, False, False)
                Case 4

                    ' Annulling needs a saved, registered record that has not already been
                    ' corrected.
                    If apCL.Estado = EstadosCablin.Nuevo OrElse ra.FechaRegistro Is Nothing Then
                        DXMessageBox.Show("No se puede realizar esta accion en un registro nuevo o aún no registrados", "Atención")
                        Return
                    End If
                    If ra.idRegistroCorregido IsNot Nothing Then
                        DXMessageBox.Show("El registro ya fue anulado", "Atención")
                        Return
                    End If


                    If DXMessageBox.Show("Esta acción no se podrá deshacer. ¿Desea continuar?", "Atención", MessageBoxButton.YesNo) = Windows.MessageBoxResult.Yes Then
                        ' The replacement copies recipient, sender, órgano, department, location,
                        ' content and validators (as new rows), and links back through
                        ' idRegistroAlQueAnula. Its blank hash means a new file will be requested.
                        Dim rs As New bdCOASVD.RegistroSalida
                        rs.FechaAnulacion = Nothing
                        rs.FechaDocumento = ra.FechaDocumento
                        Dim ahora = AhoraSqlServer(bd)
                        rs.FechaDocumento = ra.FechaDocumento
                        rs.FechaUltimaModificacion = ahora
                        rs.FechaCreacion = ahora
                        rs.idAgrupacion = ra.idAgrupacion
                        rs.idColegiado = ra.idColegiado
                        rs.idEntidad = ra.idEntidad
                        rs.idPersona = ra.idPersona
                        rs.idRegistroAlQueAnula = ra.idRegistroSalida
                        rs.idRegistroCorregido = Nothing
                        rs.idDepartamento = ra.idDepartamento
                        rs.SHA256FicheroPendienteFirma = ""
                        rs.SHA256RegistroAnterior = ""
                        rs.Ubicacion = ra.Ubicacion
                        rs.Contenido = ra.Contenido


                        For Each vr In ra.ValidadoresRegistroSalida
                            Dim v As New bdCOASVD.ValidadoresRegistroSalida
                            v.idFirmante = vr.idFirmante
                            rs.ValidadoresRegistroSalida.Add(v)
                        Next

                        bd.AddToRegistroSalida(rs)

                        ' Saving first gives the replacement its id. Then the original is marked
                        ' with that id and the annulment time, saved again, and the replacement
                        ' opens in a new tab.
                        bd.SaveChanges()

                        ra.idRegistroCorregido = rs.idRegistroSalida
                        ra.FechaAnulacion = ahora

                        bd.SaveChanges()
                        apCL.RefrescaUC(False, False)

                        Dim us = New ucRegistroSalida
                        Dim w As dxwInicio = DirectCast(Window.GetWindow(Me), dxwInicio)
                        AbrirUcCL(us, w.grupodoc, Nothing, apCL.dcfg, apCL.dcn, 0, apCL.dsc, apCL.OtrosParametros, rs.idRegistroSalida, True)

                    End If
            End Select


        Catch ex As Exception
            Comun.ErrorNoControladoApCL(apCL, ex)
            DXMessageBox.Show(ex.Message, "Error")

        End Try
    End Sub

    ''' <summary>
    ''' The field name comes from the tsLayoutItem that contains the edited control, so only editors
    ''' inside such items reach the Select.
    ''' </summary>
    Private Sub apCL_CampoActualizado(sender As Object, e As System.Windows.Data.DataTransferEventArgs) Handles apCL.CampoActualizado

        Try

            Dim tip = DirectCast(sender.parent, tsLayoutItem)
            Dim pro = tip.PropiedadesTS.NombreCampo.ToLower

            Select Case pro
                ' Choosing an entity switches to the Otros mode and copies the entity's e-mail as
                ' recipient.
                Case "identidad"
                    If ra.idEntidad.HasValue Then
                        rbOtros.IsChecked = True
                        ra.Correos.Destinatario = (From x In bd.Entidades Where x.idEntidad = ra.idEntidad).First.Email
                    End If
                Case "idcolegiado"

                    ObtieneDireccion()

                ' Choosing a record type copies its defaults: órgano, department (only when set),
                ' colegiado, sender, location, entity, content and e-mail subject and body. When
                ' the type has both an entity and a colegiado, the colegiado's e-mail is applied
                ' last and wins.
                Case "idtiporegistrosalida"
                    Dim tip2 = (From x In bd.TiposRegistroSalida Where x.idTipoRegistroSalida = ra.idTipoRegistroSalida).First
                    ra.idAgrupacion = tip2.idAgrupacion
                    If tip2.idDepartamento.HasValue Then
                        ra.idDepartamento = tip2.idDepartamento.Value
                    End If
                    ra.idColegiado = tip2.idColegiado

                    ' Type validators are preselected only before the record is prepared. They are
                    ' only added to the selection, never removed, and First throws if one is
                    ' missing from the grid list.
                    If ra.FechaPreparacion Is Nothing Then
                        'Los destinatarios internos
                        Dim fre As List(Of bdCOASVD.FirmantesRegistro) = gcValidadores.ItemsSource
                        For Each v In tip2.ValidadoresTiposRegistroSalida
                            Dim fr = (From x In fre Where x.idFirmante = v.idFirmante).First
                            fr.SeleccionadoTMP = True
                        Next
                        gcValidadores.RefreshData()
                    End If

                    ra.idPersona = tip2.idPersona
                    ra.Ubicacion = tip2.Ubicacion
                    ra.idEntidad = tip2.idEntidad
                    ra.Contenido = tip2.Contenido
                    ra.Correos.Asunto = tip2.Asunto
                    ra.Correos.Cuerpo = tip2.Cuerpo
                    If tip2.idEntidad.HasValue Then
                        ra.Correos.Destinatario = (From x In bd.Entidades Where x.idEntidad = tip2.idEntidad).First.Email
                    End If
                    If tip2.idColegiado.HasValue Then
                        ra.Correos.Destinatario = (From x In bd.Colegiados Where x.idColegiado = tip2.idColegiado).First.Email
                    End If

            End Select

        Catch ex As Exception
            Comun.ErrorNoControladoApCL(apCL, ex)
            DXMessageBox.Show(ex.Message, "Error apcl_CampoActualizado")

        End Try

    End Sub

    ''' <summary>
    ''' Sets the recipient from the colegiado or the entity, depending on the radio mode, and clears
    ''' it when none is chosen. The guard skips events raised before the host has bound a record.
    ''' </summary>
    Private Sub ObtieneDireccion()
        If apCL IsNot Nothing AndAlso apCL.DataContext IsNot Nothing Then
            If rbColegiado.IsChecked Then

                If ra.idColegiado.HasValue Then
                    Dim col = (From x In bd.Colegiados Where x.idColegiado = ra.idColegiado).First
                    ra.Correos.Destinatario = col.Email
                Else

                    QuitaDireccion(ra)
                End If

            Else
                If ra.idEntidad.HasValue Then
                    Dim col = (From x In bd.Entidades Where x.idEntidad = ra.idEntidad).First
                    ra.Correos.Destinatario = col.Email
                Else

                    QuitaDireccion(ra)
                End If

            End If
        End If

    End Sub

    Private Sub QuitaDireccion(ByVal RegistroActual As bdCOASVD.RegistroSalida)
        RegistroActual.Correos.Destinatario = ""
    End Sub

    Private Sub rbOtros_Checked(sender As Object, e As RoutedEventArgs)
        ObtieneDireccion()
    End Sub

    ''' <summary>
    ''' Any exception while reading the sender's properties marks the edit as invalid.
    ''' </summary>
    Private Sub apCL_ValidarControl(sender As Object, e As DevExpress.Xpf.Editors.ValidationEventArgs, ByRef ErrorValidacion As tsWPF.ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles apCL.ValidarControl

        Try
            Dim pro As tsWPF.PropiedadesTS = sender.parent.propiedadests
            If pro IsNot Nothing Then

            End If

        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
            e.IsValid = False
        End Try

    End Sub

    Private Sub rbColegiado_Checked(sender As Object, e As RoutedEventArgs)
        ObtieneDireccion()
    End Sub


#Region "Métodos compartidos"
    ''' <summary>
    ''' Shared and parameterised so it works without an instance. It downloads the uploaded
    ''' original: for a registered record,
    ''' "REGISTRO/SALIDA/&lt;prefix&gt;/&lt;NumeroRegistro&gt;.pdf", where prefix is the text before
    ''' the first '-' (e.g. "A-15" gives "REGISTRO/SALIDA/A/A-15.pdf"); for a record only prepared,
    ''' "REGISTRO/SALIDA/&lt;id&gt;.pdf".
    ''' </summary>
    Friend Shared Sub VisualizaDocumentoOriginal(bd As bdCOASVD.COASVDEntities, ra As bdCOASVD.RegistroSalida)
        Try

            If ra.SHA256FicheroPendienteFirma.NothingAVacio = "" Then
                Throw New TSException("Aún no se ha añadido ningún fichero al registro", "ERROR_SIMPLE.FICHERO_NO_AÑADIDO", Nothing)
            End If

            Dim cad As String = RutaTemporal & ra.idRegistroSalida.ToString & ".pdf"

            Dim cadr As String

            If ra.FechaRegistro.HasValue Then
                cadr = "REGISTRO/SALIDA/" & ra.NumeroRegistro.Split("-"c)(0) & "/" & ra.NumeroRegistro & ".pdf"
            ElseIf ra.FechaPreparacion.HasValue Then
                cadr = "REGISTRO/SALIDA/" & ra.idRegistroSalida.ToString & ".pdf"
            Else
                Throw New Exception("El registro aún no se ha preparado")
            End If

            ' The local copy is deleted before downloading. A delete failure is taken to mean the
            ' file is open in a viewer.
            If IO.File.Exists(cad) Then
                Try
                    File.Delete(cad)
                Catch ex2 As Exception

                    Throw New TSException("El fichero que quiere visualizar ya está abierto. Ciérrelo e inténtelo de nuevo", "FICHERO_ABIERTO", Nothing)
                End Try

            End If

            Dim fp = ConfiguraFTPREGES(bd)
            tsFluentFTP.ftp.DescargaFichero(cad, cadr, fp, Nothing, FtpVerify.None)
            Process.Start(cad)


        Catch ex2 As TSException
            ' TSExceptions are only shown. Other errors are also passed to
            ' GeneraRegistroCorreoExcepcion before being shown.
            DXMessageBox.Show(ex2.Message, "Atención")
        Catch ex As Exception
            Comun.GeneraRegistroCorreoExcepcion(Nothing, ex, "ucRegistroSalida", Nothing)
            DXMessageBox.Show(ex.Message, "Atención")
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as VisualizaDocumentoOriginal, but a registered record downloads the
    ''' "_REGISTRADO.pdf" file. Its local name is prefix plus number, for example
    ''' "AA-15_REGISTRADO.pdf" for "A-15". A record only prepared downloads the same file as the
    ''' original view.
    ''' </summary>
    Friend Shared Sub VisualizaDocumento(bd As bdCOASVD.COASVDEntities, ra As bdCOASVD.RegistroSalida)
        Try

            If ra.SHA256FicheroPendienteFirma.NothingAVacio = "" Then
                Throw New TSException("Aún no se ha añadido ningún fichero al registro", "ERROR_SIMPLE.FICHERO_NO_AÑADIDO", Nothing)
            End If

            Dim cad, cadr As String

            If ra.FechaRegistro.HasValue Then
                cad = RutaTemporal & ra.NumeroRegistro.Split("-"c)(0) & ra.NumeroRegistro & "_REGISTRADO.pdf"
                cadr = "REGISTRO/SALIDA/" & ra.NumeroRegistro.Split("-"c)(0) & "/" & ra.NumeroRegistro & "_REGISTRADO.pdf"
            ElseIf ra.FechaPreparacion.HasValue Then
                cad = RutaTemporal & ra.idRegistroSalida.ToString & ".pdf"
                cadr = "REGISTRO/SALIDA/" & ra.idRegistroSalida.ToString & ".pdf"
            Else
                Throw New Exception("El registro aún no se ha preparado")
            End If

            If IO.File.Exists(cad) Then
                Try
                    File.Delete(cad)
                Catch ex2 As Exception

                    Throw New TSException("El fichero que quiere visualizar ya está abierto. Ciérrelo e inténtelo de nuevo", "FICHERO_ABIERTO", Nothing)
                End Try

            End If

            Dim fp = ConfiguraFTPREGES(bd)
            tsFluentFTP.ftp.DescargaFichero(cad, cadr, fp, Nothing, FtpVerify.None)
            Process.Start(cad)


        Catch ex2 As TSException
            DXMessageBox.Show(ex2.Message, "Atención")
        Catch ex As Exception
            Comun.GeneraRegistroCorreoExcepcion(Nothing, ex, "ucRegistroSalida", Nothing)
            DXMessageBox.Show(ex.Message, "Atención")
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' In Modificacion, history views become read-only and creating new records from this tab is
    ''' disabled. In Nuevo, the trámite id is appended to the panel Tag, for example " tr:8".
    ''' </summary>
    Private Sub apCL_EstadoCambiado(EstadoAnterior As tsWPF.EstadosCablin, EstadoNuevo As tsWPF.EstadosCablin) Handles apCL.EstadoCambiado
        Select Case EstadoNuevo
            Case EstadosCablin.Modificacion

                If idLog.HasValue Then

                    apCL.EstableceSoloLectura()
                End If
                apCL.ContenedorCL.btNuevo.IsEnabled = False
            Case EstadosCablin.Nuevo


                If ra.idTramite.HasValue Then
                    apCL.DocPanel.Tag &= " tr:" & ra.idTramite.Value.ToString
                End If

        End Select
    End Sub


#End Region



    ''' <summary>
    ''' The hyperlink's Tag holds the id of the linked record, which opens in a new instance of this
    ''' control; the annulled-record link below works the same way.
    ''' </summary>
    Private Sub hlRetistroCorregido_Click(sender As Object, e As RoutedEventArgs)
        Dim id = DirectCast(sender.tag, Integer)
        Dim us = New ucRegistroSalida
        Dim w As dxwInicio = DirectCast(Window.GetWindow(Me), dxwInicio)
        AbrirUcCL(us, w.grupodoc, Nothing, apCL.dcfg, apCL.dcn, 0, apCL.dsc, apCL.OtrosParametros, id, True)


    End Sub

    Private Sub hlRetistroAnulado_Click(sender As Object, e As RoutedEventArgs)
        Dim id = DirectCast(sender.tag, Integer)
        Dim us = New ucRegistroSalida
        Dim w As dxwInicio = DirectCast(Window.GetWindow(Me), dxwInicio)
        AbrirUcCL(us, w.grupodoc, Nothing, apCL.dcfg, apCL.dcn, 0, apCL.dsc, apCL.OtrosParametros, id, True)
    End Sub

    ''' <summary>
    ''' A validator row cannot be edited once that signer has validated or once the whole record is
    ''' validated.
    ''' </summary>
    Private Sub tv_ShowingEditor(sender As Object, e As ShowingEditorEventArgs)
        Dim f = CType(gcValidadores.GetRow(e.RowHandle), bdCOASVD.FirmantesRegistro)
        If f.FechaValidacionTMP IsNot Nothing OrElse ra.FechaValidacion IsNot Nothing Then
            e.Cancel = True
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Sets both the id and the navigation property so later code that reads Entidades, such as the
    ''' e-mail check in apCL_AntesGuardar, sees the chosen entity.
    ''' </summary>
    Private Sub btBuscarEntidad_Click(sender As Object, e As RoutedEventArgs)
        Dim fwn As New dxwSeleccionaEntidad(bd, Ents)
        If fwn.ShowDialog Then
            Dim ra = DirectCast(apCL.DataContext, bdCOASVD.RegistroSalida)
            ra.idEntidad = fwn.Ent.idEntidad
            ra.Entidades = (From x In bd.Entidades Where x.idEntidad = fwn.Ent.idEntidad).First
            rbOtros.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' The confidential checkbox is made visible only for users with PermisoConfidenciales;
    ''' otherwise it keeps its XAML visibility.
    ''' </summary>
    Private Sub apCL_Cargado() Handles apCL.Cargado
        If bdCOASVD.Utilidades.PermisoConfidenciales Then
            cbConfidencial.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    Private Sub beTramite_DefaultButtonClick(sender As Object, e As RoutedEventArgs)
        Dim fwt As New dxwTramites(bd)
        If fwt.ShowDialog = True Then
            Dim ra = DirectCast(apCL.DataContext, bdCOASVD.RegistroSalida)
            ra.idTramite = fwt.Tramite.idTramite
        End If
    End Sub

    Private Sub btiVerTramite_Click(sender As Object, e As RoutedEventArgs)
        Dim r = DirectCast(apCL.DataContext, bdCOASVD.RegistroSalida)
        If r.idTramite IsNot Nothing Then
            AbrirApEnPestaña(New ucTramite(r.idTramite, Nothing, Nothing, Nothing), OtrosParametros)
        End If


    End Sub

    Private Sub btiDesasignarTramite_Click(sender As Object, e As RoutedEventArgs)
        Dim r = DirectCast(apCL.DataContext, bdCOASVD.RegistroSalida)
        r.idTramite = Nothing
    End Sub

    ''' <summary>
    ''' Runs only while saving is enabled. The new trámite tab opens only when Guardar returns
    ''' False, and it receives this record's id.
    ''' </summary>
    Private Sub btiNuevoTramite_Click(sender As Object, e As RoutedEventArgs)
        If apCL.ContenedorCL.btGuardar.IsEnabled Then
            If apCL.Guardar(sender, Nothing, False, False) = False Then
                Dim r = DirectCast(apCL.DataContext, bdCOASVD.RegistroSalida)
                AbrirApEnPestaña(New ucTramite(Nothing, Nothing, r.idRegistroSalida, Nothing), OtrosParametros)
            End If

        End If
    End Sub

End Class
