' Provides the editing screen for a tramite of type ConsultaArchivo inside the tsWPF application
' framework, which drives it through the overrides here. ObtieneBD creates the shared context bd,
' and EstableceDCPrincipal builds or loads the tramite into ra and binds every panel to it. The
' AntesGuardar, DespuesGuardar and EstadoCambiado handlers keep the state and the closing date
' consistent around each save. The tramite comes from one of three sources: a new record seeded
' from an entry or exit register, the stored row, or an XML snapshot kept in the Logs table.
' RefrescaRegistros rebuilds the grids of linked registers and attachments whenever ra's
' collections change. Clickable grid cells open related records or download their documents over
' FTP into the temporary folder.
Imports System.Windows
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports bdCOASVD
Imports tsWPF

Public Class ucTramiteCA

    ''' <summary>
    ''' Selects the stored tramite. When both this and _idLog are empty, EstableceDCPrincipal builds
    ''' a new tramite instead, and DespuesGuardar fills this in with the saved id.
    ''' </summary>
    Private _idTramite As Integer?
    ''' <summary>
    ''' Read only while building a new tramite, where it names an existing entry register to attach
    ''' and copy Contenido from. DespuesGuardar clears it so that a later reload does not attach the
    ''' register a second time.
    ''' </summary>
    Private _idRegistroEntrada As Integer?
    ''' <summary>
    ''' The exit-register counterpart of _idRegistroEntrada: it is used only for a new tramite and
    ''' cleared after the first save.
    ''' </summary>
    Private _idRegistroSalida As Integer?
    ''' <summary>
    ''' When set, the screen shows a snapshot deserialized from Logs instead of the live row. It
    ''' overrides FuerzaNuevo and adds the log id to identifiers and titles.
    ''' </summary>
    Private _idLog As Integer?
    ''' <summary>
    ''' The tramite being edited. Every handler reads or writes it, and EstableceDCPrincipal makes
    ''' it the DataContext.
    ''' </summary>
    Private ra As bdCOASVD.tramites
    ''' <summary>
    ''' Assigned only in ObtieneBD and shared by every query, dialog and save in this control, so
    ''' ObtieneBD has to run before EstableceDCPrincipal or any handler.
    ''' </summary>
    Private bd As bdCOASVD.COASVDEntities

    ''' <summary>
    ''' Only stores the ids before the designer setup. No data is read here; loading waits until the
    ''' framework calls ObtieneBD and EstableceDCPrincipal.
    ''' </summary>
    Sub New(idTramite As Integer?, Optional idRegistroEntrada As Integer? = Nothing, Optional idRegistroSalida As Integer? = Nothing, Optional idLog As Integer? = Nothing)

        ' Llamada necesaria para el diseñador.
        _idTramite = idTramite
        _idRegistroEntrada = idRegistroEntrada
        _idRegistroSalida = idRegistroSalida
        _idLog = idLog
        InitializeComponent()
        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub


    ''' <summary>
    ''' Builds the identifier of the open record. Outside the Nuevo state it casts DataContext to
    ''' tramites, so it depends on EstableceDCPrincipal having set Me.DataContext. Example:
    ''' idTramite 57 with log 9 gives "Consulta Archivo.57 R.C.:9".
    ''' </summary>
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Me.Estado = tsWPF.Comun.EstadosAplicacion.Nuevo Then
                Return "Consulta Archivo.Nuevo"
            Else
                If _idLog.HasValue Then
                    ' _idLog.ToString on the nullable renders just the number, because HasValue
                    ' was checked first.
                    Return "Consulta Archivo." & CType(Me.DataContext, bdCOASVD.tramites).idTramite.ToString & " R.C.:" & _idLog.ToString
                Else
                    Return "Consulta Archivo." & CType(Me.DataContext, bdCOASVD.tramites).idTramite.ToString
                End If
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Consulta Archivo"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "tramites"
        End Get
    End Property

    ''' <summary>
    ''' Sets the dock panel caption and Tag from the state. Only Modificar reads ra, so ra must
    ''' already be loaded by then. Example with tramite 57 and log 9: the caption is "Consulta
    ''' Archivo 57 RC: 9" and the Tag is "Consulta Archivo RC.57RC: 9".
    ''' </summary>
    Public Overrides Sub EstableceTitulo()
        If Me.Estado = tsWPF.Comun.EstadosAplicacion.Modificar Then
            If _idLog.HasValue Then


                Me.docpanel.Caption = "Consulta Archivo " & ra.idTramite & " RC: " & _idLog.ToString
                Me.docpanel.Tag = "Consulta Archivo RC." & ra.idTramite & "RC: " & _idLog.ToString
            Else

                Me.docpanel.Caption = "Consulta Archivo " & ra.idTramite.ToString
                Me.docpanel.Tag = "Consulta Archivo RC." & ra.idTramite.ToString
            End If
        Else
            ' Any state other than Modificar, not only Nuevo, falls through to the "Nuevo"
            ' caption.
            Me.docpanel.Caption = "Consulta Archivo Nuevo"
            Me.docpanel.Tag = "Consulta Archivo.Nuevo"
        End If
    End Sub

    ''' <summary>
    ''' Registers ucTramites as the list screen the framework opens when the user leaves this record
    ''' for the listing.
    ''' </summary>
    Public Overrides Sub Cargado()

        ' Es el control de busqueda que se usará si cuando estoy en un registro pincho ir al listado.
        Tipo_ucControlBusqueda = GetType(ucTramites)

    End Sub


    ''' <summary>
    ''' After a save, ra holds the database id, so it is stored in _idTramite; any later
    ''' EstableceDCPrincipal then takes the existing-record branch. The register ids are cleared so
    ''' that they are not attached again.
    ''' </summary>
    Private Sub ucTramite_DespuesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar

        _idTramite = ra.idTramite
        _idRegistroEntrada = Nothing
        _idRegistroSalida = Nothing


        ' Rebinds the change-history grid with the same filter used at load: rows whose id is the
        ' tramite and whose Aplicacion is "TRAMITES".
        gcLogs.ItemsSource = bd.Logs.Where(Function(x) x.id = Me.ra.idTramite And x.Aplicacion = "TRAMITES")


    End Sub

    ''' <summary>
    ''' Returns Nuevo or Modificar depending on which branch built ra. After that it refreshes the
    ''' linked registers, fills the state and action lists and sets every data context. Any failure
    ''' is rethrown with the same message and the original as inner exception.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion

        Dim EstadoInicial As tsWPF.Comun.EstadosAplicacion


        Try

            ' FuerzaNuevo lo usare cuando pueda venir en un nuevo, pero no cuando haga el nuevo registro, porque no puedo entrar en el ObtieneBD lo preparo desde fuera
            If Not _idLog.HasValue AndAlso (FuerzaNuevo OrElse Not _idTramite.HasValue) Then
                EstadoInicial = tsWPF.Comun.EstadosAplicacion.Nuevo

                ' A new tramite starts open now, in state Incoado and of type ConsultaArchivo; the
                ' optional registers below may then overwrite Tipo and Descripcion.
                ra = New bdCOASVD.tramites

                ra.FechaApertura = Now
                ra.Estado = bdCOASVD.tramites.EstadoTramiteEnum.Incoado
                ra.Tipo = bdCOASVD.tramites.TipoTramiteEnum.ConsultaArchivo
                If _idRegistroEntrada.HasValue Then
                    Dim re As bdCOASVD.RegistroEntrada
                    ' First throws if the id is not in bd, and that exception reaches the outer
                    ' Catch and is rethrown.
                    re = bd.RegistroEntrada.First(Function(x) x.idRegistroEntrada = _idRegistroEntrada)
                    ra.RegistroEntrada.Add(re)
                    ' When both register ids are given, the exit block runs last: Tipo is reset to
                    ' ConsultaArchivo and the exit register's Contenido replaces the entry
                    ' register's as Descripcion.
                    ra.Tipo = re.Tipo
                    ra.Descripcion = re.Contenido
                End If

                If _idRegistroSalida.HasValue Then
                    Dim rs As bdCOASVD.RegistroSalida
                    rs = bd.RegistroSalida.First(Function(x) x.idRegistroSalida = _idRegistroSalida)
                    ra.RegistroSalida.Add(rs)
                    ra.Tipo = bdCOASVD.tramites.TipoTramiteEnum.ConsultaArchivo
                    ra.Descripcion = rs.Contenido
                End If
            Else

                ' Both the log snapshot and the stored row are opened in Modificar.
                EstadoInicial = tsWPF.Comun.EstadosAplicacion.Modificar

                If _idLog.HasValue Then

                    Try
                        ' The main log holds the tramite serialized as XML. Related registers and
                        ' internal communications were logged separately with idRelacionado
                        ' pointing to this log and are looked up by their Aplicacion tag.
                        Dim L As bdCOASVD.Logs = bd.Logs.First(Function(x) x.idLog = _idLog)
                        ra = tsl5.Utilidades.deserializar(L.LogXML, GetType(bdCOASVD.tramites))

                        ' Only the first related log of each kind is read; a missing one simply
                        ' leaves that collection as deserialized.
                        Dim lrs As Logs = bd.Logs.FirstOrDefault(Function(x) x.idRelacionado = L.idLog And x.Aplicacion = "REGISTROSALIDA")
                        If lrs IsNot Nothing Then
                            Dim rrs As List(Of RegistroSalida) = tsl5.Utilidades.deserializar(lrs.LogXML, GetType(List(Of RegistroSalida)))
                            For Each rs In rrs
                                ra.RegistroSalida.Add(rs)
                            Next
                        End If


                        Dim lre As Logs = bd.Logs.FirstOrDefault(Function(x) x.idRelacionado = L.idLog And x.Aplicacion = "REGISTROENTRADA")
                        If lre IsNot Nothing Then
                            Dim rre As List(Of RegistroEntrada) = tsl5.Utilidades.deserializar(lre.LogXML, GetType(List(Of RegistroEntrada)))
                            For Each re In rre
                                ra.RegistroEntrada.Add(re)
                            Next
                        End If

                        Dim lci As Logs = bd.Logs.FirstOrDefault(Function(x) x.idRelacionado = L.idLog And x.Aplicacion = "COMUNICACIONESINTERNAS")
                        If lci IsNot Nothing Then
                            Dim rci As List(Of bdCOASVD.comunicacionesinternas) = tsl5.Utilidades.deserializar(lci.LogXML, GetType(List(Of bdCOASVD.comunicacionesinternas)))
                            For Each ci In rci
                                ra.comunicacionesinternas.Add(ci)
                            Next
                        End If

                    Catch ex As Exception

                        ' Any failure while rebuilding the snapshot, including a missing log, is
                        ' replaced by this generic message, and the cause is dropped.
                        Throw New Exception("No ha sido posible mostrar el registro del cambio.")

                    End Try

                Else

                    ' First throws when no tramite has this id.
                    ra = bd.tramites.Select(Function(r) r).Where(Function(r) r.idTramite = _idTramite).First

                    Dim rspl As New List(Of bdCOASVD.tramites)
                    rspl.Add(ra)

                End If

            End If

            ' Must follow the assignment of ra, because it derives the register, attachment,
            ' comunicante and recipient lists from ra and bd and binds the two grids.
            RefrescaRegistros()

            ' Rellenamos la ayuda del estado por el que vamos.


            Dim eke As List(Of tsl5.DescripcionValor)
            Dim iek As List(Of Integer)
            ' Converts every member of EstadoTramiteEnum into description/value pairs, so that the
            ' allowed values can be collected.
            eke = tsl5.DescripcionValor.EnumADescripcionValor(GetType(bdCOASVD.tramites.EstadoTramiteEnum))

            'Descartamos del cbEstado solo el estado Archivado
            iek = (From a In eke Where a.Valor <> 100).Select(Function(x) x.Valor).ToList
            cbEstado.ItemsSource = (From a In tsl5.DescripcionValor.EnumADescripcionValor(GetType(bdCOASVD.tramites.EstadoTramiteEnum), iek)).ToList

            ' The ids 1 to 5 here must match the Case branches in ucTramite_EjecutarAccion.
            Dim lac As New List(Of tsWPF.Accion)

            lac.Add(New tsWPF.Accion With {.idAccion = 1, .Descripcion = "ADJUNTAR NUEVO REGISTRO DE SALIDA AL TRÁMITE"})
            lac.Add(New tsWPF.Accion With {.idAccion = 2, .Descripcion = "ADJUNTAR NUEVA COMUNICACIÓN INTERNA AL TRÁMITE"})
            lac.Add(New tsWPF.Accion With {.idAccion = 3, .Descripcion = "ADJUNTAR NUEVO REGISTRO DE ENTRADA AL TRÁMITE"})
            lac.Add(New tsWPF.Accion With {.idAccion = 4, .Descripcion = "ADJUNTAR REGISTROS EXISTENTES DE SALIDA AL TRÁMITE"})
            lac.Add(New tsWPF.Accion With {.idAccion = 5, .Descripcion = "ADJUNTAR REGISTROS EXISTENTES DE ENTRADA AL TRÁMITE"})

            Me.ContenedorAplicacion.cbAcciones.ItemsSource = lac
            ' Preselects the first action, id 1.
            Me.ContenedorAplicacion.beAcciones.EditValue = lac.First.idAccion

            ' Consultation data may be absent, for example on a new tramite, so its temporary
            ' fields are only filled when the record exists.
            If Not ra.DatosConsultaArchivo Is Nothing Then
                ra.DatosConsultaArchivo.RellenaDatosTmp()
            End If

            ' The query is handed to the grid unevaluated; filtering is the same as in
            ' DespuesGuardar.
            gcLogs.ItemsSource = bd.Logs.Where(Function(x) x.id = Me.ra.idTramite And x.Aplicacion = "TRAMITES")

            ' idRegistroAplicacionActual reads this DataContext, so it is only valid after this
            ' line.
            Me.DataContext = ra

            ' Sub-areas bind to child objects rather than to ra. When DatosConsultaArchivo or
            ' RegistroEntradaConsultaArchivo is Nothing, those editors bind to Nothing.
            tbTrabajo.DataContext = ra.Trabajo
            lgDatosConsulta.DataContext = ra.DatosConsultaArchivo
            cbUbicacion.DataContext = ra.DatosConsultaArchivo
            deFechaAbono.DataContext = ra.DatosConsultaArchivo
            cbEnCondicionDe.DataContext = ra.DatosConsultaArchivo
            tiDatosFacturacion.DataContext = ra.DatosConsultaArchivo
            lgInfBasica.DataContext = ra.DatosConsultaArchivo
            tiDatosRepresentante.DataContext = ra.DatosConsultaArchivo
            liNumeroColegiado.DataContext = ra.RegistroEntradaConsultaArchivo
            liDescripcion.DataContext = ra

            liObservaciones.DataContext = ra

            teEmail.DataContext = ra.RegistroEntradaConsultaArchivo
            teTelefono.DataContext = ra.RegistroEntradaConsultaArchivo

            ' Without a Trabajo, gcDocs keeps whatever source it had before.
            If ra.Trabajo IsNot Nothing Then
                gcDocs.ItemsSource = ra.Trabajo.Documentos
            End If

            EstableceDCPrincipal = EstadoInicial

        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try


    End Function

    ''' <summary>
    ''' Creates a fresh context on every call and replaces bd. OtrosDatos lists the related-register
    ''' Aplicacion tags to carry along when the tramite is processed.
    ''' </summary>
    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD
        'Contendra los registros relacionados que quiero mostrar al tramitar.
        bd.OtrosDatos = "REGISTROSALIDA|REGISTROENTRADA"
        Return bd
    End Function


    ''' <summary>
    ''' Reads the user's rights for "AP.TRAMITESCA" but always turns off Nuevos, so this screen
    ''' never offers creating a record through the framework's new button.
    ''' </summary>
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos

        Dim permisosAp As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.TRAMITESCA", bdCOASVD.Utilidades.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\registro\ucTramiteCA.xaml.vb")
        permisosAp.Nuevos = False
        Return permisosAp
    End Function

    ''' <summary>
    ''' Runs when a linked grid cell is clicked and dispatches on the lower-cased column field name.
    ''' Unknown columns do nothing, and every exception is logged through ErrorNoControladoAp and
    ''' shown, never rethrown.
    ''' </summary>
    Private Sub ucTramite_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        Dim idRegistro As Integer
        Dim Tipo As String
        Try


            Select Case Celda.Column.FieldName.ToLower
                Case "numeroregistro"

                    ' The same column name exists in both the attachments view (tvficheros) and
                    ' the registers grid, so the view name decides which current row and which
                    ' type field to use.
                    If CType(Celda.View, TableView).Name.ToLower = "tvficheros" Then
                        Dim re As bdCOASVD.tramites.ArchivoAdjuntoES
                        re = gcFicheros.CurrentItem
                        idRegistro = re.idRegistro
                        Tipo = re.TipoES


                    Else
                        Dim registroEs As bdCOASVD.tramites.RegistroES
                        registroEs = gcRegistros.CurrentItem
                        idRegistro = registroEs.idRegistro
                        Tipo = registroEs.Tipo


                    End If

                    ' Entry registers and internal communications open in a new tab. Exit
                    ' registers open through AbrirUcCL in the main window's document group, with
                    ' the id passed as a parameter. Any other Tipo opens nothing.
                    Select Case Tipo

                        Case "ENTRADA"
                            Dim tr As New ucRegistroEnt(idRegistro, Nothing, Nothing)
                            FuncionesDinamicas.AbrirApEnPestaña(tr, OtrosParametros)

                        Case "SALIDA"
                            Dim tr As New ucRegistroSalida
                            Dim v As dxwInicio = CType(Window.GetWindow(Me), dxwInicio)
                            Comun.AbrirUcCL(tr, v.grupodoc, Nothing, Comun.dcfg, Comun.dcn, 0, bdCOASVD.Utilidades.dsc, Comun.OtrosParametros, idRegistro, True)

                        Case "COMUNICACIÓN INTERNA"
                            Dim tr As New ucComunicacionInterna(idRegistro,,)
                            FuncionesDinamicas.AbrirApEnPestaña(tr, OtrosParametros)
                    End Select
                ' Opens the selected history row in a ucTramite built with that log id, which
                ' shows the logged snapshot.
                Case "idlog"
                    Dim L As bdCOASVD.Logs
                    L = gcLogs.CurrentItem
                    Dim idLog As Integer = L.idLog
                    Dim tr As New ucTramite(, , , idLog)
                    FuncionesDinamicas.AbrirApEnPestaña(tr, "")
                ' Opens the unsealed original. Entry attachments below version 2 are located
                ' through the entry register itself, and later versions through their
                ' archivosadjuntosre row. In both cases re.id is the lookup key.
                Case "verdocumentooriginal"
                    Dim re As bdCOASVD.tramites.ArchivoAdjuntoES
                    re = gcFicheros.CurrentItem

                    Select Case re.TipoES
                        Case "ENTRADA"

                            'Aquí hay que preguntarse si estamos en la versión anterior a la 2, y si lo está entoces lo mostramos como siempre, y sino, se muestra desde un control específico. Para hacer la separación de código.

                            If re.Version < 2 Then
                                Dim reg As RegistroEntrada = bd.RegistroEntrada.First(Function(x) x.idRegistroEntrada = re.id)
                                VisualizaArchivoAdjuntoRE(reg, True)
                            Else
                                Dim arch As archivosadjuntosre = bd.archivosadjuntosre.First(Function(x) x.idArchivo = re.id)
                                ucRegistroEnt.VisualizaArchivoAdjunto(bd, arch, True)
                            End If


                        Case "SALIDA"
                            Dim rs As bdCOASVD.RegistroSalida = bd.RegistroSalida.First(Function(x) x.idRegistroSalida = re.id)
                            ' The exit-register original always uses the plain file, without the
                            ' _REGISTRADO suffix.
                            ucTramiteCA.VisualizaDocumentoOriginalRS(bd, rs)

                        Case "COMUNICACIÓN INTERNA"
                            Dim arch As archivosadjuntosci = bd.archivosadjuntosci.First(Function(x) x.idArchivo = re.id)
                            ucComunicacionInterna.VisualizaArchivoAdjunto(bd, arch)
                    End Select

                ' Same dispatch as for the original, with Original set to False so that the sealed
                ' copy is requested. Internal communications have only one file, so both columns
                ' show the same attachment.
                Case "verdocumentosellado"
                    Dim re As bdCOASVD.tramites.ArchivoAdjuntoES
                    re = gcFicheros.CurrentItem

                    Select Case re.TipoES
                        Case "ENTRADA"
                            'Aquí hay que preguntarse si estamos en la versión anterior a la 2, y si lo está entoces lo mostramos como siempre, y sino, se muestra desde un control específico. Para hacer la separación de código.

                            If re.Version < 2 Then
                                Dim reg As RegistroEntrada = bd.RegistroEntrada.First(Function(x) x.idRegistroEntrada = re.id)
                                VisualizaArchivoAdjuntoRE(reg, False)
                            Else
                                Dim arch As archivosadjuntosre = bd.archivosadjuntosre.First(Function(x) x.idArchivo = re.id)
                                ucRegistroEnt.VisualizaArchivoAdjunto(bd, arch, False)
                            End If

                        Case "SALIDA"
                            Dim rs As bdCOASVD.RegistroSalida = bd.RegistroSalida.First(Function(x) x.idRegistroSalida = re.id)
                            ucTramiteCA.VisualizaDocumentoRS(bd, rs)

                        Case "COMUNICACIÓN INTERNA"
                            Dim arch As archivosadjuntosci = bd.archivosadjuntosci.First(Function(x) x.idArchivo = re.id)
                            ucComunicacionInterna.VisualizaArchivoAdjunto(bd, arch)
                    End Select

                ' Example: NRL "A12-345" looks for "PDF_VISADOS/A12/A12-345.pdf" and, failing
                ' that, for the .zip with the same name; if neither exists it throws.
                Case "verdocumento"
                    Dim doc As bdCOASVD.Documentos
                    doc = gcDocs.CurrentItem

                    Dim ftpServidorCFV As tsFluentFTP.ServidorFTP = bdCOASVD.Utilidades.ConfiguraFTP(bd)
                    Dim rfc As String = "PDF_VISADOS/" & doc.NRL.Split("-")(0) & "/" & doc.NRL & ".pdf"

                    If Not tsFluentFTP.ftp.ExisteFichero(rfc, ftpServidorCFV) Then

                        rfc = IO.Path.ChangeExtension(rfc, "zip")

                        If Not tsFluentFTP.ftp.ExisteFichero(rfc, ftpServidorCFV) Then
                            Throw New Exception("No existe el fichero visado del Documento " & doc.NumeroExpedienteDocumento)
                        End If
                    End If

                    ' Comprobamos antes de nada si existe el acuse de recibo.
                    If Not doc.FicherosColegio.Any(Function(x) x.idFicheroAcuseRecibo.HasValue) Then

                        ' Comprobamos si existe el acuse de recibo
                        Dim rfa = "ACUSES_DOC_VISADOS/" & doc.NRL.Split("-")(0) & "/" & doc.NRL & ".pdf"

                        If Not tsFluentFTP.ftp.ExisteFichero(rfa, ftpServidorCFV) Then
                            Throw New PKICOAS.TSException("No existe acuse de recibo del documento visado " & doc.NumeroExpedienteDocumento & ". Antes debe descargarlo con el programa de visado digital y enviar el acuse de recibo.", "ARCHIVOS_VISADO.FALTA_ACUSE", Nothing)
                        End If

                    End If

                    Dim Temp As String = doc.NRL & ".pdf"

                    Dim s As New IO.MemoryStream
                    ' Downloads whichever visado file was found (pdf or zip) into the memory
                    ' stream and rewinds it to the start.
                    tsFluentFTP.ftp.DescargaFichero(rfc, s, ftpServidorCFV, Nothing)
                    s.Position = 0
                Case Else
            End Select
        Catch ex As Exception
            Comun.ErrorNoControladoAp(Me, ex)
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        End Try


    End Sub


    ''' <summary>
    ''' Before saving, makes the state agree with the closing date, writes the seen/unseen marks the
    ''' user toggled, and warns about notifications if the state changed. Cancelar and MensajesError
    ''' are left untouched.
    ''' </summary>
    Private Sub ucTramite_AntesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, EliminacionManual As Integer) Handles Me.AntesGuardar

        'Si tiene una fecha de cierre, entonces el estado debe ser cerrada.
        If ra.FechaCierre Is Nothing Then
            If ra.Estado >= 100 OrElse ra.Estado = 5 Then
                ra.Estado = bdCOASVD.tramites.EstadoTramiteEnum.EnTramitación
            End If
        Else
            If ra.Estado < 100 AndAlso ra.Estado <> 5 Then
                ra.Estado = 100
            End If
        End If


        Dim listaRe As List(Of bdCOASVD.tramites.RegistroES) = gcRegistros.ItemsSource
        ' Despite the name, this selects rows whose Visualizado flag was changed in the grid, not
        ' deleted rows.
        Dim registrosEliminados As List(Of bdCOASVD.tramites.RegistroES) = (From c In listaRe Where c.VisualizadoCambiado).ToList

        For Each registro In registrosEliminados

            Dim reesc As bdCOASVD.tramites.RegistroES = registro

            ' Exit registers have no seen marks here, so only entry registers and internal
            ' communications are handled.
            Select Case reesc.Tipo

                Case "ENTRADA"

                    ' For entry registers every recipient row of the register is updated,
                    ' whichever department it belongs to.
                    Dim dres = bd.DestinatariosRegEnt.Where(Function(x) x.idRegistroEntrada = reesc.idRegistro).ToList

                    For Each r In dres
                        If reesc.Visualizado Then
                            ' An existing seen date is kept, so marking a register as seen again
                            ' does not move the date; unmarking clears it.
                            If Not r.FechaVistoDepartamento.HasValue Then
                                r.FechaVistoDepartamento = Now
                            End If
                        Else
                            r.FechaVistoDepartamento = Nothing
                        End If
                    Next


                Case "COMUNICACIÓN INTERNA"

                    ' Internal communications only update recipient rows of the current user's
                    ' departments.
                    Dim dci = bd.destinatarioscomunicacioninterna.Where(Function(x) x.idComunicacion = reesc.idRegistro AndAlso x.idComunicacion.HasValue AndAlso bdCOASVD.Utilidades.idDepartamentos.Contains(x.idDepartamento)).ToList

                    For Each r In dci
                        If reesc.Visualizado Then
                            If Not r.FechaVistoDepartamento.HasValue Then
                                r.FechaVistoDepartamento = Now
                            End If
                        Else
                            r.FechaVistoDepartamento = Nothing
                        End If
                    Next
            End Select

        Next

        ' Only existing tramites are compared. A separate, disposed context reads the stored state
        ' so that the comparison sees the database value and not the pending change tracked in bd.
        If Estado = tsWPF.Comun.EstadosAplicacion.Modificar Then
            Using l As bdCOASVD.COASVDEntities = bdCOASVD.Utilidades.NuevoContextoCOASVD
            Dim ft As bdCOASVD.tramites = l.tramites.First(Function(x) x.idTramite = ra.idTramite)
            If ra.Estado <> ft.Estado Then
                ' A positive return value is shown as a count of comunicantes without cif, for
                ' whom no state-change notification could be generated.
                Dim nt As Integer = bdCOASVD.notificaciones.GeneraNotificacionTramite(ra.idTramite, ra.Estado)
                If nt > 0 Then
                    DevExpress.Xpf.Core.DXMessageBox.Show("Atención, hay " & nt.ToString & " comunicantes sin cif a los que no se les puede generar la notificación de cambio de estado.")

                End If
            End If
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Actions 1 to 3 save first and only open the new linked record when Guardar returns False,
    ''' passing ra.idTramite so the new record belongs to this tramite. Actions 4 and 5 attach
    ''' existing registers in memory, and those links are only stored on the next save.
    ''' </summary>
    Private Sub ucTramite_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion
        Try
            Select Case idAccion

                Case 1  'Añadir Registro de Salida
                    If Not Me.Guardar(Nothing, Nothing, False, True, 0) Then

                        Dim l As New ucRegistroSalida(ra.idTramite)
                        Dim v As dxwInicio = CType(Window.GetWindow(Me), dxwInicio)
                        Comun.AbrirUcCL(l, v.grupodoc, Nothing, Comun.dcfg, Comun.dcn, 0, bdCOASVD.Utilidades.dsc, Comun.OtrosParametros, Nothing, True)

                    End If

                Case 2
                    'Añadir Comunicación Interna
                    If Not Me.Guardar(Nothing, Nothing, False, True, 0) Then
                        Dim l As New ucComunicacionInterna(,, ra.idTramite)
                        FuncionesDinamicas.AbrirApEnPestaña(l, "")
                    End If

                Case 3
                    'Añadir Registro de Entrada
                    If Not Me.Guardar(Nothing, Nothing, False, True, 0) Then
                        Dim l As New ucRegistroEnt(Nothing, Nothing, ra.idTramite)
                        FuncionesDinamicas.AbrirApEnPestaña(l, "")
                    End If
                Case 4 'ADJUNTAR REGISTROS EXISTENTES DE SALIDA AL TRÁMITE
                    ' The dialog receives bd and the ids already attached. The registers it
                    ' returns are added to ra.RegistroSalida, and RefrescaRegistros then rebuilds
                    ' the grids to show them.
                    Dim dxw As New dxwRegistrosSalida(bd, (From c In ra.RegistroSalida Select c.idRegistroSalida).ToList)
                    dxw.ShowDialog()
                    If dxw.DialogResult Then
                        For Each rs In dxw.RegistrosSeleccionados
                            ra.RegistroSalida.Add(rs)
                        Next
                        RefrescaRegistros()
                    End If
                Case 5 'ADJUNTAR REGISTROS EXISTENTES DE ENTRADA AL TRÁMITE
                    Dim dxw As New dxwRegistrosEntrada(bd, (From c In ra.RegistroEntrada Select c.idRegistroEntrada).ToList)
                    dxw.ShowDialog()
                    If dxw.DialogResult Then
                        For Each re In dxw.RegistrosSeleccionados
                            ra.RegistroEntrada.Add(re)
                        Next
                        RefrescaRegistros()
                    End If
            End Select
        Catch ex As Exception
            ' Errors here are only shown to the user, not logged.
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        End Try

    End Sub

    ''' <summary>
    ''' Subrutina que visualiza un registro de entrada.
    ''' </summary>
    ''' <param name="re"></param>
    ''' <param name="Original">Si debe mostrar el archivo original(sin sellar) o bien el original sellado.</param>
    Friend Sub VisualizaArchivoAdjuntoRE(re As bdCOASVD.RegistroEntrada, Original As Boolean)
        ' The attachment layout comes from the current row of gcFicheros, not from the parameter,
        ' so this has to be called while that row is selected. Enlazar ensures that.
        Dim re1 As bdCOASVD.RegistroEntrada = re
        ' Visualiza el fichero que está adjunto
        Dim gc As bdCOASVD.tramites.ArchivoAdjuntoES

        gc = gcFicheros.CurrentItem


        Try
            Dim ficheroTMP As String
            Dim rutaper As String
            Dim final As String
            'Hay que ver si será necesario si el fichero está el ftp consultar el contenido para saber si es aceptado, rechazado o validado.
            ficheroTMP = tsl5.Utilidades.ObtieneFicheroAleatorio(Comun.RutaTemporal, "pdf")
            rutaper = ""

            final = ""
            If Not Original Then
                final = "_REGISTRADO"
            End If


            ' Version 1 files live at a flat path. Example: NumeroRegistro "E3-42", sealed, gives
            ' "REGISTRO/ENTRADA/E3/E3-42_REGISTRADO.pdf"; an unnumbered register uses its
            ' idRegistroEntrada instead.
            If gc.Version < 2 Then
                If re1.FechaRegistro IsNot Nothing Then
                    rutaper = "REGISTRO/ENTRADA/" & re1.NumeroRegistro.Split("-")(0) & "/" & re1.NumeroRegistro & final & ".pdf"
                Else
                    rutaper = "REGISTRO/ENTRADA/" & re1.idRegistroEntrada.ToString & final & ".pdf"
                End If
            Else
                ' From version 2, originals sit in a folder named after the register and keep the
                ' attachment's own name and extension. Example:
                ' "REGISTRO/ENTRADA/E3/E3-42/escrito.docx". The sealed copy remains one pdf per
                ' register.
                Dim arch As archivosadjuntosre = bd.archivosadjuntosre.FirstOrDefault(Function(x) x.idArchivo = gc.id)

                If Not Original Then
                    final = "_REGISTRADO"
                End If

                If re1.FechaRegistro IsNot Nothing Then
                    If Original Then
                        rutaper = "REGISTRO/ENTRADA/" & re1.NumeroRegistro.Split("-")(0) & "/" & re1.NumeroRegistro & "/" & IO.Path.GetFileNameWithoutExtension(arch.NombreArchivo) & final & IO.Path.GetExtension(arch.NombreArchivo)
                    Else
                        rutaper = "REGISTRO/ENTRADA/" & re1.NumeroRegistro.Split("-")(0) & "/" & re1.NumeroRegistro & final & ".pdf"
                    End If
                Else
                    If Original Then
                        rutaper = "REGISTRO/ENTRADA/" & re1.idRegistroEntrada.ToString & "/" & IO.Path.GetFileNameWithoutExtension(arch.NombreArchivo) & final & IO.Path.GetExtension(arch.NombreArchivo)
                    Else
                        ' An unnumbered version-2 register has no sealed file, so asking for it
                        ' raises a TSException that the Catch below shows as a plain warning.
                        Throw New PKICOAS.TSException("Registro no numerado", "REGISTRO_ENTRADA.NO_NUMERADO", Nothing)
                    End If
                End If
            End If


            Dim ftpServidorREGES As tsFluentFTP.ServidorFTP = bdCOASVD.Utilidades.ConfiguraFTPREGES(bd)

            ' Downloaded from the register server configured by ConfigureFTPREGES without transfer
            ' verification, then handed to the shell to open with the associated program.
            tsFluentFTP.ftp.DescargaFichero(ficheroTMP, rutaper, ftpServidorREGES, Nothing, FluentFTP.FtpVerify.None)
            Process.Start(ficheroTMP)
        Catch ex As PKICOAS.TSException
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Atención")
        Catch ex As Exception
            ' Unexpected errors are also reported through GeneraRegistroCorreoExcepcion before
            ' being shown, unlike TSException, which is only displayed.
            Comun.GeneraRegistroCorreoExcepcion(Nothing, ex, "ucRegistroEntrada", Nothing)
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Atención")
        End Try
    End Sub

    ''' <summary>
    ''' Muestra el documento de registro sellado de salida, si no está sellado muestra el original.
    ''' </summary>
    ''' <param name="ra"></param>
    Friend Shared Sub VisualizaDocumentoRS(bd As COASVDEntities, ra As bdCOASVD.RegistroSalida)
        ' Shared, so it can be called without an open ucTramiteCA, as Enlazar does through the
        ' class name.
        Try

            ' An empty hash of the pending-signature file means nothing was uploaded yet, so there
            ' is no document to show.
            If tsl5.Extensiones.StringExtensions.NothingAVacio(ra.SHA256FicheroPendienteFirma) = "" Then
                Throw New PKICOAS.TSException("Aún no se ha añadido ningún fichero al registro", "ERROR_SIMPLE.FICHERO_NO_AÑADIDO", Nothing)
            End If

            Dim pathFicheroTMP As String
            Dim pathFicheroFTP As String

            ' A registered record shows its sealed file and a prepared but unregistered one shows
            ' its plain file. Example: "S7-15" downloads "REGISTRO/SALIDA/S7/S7-15_REGISTRADO.pdf"
            ' to a temporary file named "S7S7-15_REGISTRADO.pdf".
            If ra.FechaRegistro IsNot Nothing Then
                pathFicheroTMP = Comun.RutaTemporal & ra.NumeroRegistro.Split("-")(0) & ra.NumeroRegistro & "_REGISTRADO.pdf"
                pathFicheroFTP = "REGISTRO/SALIDA/" & ra.NumeroRegistro.Split("-")(0) & "/" & ra.NumeroRegistro & "_REGISTRADO.pdf"
            Else
                If ra.FechaPreparacion IsNot Nothing Then
                    pathFicheroTMP = Comun.RutaTemporal & ra.idRegistroSalida.ToString & ".pdf"
                    pathFicheroFTP = "REGISTRO/SALIDA/" & ra.idRegistroSalida.ToString & ".pdf"
                Else
                    ' A plain Exception, so it takes the second Catch and is also reported through
                    ' GeneraRegistroCorreoExcepcion.
                    Throw New Exception("El registro aún no se ha preparado")
                End If
            End If

            ' The temporary name is fixed per record, so an earlier copy is deleted first. If it
            ' cannot be deleted it is taken as still open in a viewer, and the user is asked to
            ' close it.
            If IO.File.Exists(pathFicheroTMP) Then
                Try
                    IO.File.Delete(pathFicheroTMP)
                Catch ex As Exception
                    Throw New PKICOAS.TSException("El fichero que quiere visualizar ya está abierto. Ciérrelo e inténtelo de nuevo", "FICHERO_ABIERTO", Nothing)
                End Try
            End If

            Dim ftpServidorREGES As tsFluentFTP.ServidorFTP = bdCOASVD.Utilidades.ConfiguraFTPREGES(bd)

            tsFluentFTP.ftp.DescargaFichero(pathFicheroTMP, pathFicheroFTP, ftpServidorREGES, Nothing, FluentFTP.FtpVerify.None)

            Process.Start(pathFicheroTMP)
        Catch ex As PKICOAS.TSException
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Atención")
        Catch ex As Exception
            Comun.GeneraRegistroCorreoExcepcion(Nothing, ex, "ucRegistroSalida", Nothing)
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Atención")
        End Try

    End Sub

    ''' <summary>
    ''' Muestra el documento de registro original, sin sellar.
    ''' </summary>
    ''' <param name="ra"></param>
    Friend Shared Sub VisualizaDocumentoOriginalRS(bd As COASVDEntities, ra As bdCOASVD.RegistroSalida)
        ' The original keeps the same FTP name minus the _REGISTRADO suffix. The temporary file is
        ' always named after idRegistroSalida, whether or not the record is numbered.
        Try

            Dim pathFicheroTMP As String = Comun.RutaTemporal & ra.idRegistroSalida.ToString & ".pdf"
            Dim pathFicheroFTP As String

            If ra.FechaRegistro IsNot Nothing Then
                pathFicheroFTP = "REGISTRO/SALIDA/" & ra.NumeroRegistro.Split("-")(0) & "/" & ra.NumeroRegistro & ".pdf"
            Else
                If ra.FechaPreparacion IsNot Nothing Then
                    pathFicheroFTP = "REGISTRO/SALIDA/" & ra.idRegistroSalida.ToString & ".pdf"
                Else
                    Throw New Exception("El registro aún no se ha preparado")
                End If
            End If

            ' Same delete-or-ask rule as in VisualizaDocumentoRS for the fixed temporary name.
            If IO.File.Exists(pathFicheroTMP) Then
                Try
                    IO.File.Delete(pathFicheroTMP)
                Catch ex As Exception
                    Throw New PKICOAS.TSException("El fichero que quiere visualizar ya está abierto. Ciérrelo e inténtelo de nuevo", "FICHERO_ABIERTO", Nothing)
                End Try
            End If

            Dim ftpServidorREGES As tsFluentFTP.ServidorFTP = bdCOASVD.Utilidades.ConfiguraFTPREGES(bd)

            tsFluentFTP.ftp.DescargaFichero(pathFicheroTMP, pathFicheroFTP, ftpServidorREGES, Nothing, FluentFTP.FtpVerify.None)

            Process.Start(pathFicheroTMP)
        Catch ex As PKICOAS.TSException
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Atención")
        Catch ex As Exception
            Comun.GeneraRegistroCorreoExcepcion(Nothing, ex, "ucRegistroSalida", Nothing)
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Atención")
        End Try
    End Sub

    ''' <summary>
    ''' On entering Modificar, a snapshot from a log is made fully editable. Coming from Nuevo,
    ''' which happens after the first save, the read-only fields of ra are recomputed.
    ''' </summary>
    Private Sub ucTramite_EstadoCambiado(EstadoAnterior As tsWPF.Comun.EstadosAplicacion, EstadoNuevo As tsWPF.Comun.EstadosAplicacion) Handles Me.EstadoCambiado

        Select Case EstadoNuevo

            Case tsWPF.Comun.EstadosAplicacion.Modificar
                If _idLog.HasValue Then
                    ' Si viene de un log no implementado del todo me interesa que todos los campos sean editables por si hay que cambiar datos, por lo menos saber que tengo las opciones.
                    EstableceSoloLectura(False)
                End If
                If EstadoAnterior = tsWPF.Comun.EstadosAplicacion.Nuevo Then
                    ra.RefrescaCamposSoloLectura()
                End If


        End Select

    End Sub

    ''' <summary>
    ''' Runs after a bound field updates; sender.parent is taken as the tsLayoutItem whose
    ''' NombreCampo identifies the field. Errors are shown with their message and not rethrown.
    ''' </summary>
    Private Sub ucTramite_CampoActualizado(sender As Object, e As System.Windows.Data.DataTransferEventArgs) Handles Me.CampoActualizado

        Try
            Dim v As tsWPF.tsLayoutItem
            v = sender.parent

            Select Case v.PropiedadesTS.NombreCampo.ToLower


                'Si se rellena la fecha de cierre el estado debería ser de cerrado
                Case "fechacierre"

                    ' Applies the same rule as AntesGuardar as soon as the closing date is edited,
                    ' so the state shown follows the date before saving.
                    If ra.FechaCierre Is Nothing Then
                        If ra.Estado >= 100 OrElse ra.Estado = 5 Then
                            ra.Estado = bdCOASVD.tramites.EstadoTramiteEnum.EnTramitación
                        End If
                    Else
                        If ra.Estado < 100 AndAlso ra.Estado <> 5 Then
                            ra.Estado = 100
                        End If
                    End If

                Case "estado"
                    If ra.FechaCierre Is Nothing Then
                        ' Only states 100–103 and 5 set a closing date here, and any other state
                        ' clears it. With a closing date set, choosing 5 therefore keeps the date.
                        If ra.Estado = 100 OrElse ra.Estado = 101 OrElse ra.Estado = 102 OrElse ra.Estado = 103 OrElse ra.Estado = 5 Then
                            ra.FechaCierre = Now
                        End If
                    Else

                        If ra.Estado <> 100 AndAlso ra.Estado <> 101 AndAlso ra.Estado <> 102 AndAlso ra.Estado <> 103 AndAlso ra.Estado <> 5 Then
                            ra.FechaCierre = Nothing
                        End If
                    End If

            End Select
        Catch ex As Exception
            ' The caption names this handler so that its messages can be told apart from those of
            ' other handlers.
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error apcl_CampoActualizado")
        End Try
    End Sub


    ''' <summary>
    ''' Fills the lookup combos from the Enumeraciones groups "TD" and "UBCA", sorted by
    ''' description; both domicile combos share one list.
    ''' </summary>
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
        Dim tds = (From t In bd.Enumeraciones Where t.GruposEnumeraciones.Grupo = "TD" Order By t.Descripcion Select t.Descripcion).ToList
        cbTipoDomicilio.ItemsSource = tds
        cbTipoDomicilioF.ItemsSource = tds

        cbEnCondicionDe.ItemsSource = tsl5.DescripcionValor.EnumADescripcionValor(GetType(bdCOASVD.consultasaarchivo.TipoSolicitanteEnum))

        cbUbicacion.ItemsSource = (From u In bd.Enumeraciones Where u.GruposEnumeraciones.Grupo = "UBCA" Order By u.Descripcion Select u.Descripcion).ToList

    End Sub

    Private Sub gcRegistros_AntesEliminar(gc As tsWPF.tsGridControl, ByRef Cancelar As Boolean) Handles gcRegistros.AntesEliminar
        ' Always cancels the grid's own deletion, because the rows are derived views. The link is
        ' removed from ra's collection instead and the rows are rebuilt; rows of any other Tipo
        ' are left as they are.
        Cancelar = True
        Dim reesc As bdCOASVD.tramites.RegistroES
        reesc = gcRegistros.CurrentItem
        If reesc.Tipo = "ENTRADA" Then
            ' First throws if the row's register is no longer in the collection.
            ra.RegistroEntrada.Remove(ra.RegistroEntrada.First(Function(x) x.idRegistroEntrada = reesc.idRegistro))
        ElseIf reesc.Tipo = "SALIDA" Then
            ra.RegistroSalida.Remove(ra.RegistroSalida.First(Function(x) x.idRegistroSalida = reesc.idRegistro))
        End If
        RefrescaRegistros()
    End Sub

    ''' <summary>
    ''' Recomputes read-only fields, resets the derived register and attachment lists, refills
    ''' comunicantes and recipients from bd, and only then rebinds both grids, so they see the fresh
    ''' lists. Errors are rethrown with the same message.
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


    Private Sub tvRegistros_ShowingEditor(sender As Object, e As DevExpress.Xpf.Grid.ShowingEditorEventArgs) Handles tvRegistros.ShowingEditor

        'Desde el tramite y según se requiera se podrán editar si están leidos o no los registros que están adjunstos
        'el visualizado aquí solo se podrá modificar por los que están incluídos en el rgistro de salida.
        Dim reesc As bdCOASVD.tramites.RegistroES
        ' The row is fetched by the editor's row handle, not by the current item, because the
        ' editor may open on a row that is not focused.
        reesc = gcRegistros.GetRow(e.RowHandle)

        If e.Column.FieldName.ToLower = "visualizado" Then
            ' Only registers belonging to the user can have their seen mark edited; for others the
            ' editor is suppressed.
            If Not reesc.PerteneceAlUsuario Then
                e.Cancel = True
                e.Handled = True
            End If
        End If

    End Sub

    Private Sub tvRegistros_CellValueChanged(sender As Object, e As DevExpress.Xpf.Grid.CellValueChangedEventArgs) Handles tvRegistros.CellValueChanged
        Dim registroEs As bdCOASVD.tramites.RegistroES
        registroEs = gcRegistros.CurrentItem


        Select Case e.Column.FieldName.ToLower
            Case "visualizado"
                ' VistoPor must start with a count followed by a space; only the count changes.
                ' Example: "2 de 5" becomes "3 de 5" when checked and "1 de 5" when unchecked.
                Dim t() As String = registroEs.VistoPor.Split(New Char() {" "c}, 2)
                If registroEs.Visualizado Then
                    registroEs.VistoPor = (CType(t(0), Integer) + 1).ToString & " " & t(1)
                Else
                    registroEs.VistoPor = (CType(t(0), Integer) - 1).ToString & " " & t(1)
                End If

        End Select

    End Sub


    Private Sub beNumeroExpediente_DefaultButtonClick(sender As Object, e As RoutedEventArgs)

        ' The member list passed to the job picker is sorted by surname, then first name, then
        ' member number.
        Dim lc As List(Of ColegiadoReducido) = ColegiadoReducido.ListadoColegiadoReducido(bd.Colegiados.OrderBy(Function(x) x.Apellidos).ThenBy(Function(x) x.Nombre).ThenBy(Function(x) x.NumeroColegiado))
        Dim ven As New dxwTrabajos(bd, lc, Nothing)
        ven.ShowDialog()
        If ven.DialogResult Then
            ' The selected jobs are stored on the consultation, and then ra.Trabajo is read again
            ' to rebind the job box and the documents grid.
            ra.ConsultaAArchivo.Trabajos = ven.RegistrosSeleccionado
            tbTrabajo.DataContext = ra.Trabajo

            gcDocs.ItemsSource = ra.Trabajo.Documentos

        End If

    End Sub

    Private Sub btIrAlTrabajo_Click(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub BeCodigoPostal_DefaultButtonClick(sender As Object, e As RoutedEventArgs)

        ' Works only while the record is editable (save button enabled) and has consultation data.
        ' The chosen postal code and municipality then go to the main or the billing address,
        ' depending on the field behind the button.
        If Me.ContenedorAplicacion.btGuardar.IsEnabled AndAlso ra.DatosConsultaArchivo IsNot Nothing Then
            Dim NC As New dxwCodigosPostales(bd, "")
            NC.ShowDialog()
            If NC.DialogResult Then
                ' The validation error key is "validando-" plus the field name, matching how the
                ' framework files errors per field.
                Me.ErroresValidacion.EliminaError("validando-" & sender.parent.propiedadests.NombreCampo)

                ' First throws if the dialog returns a municipality code that bd does not know.
                Dim m As Municipios = bd.Municipios.First(Function(x) x.CodigoMunicipio = NC.CodigoMunicipio)
                Dim bed As ButtonEdit = CType(sender, ButtonEdit)

                If sender.parent.propiedadests.NombreCampo.ToLower = "codigopostal" Then
                    ra.DatosConsultaArchivo.CodigoPostal = NC.CodigoPostal
                    ra.DatosConsultaArchivo.CodigoMunicipio = NC.CodigoMunicipio
                    ra.DatosConsultaArchivo.PoblacionTMP = m.Nombre
                    ra.DatosConsultaArchivo.ProvinciaTMP = m.Provincias.Nombre
                Else
                    ra.DatosConsultaArchivo.CodigoPostalFactura = NC.CodigoPostal
                    ra.DatosConsultaArchivo.CodigoMunicipioFactura = NC.CodigoMunicipio
                    ra.DatosConsultaArchivo.PoblacionFacturaTMP = m.Nombre
                    ra.DatosConsultaArchivo.ProvinciaFacturaTMP = m.Provincias.Nombre
                End If
            End If
        End If
    End Sub

    Private Sub BtAñadirCodigoPostal_Click(sender As Object, e As RoutedEventArgs)
        ' Opens the dialog for adding a new municipality, then fills the same address fields as
        ' BeCodigoPostal_DefaultButtonClick from the code it returns.
        If Me.ContenedorAplicacion.btGuardar.IsEnabled Then
            Dim ANC As New dxwAgregarNuevoMunicipio("")
            ANC.ShowDialog()
            If ANC.DialogResult Then
                Me.ErroresValidacion.EliminaError("validando-" & sender.parent.propiedadests.NombreCampo)

                Dim m As Municipios = bd.Municipios.First(Function(x) x.CodigoMunicipio = ANC._CodigoMunicipio)
                Dim bed As ButtonEdit = CType(sender, ButtonEdit)

                If sender.parent.propiedadests.NombreCampo.ToLower = "codigopostal" Then
                    ra.DatosConsultaArchivo.CodigoPostal = ANC._CodigoPostal
                    ra.DatosConsultaArchivo.CodigoMunicipio = ANC._CodigoMunicipio
                    ra.DatosConsultaArchivo.PoblacionTMP = m.Nombre
                    ra.DatosConsultaArchivo.ProvinciaTMP = m.Provincias.Nombre
                Else
                    ra.DatosConsultaArchivo.CodigoPostalFactura = ANC._CodigoPostal
                    ra.DatosConsultaArchivo.CodigoMunicipioFactura = ANC._CodigoMunicipio
                    ra.DatosConsultaArchivo.PoblacionFacturaTMP = m.Nombre
                    ra.DatosConsultaArchivo.ProvinciaFacturaTMP = m.Provincias.Nombre
                End If
            End If
        End If
    End Sub

    Private Sub ButtonEdit_DefaultButtonClick(sender As Object, e As RoutedEventArgs)

    End Sub


    ''' <summary>
    ''' Validates and completes the cif and postal code fields of the consultation data. Corrections
    ''' are reported back through ValorOriginalCambiado, and a TSException marks the value as wrong;
    ''' everything thrown is logged and shown by the Catch.
    ''' </summary>
    Private Sub ucTramiteCA_ValidarControl(sender As Object, e As DevExpress.Xpf.Editors.ValidationEventArgs, ByRef ErrorValidacion As tsWPF.ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles Me.ValidarControl
        Try

            Dim propts As tsWPF.PropiedadesTS
            propts = sender.parent.propiedadests
            If propts IsNot Nothing Then
                Dim cai As bdCOASVD.consultasaarchivo
                cai = ra.DatosConsultaArchivo

                Select Case propts.NombreCampo.ToLower
                    Case "ciffactura"
                        If e.Value IsNot Nothing Then
                            ' When the value returned by CalculoLetraCif differs from the
                            ' upper-cased input, the corrected value is written to the record and
                            ' handed back to the editor.
                            Dim cifTmp As String = tsl5.Utilidades.CalculoLetraCif(CType(e.Value, String))
                            If cifTmp <> e.Value.ToString.ToUpper Then
                                cai.CIFFactura = cifTmp
                                ValorOriginalCambiado = cifTmp
                            End If
                        End If
                    Case "cifrepresentante"
                        If e.Value IsNot Nothing Then
                            Dim cifTmp As String = tsl5.Utilidades.CalculoLetraCif(CType(e.Value, String))
                            If cifTmp <> e.Value.ToString.ToUpper Then
                                cai.CIFRepresentante = cifTmp
                                ValorOriginalCambiado = cifTmp
                            End If
                        End If

                    Case "codigopostal"
                        ' Skips empty values and values equal to the stored code, so the lookups
                        ' only run on a real change.
                        If e.Value IsNot Nothing AndAlso e.Value.ToString <> "" AndAlso e.Value.ToString <> cai.CodigoPostal Then

                            Dim nc As String = e.Value.ToString

                            ' A postal code needs exactly 5 characters, and its first two must be
                            ' a known province code. Example: "28xxx" passes only if province "28"
                            ' exists in Provincias.
                            If nc.Length <> 5 Then
                                Throw New PKICOAS.TSException("El código postal no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO", Nothing)
                            End If

                            Dim provincia As String = nc.Substring(0, 2)

                            If Not bd.Provincias.Any(Function(x) x.CodigoProvincia = provincia) Then

                                Throw New PKICOAS.TSException("El código postal no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO", Nothing)

                            End If

                            ' The number of matches decides what happens: 0 offers to create the
                            ' code, 1 fills town and province directly, and more than 1 asks the
                            ' user to choose the municipality. Cancelling either dialog rejects
                            ' the value.
                            Select Case bd.CodigosPostales.Count(Function(x) x.CodigoPostal = nc)
                                Case 0
                                    Dim cp As New dxwAgregarNuevoCodigoPostal(nc)

                                    If cp.ShowDialog Then
                                        Dim m As CodigosPostales = bd.CodigosPostales.First(Function(x) x.CodigoPostal = nc)
                                        cai.PoblacionTMP = m.Municipios.Nombre
                                        cai.ProvinciaTMP = m.Municipios.Provincias.Nombre

                                    Else
                                        Throw New PKICOAS.TSException("El código postal no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_CONTRARIO_INCORRECTO", Nothing)
                                    End If

                                Case 1
                                    Dim m As CodigosPostales = bd.CodigosPostales.First(Function(x) x.CodigoPostal = nc)
                                    cai.PoblacionTMP = m.Municipios.Nombre
                                    cai.ProvinciaTMP = m.Municipios.Provincias.Nombre

                                Case Else
                                    Dim dxwCP As New dxwCodigosPostales(bd, nc)
                                    If dxwCP.ShowDialog Then
                                        Dim m As Municipios = bd.Municipios.First(Function(x) x.CodigoMunicipio = dxwCP.CodigoMunicipio)
                                        cai.PoblacionTMP = m.Nombre
                                        cai.ProvinciaTMP = m.Provincias.Nombre
                                    Else
                                        Throw New PKICOAS.TSException("El código postal no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO", Nothing)
                                    End If

                            End Select

                            ' After town and province are set, the remaining temporary display
                            ' fields are recomputed from the new data.
                            cai.RefrescaDatosTmp()

                        End If
                    ' Mirrors the codigopostal branch for the billing address, writing the billing
                    ' town and province and using the billing error texts.
                    Case "codigopostalfactura"
                        If e.Value IsNot Nothing AndAlso e.Value.ToString <> "" AndAlso e.Value.ToString <> cai.CodigoPostalFactura Then

                            Dim nc As String = e.Value.ToString

                            If nc.Length <> 5 Then
                                Throw New PKICOAS.TSException("El código postal de facturación no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO", Nothing)
                            End If

                            Dim provincia As String = nc.Substring(0, 2)

                            If Not bd.Provincias.Any(Function(x) x.CodigoProvincia = provincia) Then

                                Throw New PKICOAS.TSException("El código postal de facturación no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO", Nothing)

                            End If

                            Select Case bd.CodigosPostales.Count(Function(x) x.CodigoPostal = nc)
                                Case 0
                                    Dim cp As New dxwAgregarNuevoCodigoPostal(nc)

                                    If cp.ShowDialog Then
                                        Dim m As CodigosPostales = bd.CodigosPostales.First(Function(x) x.CodigoPostal = nc)
                                        cai.PoblacionFacturaTMP = m.Municipios.Nombre
                                        cai.ProvinciaFacturaTMP = m.Municipios.Provincias.Nombre

                                    Else
                                        Throw New PKICOAS.TSException("El código postal de facturación no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_CONTRARIO_INCORRECTO", Nothing)
                                    End If

                                Case 1
                                    Dim m As CodigosPostales = bd.CodigosPostales.First(Function(x) x.CodigoPostal = nc)
                                    cai.PoblacionFacturaTMP = m.Municipios.Nombre
                                    cai.ProvinciaFacturaTMP = m.Municipios.Provincias.Nombre

                                Case Else
                                    Dim dxwCP As New dxwCodigosPostales(bd, nc)
                                    If dxwCP.ShowDialog Then
                                        Dim m As Municipios = bd.Municipios.First(Function(x) x.CodigoMunicipio = dxwCP.CodigoMunicipio)
                                        cai.PoblacionFacturaTMP = m.Nombre
                                        cai.ProvinciaFacturaTMP = m.Provincias.Nombre
                                    Else
                                        Throw New PKICOAS.TSException("El código postal de facturación no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO", Nothing)
                                    End If

                            End Select

                            cai.RefrescaDatosTmp()

                        End If
                End Select
            End If
        Catch ex As Exception
            ' Validation errors, including the deliberate TSException rejections above, are logged
            ' and shown here and never leave the handler.
            Comun.ErrorNoControladoAp(Me, ex)
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        End Try

    End Sub


End Class
