' Runs the save, action and attachment-viewing logic of ucRegistroEnt, working on the entry held
' in ra and the context that ObtieneBD stores in bd. Before a save, AntesGuardar validates the
' entry and rebuilds its recipients from the two recipient grids. When the entry is linked to a
' tramite, it may also change that tramite's state. EjecutarAccion attaches PDFs (action 1) or
' cancels an entry (action 2); for a non single-window entry it does this by creating a linked
' replacement entry. VisualizaArchivoAdjunto finds an attachment's bytes in memory or over FTP,
' writes them to a temporary file and opens it. EstadoCambiado then adjusts which tabs are visible
' and which fields are read-only for the new state.
Imports System.Windows
Imports DevExpress.Drawing
Imports DevExpress.Utils.CommonDialogs.Internal
Imports DevExpress.Utils.HtmlParsing
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Core.HtmlEditor
Imports DevExpress.Xpf.Grid
Imports DevExpress.XtraPrinting.Native.WebClientUIControl
Imports DevExpress.XtraSpreadsheet.Commands
Imports DevExpress.XtraSpreadsheet.Model
Imports FluentFTP
Imports VelreRex.ConsultaRegistroEntDestinatario
Imports VelreRex.Informes
Imports IVisadoDigitalRemoto
Imports PKICOAS
Imports PKICOAS.TSException
Imports tsl5.Extensiones
Imports tsWPF
Imports tsWPF.Comun

Partial Public Class ucRegistroEnt

    Inherits tsUserControl

    ''' <summary>
    ''' When this holds a value, the Visualizando state calls EstableceSoloLectura(False) instead of
    ''' locking the subject, expone and solicita fields.
    ''' </summary>
    Private _idLog? As Integer

    ''' <summary>
    ''' Shared by every instance of the control, so each call to ObtienePermisos overwrites the
    ''' value seen by all of them.
    ''' </summary>
    Private Shared perm As Permisos

    Public Overrides Function ObtieneBD() As Object

        ' Stores the context in bd as well as returning it, so every handler below reads and saves
        ' through this same context.
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(True, Me, Nothing)

        Return bd

    End Function

    Public Overrides Function ObtienePermisos() As Permisos

        ' Permissions are read for the "AP.REGISTROENTRADA" key and the current user id.
        perm = bdCOASVD.permisos.ObtienePermisos(bd, "AP.REGISTROENTRADA", bdCOASVD.Utilidades.idUsuario, )

        ' Delete is always switched off here, whatever the stored permission says.
        perm.Eliminar = False
        Return perm

    End Function

    Private Sub ucRegistroEnt_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar

        ' Dispatches on the lower-cased field name, so a column named "VerDocumentoOriginal" still
        ' matches.
        Select Case Celda.Column.FieldName.ToLower

            Case "idlog"
                Dim l As bdCOASVD.Logs = gcLogs.CurrentItem
                Dim idReg As Integer = l.idLog

                ' The log id goes in as the second constructor argument; the hyperlink handlers
                ' below pass their id as the first argument.
                Dim ucReg As New ucRegistroEnt(Nothing, idReg, Nothing)

                AbrirApEnPestaña(ucReg, "")

            Case "verdocumentooriginal"
                VisualizaArchivoAdjunto(True)

            Case "verdocumentosellado"
                VisualizaArchivoAdjunto(False)

        End Select

    End Sub

    ''' <summary>
    ''' Errors are collected in a Hashtable keyed by code. The save is cancelled only when at least
    ''' one error was collected or an exception was caught.
    ''' </summary>
    Private Sub ucRegistroEnt_AntesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, EliminacionManual As Integer) Handles Me.AntesGuardar

        Dim errores As New Hashtable

        Try
            ' For Tipo 0 or 1 with no attachments the user is asked to confirm; answering No adds
            ' an error, answering Yes lets the save go on.
            If (ra.Tipo = 0 OrElse ra.Tipo = 1) AndAlso ra.archivosadjuntosre.Count = 0 Then
                If DXMessageBox.Show("Atención no se ha adjuntado ningún archivo al registro. ¿Está seguro de querer continuar?", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.No Then _
             errores.Add("ALMACENAR-SIN-ARCHIVOS-ADJUNTOS", "Agregue algún archivo al registro")
            End If

            ' Only new entries linked to a tramite ask for a tramite state. If the dialog is not
            ' confirmed, the tramite is left untouched.
            If Estado = EstadosAplicacion.Nuevo AndAlso ra.idTramite IsNot Nothing Then

                Dim selEstado As New dxwEstadoTramite

                If selEstado.ShowDialog = True Then

                    ' First throws when no tramite matches; the catch below then cancels the save.
                    Dim t = (From x In bd.tramites Where x.idTramite = ra.idTramite.Value).First

                    ' Notifications are generated only when the chosen state differs from the
                    ' current one. The returned count is the number of comunicantes without a CIF
                    ' who could not be notified.
                    If t.Estado <> selEstado.Seleccionado Then

                        Dim nr = bdCOASVD.notificaciones.GeneraNotificacionTramite(t.idTramite, selEstado.Seleccionado)

                        If nr > 0 Then

                            DXMessageBox.Show("Atención, hay " & nr.ToString & " comunicantes sin CIF a los que no se les puede generar la notificación de cambio de estado.", "Atención")

                        End If

                    End If

                    t.Estado = selEstado.Seleccionado

                End If
            End If

            ' The modification time is set on the entry even when validation later cancels the
            ' save.
            ra.FechaUltimaModificacion = bdCOASVD.Utilidades.AhoraSqlServer(bd)

            If ra.idColegiado Is Nothing And ra.idComunicante Is Nothing Then _
            errores.Add("ALMACENAR-COMUNICANTE_OBLIGATORIO", "El Colegiado o el Comunicante es obligatorio")

            ' gestionaco destinatarios Personal

            Dim personasSel = gcDestinatarios.ElementosSeleccionados.Cast(Of DestinatarioRegEnt).ToList
            ' The recipient list is rebuilt from the grid selections. Rows no longer selected are
            ' deleted, then missing selections are added.
            Dim dpSel = gcDepDestinatarios.ElementosSeleccionados.Cast(Of DepDestinatarioRegEnt).ToList

            Dim CuentaDestinatarios = ra.DestinatariosRegEnt.Count

            ' Walks backwards so the remaining indices stay valid if a deletion also removes the
            ' row from ra.DestinatariosRegEnt.
            For i = CuentaDestinatarios - 1 To 0 Step -1

                ' A row survives if its person matches any selected person or its department
                ' matches any selected department.
                Dim designadoEnPersonas = personasSel.Any(Function(x) x.idPersona.Equals(ra.DestinatariosRegEnt(i).idPersona))
                Dim designadoEnDepartamentos = dpSel.Any(Function(x) x.idDepartamento.Equals(ra.DestinatariosRegEnt(i).idDepartamento))

                If Not designadoEnPersonas And Not designadoEnDepartamentos Then

                    bd.DestinatariosRegEnt.DeleteObject(ra.DestinatariosRegEnt(i))

                End If

            Next

            For Each persona In personasSel

                ' Adds only persons not already present, so saving twice does not duplicate rows.
                ' Example: selected persons 5 and 7, existing row for 5, so only a row for 7 is
                ' added.
                If ra.DestinatariosRegEnt.Any(Function(x) x.idPersona.Equals(persona.idPersona)) = False Then

                    Dim destReg As New bdCOASVD.DestinatariosRegEnt With {
                .idPersona = persona.idPersona,
                .CorreoElectronico = persona.CorreoElectronico
            }
                    ra.DestinatariosRegEnt.Add(destReg)

                End If

            Next

            For Each dp In dpSel

                If ra.DestinatariosRegEnt.Any(Function(x) x.idDepartamento.Equals(dp.idDepartamento)) = False Then

                    Dim destReg As New bdCOASVD.DestinatariosRegEnt With {
                    .idDepartamento = dp.idDepartamento,
                    .CorreoElectronico = dp.CorreoElectronico.NothingAVacio}

                    ra.DestinatariosRegEnt.Add(destReg)

                End If

            Next

            ' Person rows count too, so one selected person alone satisfies this check.
            If ra.DestinatariosRegEnt.Count = 0 Then errores.Add("ALMACENAR-DESTINATARIO_OBLIGATORIO", "Seleccione al menos un departamento destinatario")

            If errores.Count = 0 Then
                bd.OtrosDatos = ""

                ' Si es un registro manual II
                ' El usuario tiene que ser el que lo registra ahora y por supuesto ya existe
                ' Hay que actualizar el usuario al que lo está grabando.

                ra.usuarios = (From x In bd.usuarios Where x.idUsuario = bdCOASVD.Utilidades.dsc.idUsuario).First
                ' The modifying user id and the IP held by the context are recorded together with
                ' the user entity.
                ra.idUsuarioModificador = bdCOASVD.Utilidades.idUsuario
                ra.ipUsuarioModificador = bd.ip
            Else

                ' Handing the errors back through the ByRef arguments is what stops the save.
                Cancelar = True
                MensajesError = errores

            End If

        Catch ex As Exception
            ' Exceptions whose code matches "ERROR_GENERICO.*" skip the unhandled-error report,
            ' but they still cancel the save and show their message.
            If Not TSException.Es(ex, "ERROR_GENERICO.*") Then

                ErrorNoControladoAp(Me, ex)

            End If

            Cancelar = True
            errores.Add("Almacenar-Excepcion", ex.Message)
            MensajesError = errores

        End Try

    End Sub

    Private Sub ucRegistroEnt_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion

        Try

            ' Action 1 attaches PDF files; action 2 cancels the entry.
            Select Case idAccion
                Case 1

                    ' New files are refused once the entry has a preparation date (unless its
                    ' registration failed) or came through the single window.
                    If (ra.FechaPreparacion IsNot Nothing AndAlso Not (ra.FechaError IsNot Nothing AndAlso ra.FechaRegistro Is Nothing)) OrElse ra.RecibidoPorVentanillaUnica Then

                        DXMessageBox.Show("No se puede subir más documentos si el documento ya está registrado, pendiente de registro o recibido por sede digital", "Atención")

                    Else

                        ' Starts as True, so when there was no failed registration the file dialog
                        ' opens straight away.
                        Dim borrarFicherosYContinuar As Boolean = True

                        ' A failed registration is an entry with a preparation date and an error
                        ' date but no registration date. Continuing clears both dates and deletes
                        ' every attachment so the entry can be prepared again.
                        If ra.FechaError IsNot Nothing AndAlso ra.FechaPreparacion IsNot Nothing AndAlso ra.FechaRegistro Is Nothing Then

                            borrarFicherosYContinuar = DXMessageBox.Show("El registro de entrada contenía un error, si continúa, se eliminarán los ficheros anteriores y deberá incorporarlos todos de nuevo. Después se volverá a intentar registrarlos. ¿Desea Continuar?", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.Yes

                            If borrarFicherosYContinuar Then
                                ra.FechaError = Nothing
                                ra.FechaPreparacion = Nothing

                                ' Works on a copied list because deleting attachments changes
                                ' ra.archivosadjuntosre while the loop runs.
                                Dim archivosAdjuntos = ra.archivosadjuntosre.ToList
                                Dim cont = archivosAdjuntos.Count - 1

                                ' Borramos los adjuntos
                                For i = cont To 0 Step -1

                                    bd.archivosadjuntosre.DeleteObject(archivosAdjuntos(i))

                                Next

                            End If

                        End If

                        If borrarFicherosYContinuar Then
                            Dim Dia As New Microsoft.Win32.OpenFileDialog
                            Dia.Multiselect = True
                            Dia.Filter = "Documento pdf|*.pdf"

                            ' ShowDialog returns a nullable Boolean, and a closed dialog with no
                            ' answer counts as False here.
                            If Dia.ShowDialog Then
                                For Each fichero In Dia.FileNames

                                    ' A file whose name matches an existing attachment reuses that
                                    ' attachment and replaces its bytes. Example: choosing
                                    ' "acta.pdf" twice updates one attachment rather than creating
                                    ' two.
                                    Dim ar As bdCOASVD.archivosadjuntosre = ra.archivosadjuntosre.FirstOrDefault(Function(x) x.NombreArchivo = IO.Path.GetFileName(fichero))

                                    If ar Is Nothing Then ar = New bdCOASVD.archivosadjuntosre

                                    With ar
                                        .Descripcion = IO.Path.GetFileNameWithoutExtension(fichero)
                                        .NombreArchivo = IO.Path.GetFileName(fichero)
                                        .FicheroOriginal_TMP = IO.File.ReadAllBytes(fichero)
                                        ' Clearing the temporary name makes the viewer write the
                                        ' new bytes to a fresh temp file instead of reopening an
                                        ' old one.
                                        .NombreFicheroOriginalAleatorio_TMP = Nothing
                                        .Tipo = 0
                                    End With
                                    ra.archivosadjuntosre.Add(ar)
                                Next


                            End If
                        End If

                    End If

                Case 2

                    ' A single-window entry is only stamped with a cancellation date and saved at
                    ' once; no replacement entry is created.
                    If ra.RecibidoPorVentanillaUnica Then

                        If ra.FechaAnulacion Is Nothing Then
                            ra.FechaAnulacion = bdCOASVD.Utilidades.AhoraSqlServer(bd)
                            bd.SaveChanges()

                        Else
                            DXMessageBox.Show("El registro ya fue anulado", "Atención")

                        End If

                    Else

                        ' Other entries must already be prepared before they can be cancelled.
                        If Estado = EstadosAplicacion.Nuevo OrElse ra.FechaPreparacion Is Nothing Then
                            DXMessageBox.Show("No se puede realizar esta accion en un registro nuevo o aún no registrados", "Atención")
                            Exit Select
                        End If

                        ' Registro ya corregido
                        If ra.idRegistroCorregido IsNot Nothing Then
                            DXMessageBox.Show("El registro ya fue anulado", "Atención")
                            Exit Select

                        End If

                        If DXMessageBox.Show("Esta acción no se podrá deshacer. ¿Desea continuar?", "Atención", MessageBoxButton.YesNo) <> MessageBoxResult.Yes Then Exit Select

                        ' Generamos un nuevo registro

                        Dim nr As New bdCOASVD.RegistroEntrada
                        nr.FechaAnulacion = Nothing
                        nr.FechaDocumento = ra.FechaDocumento
                        nr.FechaRegistro = Nothing ' Se debe registrar
                        nr.FechaEntrada = bdCOASVD.Utilidades.AhoraSqlServer(bd)
                        nr.FechaPreparacion = Nothing
                        nr.FechaUltimaModificacion = bdCOASVD.Utilidades.AhoraSqlServer(bd)
                        nr.idColegiado = ra.idColegiado
                        nr.idComunicante = ra.idComunicante
                        nr.idRegistroAlQueAnula = ra.idRegistroEntrada
                        nr.idRegistroCorregido = Nothing
                        nr.SHA256FicheroPendienteFirma = ""
                        nr.SHA256RegistroAnterior = ""
                        nr.Ubicacion = ra.Ubicacion
                        nr.Contenido = ra.Contenido
                        nr.Tipo = ra.Tipo
                        nr.Expone = ra.Expone
                        nr.Solicita = ra.Solicita
                        nr.EmailAcuseRecibo = ra.EmailAcuseRecibo
                        ' Version 2 makes the viewer use the per-entry folder layout for this
                        ' entry's files.
                        nr.Version = 2
                        nr.Telefono = ra.Telefono
                        nr.PosicionSello = ra.PosicionSello
                        nr.idTipoRegistroEntrada = ra.idTipoRegistroEntrada
                        bd.AddToRegistroEntrada(nr)
                        ' Saving here gives nr its idRegistroEntrada, which is needed before it is
                        ' written into ra.idRegistroCorregido.
                        bd.SaveChanges()
                        ra.idRegistroCorregido = nr.idRegistroEntrada
                        ra.FechaAnulacion = bdCOASVD.Utilidades.AhoraSqlServer(bd)

                        ' Copiamos los destinatarios al nuevo registro

                        For Each dest In ra.DestinatariosRegEnt

                            Dim nd As New bdCOASVD.DestinatariosRegEnt
                            nd.idPersona = dest.idPersona
                            nd.idDepartamento = dest.idDepartamento
                            nd.CorreoElectronico = dest.CorreoElectronico
                            nr.DestinatariosRegEnt.Add(nd)

                        Next

                        ' The second save stores the link, the cancellation date and the copied
                        ' recipients.
                        bd.SaveChanges()

                        ' The current view is refreshed, then the replacement entry opens in its
                        ' own tab.
                        RefrescaUC(False, False)
                        Dim ucReg As New ucRegistroEnt(nr.idRegistroEntrada, Nothing, Nothing)

                        AbrirApEnPestaña(ucReg, "")

                    End If

            End Select

        Catch ex As Exception

            ErrorNoControladoAp(Me, ex)

            DXMessageBox.Show(ex.Message, "Error")

        End Try

    End Sub

    Friend Sub VisualizaArchivoAdjunto(Original As Boolean)

        ' The instance overload takes the row currently focused in gcFicheros.
        Dim archivoSel As bdCOASVD.archivosadjuntosre = gcFicheros.CurrentItem

        VisualizaArchivoAdjunto(bd, archivoSel, Original)

    End Sub

    ''' <summary>
    ''' Does nothing when aa is Nothing. The temp file name and the bytes are cached on aa, so later
    ''' views of the same attachment skip the download.
    ''' </summary>
    Friend Shared Sub VisualizaArchivoAdjunto(bd As bdCOASVD.COASVDEntities, aa As bdCOASVD.archivosadjuntosre, Original As Boolean)

        If Not aa Is Nothing Then

            Try

                ' REGISTRO/ENTRADA/2023/2023-RE-89.pdf

                Dim ra = aa.RegistroEntrada
                Dim nombreFichero As String = ""
                Dim sufijoFichero = ""

                If Not Original Then
                    sufijoFichero = "_REGISTRADO"

                    ' A temporary name is generated once per attachment and kind, and reused after
                    ' that.
                    If aa.NombreFicheroSelladoAleatorio_TMP.NothingAVacio = "" Then aa.NombreFicheroSelladoAleatorio_TMP = tsl5.Utilidades.ObtieneFicheroAleatorio(Comun.RutaTemporal, "pdf")

                Else

                    If aa.NombreFicheroOriginalAleatorio_TMP.NothingAVacio = "" Then aa.NombreFicheroOriginalAleatorio_TMP = tsl5.Utilidades.ObtieneFicheroAleatorio(Comun.RutaTemporal, "pdf")

                End If

                ' Si no existe el archivo en BD porque no está excepto en servidor le viene bien                
                If (aa.FicheroOriginal_TMP Is Nothing AndAlso Original) OrElse (aa.FicheroSellado_TMP Is Nothing AndAlso Not Original) Then

                    If ra.Version >= 2 Then

                        If ra.FechaRegistro IsNot Nothing Then
                            If Original Then
                                nombreFichero = "REGISTRO/ENTRADA/" & ra.NumeroRegistro.Split("-")(0) & "/" & ra.NumeroRegistro & "/" & IO.Path.GetFileNameWithoutExtension(aa.NombreArchivo) & IO.Path.GetExtension(aa.NombreArchivo)
                            Else
                                nombreFichero = "REGISTRO/ENTRADA/" & ra.NumeroRegistro.Split("-")(0) & "/" & ra.NumeroRegistro & sufijoFichero & ".pdf"
                            End If
                        Else
                            ' Before numbering, originals live under the entry id. A sealed copy
                            ' cannot exist yet, and the exception for it is shown as a warning
                            ' below.
                            If Original Then
                                nombreFichero = "REGISTRO/ENTRADA/" & ra.idRegistroEntrada.ToString & "/" & IO.Path.GetFileNameWithoutExtension(aa.NombreArchivo) & sufijoFichero & IO.Path.GetExtension(aa.NombreArchivo)
                            Else
                                Throw New TSException("Registro no numerado", "REGISTRO_ENTRADA.NO_NUMERADO", Nothing)
                            End If

                        End If

                    Else

                        ' Older versions store one PDF per entry, so the original and sealed paths
                        ' differ only by the "_REGISTRADO" suffix.
                        If ra.FechaRegistro IsNot Nothing Then
                            nombreFichero = "REGISTRO/ENTRADA/" & ra.NumeroRegistro.Split("-")(0) & "/" & ra.NumeroRegistro & sufijoFichero & ".pdf"
                        Else
                            nombreFichero = "REGISTRO/ENTRADA/" & ra.idRegistroEntrada.ToString & sufijoFichero & ".pdf"

                        End If
                    End If

                    If nombreFichero <> "" Then

                        Dim fc = bdCOASVD.Utilidades.ConfiguraFTPREGES(bd)

                        If Original Then
                            tsFluentFTP.ftp.DescargaFichero(aa.NombreFicheroOriginalAleatorio_TMP, nombreFichero, fc, Nothing, FtpVerify.None)
                        Else
                            tsFluentFTP.ftp.DescargaFichero(aa.NombreFicheroSelladoAleatorio_TMP, nombreFichero, fc, Nothing, FtpVerify.None)
                        End If

                    End If

                    ' The downloaded file is read back into memory, which also caches it for the
                    ' next view.
                    If Original Then
                        aa.FicheroOriginal_TMP = IO.File.ReadAllBytes(aa.NombreFicheroOriginalAleatorio_TMP)
                    Else
                        aa.FicheroSellado_TMP = IO.File.ReadAllBytes(aa.NombreFicheroSelladoAleatorio_TMP)
                    End If

                Else
                    ' Versión desarrollo local Copiamos el documento adjunto del servidor a la carpeta temporal
                    If Original AndAlso Not IO.File.Exists(aa.NombreFicheroOriginalAleatorio_TMP) Then IO.File.WriteAllBytes(aa.NombreFicheroOriginalAleatorio_TMP, aa.FicheroOriginal_TMP)
                    ' The bytes are already in memory, so they are written to the temp file only
                    ' if that file does not exist yet.
                    If Not Original AndAlso Not IO.File.Exists(aa.NombreFicheroSelladoAleatorio_TMP) Then IO.File.WriteAllBytes(aa.NombreFicheroSelladoAleatorio_TMP, aa.FicheroSellado_TMP)

                End If

                If Original Then
                    ' Opens the temporary file through Process.Start.
                    Process.Start(aa.NombreFicheroOriginalAleatorio_TMP)
                Else
                    Process.Start(aa.NombreFicheroSelladoAleatorio_TMP)
                End If

            Catch ex As TSException

                ' TSException errors, such as an unnumbered entry, are only shown. Any other error
                ' is also reported through GeneraRegistroCorreoExcepcion.
                DXMessageBox.Show(ex.Message, "Atención")

            Catch ex As Exception

                Comun.GeneraRegistroCorreoExcepcion(Nothing, ex, "ucRegistroEntrada", Nothing)

                DXMessageBox.Show(ex.Message, "Atención")

            End Try




        End If
    End Sub

    Private Sub hlRetistroCorregido_Click(sender As Object, e As RoutedEventArgs)

        ' The entry id comes from the hyperlink's Tag and is passed as the first constructor
        ' argument.
        Dim idReg As Integer = sender.tag

        Dim ucReg As New ucRegistroEnt(idReg, Nothing, Nothing)

        AbrirApEnPestaña(ucReg, "")

    End Sub

    Private Sub hlRetistroAnulado_Click(sender As Object, e As RoutedEventArgs)

        ' Same as the corrected-entry link: the id in Tag opens that entry in a new tab.
        Dim idReg As Integer = sender.tag

        Dim ucReg As New ucRegistroEnt(idReg, Nothing, Nothing)

        AbrirApEnPestaña(ucReg, "")

    End Sub

    Private Sub ucRegistroEnt_EstadoCambiado(EstadoAnterior As EstadosAplicacion, EstadoNuevo As EstadosAplicacion) Handles Me.EstadoCambiado

        Select Case EstadoNuevo

            Case EstadosAplicacion.Nuevo

                ' tiPersonal is hidden for new entries and shown only for Version 1 entries being
                ' viewed.
                tiPersonal.Visibility = Visibility.Collapsed

            Case EstadosAplicacion.Visualizando

                If ra.Version > 1 Then

                    tiPersonal.Visibility = Visibility.Collapsed

                Else

                    tiPersonal.Visibility = Visibility.Visible

                End If

                If _idLog.HasValue Then

                    EstableceSoloLectura(False)

                Else

                    ' Once an entry has a number, its subject, expone and solicita fields become
                    ' read-only.
                    If ra.NumeroRegistro.NothingAVacio <> "" Then

                        Dim l As New List(Of tsLayoutItem)
                        l.Add(liAsunto)
                        l.Add(liExpone)
                        l.Add(liSolicita)

                        EstableceSoloLectura(l, True)

                    End If

                End If

        End Select

    End Sub


End Class
