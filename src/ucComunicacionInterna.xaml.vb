' Edits one internal communication in a WPF tab: its people and department recipients, its PDF
' attachments and its change history. The host framework calls ObtieneBD to create the shared
' context `bd`, and EstableceDCPrincipal to load or create the record `ra` and fill the grids.
' Before a save, AntesGuardar turns the grid selections into recipient rows and logs a snapshot of
' the stored record. After a save, DespuesGuardar uploads new attachment bytes to FTP;
' VisualizaArchivoAdjunto downloads them again by the same path. Passing only a log id opens a
' read-only view of a past snapshot instead of the live record.
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.LayoutControl
Imports bdCOASVD

Partial Public Class ucComunicacionInterna
    Inherits tsWPF.tsUserControl

    ''' <summary>
    ''' Id of the live record to load; Nothing, with no log id, makes EstableceDCPrincipal create a
    ''' new record.
    ''' </summary>
    Private _idComunicacion As Integer?
    ''' <summary>
    ''' When set, the tab shows the record as it was deserialized from this log entry, not the
    ''' current row.
    ''' </summary>
    Private _idLog As Integer?
    ''' <summary>
    ''' Procedure id given to a new record; EstableceDCPrincipal uses it once and then clears it.
    ''' </summary>
    Private _idTramite As Integer?
    ''' <summary>
    ''' Record being edited; EstableceDCPrincipal assigns it and binds it as DataContext, and every
    ''' other handler reads and writes it.
    ''' </summary>
    Private ra As bdCOASVD.comunicacionesinternas
    ''' <summary>
    ''' Context created in ObtieneBD and shared by all queries and saves of this control.
    ''' </summary>
    Private bd As bdCOASVD.COASVDEntities
    Private Ents As List(Of bdCOASVD.EntidadReducida)

    Public Sub New(Optional idComunicacion As Integer? = Nothing, Optional idLog As Integer? = Nothing, Optional idTramite As Integer? = Nothing)
        MyBase.New()

        _idComunicacion = idComunicacion
        _idLog = idLog
        _idTramite = idTramite

        ' El Diseñador de WPF requiere esta llamada.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Key for the open record: "ComunicacionInterna.Nuevo" when new, otherwise id 57 gives
    ''' "ComunicacionInterna.57", and with log 12 "ComunicacionInterna.57 R.C.:12".
    ''' </summary>
    Public Overrides ReadOnly Property idRegistroAplicacionActual() As String
        Get
            If Estado = tsWPF.Comun.EstadosAplicacion.Nuevo Then
                Return "ComunicacionInterna.Nuevo"
            Else
                If _idLog.HasValue Then
                    Return "ComunicacionInterna." & CType(Me.DataContext, bdCOASVD.comunicacionesinternas).idComunicacion.ToString & " R.C.:" & _idLog.ToString
                Else
                    Return "ComunicacionInterna." & CType(Me.DataContext, bdCOASVD.comunicacionesinternas).idComunicacion.ToString
                End If
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro() As String
        Get
            Return "Comunicación Interna"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase() As String
        Get
            Return "comunicacionesinternas"
        End Get
    End Property

    ''' <summary>
    ''' Fills the sender combo with active receivers. AndAlso binds tighter than OrElse, so the
    ''' record's current sender is also kept even if it is no longer a receiver or has a leave date.
    ''' </summary>
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
        Me.cbRemitente.ItemsSource = bd.Personas.Where(Function(x) x.ReceptorRegistroEntrada = True AndAlso x.FechaBaja.HasValue = False OrElse x.idPersona = ra.idPersonaOrigen).ToList.OrderBy(Function(x) x.ApellidosNombre).ToList
    End Sub

    ''' <summary>
    ''' Sets tab caption and tag from state; a log view of record 57, log 12, shows "Com. Interna 57
    ''' RC: 12".
    ''' </summary>
    Public Overrides Sub EstableceTitulo()
        If Estado = tsWPF.Comun.EstadosAplicacion.Modificado Then
            If _idLog.HasValue Then
                docpanel.Caption = "Com. Interna " & ra.idComunicacion & " RC: " & _idLog.ToString
                docpanel.Tag = "Com. Interna RC." & ra.idComunicacion & "RC: " & _idLog.ToString
            Else
                If ra.idComunicacion.ToString = "" Then
                    docpanel.Caption = "Com. Interna " & ra.idComunicacion
                    docpanel.Tag = "Com. Interna RC." & ra.idComunicacion
                Else
                    docpanel.Caption = "Com. Interna " & ra.idComunicacion.ToString
                    docpanel.Tag = "Com. Interna RC." & ra.idComunicacion.ToString
                End If
            End If
        Else
            docpanel.Caption = "Com. Interna Nuevo"
            docpanel.Tag = "Com. Interna.Nuevo"
        End If
    End Sub

    Public Overrides Sub Cargado()
    End Sub

    ''' <summary>
    ''' Runs after a save, when the record and its attachments have ids. Only attachments still
    ''' holding bytes in FicheroOriginal_TMP are uploaded; those loaded from the database are
    ''' skipped.
    ''' </summary>
    Private Sub ucComunicacionInterna_DespuesGuardar(sender As Object, e As ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar
        _idComunicacion = ra.idComunicacion
        Try
            If ra.archivosadjuntosci.Count > 0 Then
                For Each ac In ra.archivosadjuntosci
                    If ac.FicheroOriginal_TMP IsNot Nothing Then
                        Dim nombre As String = "REGISTRO/COMINTERNA/" & ra.Fecha.Year.ToString & "/" & ra.idComunicacion.ToString & "/" & ac.idArchivo.ToString & "_" & ac.NombreArchivo
                        ' The hash returned by the upload is kept on the attachment.
                        ac.SHA256 = EnviaFicheroFTPRegES(bd, ac.FicheroOriginal_TMP, nombre)
                    End If
                Next
            End If
            ra.RefrescaCamposSoloLectura()
        Catch ex As Exception
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then
                DevExpress.Xpf.Core.DXSplashScreen.Close()
            End If
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        Finally
            ' The splash screen is closed both on error, before the message box, and on normal
            ' completion.
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then
                DevExpress.Xpf.Core.DXSplashScreen.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds `ra` and the recipient grids, and returns Nuevo or Modificado so the caller knows
    ''' which state the tab is in.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        Try
            ' The actions list is filled only once per container; action 1 is what EjecutarAccion
            ' handles to add PDFs.
            If Me.ContenedorAplicacion.cbAcciones.ItemsSource Is Nothing Then
                Dim Accs As New List(Of tsWPF.Accion)
                Accs.Add(New tsWPF.Accion With {.idAccion = 1, .Descripcion = "AÑADIR DOCUMENTOS"})
                Me.ContenedorAplicacion.cbAcciones.ItemsSource = Accs
                Me.ContenedorAplicacion.beAcciones.EditValue = Accs.First.idAccion
            End If
            Dim nuev As tsWPF.Comun.EstadosAplicacion
            Dim Destinatarios As List(Of Personas), Ents As List(Of bdCOASVD.Departamentos), Ents1 As New List(Of DestinatarioComInt), Ents2 As New List(Of DepDestinatarioComInt)
            ' A log id always means an existing snapshot; otherwise a new record is made when
            ' forced or when no id was given.
            If _idLog Is Nothing AndAlso (FuerzaNuevo OrElse _idComunicacion Is Nothing) Then
                nuev = tsWPF.Comun.EstadosAplicacion.Nuevo
                ra = New bdCOASVD.comunicacionesinternas
                ' The date is taken from the database server through `bd`, not from the local
                ' clock.
                ra.Fecha = Utilidades.AhoraSqlServer(bd)
                ra.idTramite = _idTramite
                ' Cleared so a later forced new load does not attach the same procedure again.
                _idTramite = Nothing
                If Utilidades.idPersona IsNot Nothing Then
                    ra.idPersonaOrigen = Utilidades.idPersona
                End If

                ' Here the grid lists only active receivers. The common code below rebuilds both
                ' grids, so these lists are replaced before the method returns.
                Destinatarios = (From x In bd.Personas Where x.ReceptorRegistroEntrada = True AndAlso x.FechaBaja.HasValue = False).ToList
                For Each per In Destinatarios
                    Dim des = New DestinatarioComInt
                    With des
                        .idPersona = per.idPersona
                        .ApellidosNombre = per.ApellidosNombre
                    End With
                    Ents1.Add(des)
                Next
                Me.gcDestinatarios.ItemsSource = Ents1

                Ents = bd.Departamentos.ToList
                For Each dep In Ents
                    Dim des2 = New DepDestinatarioComInt
                    With des2
                        .idDepartamento = dep.idDepartamento
                        .Nombre = dep.Nombre
                    End With
                    Ents2.Add(des2)
                Next
                Me.gcDepDestinatarios.ItemsSource = Ents2

            Else
                nuev = tsWPF.Comun.EstadosAplicacion.Modificado
                If _idLog.HasValue Then
                    Try
                        ' The snapshot is the XML stored in the log row. Any failure to find or
                        ' deserialize it is reported with a generic message.
                        Dim reg = bd.Logs.First(Function(x) x.idLog = _idLog)
                        ra = tsl5.Utilidades.deserializar(reg.LogXML, GetType(comunicacionesinternas))

                    Catch ex As Exception
                        Throw New Exception("No ha sido posible mostrar el registro del cambio.")
                    End Try
                Else
                    ' An entry is also added when none has that name, pointing to "<id>.pdf" (id 57 gives "57.pdf")
                    ' with no bytes. It is therefore not uploaded, and opening it downloads that
                    ' name from FTP.
                    ra = bd.comunicacionesinternas.Select(Function(r) r).Where(Function(r) r.idComunicacion = _idComunicacion.Value).First
                    Dim archivoN As New archivosadjuntosci
                    With archivoN
                        .Descripcion = "Archivo Adjunto"
                        .NombreArchivo = ra.idComunicacion.ToString.ToString & ".pdf"
                        .Tipo = 0
                    End With
                    If Not ra.archivosadjuntosci.Any(Function(x) x.NombreArchivo = archivoN.NombreArchivo) Then
                        ra.archivosadjuntosci.Add(archivoN)
                    End If
                End If
            End If
            ' Person recipients of the record; their ids drive both the grid contents and which
            ' rows are preselected.
            Dim destPersonas = (From x In ra.destinatarioscomunicacioninterna Where x.idPersona IsNot Nothing).ToList
            Dim dests As List(Of Nullable(Of Integer)) = destPersonas.Select(Function(x) x.idPersona).ToList
            Dim destinatariosCI As IEnumerable(Of Personas)
            ' For a log snapshot, the people are fetched from `bd` by stored id. For a live
            ' record, the navigation property of each recipient row is used.
            If _idLog.HasValue Then
                destinatariosCI = bd.Personas.Where(Function(x) dests.Contains(x.idPersona)).ToList
            Else
                destinatariosCI = destPersonas.Select(Function(x) x.Personas).ToList
            End If
            ' Unlike a new record, receivers with a leave date are included here.
            Destinatarios = (From x In bd.Personas Where x.ReceptorRegistroEntrada = True).ToList
            ' Union keeps the current recipients first and adds each other receiver once, so
            ' recipients who are no longer receivers still appear and can stay selected.
            Destinatarios = destinatariosCI.Union(Destinatarios).ToList
            Ents1 = New List(Of DestinatarioComInt)
            For Each per In Destinatarios
                Dim des1 = New DestinatarioComInt
                With des1
                    .idPersona = per.idPersona
                    .ApellidosNombre = per.ApellidosNombre
                End With
                Ents1.Add(des1)
            Next
            Me.gcDestinatarios.ItemsSource = Ents1

            Dim idx As Integer?
            idx = 0
            ' Ents1 was built from Destinatarios in the same order, so idx is the list index. It
            ' is mapped to a row handle because the grid's visible order can differ from the list
            ' order.
            For Each per In Destinatarios
                If destPersonas.Any(Function(x) x.idPersona = per.idPersona) Then
                    Dim rowHandle As Integer = Me.gcDestinatarios.GetRowHandleByListIndex(idx)
                    Me.gcDestinatarios.SelectItem(rowHandle)
                End If
                idx += +1
            Next

            Dim destDepartamentos = (From x In ra.destinatarioscomunicacioninterna Where x.idDepartamento IsNot Nothing).ToList
            Dim dest As List(Of Nullable(Of Integer)) = destDepartamentos.Select(Function(x) x.idDepartamento).ToList
            Dim destinatariosDEP As IEnumerable(Of Departamentos)
            If _idLog.HasValue Then
                destinatariosDEP = bd.Departamentos.Where(Function(x) dest.Contains(x.idDepartamento)).ToList
            Else
                destinatariosDEP = destDepartamentos.Select(Function(x) x.Departamentos).ToList
            End If

            Dim allDEP = bd.Departamentos.ToList
            ' Same approach for departments: current ones first, then every other department once.
            Ents = destinatariosDEP.Union(allDEP).ToList
            Ents2 = New List(Of DepDestinatarioComInt)
            For Each dep In Ents
                Dim des2 = New DepDestinatarioComInt
                With des2
                    .idDepartamento = dep.idDepartamento
                    .Nombre = dep.Nombre
                End With
                Ents2.Add(des2)
            Next

            idx = 0
            Me.gcDepDestinatarios.ItemsSource = Ents2

            For Each dep In Ents
                If destDepartamentos.Any(Function(x) x.idDepartamento = dep.idDepartamento) Then
                    Dim rowHandle As Integer = Me.gcDepDestinatarios.GetRowHandleByListIndex(idx)
                    Me.gcDepDestinatarios.SelectItem(rowHandle)
                End If
                idx += +1
            Next
            ' History grid: log rows for this record id under the "comunicacionesinternas"
            ' application.
            Me.gcLogs.ItemsSource = bd.Logs.Where(Function(x) x.id = Me.ra.idComunicacion And x.Aplicacion = "comunicacionesinternas")
            Me.gcFicheros.ItemsSource = ra.archivosadjuntosci
            ' Set last, after the grids and `ra` are ready, since bindings and the title read from
            ' it.
            Me.DataContext = ra

            Return nuev
        Catch ex As Exception
            ' The exception is rewrapped with the same message and keeps the original as its inner
            ' exception.
            Throw New Exception(ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' The other members use this field, so it must be called before they run.
    ''' </summary>
    Public Overrides Function ObtieneBD() As Object
        bd = Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        bd.OtrosDatos = "TRAMITES"
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim pr = permisos.ObtienePermisos(bd, "AP.TRAMITES", bdCOASVD.Utilidades.idUsuario)
        ' Deletion is always turned off, whatever the stored permissions allow.
        pr.Eliminar = False
        Return pr
    End Function


    ''' <summary>
    ''' Link cells in the grids: a log id opens a new tab on that snapshot, and the document columns
    ''' open the current attachment row.
    ''' </summary>
    Private Sub ucComunicacionInterna_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        Select Case Celda.Column.FieldName.ToLower
            Case "idlog"
                Dim lg = CType(gcLogs.CurrentItem, bdCOASVD.Logs)
                Dim logID = lg.idLog
                Dim ap = New ucComunicacionInterna(Nothing, logID)
                AbrirApEnPestaña(ap, "")
            Case "verdocumentooriginal"
                VisualizaArchivoAdjunto(True)
            Case "verdocumentosellado"
                VisualizaArchivoAdjunto(False)
        End Select
    End Sub

    ''' <summary>
    ''' Validates and syncs recipients before saving. At least one person or department must be
    ''' selected; otherwise the save is cancelled with that message.
    ''' </summary>
    Private Sub ucComunicacionInterna_AntesGuardar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, EliminacionManual As Integer) Handles Me.AntesGuardar
        Try
            Dim Errores As New Hashtable
            Dim Ents1 = gcDestinatarios.ElementosSeleccionados.Cast(Of DestinatarioComInt).ToList
            Dim Ents2 = gcDepDestinatarios.ElementosSeleccionados.Cast(Of DepDestinatarioComInt).ToList
            If Ents1.Count + Ents2.Count = 0 Then
                Errores.Add("ALMACENAR-DESTINATARIOS_OBLIGATORIOS", "Debe asignar al menos un destinatario de la comunicación interna.")

            Else
                Dim j As Integer = ra.destinatarioscomunicacioninterna.Count
                ' Removes recipient rows no longer selected, e.g. stored {person 4, department 2}
                ' with selection {persons 4, 7} deletes department 2. The loop runs backwards so a
                ' removal does not shift the indices still to visit.
                For i As Integer = j - 1 To 0 Step -1
                    If Not Ents1.Any(Function(x) ra.destinatarioscomunicacioninterna(i).idPersona.HasValue AndAlso x.idPersona = ra.destinatarioscomunicacioninterna(i).idPersona) And
                            Not Ents2.Any(Function(x) ra.destinatarioscomunicacioninterna(i).idDepartamento.HasValue AndAlso x.idDepartamento = ra.destinatarioscomunicacioninterna(i).idDepartamento) Then
                        bd.destinatarioscomunicacioninterna.DeleteObject(ra.destinatarioscomunicacioninterna(i))
                    End If
                Next
                ' Adds a row for each selected person or department not yet present; with the
                ' example above, person 7 is added, and person 4 is not duplicated.
                For Each Ent In Ents1
                    If Not ra.destinatarioscomunicacioninterna.Any(Function(x) x.idPersona.HasValue AndAlso x.idPersona = Ent.idPersona) Then
                        Dim ed = New destinatarioscomunicacioninterna
                        ed.idPersona = Ent.idPersona
                        ra.destinatarioscomunicacioninterna.Add(ed)
                    End If
                Next
                For Each Ent In Ents2
                    If Not ra.destinatarioscomunicacioninterna.Any(Function(x) x.idDepartamento.HasValue AndAlso x.idDepartamento = Ent.idDepartamento) Then
                        Dim eg = New destinatarioscomunicacioninterna
                        eg.idDepartamento = Ent.idDepartamento
                        ra.destinatarioscomunicacioninterna.Add(eg)
                    End If
                Next
            End If
            If Errores.Count = 0 Then
                If Estado = tsWPF.Comun.EstadosAplicacion.Modificado Then
                    ' A separate context reads the record as stored, so the snapshot reflects the
                    ' row before this save's edits. Inside this block `bd` means the local
                    ' context, not the field.
                    Using bd = Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
                    Dim g = bd.comunicacionesinternas.First(Function(x) x.idComunicacion = ra.idComunicacion)
                    ' The main snapshot log is created first, and its result is passed as the
                    ' parent of the recipient and attachment snapshots.
                    Dim log = Logs.GeneraLog(bd, "COMUNICACIONESINTERNAS", g.idComunicacion, Nothing, "REGISTRO_COMPLETO", tsl5.Utilidades.Serializar(g), False)
                    Logs.GeneraLog(bd, "DESTINATARIOSCI", g.idComunicacion, log, "REGISTRO_COMPLETO", tsl5.Utilidades.Serializar(g.destinatarioscomunicacioninterna.ToList), False)
                    Logs.GeneraLog(bd, "ARCHIVOSADJUNTOSCI", g.idComunicacion, log, "REGISTRO_COMPLETO", tsl5.Utilidades.Serializar(g.archivosadjuntosci.ToList), False)
                    End Using
                    ' Refreshed through the field context (Me.bd), since the local one is
                    ' disposed.
                    Me.gcLogs.ItemsSource = Me.bd.Logs.Where(Function(x) x.id = Me.ra.idComunicacion And x.Aplicacion = "comunicacionesinternas")
                End If
            Else
                MensajesError = Errores
                Cancelar = True
            End If

        Catch ex As Exception
            ' Exceptions matching the ERROR_GENERICO pattern are only shown as a save message. All
            ' others are also reported as unhandled, and both kinds cancel the save.
            If Not PKICOAS.TSException.Es(ex, "ERROR_GENERICO.*", PKICOAS.TSException.ModoBusquedaEnum.Expresion) Then
                ErrorNoControladoAp(Me, ex)
            End If
            Cancelar = True
            MensajesError = New Hashtable
            MensajesError.Add("Almacenar-Excepcion", ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Action 1 adds each chosen PDF with its full bytes in memory. Nothing is sent to FTP until
    ''' DespuesGuardar runs after the next save.
    ''' </summary>
    Private Sub ucComunicacionInterna_EjecutarAccion(sender As Object, e As ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion
        Try
            Select Case idAccion
                Case 1
                    Dim ficheros As Microsoft.Win32.OpenFileDialog
                    ficheros = New Microsoft.Win32.OpenFileDialog
                    ficheros.Multiselect = True
                    ficheros.Filter = "Documento pdf|*.pdf"
                    If ficheros.ShowDialog Then
                        For Each archivo In ficheros.FileNames
                            Dim ac As New archivosadjuntosci
                            With ac
                                .Descripcion = IO.Path.GetFileNameWithoutExtension(archivo)
                                .NombreArchivo = IO.Path.GetFileName(archivo)
                                .FicheroOriginal_TMP = IO.File.ReadAllBytes(archivo)
                                .Tipo = 0
                            End With
                            ra.archivosadjuntosci.Add(ac)
                        Next
                    End If
            End Select
        Catch ex As Exception
            ErrorNoControladoAp(Me, ex)
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Opens the attachment selected in the files grid through the shared overload.
    ''' </summary>
    Friend Sub VisualizaArchivoAdjunto(Original As Boolean)
        Dim aa As archivosadjuntosci = CType(Me.gcFicheros.CurrentItem, archivosadjuntosci)
        VisualizaArchivoAdjunto(bd, aa)
    End Sub

    ''' <summary>
    ''' Does nothing when no row is selected. Each call writes to a new random temporary .pdf path.
    ''' </summary>
    Friend Shared Sub VisualizaArchivoAdjunto(bd As COASVDEntities, aa As archivosadjuntosci)
        If aa IsNot Nothing Then
            Try
                Dim ci = aa.comunicacionesinternas
                Dim Sufijo = ""
                aa.NombreFicheroOriginalAleatorio_TMP = tsl5.Utilidades.ObtieneFicheroAleatorio(RutaTemporal, "pdf")
                ' Bytes not in memory are downloaded from the path DespuesGuardar used and then
                ' cached on the attachment, so a second view reads them from memory.
                If aa.FicheroOriginal_TMP Is Nothing Then
                    Dim ruta As String
                    ruta = "REGISTRO/COMINTERNA/" & ci.Fecha.Year.ToString & "/" & ci.idComunicacion.ToString.Split("-")(0) & "/" & aa.idArchivo.ToString & "_" & IO.Path.GetFileNameWithoutExtension(aa.NombreArchivo) & Sufijo & IO.Path.GetExtension(aa.NombreArchivo)
                    Dim s = Utilidades.ConfiguraFTPREGES(bd)
                    tsFluentFTP.ftp.DescargaFichero(aa.NombreFicheroOriginalAleatorio_TMP, ruta, s, Nothing, FluentFTP.FtpVerify.None)
                    aa.FicheroOriginal_TMP = IO.File.ReadAllBytes(aa.NombreFicheroOriginalAleatorio_TMP)
                End If
                ' A downloaded file already exists at the temporary path. Cached bytes are written
                ' there first.
                If Not IO.File.Exists(aa.NombreFicheroOriginalAleatorio_TMP) Then
                    IO.File.WriteAllBytes(aa.NombreFicheroOriginalAleatorio_TMP, aa.FicheroOriginal_TMP)
                End If

                ' Opens the temporary file with the program the system associates with .pdf.
                Process.Start(aa.NombreFicheroOriginalAleatorio_TMP)
            Catch ex As PKICOAS.TSException

                ' TSException messages are only shown. Other errors are also recorded with
                ' GeneraRegistroCorreoExcepcion before being shown.
                DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Atención")
            Catch ex As Exception
                GeneraRegistroCorreoExcepcion(Nothing, ex, "uccomunicacionesinternas", Nothing)
                DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Atención")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' When a log snapshot tab reaches the Modificado state, EstableceSoloLectura is called with
    ''' False.
    ''' </summary>
    Private Sub ucComunicacionInterna_EstadoCambiado(EstadoAnterior As tsWPF.Comun.EstadosAplicacion, EstadoNuevo As tsWPF.Comun.EstadosAplicacion) Handles Me.EstadoCambiado
        Select Case EstadoNuevo
            Case tsWPF.Comun.EstadosAplicacion.Modificado
                If _idLog.HasValue Then
                    Me.EstableceSoloLectura(False)
                End If

        End Select
    End Sub

    Private Sub ucComunicacionInterna_CampoActualizado(sender As Object, e As Windows.Data.DataTransferEventArgs) Handles Me.CampoActualizado
        Try
            Dim li As tsWPF.tsLayoutItem = sender.parent
            Dim nombrecampo = li.PropiedadesTS.NombreCampo.ToLower
        Catch ex As Exception
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error apcl_CampoActualizado")
        End Try
    End Sub

    ''' <summary>
    ''' Opens the linked procedure in a new tab, only when the record has one.
    ''' </summary>
    Private Sub btiVerTramite_Click(sender As Object, e As Windows.RoutedEventArgs)
        If Me.ra.idTramite IsNot Nothing Then
            AbrirApEnPestaña(New ucTramite(Me.ra.idTramite, Nothing, Nothing, Nothing), Me.OtrosParametros)
        End If
    End Sub

    ''' <summary>
    ''' Runs only while saving is enabled. When Guardar returns False, it opens a new procedure tab
    ''' that receives this communication's id.
    ''' </summary>
    Private Sub btiNuevoTramite_Click(sender As Object, e As Windows.RoutedEventArgs)
        If Me.ContenedorAplicacion.btGuardar.IsEnabled Then
            If Not Guardar(sender, Nothing, False, True, 0) Then
                AbrirApEnPestaña(New ucTramite(Nothing, Me.ra.idComunicacion, Nothing, Nothing), Me.OtrosParametros)
            End If
        End If
    End Sub

End Class
