' A WPF editor for one procedure record (`tramites`) and its first licence-processing row, bound
' to DevExpress grids and layout items. `EstableceDCPrincipal` loads one of three things: a new
' record seeded from an entry or exit register, a snapshot rebuilt from change logs, or the stored
' row. It then binds the panes. Grid cell clicks in `Enlazar` open linked records, attached PDFs
' or a rich-text editor for a step's document. Edited documents stay in memory on the step until
' `AntesGuardar` writes them to `Ficheros`. `EjecutarAccion` drives the workflow: it appends the
' next allowed step or requests invoice and payment generation. The `Visualiza*` helpers download
' a register PDF over FTP to a temporary file and open it.
Imports tsWPF
Imports tsWPF.Comun
Imports tsl5
Imports bdCOASVD
Imports System.Data.Objects
Imports DevExpress.Xpf.Grid
Imports PKICOAS
Imports System.Data
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.LayoutControl
Imports System.Windows
Imports DevExpress.Xpf.Bars
Imports tsFluentFTP
Imports FluentFTP


''' <summary>
''' Hosted by the `tsUserControl` base, which raises the `Guardar`/`Enlazar`/`EstadoCambiado` style
''' events handled below and supplies `Estado`, `ContenedorAplicacion` and the read-only helpers.
''' </summary>
Public Class ucTramiteTL
    Inherits tsUserControl
    ''' <summary>
    ''' The `tramites` entity bound as `DataContext`. `EstableceDCPrincipal` replaces it on each
    ''' load, and nearly every handler reads or changes it.
    ''' </summary>
    Private ra As tramites
    ''' <summary>
    ''' First `tramitacioneslicencias` row of `ra`, or Nothing. Actions 1 and 2, the job picker and
    ''' the invoice link all read its members, so they rely on the loaded record having such a row.
    ''' </summary>
    Private tl As tramitacioneslicencias
    ''' <summary>
    ''' Context created in `ObtieneBD` and used for every lookup in this control. `AntesGuardar`
    ''' opens its own second context for the state comparison and the file writes.
    ''' </summary>
    Private bd As COASVDEntities
    Private _idTramite As Integer?
    Private _idRegistroEntrada As Integer?
    Private _idRegistroSalida As Integer?
    ''' <summary>
    ''' When set, the control shows a change-log snapshot instead of the live row. It also adds the
    ''' "R.C." / "RC:" suffix to the key and title.
    ''' </summary>
    Private _idLog As Integer?
    ''' <summary>
    ''' The step whose document is open in `dxwEditor`. `GuardarEditor` writes into it, so it must
    ''' not change while the editor dialog is open.
    ''' </summary>
    Private GestActual As gestionestramites
    Private ltgt As List(Of situacionestramites)
    ''' <summary>
    ''' Only stores the ids. `EstableceDCPrincipal` reads them later to choose between a new record,
    ''' a log snapshot and an existing row.
    ''' </summary>
    Public Sub New(idTramite As Integer?, Optional idRegistroEntrada As Integer? = Nothing, Optional idRegistroSalida As Integer? = Nothing, Optional idLog As Integer? = Nothing)
        MyBase.New()
        _idTramite = idTramite
        _idRegistroEntrada = idRegistroEntrada
        _idRegistroSalida = idRegistroSalida
        _idLog = idLog
        ' Llamada requerida por el Diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de llamar a InitializeComponent().

    End Sub
    ''' <summary>
    ''' Builds the key of the open record from the bound `tramites`, so it is only valid after a
    ''' load. For example, idTramite 42 with `_idLog` 7 gives "tramite.42 R.C.:7", and without a log
    ''' gives "tramite.42".
    ''' </summary>
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Estado = EstadosAplicacion.NUEVO Then
                Return "tramite.Nuevo"
            Else
                If _idLog.HasValue Then
                    Return "tramite." & DirectCast(DataContext, tramites).idTramite.ToString & " R.C.:" & _idLog.ToString
                Else
                    Return "tramite." & DirectCast(DataContext, tramites).idTramite.ToString
                End If
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Trámite"
        End Get
    End Property
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "tramites"
        End Get
    End Property
    ''' <summary>
    ''' Sets the panel caption and its Tag. For example, editing procedure 42 with log 7 gives
    ''' caption "Trámite 42 RC: 7" and Tag "Trámite RC.42RC: 7", because the Tag concatenation has
    ''' no space before "RC:".
    ''' </summary>
    Public Overrides Sub EstableceTitulo()
        If Estado = EstadosAplicacion.EDICION Then
            If _idLog.HasValue Then
                docpanel.Caption = "Trámite " & CStr(ra.idTramite) & " RC: " & _idLog.ToString
                DirectCast(docpanel, System.Windows.FrameworkElement).Tag = "Trámite RC." & CStr(ra.idTramite) & "RC: " & _idLog.ToString
            Else
                docpanel.Caption = "Trámite " & ra.idTramite.ToString
                DirectCast(docpanel, System.Windows.FrameworkElement).Tag = "Trámite RC." & ra.idTramite.ToString
            End If
        Else
            docpanel.Caption = "Trámite Nuevo"
            DirectCast(docpanel, System.Windows.FrameworkElement).Tag = "Tramite.Nuevo"
        End If
    End Sub
    Public Overrides Sub Cargado()
        ' Tells the base control which search view (`ucTramites`) belongs to this editor.
        Me.Tipo_ucControlBusqueda = GetType(ucTramites)
    End Sub
    ''' <summary>
    ''' After the first save the new row has an id. Switching to it and clearing both register ids
    ''' makes a later reload take the edit branch instead of seeding another new record from the
    ''' registers.
    ''' </summary>
    Private Sub ucTramite_DespuesGuardar(sender As System.Object, e As ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar
        _idTramite = ra.idTramite
        _idRegistroSalida = Nothing
        _idRegistroEntrada = Nothing
    End Sub
    ''' <summary>
    ''' The result is set through the function name. It is NUEVO for a fresh record and EDICION for
    ''' a log snapshot or a stored row. Every exception is rethrown with the same message, and the
    ''' original is kept as the inner exception.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As EstadosAplicacion
        Try
            ' A log id wins over everything else. With `_idLog` set, `FuerzaNuevo` is ignored and
            ' the snapshot branch runs.
            If Not _idLog.HasValue AndAlso (FuerzaNuevo OrElse Not _idTramite.HasValue) Then
                EstableceDCPrincipal = EstadosAplicacion.NUEVO
                ra = New tramites
                ra.FechaApertura = Now()
                ' State 3 is the same value that `AntesGuardar` and `CampoActualizado` assign when
                ' a procedure has no closing date.
                ra.Estado = 3
                ra.Tipo = 0
                ' `First` throws if the entry register id does not exist. The seeded step uses
                ' action code "01.01", points `idAplicacion` at the register, and gets both dates
                ' set to now, so it starts out finished.
                If _idRegistroEntrada.HasValue Then
                    Dim rer = (From x In bd.RegistroEntrada Where x.idRegistroEntrada = _idRegistroEntrada).First
                    ra.RegistroEntrada.Add(rer)
                    ra.Tipo = rer.Tipo
                    ra.Descripcion = rer.Contenido
                    Dim gt As New gestionestramites
                    With gt
                        .tiposactuacionestramites = (From x In bd.tiposactuacionestramites Where x.Codigo = "01.01").First
                        .Fecha = Now()
                        .FechaFinalizacion = Now()
                        .idAplicacion = rer.idRegistroEntrada
                    End With
                    ra.gestionestramites.Add(gt)
                End If
                ' Runs after the entry block. If both register ids are given, the type 100 and the
                ' exit register's content overwrite what the entry register set.
                If _idRegistroSalida.HasValue Then
                    Dim rsr = (From x In bd.RegistroSalida Where x.idRegistroSalida = _idRegistroSalida).First
                    ra.RegistroSalida.Add(rsr)
                    ra.Tipo = 100
                    ra.Descripcion = rsr.Contenido
                End If
            Else
                EstableceDCPrincipal = EstadosAplicacion.EDICION
                ' Rebuilds the snapshot. The procedure comes from the log's XML. Linked exit
                ' registers, entry registers and internal communications come from logs whose
                ' `idRelacionado` is this log's id, matched by `Aplicacion` name. Each of these
                ' uses `FirstOrDefault`, so a missing related log is simply skipped.
                If _idLog.HasValue Then
                    Try
                        Dim log = (From x In bd.Logs Where x.idLog = _idLog).First()
                        ra = tsl5.Utilidades.deserializar(log.LogXML, GetType(tramites))
                        Dim logres = (From x In bd.Logs Where x.idRelacionado = log.idLog And x.Aplicacion = "REGISTROSALIDA").FirstOrDefault
                        If logres IsNot Nothing Then
                            Dim rs = DirectCast(tsl5.Utilidades.deserializar(logres.LogXML, GetType(List(Of RegistroSalida))), List(Of RegistroSalida))
                            For Each rsal In rs
                                ra.RegistroSalida.Add(rsal)
                            Next
                        End If

                        Dim logre = (From x In bd.Logs Where x.idRelacionado = log.idLog And x.Aplicacion = "REGISTROENTRADA").FirstOrDefault
                        If logre IsNot Nothing Then
                            Dim re = DirectCast(tsl5.Utilidades.deserializar(logre.LogXML, GetType(List(Of RegistroEntrada))), List(Of RegistroEntrada))
                            For Each rer In re
                                ra.RegistroEntrada.Add(rer)
                            Next
                        End If

                        Dim logci = (From x In bd.Logs Where x.idRelacionado = log.idLog And x.Aplicacion = "COMUNICACIONESINTERNAS").FirstOrDefault
                        If logci IsNot Nothing Then
                            Dim ci = DirectCast(tsl5.Utilidades.deserializar(logci.LogXML, GetType(List(Of comunicacionesinternas))), List(Of comunicacionesinternas))
                            For Each cir In ci
                                ra.comunicacionesinternas.Add(cir)
                            Next
                        End If

                    Catch ex As Exception
                        ' Any failure while reading or deserializing is replaced by this single
                        ' message, and the original exception is not attached.
                        Throw New Exception("No ha sido posible mostrar el registro del cambio.")
                    End Try
                Else
                    ' `First` throws when no procedure has this id, and that error surfaces
                    ' through the outer catch.
                    Me.ra = (From r In bd.tramites Select r Where r.idTramite = _idTramite.Value).First
                    Dim ltr As List(Of tramites) = New List(Of tramites)
                    ltr.Add(ra)
                End If
            End If
            ' `FirstOrDefault` yields Nothing for an empty collection. The licence tabs then bind
            ' to Nothing and the `idFactura` check below is skipped.
            If ra.tramitacioneslicencias IsNot Nothing Then
                tl = ra.tramitacioneslicencias.FirstOrDefault()
            End If
            ' `RefrescaRegistros` must run before the bindings below, because it fills the derived
            ' lists that `gcFicheros` shows.
            ltgt = bd.situacionestramites.ToList
            RefrescaRegistros()
            Dim ltc As List(Of Integer) = DescripcionValor.EnumADescripcionValor(GetType(tramites.EstadoTramiteEnum), Nothing).Where(Function(x) x.Valor = 100).Select(Function(x) x.Valor).ToList
            ' These ids are the cases handled in `ucTramite_EjecutarAccion`: 1 appends the next
            ' step, 2 requests invoices. The first entry is preselected in the toolbar.
            Dim lacc As New List(Of Accion)
            lacc.Add(New Accion() With {.idAccion = 1, .Descripcion = "AÑADIR SIGUIENTE GESTIÓN"})
            lacc.Add(New Accion() With {.idAccion = 2, .Descripcion = "GENERAR FACTURAS Y MOVIMIENTOS DE PAGO DEL TRÁMITE"})
            ContenedorAplicacion.cbAcciones.ItemsSource = lacc
            ContenedorAplicacion.beAcciones.EditValue = lacc.First.idAccion
            Me.DataContext = ra
            ' The job pane binds to `ra.Trabajo`, and the document grid is only filled when a job
            ' exists.
            Me.tbTrabajo.DataContext = ra.Trabajo
            Me.tiDatosTrLic.DataContext = tl
            Me.tiDatosEconomicos.DataContext = tl
            Me.gcGestiones.ItemsSource = ra.gestionestramites
            If ra.Trabajo IsNot Nothing Then
                Me.gcDocs.ItemsSource = ra.Trabajo.Documentos
            End If
            ' Once the licence row has an invoice, the service amount item is locked through
            ' `EstableceSoloLectura`.
            If tl IsNot Nothing Then
                If tl.idFactura.HasValue Then
                    Dim lctlSoloLectura As New List(Of tsLayoutItem)
                    lctlSoloLectura.Add(Me.liImporteServicio)
                    EstableceSoloLectura(lctlSoloLectura, True)
                End If
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function
    Public Overrides Function ObtieneBD() As Object
        ' Every query in this control goes through this context, so it has to exist before
        ' `EstableceDCPrincipal` runs.
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        bd.OtrosDatos = "REGISTROSALIDA|REGISTROENTRADA"
        Return bd
    End Function
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim p As tsWPF.Permisos =
            bdCOASVD.permisos.ObtienePermisos(bd, "AP.CPP", bdCOASVD.Utilidades.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\registro\ucTramiteTL.xaml.vb")
        ' `Nuevos` is switched off whatever the stored permission says.
        p.Nuevos = False
        Return p
    End Function
    Private Sub ucTramite_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        Try
            ' Dispatches on the lower-cased field name of the clicked cell, so the column
            ' `FieldName` values must match these literals.
            Select Case Celda.Column.FieldName.ToLower
                Case "nrl", "numeroexpedientedocumento"
                    Dim doc As Documentos = gcDocs.CurrentItem
                    ' Jobs with idTipoActuacion 3 open their documents in ucDocumento. All
                    ' other jobs use ucDocumento.
                    If tl.Trabajos.idTipoActuacion = 3 Then
                        AbrirApEnPestaña(New ucDocumento(tl.idTrabajo, doc.idDocumento), OtrosParametros)
                    Else
                        AbrirApEnPestaña(New ucDocumento(tl.idTrabajo, doc.idDocumento), OtrosParametros)
                    End If
                ' Opens the record a step points to, chosen by the step type's `Aplicacion`.
                ' `idAplicacion` is read as that record's id. Types without a case here do
                ' nothing.
                Case "enlace"
                    Dim p As gestionestramites = gcGestiones.CurrentItem
                    If Not p Is Nothing Then
                        Select Case p.tiposactuacionestramites.Aplicacion
                            Case tiposactuacionestramites.AplicacionesEnum.REGISTROENTRADA
                                AbrirApEnPestaña(New ucRegistroEnt(p.idAplicacion, Nothing, Nothing), OtrosParametros)
                            Case tiposactuacionestramites.AplicacionesEnum.COMUNICACIONINTERNA
                                AbrirApEnPestaña(New ucComunicacionInterna(p.idAplicacion, Nothing, Nothing), OtrosParametros)
                            Case tiposactuacionestramites.AplicacionesEnum.REGISTROSALIDA
                                Dim ap As New ucRegistroSalida
                                ' The cast needs the control to be hosted in a `dxwInicio` window,
                                ' because its document group receives the exit-register view.
                                Dim dxwi As dxwInicio = Window.GetWindow(Me)
                                Comun.AbrirUcCL(ap, dxwi.grupodoc, Nothing, Comun.dcfg, Comun.dcn, 0, bdCOASVD.Utilidades.dsc, Comun.OtrosParametros, p.idAplicacion, True)
                            Case tiposactuacionestramites.AplicacionesEnum.FACTURAEMITIDA
                                AbrirApEnPestaña(New ucFacturaEmitida(p.idAplicacion), OtrosParametros)
                        End Select
                    End If
                ' Only DOCUMENTO and SINAPLICACION steps have an editable document. The source is
                ' picked in order: an unsaved in-memory edit (`FicheroTMP`), then the stored file,
                ' then the templates of the step type.
                Case "editar"
                    GestActual = gcGestiones.CurrentItem
                    Dim tra As tiposactuacionestramites.AplicacionesEnum = GestActual.tiposactuacionestramites.Aplicacion
                    If tra = tiposactuacionestramites.AplicacionesEnum.DOCUMENTO OrElse
                    tra = tiposactuacionestramites.AplicacionesEnum.SINAPLICACION Then
                        Dim msI As System.IO.MemoryStream = Nothing
                        If GestActual.FicheroTMP Is Nothing Then
                            Dim b As Byte() = Nothing
                            If GestActual.Ficheros Is Nothing Then
                                Dim lpla As List(Of plantillastiposactuacionestramites) =
                                bd.plantillastiposactuacionestramites.
                                Where(Function(x) x.idTipoActuacion = GestActual.tiposactuacionestramites.idTipoActuacion).ToList
                                ' With 0 templates the editor opens the blank resource. With 1 it
                                ' opens that template directly. With 2 or more the user picks one,
                                ' and if the dialog is cancelled `b` stays Nothing and no editor
                                ' opens.
                                Select Case lpla.Count
                                    Case 0
                                        b = My.Resources.PlantillaVacia
                                    Case 1
                                        b = lpla.First.Fichero
                                    Case Else
                                        Dim d As New dxwPlantillasAT(lpla)
                                        If d.ShowDialog Then
                                            b = d.Plantilla.Fichero
                                        End If
                                End Select
                            Else
                                b = GestActual.Ficheros.Fichero
                            End If
                            If b IsNot Nothing Then
                                msI = New System.IO.MemoryStream(b)
                            End If
                        Else
                            msI = GestActual.FicheroTMP
                        End If
                        If msI IsNot Nothing Then
                            ' The document is opened and saved as OpenXml. `GuardarEditor`
                            ' receives the saved stream, `CargarDatosMailMergeTL` sets up merge
                            ' data, and the last argument tells the editor whether the step is
                            ' already finished.
                            Dim di As dxwEditor = New dxwEditor(msI,
                                                       DevExpress.XtraRichEdit.DocumentFormat.OpenXml,
                                                       DevExpress.XtraRichEdit.DocumentFormat.OpenXml,
                                                       AddressOf GuardarEditor, AddressOf CargarDatosMailMergeTL, GestActual.FechaFinalizacion.HasValue)
                            di.ShowDialog()
                        End If
                    Else
                        DXMessageBox.Show("El tipo de gestión no permite la edición del documento", "Atención")
                    End If
                Case "numeroregistro"
                    Dim fich = DirectCast(gcFicheros.CurrentItem, tramites.ArchivoAdjuntoES)
                    Dim idr = fich.idRegistro
                    ' `TipoES` is compared with exact strings, including the accent in
                    ' "COMUNICACIÓN INTERNA". Any other value does nothing.
                    Select Case fich.TipoES
                        Case "ENTRADA"
                            AbrirApEnPestaña(New ucRegistroEnt(idr, Nothing, Nothing), OtrosParametros)
                        Case "SALIDA"
                            Dim ap As New ucRegistroSalida
                            Dim dxwi As dxwInicio = Window.GetWindow(Me)
                            Comun.AbrirUcCL(ap, dxwi.grupodoc, Nothing, Comun.dcfg, Comun.dcn, 0, bdCOASVD.Utilidades.dsc, Comun.OtrosParametros, idr, True)
                        Case "COMUNICACIÓN INTERNA"
                            AbrirApEnPestaña(New ucComunicacionInterna(idr, Nothing, Nothing), OtrosParametros)
                    End Select

                ' The meaning of `fich.id` depends on type and version. For entry files below
                ' version 2 it is the `RegistroEntrada` id. From version 2 on, and for internal
                ' communications, it is an attachment `idArchivo`. For exit files it is the
                ' `RegistroSalida` id.
                Case "verdocumentooriginal"
                    Dim fich = DirectCast(gcFicheros.CurrentItem, tramites.ArchivoAdjuntoES)
                    Select Case fich.TipoES
                        Case "ENTRADA"
                            If fich.Version < 2 Then
                                Dim ra = (From x In bd.RegistroEntrada Where x.idRegistroEntrada = fich.id).First
                                VisualizaArchivoAdjuntoRE(ra, True)
                            Else
                                Dim raRE = (From x In bd.archivosadjuntosre Where x.idArchivo = fich.id).First
                                ucRegistroEnt.VisualizaArchivoAdjunto(bd, raRE, True)
                            End If
                        Case "SALIDA"
                            Dim raS = (From x In bd.RegistroSalida Where x.idRegistroSalida = fich.id).First
                            VisualizaDocumentoOriginalRS(bd, raS)
                        Case "COMUNICACIÓN INTERNA"
                            Dim raCI = (From x In bd.archivosadjuntosci Where x.idArchivo = fich.id).First
                            ucComunicacionInterna.VisualizaArchivoAdjunto(bd, raCI)
                    End Select
                ' Same lookup as the original-document case, but asks for the registered copy.
                ' Internal communications make the same call in both cases.
                Case "verdocumentosellado"
                    Dim fich = DirectCast(gcFicheros.CurrentItem, tramites.ArchivoAdjuntoES)
                    Select Case fich.TipoES
                        Case "ENTRADA"
                            If fich.Version < 2 Then
                                Dim ra = (From x In bd.RegistroEntrada Where x.idRegistroEntrada = fich.id).First
                                VisualizaArchivoAdjuntoRE(ra, False)
                            Else
                                Dim raRE = (From x In bd.archivosadjuntosre Where x.idArchivo = fich.id).First
                                ucRegistroEnt.VisualizaArchivoAdjunto(bd, raRE, False)
                            End If
                        Case "SALIDA"
                            Dim raS = (From x In bd.RegistroSalida Where x.idRegistroSalida = fich.id).First
                            VisualizaDocumentoRS(bd, raS)
                        Case "COMUNICACIÓN INTERNA"
                            Dim raCI = (From x In bd.archivosadjuntosci Where x.idArchivo = fich.id).First
                            ucComunicacionInterna.VisualizaArchivoAdjunto(bd, raCI)
                    End Select
            End Select
        Catch ex As Exception
            ' Errors are logged through `ErrorNoControladoAp` and shown. They are not rethrown to
            ' the grid.
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub
    ''' <summary>
    ''' Only keeps the stream on the step in memory. Nothing reaches the database until
    ''' `AntesGuardar` turns `FicheroTMP` into a `Ficheros` row.
    ''' </summary>
    Private Sub GuardarEditor(ms As System.IO.Stream)
        GestActual.FicheroTMP = ms
    End Sub
    Private Sub CargarDatosMailMergeTL(ByVal drte As DevExpress.Xpf.RichEdit.RichEditControl)
        ' The merge source is an empty list of `v_tramitacioneslicencias_cc`, so it carries that
        ' type but no rows.
        drte.Options.MailMerge.DataSource = New List(Of v_tramitacioneslicencias_cc)
    End Sub

    Private Sub ucTramite_AntesGuardar(sender As System.Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean,
                                ByRef MensajesError As System.Collections.Hashtable, EliminacionManual As Integer) Handles Me.AntesGuardar
        ' Keeps `Estado` consistent with `FechaCierre` before saving. With a closing date, state 3
        ' becomes 100 while 5 and anything at or above 100 stay. Without one, 101 or 5 goes back
        ' to 3.
        If ra.FechaCierre.HasValue Then
            If ra.Estado < 100 AndAlso ra.Estado <> 5 Then
                ra.Estado = 100
            End If
        Else
            If ra.Estado >= 100 OrElse ra.Estado = 5 Then
                ra.Estado = 3
            End If
        End If
        ' A fresh context is needed here: a query through `bd` would hand back the same tracked,
        ' already modified entity, so the stored `Estado` could not be compared.
        Using bdc As COASVDEntities = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        If Estado = EstadosAplicacion.EDICION Then
            Dim raa = (From x In bdc.tramites Where x.idTramite = ra.idTramite).First
            If ra.Estado <> raa.Estado Then
                ' Returns how many recipients have no CIF, and therefore could not be notified of
                ' the state change.
                Dim cn As Integer = notificaciones.GeneraNotificacionTramite(ra.idTramite, ra.Estado)
                If cn > 0 Then
                    DXMessageBox.Show("Atención, hay " & cn.ToString & " comunicantes sin cif a los que no se les puede generar la notificación de cambio de estado.")
                End If
            End If
        End If
        ' The file type id for step documents. `First` throws if the "TIPFIC.ATL" enumeration is
        ' missing, which aborts the save handler.
        Dim idEnuTG As Integer = (From x In bd.Enumeraciones Where x.Codigo = "TIPFIC.ATL").First.idEnumeracion
        ' Persists each document edited in this session. A step without `idAplicacion` gets a new
        ' file named from its action code and the procedure id, for example "Actuación 03.02
        ' Tramite 42.docx". A step with `idAplicacion` overwrites the stored file of that id.
        For Each gt As gestionestramites In ra.gestionestramites
            If gt.FicheroTMP IsNot Nothing Then
                Dim fich As Ficheros
                If Not gt.idAplicacion.HasValue Then
                    fich = New Ficheros
                    fich.FechaCreacion = Now
                    fich.NombreFichero = "Actuación " & gt.tiposactuacionestramites.Codigo & " Tramite " & ra.idTramite.ToString & ".docx"
                    fich.idTipo = idEnuTG
                    bdc.Ficheros.AddObject(fich)
                Else
                    fich = (From x In bdc.Ficheros Where x.idFichero = gt.idAplicacion).First
                End If
                fich.Fichero = gt.FicheroTMP.ToArray
                ' Saved per file so the new `idFichero` exists before it is copied into the step's
                ' `idAplicacion` on the next line.
                bdc.SaveChanges()
                gt.idAplicacion = fich.idFichero
            End If
        Next
        End Using
    End Sub
    Private Sub ucTramite_EjecutarAccion(sender As System.Object, e As ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion
        Try
            Select Case idAccion
                Case 1
                    ' Saving first gives newly added steps their database ids, so ordering by
                    ' `idGestion` descending really finds the latest step.
                    Guardar(Nothing, Nothing, False, True, 0)
                    Dim gta = (From x In ra.gestionestramites Order By x.idGestion Descending).
                        FirstOrDefault
                    Dim pgta As Boolean = True
                    If gta IsNot Nothing Then
                    Select Case CType(gta.tiposactuacionestramites.Aplicacion, tiposactuacionestramites.AplicacionesEnum)
                        Case tiposactuacionestramites.AplicacionesEnum.DOCUMENTO
                            ' A DOCUMENTO step other than "02.01" blocks the next step until its
                            ' document has been stored, that is, until `idAplicacion` is set.
                            If gta.tiposactuacionestramites.Codigo <> "02.01" AndAlso Not gta.idAplicacion.HasValue Then
                                DXMessageBox.Show("Primero debe generar el documento de la última gestión")
                                pgta = False
                            End If
                    End Select
                    End If
                    If pgta Then
                        ' Candidates are the follow-up types configured for the licence's current
                        ' step type. Types marked `SoloAutomatica` are left out, and the rest are
                        ' sorted by code.
                        Dim lsig As List(Of Integer) = tl.tiposactuacionestramites.tiposactuacionestramitessiguientes.
                            Select(Function(t) t.idTipoActuacionHijo).ToList
                        Dim ltip = (From x In bd.tiposactuacionestramites Where x.SoloAutomatica = False AndAlso
                            lsig.Contains(x.idTipoActuacion) Order By x.Codigo).ToList
                        If ltip.Count = 0 Then
                            DXMessageBox.Show("La situación actual del trámite no permite siguientes acciones")
                        Else
                            ' "05.01" and "05.02" are offered as alternatives. When "05.01" is
                            ' among the candidates, a licence that requires supervision keeps
                            ' "05.01" and loses "05.02"; otherwise "05.01" is removed.
                            If ltip.Any(Function(x) x.Codigo = "05.01") Then
                                If tl.RequiereSupervisionVisado Then
                                    Dim tgt = ltip.Where(Function(x) x.Codigo = "05.02").FirstOrDefault
                                    If tgt IsNot Nothing Then
                                        ltip.Remove(tgt)
                                    End If
                                Else
                                    Dim tgt = ltip.Where(Function(x) x.Codigo = "05.01").FirstOrDefault
                                    If tgt IsNot Nothing Then
                                        ltip.Remove(tgt)
                                    End If
                                End If
                            End If
                            Dim dwiac As New dxwActuacionSiguiente(ltip)
                            If dwiac.ShowDialog Then
                                Select Case dwiac.actsig.Codigo
                                    ' Choosing "04.01" requires the latest step to be "02.01" and,
                                    ' if it is a DOCUMENTO step, its document to be stored. The
                                    ' user then enters the gross service amount. Cancelling that
                                    ' input stops the step from being added.
                                    Case "04.01"
                                        If gta Is Nothing OrElse gta.tiposactuacionestramites.Codigo <> "02.01" Then
                                            Throw New Exception("El trámite anterior debe ser '02.01'")
                                        Else
                                            If CType(gta.tiposactuacionestramites.Aplicacion, tiposactuacionestramites.AplicacionesEnum) = tiposactuacionestramites.AplicacionesEnum.DOCUMENTO AndAlso
                                            Not gta.idAplicacion.HasValue Then
                                                DXMessageBox.Show("Primero debe generar el documento de la última gestión")
                                                pgta = False
                                            End If
                                            If pgta Then
                                                Dim dib As New tsInputBoxImporte("Importe Bruto Servicio", tl.ImporteTasas, 1)
                                                If dib.ShowDialog Then
                                                    tl.ImporteTasas = dib.Valor
                                                Else
                                                    pgta = False
                                                End If
                                            End If
                                        End If
                                End Select
                                If pgta Then
                                    ' Closes the previous step if it is still open. It then
                                    ' appends the new one, moves the licence's current and last
                                    ' step type to it, and sets the procedure state from that
                                    ' type's `EstadoTramite` before saving and refreshing.
                                    If gta IsNot Nothing AndAlso Not gta.FechaFinalizacion.HasValue Then gta.FechaFinalizacion = Now
                                    Dim gtl As New gestionestramites
                                    With gtl
                                        .Fecha = Now
                                        .tiposactuacionestramites = dwiac.actsig
                                    End With
                                    ra.gestionestramites.Add(gtl)
                                    tl.tiposactuacionestramites = dwiac.actsig
                                    tl.idTipoUltimaGestion = tl.tiposactuacionestramites.idTipoActuacion
                                    ra.Estado = tl.tiposactuacionestramites.EstadoTramite
                                    Guardar(Nothing, Nothing, False, True, 0)
                                    RefrescaRegistros()
                                End If
                            End If
                        End If
                    End If
                Case 2
                    ' Continues only when `Guardar` returns False, and then checks the latest step
                    ' by `idGestion`.
                    If Not Guardar(Nothing, Nothing, False, True, 0) Then
                        Dim gta = (From x In ra.gestionestramites Order By x.idGestion Descending).
                            FirstOrDefault
                        ' Invoicing requires the latest step to be "04.01" and to have a finish
                        ' date.
                        If gta Is Nothing OrElse gta.tiposactuacionestramites.Codigo <> "04.01" OrElse
                            Not gta.FechaFinalizacion.HasValue Then
                            DXMessageBox.Show("Para poder realizar esta operación el último trámite debe ser el 04.01 y debe estar marcado como finalizado")
                        Else
                            Dim dwiac As New dxwPagoTL(tl.ImporteTasas)
                            If dwiac.ShowDialog Then
                                ' Only queues the request with the chosen payment type and date.
                                ' The message tells the user the invoice and movements are created
                                ' later.
                                servicioscoas.GeneraServicioPagoTramite(tl.idTramite, dwiac.TipoPago, dwiac.FechaPago)
                                DXMessageBox.Show("Solicitud de generación de facturas correcta. En breves minuto se generará la factura y los movimientos correspondientes.", "Atención")
                            End If
                        End If
                    End If
            End Select
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub
    ''' <summary>
    ''' Reads the current `gcFicheros` row itself, so the grid's selection must be the file being
    ''' shown. It builds an FTP path under "REGISTRO/ENTRADA", downloads the file and opens it.
    ''' </summary>
    Friend Sub VisualizaArchivoAdjuntoRE(re As RegistroEntrada, Original As Boolean)
        Dim fich As tramites.ArchivoAdjuntoES = DirectCast(gcFicheros.CurrentItem, tramites.ArchivoAdjuntoES)
        Try
            ' A random temporary name keeps repeated opens from colliding with a file that is
            ' still open.
            Dim ficheroDestino As String = tsl5.Utilidades.ObtieneFicheroAleatorio(Comun.RutaTemporal, "pdf")
            Dim rutaOrigen As String = ""
            Dim sregistrado As String = ""
            If Not Original Then sregistrado = "_REGISTRADO"

            Dim f As ServidorFTP
            If fich.Version < 2 Then
                If re.FechaRegistro.HasValue Then
                    ' The folder is the register number up to the first hyphen. For example,
                    ' number "X-17" registered gives "REGISTRO/ENTRADA/X/X-17_REGISTRADO.pdf", and
                    ' the original gives "REGISTRO/ENTRADA/X/X-17.pdf".
                    rutaOrigen = "REGISTRO/ENTRADA/" & re.NumeroRegistro.Split("-"c)(0) & "/" & re.NumeroRegistro & sregistrado & ".pdf"
                Else
                    rutaOrigen = "REGISTRO/ENTRADA/" & re.idRegistroEntrada.ToString & sregistrado & ".pdf"
                End If

            Else
                ' From version 2 on, each attachment has its own row, and its stored name decides
                ' the file inside the register's folder.
                Dim archivo = (From x In bd.archivosadjuntosre Where x.idArchivo = fich.id).FirstOrDefault
                If Not Original Then sregistrado = "_REGISTRADO"
                If re.FechaRegistro.HasValue Then
                    If Original Then
                        ' An original attachment keeps its own name and extension inside a
                        ' per-register folder. For example, "plano.dwg" on register "X-17" gives
                        ' "REGISTRO/ENTRADA/X/X-17/plano.dwg".
                        rutaOrigen = "REGISTRO/ENTRADA/" & re.NumeroRegistro.Split("-"c)(0) & "/" &
                            re.NumeroRegistro & "/" & IO.Path.GetFileNameWithoutExtension(archivo.NombreArchivo) & sregistrado & IO.Path.GetExtension(archivo.NombreArchivo)
                    Else
                        rutaOrigen = "REGISTRO/ENTRADA/" & re.NumeroRegistro.Split("-"c)(0) & "/" & re.NumeroRegistro & sregistrado & ".pdf"
                    End If
                Else
                    If Original Then
                        rutaOrigen = "REGISTRO/ENTRADA/" &
                        re.idRegistroEntrada.ToString & "/" & IO.Path.GetFileNameWithoutExtension(archivo.NombreArchivo) & sregistrado & IO.Path.GetExtension(archivo.NombreArchivo)
                    Else
                        ' An unnumbered register has no stamped copy yet. The `TSException` is
                        ' shown as a notice by the first catch.
                        Throw New TSException("Registro no numerado", "REGISTRO_ENTRADA.NO_NUMERADO", Nothing)
                    End If
                End If
            End If
            f = bdCOASVD.Utilidades.ConfiguraFTPREGES(bd)
            tsFluentFTP.ftp.DescargaFichero(ficheroDestino, rutaOrigen, f, Nothing, FtpVerify.None)
            System.Diagnostics.Process.Start(ficheroDestino)
        Catch ex As TSException
            DXMessageBox.Show(ex.Message, "Atención")
        Catch ex As Exception
            Comun.GeneraRegistroCorreoExcepcion(Nothing, ex, "ucRegistroEntrada", Nothing)
            DXMessageBox.Show(ex.Message, "Atención")
        End Try
    End Sub
    ''' <summary>
    ''' Downloads the stamped exit-register PDF. A registered entry uses its number folder with the
    ''' "_REGISTRADO" suffix. A prepared but unregistered entry uses its id. Anything else raises an
    ''' error.
    ''' </summary>
    Friend Shared Sub VisualizaDocumentoRS(bd As COASVDEntities, ra As RegistroSalida)
        Dim sRutaDestino As String
        Dim sRutaOrigen As String
        Try
            If ra.SHA256FicheroPendienteFirma = "" Then
                Throw New TSException("Aún no se ha añadido ningún fichero al registro", "ERROR_SIMPLE.FICHERO_NO_AÑADIDO", Nothing)
            End If
            If ra.FechaRegistro.HasValue Then
                ' The destination file name is the number prefix followed by the full number. For
                ' example, "X-17" gives "XX-17_REGISTRADO.pdf" in the temporary folder.
                sRutaDestino = Comun.RutaTemporal & ra.NumeroRegistro.Split("-"c)(0) & ra.NumeroRegistro & "_REGISTRADO.pdf"
                sRutaOrigen = "REGISTRO/SALIDA/" & ra.NumeroRegistro.Split("-"c)(0) & "/" & ra.NumeroRegistro & "_REGISTRADO.pdf"
            Else
                If ra.FechaPreparacion.HasValue Then
                    sRutaDestino = Comun.RutaTemporal & ra.idRegistroSalida.ToString & ".pdf"
                    sRutaOrigen = "REGISTRO/SALIDA/" & ra.idRegistroSalida.ToString & ".pdf"
                Else
                    Throw New Exception("El registro aún no se ha preparado")
                End If
            End If
            ' The destination name is fixed, so an earlier copy is deleted first. If the delete
            ' fails, the file is taken to be open in a viewer and the user is asked to close it.
            If System.IO.File.Exists(sRutaDestino) Then
                Try
                    System.IO.File.Delete(sRutaDestino)
                Catch ex As Exception
                    Throw New TSException("El fichero que quiere visualizar ya está abierto. Ciérrelo e inténtelo de nuevo", "FICHERO_ABIERTO", Nothing)
                End Try
            End If
            Dim f As ServidorFTP
            f = bdCOASVD.Utilidades.ConfiguraFTPREGES(bd)
            tsFluentFTP.ftp.DescargaFichero(sRutaDestino, sRutaOrigen, f, Nothing, FtpVerify.None)
            System.Diagnostics.Process.Start(sRutaDestino)
        Catch ex As TSException
            DXMessageBox.Show(ex.Message, "Atención")
        Catch ex As Exception
            Comun.GeneraRegistroCorreoExcepcion(Nothing, ex, "ucRegistroSalida", Nothing)
            DXMessageBox.Show(ex.Message, "Atención")
        End Try
    End Sub
    ''' <summary>
    ''' Downloads the unstamped exit-register PDF. The local copy is always named after the register
    ''' id, and the source is the number-named file when registered or the id-named file when only
    ''' prepared.
    ''' </summary>
    Friend Shared Sub VisualizaDocumentoOriginalRS(bd As COASVDEntities, ra As RegistroSalida)
        Dim sRutaDestino As String
        Dim sRutaOrigen As String
        Try
            sRutaDestino = Comun.RutaTemporal & ra.idRegistroSalida.ToString & ".pdf"
            If ra.FechaRegistro.HasValue Then
                sRutaOrigen = "REGISTRO/SALIDA/" & ra.NumeroRegistro.Split("-"c)(0) & "/" & ra.NumeroRegistro & ".pdf"
            Else
                If ra.FechaPreparacion.HasValue Then
                    sRutaOrigen = "REGISTRO/SALIDA/" & ra.idRegistroSalida.ToString & ".pdf"
                Else
                    ' A plain Exception, unlike the `TSException` cases, goes to the second catch,
                    ' so it is reported by mail as well as shown.
                    Throw New Exception("El registro aún no se ha preparado")
                End If
            End If
            If System.IO.File.Exists(sRutaDestino) Then
                Try
                    System.IO.File.Delete(sRutaDestino)
                Catch ex As Exception
                    Throw New TSException("El fichero que quiere visualizar ya está abierto. Ciérrelo e inténtelo de nuevo", "FICHERO_ABIERTO", Nothing)
                End Try
            End If
            Dim f As ServidorFTP = bdCOASVD.Utilidades.ConfiguraFTPREGES(bd)
            tsFluentFTP.ftp.DescargaFichero(sRutaDestino, sRutaOrigen, f, Nothing, FtpVerify.None)
            System.Diagnostics.Process.Start(sRutaDestino)
        Catch ex As TSException
            DXMessageBox.Show(ex.Message, "Atención")
        Catch ex As Exception
            Comun.GeneraRegistroCorreoExcepcion(Nothing, ex, "ucRegistroSalida", Nothing)
            DXMessageBox.Show(ex.Message, "Atención")
        End Try
    End Sub
    ''' <summary>
    ''' Reacts to the base control's state switch. Only the move into EDICION is handled.
    ''' </summary>
    Private Sub ucTramite_EstadoCambiado(EstadoAnterior As EstadosAplicacion, EstadoNuevo As EstadosAplicacion) Handles Me.EstadoCambiado
        Select Case EstadoNuevo
            Case EstadosAplicacion.EDICION
                If _idLog.HasValue Then
                    ' For a log snapshot the control calls `EstableceSoloLectura` with False.
                    EstableceSoloLectura(False)
                End If
                ' After the first save turns NUEVO into EDICION, the read-only fields of `ra` are
                ' recomputed.
                If EstadoAnterior = EstadosAplicacion.NUEVO Then
                    ra.RefrescaCamposSoloLectura()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' The sender's parent is expected to be a `tsLayoutItem`, and its field name chooses the rule.
    ''' Errors are only shown in a message.
    ''' </summary>
    Private Sub ucTramite_CampoActualizado(sender As System.Object, e As System.Windows.Data.DataTransferEventArgs) Handles Me.CampoActualizado
        Try
            Dim co = DirectCast(sender.parent, tsLayoutItem)
            Select Case co.PropiedadesTS.NombreCampo.ToLower
                ' Same rule as in `AntesGuardar`: setting a closing date moves state 3 to 100, and
                ' clearing it moves 100 or above, or 5, back to 3.
                Case "fechacierre"
                    If ra.FechaCierre.HasValue Then
                        If ra.Estado < 100 AndAlso ra.Estado <> 5 Then
                            ra.Estado = 100
                        End If
                    Else
                        If ra.Estado >= 100 OrElse ra.Estado = 5 Then
                            ra.Estado = 3
                        End If
                    End If
                ' Choosing state 100, 101, 102 or 103 with no closing date stamps the date with
                ' now. State 5 does not set a date here.
                Case "estado"
                    If Not ra.FechaCierre.HasValue AndAlso (ra.Estado = 100 OrElse ra.Estado = 101 OrElse ra.Estado = 102 OrElse ra.Estado = 103) Then
                        ra.FechaCierre = Now
                    End If
            End Select
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error apcl_CampoActualizado")
        End Try
    End Sub
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
    End Sub
    ''' <summary>
    ''' Rebuilds the derived data of `ra`: read-only fields, register lists, attachments, senders
    ''' and recipients. It then rebinds the step and file grids so they show the new lists.
    ''' </summary>
    Private Sub RefrescaRegistros()
        Try
            ra.RefrescaCamposSoloLectura()
            ra.ReiniciaRegistrosESC()
            ra.ReiniciaArchivosAdjuntosES()
            ra.RellenaComunicantes(bd)
            ra.RellenaDestinatariosSOLDEREL(bd)
            Me.gcGestiones.ItemsSource = ra.gestionestramites
            Me.gcFicheros.ItemsSource = ra.ArchivosAdjuntosESC
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub
    Private Sub BtDesasignaTrabajo_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
    End Sub
    ''' <summary>
    ''' Lists members sorted by surname, name and number for the job dialog. The chosen job replaces
    ''' the licence's job and rebinds the job pane and its documents.
    ''' </summary>
    Private Sub beNumeroExpediente_DefaultButtonClick(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim col = ColegiadoReducido.ListadoColegiadoReducido((From x In bd.Colegiados Order By x.Apellidos, x.Nombre, x.NumeroColegiado))
        Dim d As New dxwTrabajos(bd, col, Nothing)
        If d.ShowDialog Then
            Me.tl.Trabajos = d.RegistrosSeleccionado
            Me.tbTrabajo.DataContext = tl.Trabajos
            gcDocs.ItemsSource = tl.Trabajos.Documentos
        End If
    End Sub
    Private Sub btIrAlTrabajo_Click(sender As Object, e As System.Windows.RoutedEventArgs)

    End Sub
    Private Sub BeCodigoPostal_DefaultButtonClick(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Acts only while the save button is enabled, so a read-only view ignores the click.
        If ContenedorAplicacion.btGuardar.IsEnabled Then
            Dim dcp As New dxwCodigosPostales(bd, "")
            If dcp.ShowDialog Then
                ' Validation errors are keyed as "validando-" plus the field name, so this clears
                ' the error left by the field being filled.
                Me.ErroresValidacion.EliminaError("validando-" & sender.parent.propiedadests.NombreCampo)
                Dim m As Municipios = (From x In bd.Municipios Where x.CodigoMunicipio = dcp.CodigoMunicipio).First
                Dim bE As ButtonEdit = sender
                ' The same button serves both address blocks. The "codigopostal" field fills the
                ' main address, and any other field fills the invoicing address.
                If sender.parent.propiedadests.NombreCampo.ToLower = "codigopostal" Then
                    ra.DatosConsultaArchivo.CodigoPostal = dcp.CodigoPostal
                    ra.DatosConsultaArchivo.CodigoMunicipio = dcp.CodigoMunicipio
                    ra.DatosConsultaArchivo.PoblacionTMP = m.Nombre
                    ra.DatosConsultaArchivo.ProvinciaTMP = m.Provincias.Nombre
                Else
                    ra.DatosConsultaArchivo.CodigoPostalFactura = dcp.CodigoPostal
                    ra.DatosConsultaArchivo.CodigoMunicipioFactura = dcp.CodigoMunicipio
                    ra.DatosConsultaArchivo.PoblacionFacturaTMP = m.Nombre
                    ra.DatosConsultaArchivo.ProvinciaFacturaTMP = m.Provincias.Nombre
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same flow as the postal-code picker, but the municipality comes from a dialog that creates a
    ''' new one.
    ''' </summary>
    Private Sub BtAñadirCodigoPostal_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If ContenedorAplicacion.btGuardar.IsEnabled Then
            Dim dacp As New dxwAgregarNuevoMunicipio("")
            If dacp.ShowDialog Then
                Me.ErroresValidacion.EliminaError("validando-" & sender.parent.propiedadests.NombreCampo)
                Dim m As Municipios = (From x In bd.Municipios Where x.CodigoMunicipio = dacp._CodigoMunicipio).First
                Dim bE As ButtonEdit = sender
                If sender.parent.propiedadests.NombreCampo.ToLower = "codigopostal" Then
                    ra.DatosConsultaArchivo.CodigoPostal = dacp._CodigoPostal
                    ra.DatosConsultaArchivo.CodigoMunicipio = dacp._CodigoMunicipio
                    ra.DatosConsultaArchivo.PoblacionTMP = m.Nombre
                    ra.DatosConsultaArchivo.ProvinciaTMP = m.Provincias.Nombre
                Else
                    ra.DatosConsultaArchivo.CodigoPostalFactura = dacp._CodigoPostal
                    ra.DatosConsultaArchivo.CodigoMunicipioFactura = dacp._CodigoMunicipio
                    ra.DatosConsultaArchivo.PoblacionFacturaTMP = m.Nombre
                    ra.DatosConsultaArchivo.ProvinciaFacturaTMP = m.Provincias.Nombre
                End If
            End If
        End If
    End Sub
    Private Sub ButtonEdit_DefaultButtonClick(sender As Object, e As System.Windows.RoutedEventArgs)
    End Sub
    ''' <summary>
    ''' Normalises CIF fields and checks postal codes as they are entered. The `TSException`s thrown
    ''' here are caught by the handler's own catch and shown as messages, so `ErrorValidacion` is
    ''' never set.
    ''' </summary>
    Private Sub ucTramiteCA_ValidarControl(sender As System.Object, e As ValidationEventArgs, ByRef ErrorValidacion As ErrorValidacion,
                           ByRef ValorOriginalCambiado As Object) Handles Me.ValidarControl
        Try
            Dim p As PropiedadesTS = sender.parent.propiedadests
            If p IsNot Nothing Then
                Dim c As consultasaarchivo = ra.DatosConsultaArchivo
                Select Case p.NombreCampo.ToLower
                    Case "ciffactura"
                        If e.Value IsNot Nothing Then
                            ' If the corrected CIF differs from the upper-cased input, it is
                            ' written to the record and handed back through
                            ' `ValorOriginalCambiado`.
                            Dim s As String = tsl5.Utilidades.CalculoLetraCif(e.Value)
                            If s <> e.Value.ToString.ToUpper Then
                                c.CIFFactura = s
                                ValorOriginalCambiado = s
                            End If
                        End If
                    Case "cifrepresentante"
                        If e.Value IsNot Nothing Then
                            Dim s As String = tsl5.Utilidades.CalculoLetraCif(e.Value)
                            If s <> e.Value.ToString.ToUpper Then
                                c.CIFRepresentante = s
                                ValorOriginalCambiado = s
                            End If
                        End If
                    Case "codigopostal"
                        ' Runs only for a non-empty value that differs from the stored code, so
                        ' re-validating the same code makes no database calls.
                        If e.Value IsNot Nothing AndAlso e.Value.ToString <> "" AndAlso e.Value.ToString <> c.CodigoPostal Then
                            Dim cp As String = e.Value.ToString
                            ' A code must have 5 characters, and its first two must be a known
                            ' province. For example, "12345" is checked against province "12".
                            If cp.Length = 5 Then
                                Dim cpr As String = cp.Substring(0, 2)
                                If Not bd.Provincias.Any(Function(x) x.CodigoProvincia = cpr) Then
                                    Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO", Nothing)
                                End If
                                Dim lcp = (From x In bd.CodigosPostales Where x.CodigoPostal = cp)
                                Dim cpe As CodigosPostales
                                ' With 0 matches the user may register the code, and cancelling
                                ' rejects it. With 1 match its municipality fills the town and
                                ' province. With more, the user picks the municipality.
                                Select Case lcp.Count
                                    Case 0
                                        Dim dwe1 As New dxwAgregarNuevoCodigoPostal(cp)
                                        If dwe1.ShowDialog Then
                                            cpe = (From x In bd.CodigosPostales Where x.CodigoPostal = cp).First
                                            c.PoblacionTMP = cpe.Municipios.Nombre
                                            c.ProvinciaTMP = cpe.Municipios.Provincias.Nombre
                                        Else
                                            Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_CONTRARIO_INCORRECTO", Nothing)
                                        End If
                                    Case 1
                                        cpe = (From x In bd.CodigosPostales Where x.CodigoPostal = cp).First
                                        c.PoblacionTMP = cpe.Municipios.Nombre
                                        c.ProvinciaTMP = cpe.Municipios.Provincias.Nombre
                                    Case Else
                                        Dim cpde As New dxwCodigosPostales(bd, cp)
                                        If cpde.ShowDialog Then
                                            Dim m As Municipios = (From x In bd.Municipios Where x.CodigoMunicipio = cpde.CodigoMunicipio).First
                                            c.PoblacionTMP = m.Nombre
                                            c.ProvinciaTMP = m.Provincias.Nombre
                                        Else
                                            Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO", Nothing)
                                        End If
                                End Select
                                ' Runs after any accepted code so the record's temporary address
                                ' fields are recomputed.
                                c.RefrescaDatosTmp()
                            Else
                                Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO", Nothing)
                            End If
                        End If
                    ' Same rules as "codigopostal", applied to the invoicing postal code and its
                    ' town and province fields.
                    Case "codigopostalfactura"
                        If e.Value IsNot Nothing AndAlso e.Value.ToString <> "" AndAlso e.Value.ToString <> c.CodigoPostalFactura Then
                            Dim cp As String = e.Value.ToString
                            If cp.Length = 5 Then
                                Dim cpr As String = cp.Substring(0, 2)
                                If Not bd.Provincias.Any(Function(x) x.CodigoProvincia = cpr) Then
                                    Throw New TSException("El código postal de facturación no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO", Nothing)
                                End If
                                Dim lcp = (From x In bd.CodigosPostales Where x.CodigoPostal = cp)
                                Dim cpe As CodigosPostales
                                Select Case lcp.Count
                                    Case 0
                                        Dim dwe1 As New dxwAgregarNuevoCodigoPostal(cp)
                                        If dwe1.ShowDialog Then
                                            cpe = (From x In bd.CodigosPostales Where x.CodigoPostal = cp).First
                                            c.PoblacionFacturaTMP = cpe.Municipios.Nombre
                                            c.ProvinciaFacturaTMP = cpe.Municipios.Provincias.Nombre
                                        Else
                                            Throw New TSException("El código postal de facturación no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO", Nothing)
                                        End If
                                    Case 1
                                        cpe = (From x In bd.CodigosPostales Where x.CodigoPostal = cp).First
                                        c.PoblacionFacturaTMP = cpe.Municipios.Nombre
                                        c.ProvinciaFacturaTMP = cpe.Municipios.Provincias.Nombre
                                    Case Else
                                        Dim cpde As New dxwCodigosPostales(bd, cp)
                                        If cpde.ShowDialog Then
                                            Dim m As Municipios = (From x In bd.Municipios Where x.CodigoMunicipio = cpde.CodigoMunicipio).First
                                            c.PoblacionFacturaTMP = m.Nombre
                                            c.ProvinciaFacturaTMP = m.Provincias.Nombre
                                        Else
                                            Throw New TSException("El código postal de facturación no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO", Nothing)
                                        End If
                                End Select
                                c.RefrescaDatosTmp()
                            Else
                                Throw New TSException("El código postal de facturación no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO", Nothing)
                            End If
                        End If
                End Select
            End If
        Catch ex As Exception
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub
    Private Sub hlExpediente_Click(sender As Object, e As System.Windows.RoutedEventArgs)
    End Sub
    Private Sub ucTramiteTL_ErrorGuardando(sender As Object, ex As Exception, OpcionGuardado As Integer) Handles Me.ErrorGuardando

    End Sub
    ''' <summary>
    ''' Opens the invoice linked to the licence row. Without an invoice id the click does nothing.
    ''' </summary>
    Private Sub hlFra_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If tl.idFactura.HasValue Then
            AbrirApEnPestaña(New ucFacturaEmitida(tl.idFactura), OtrosParametros)
        End If
    End Sub
End Class
