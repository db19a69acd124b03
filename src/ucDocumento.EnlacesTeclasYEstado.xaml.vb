' Handles the interactive side of a document editing control: function keys run the shared
' document actions, link cells in four grids open related documents, FTP files or visa notes, and
' state changes prepare new records or the sealing controls. EstableceISDocRef fills both
' reference combo boxes from the Odocs list, which is built once and then only added to. ObtieneBD
' assigns the shared context bd, which the other methods read from and save through. After a save,
' the saved record's id is copied into _idDocumento.
Imports System.IO
Imports System.Windows
Imports System.Windows.Input
Imports bdCOASVD
Imports tsFluentFTP
Imports tsWPF

Partial Public Class ucDocumento
    Inherits tsWPF.tsUserControl

    ''' <summary>
    ''' Builds Odocs only on the first call, from the job's other documents whose paid amount is
    ''' above zero, then adds the two referenced documents and the optional idDocumento if they are
    ''' not already listed, so a combo never points at a missing item. For example, Odocs holding 5
    ''' and 7 with idDocumentoRef1 = 9 gains document 9. Each added document is loaded with First,
    ''' which throws if the id is not in bd.
    ''' </summary>
    Private Sub EstableceISDocRef(Optional ByVal idDocumento As Integer? = Nothing)
        If Odocs Is Nothing Then Odocs = ra.Trabajos.Documentos.Where(Function(x) x.idDocumento <> ra.idDocumento AndAlso x.ImportePagado > 0).ToList
        If ra.idDocumentoRef1.HasValue AndAlso Not Odocs.Any(Function(x) x.idDocumento = ra.idDocumentoRef1.Value) Then
            Odocs.Add(bd.Documentos.First(Function(x) x.idDocumento = ra.idDocumentoRef1.Value))
        End If
        If ra.idDocumentoRef2.HasValue AndAlso Not Odocs.Any(Function(x) x.idDocumento = ra.idDocumentoRef2.Value) Then
            Odocs.Add(bd.Documentos.First(Function(x) x.idDocumento = ra.idDocumentoRef2.Value))
        End If
        If idDocumento.HasValue AndAlso Not Odocs.Any(Function(x) x.idDocumento = idDocumento) Then
            Odocs.Add(bd.Documentos.First(Function(x) x.idDocumento = idDocumento))
        End If
        ' Both combos share the same Odocs instance, so reassigning it alone would not change
        ' ItemsSource; clearing it first makes the combos rebind and show the document just added.
        If idDocumento.HasValue Then
            cbDocRef1.ItemsSource = Nothing
            cbDocRef2.ItemsSource = Nothing
        End If
        cbDocRef1.ItemsSource = Odocs
        cbDocRef2.ItemsSource = Odocs
    End Sub

    ''' <summary>
    ''' Stores the new context in bd as well as returning it, so every other query and save in the
    ''' class goes through this same instance.
    ''' </summary>
    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD()
        Return bd
    End Function

    ''' <summary>
    ''' Reads the "AP.DOCUMENTOS" permissions for the current user through bd, so bd must already be
    ''' assigned.
    ''' </summary>
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Return bdCOASVD.permisos.ObtienePermisos(bd, "AP.DOCUMENTOS", bdCOASVD.Utilidades.dsc.idUsuario)
    End Function

    ''' <summary>
    ''' Keeps _idDocumento in step with the record just saved, including one that was created in
    ''' Alta state.
    ''' </summary>
    Private Sub ucDocumentoRegistro_DespuesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar
        _idDocumento = ra.idDocumento
    End Sub

    ''' <summary>
    ''' Picks the action from the clicked cell's view name, compared in lower case, and then from
    ''' the column's field name; any exception ends in the outer catch.
    ''' </summary>
    Private Sub ucDocumentoRegistro_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        Try
            Dim [or] As Documentos
            Dim oficheroscolegiado As FicherosColegiados
            Select Case DirectCast(Celda.View, FrameworkElement).Name.ToLower
                Case "tvotrosdocumentos"
                    [or] = gcOtrosDocumentos.CurrentItem
                    ' Opens the selected related document in a new tab, passing its job id and its
                    ' document id.
                    If Not [or] Is Nothing Then AbrirApEnPestaña(New ucDocumento([or].idTrabajo, [or].idDocumento), OtrosParametros)
                Case "tvficheroscolegiados"
                    oficheroscolegiado = gcficheroscolegiados.CurrentItem
                    Select Case Celda.Column.FieldName.ToLower
                        Case "verdocumento", "verdocumentacionadjunta"
                            Try
                                ' An empty RutaFtp means the row has no stored file, and only a
                                ' message is shown.
                                If oficheroscolegiado.RutaFtp <> "" Then
                                    If Not DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(windowstartuplocation:=System.Windows.WindowStartupLocation.CenterScreen)
                                    DevExpress.Xpf.Core.DXSplashScreen.SetState("Obteniendo fichero ...")
                                    Dim RutaDescarga = ""
                                    Dim nombrefinal = ""
                                    Dim subcarpeta = ""
                                    Select Case Celda.Column.FieldName.ToLower
                                        Case "verdocumento"
                                            RutaDescarga = oficheroscolegiado.RutaFtp
                                            nombrefinal = oficheroscolegiado.NombreFichero
                                            subcarpeta = "DOC\"
                                        Case "verdocumentacionadjunta"
                                            RutaDescarga = oficheroscolegiado.RutaFtpDA
                                            nombrefinal = oficheroscolegiado.NombreFicheroDA
                                            subcarpeta = "DA\"
                                    End Select
                                    ' The DOC\ or DA\ subfolder keeps the main file and the
                                    ' attached documentation apart; for example
                                    ' verdocumentacionadjunta with NombreFicheroDA "plano.pdf"
                                    ' downloads to RutaTemporal & "DA\plano.pdf".
                                    Dim RutaTemp As String = Comun.RutaTemporal & subcarpeta & nombrefinal
                                    ' An earlier copy is deleted before downloading again; if the
                                    ' delete fails the file is treated as still open, and the
                                    ' TSException raised here is shown by the catch below as a
                                    ' plain error message.
                                    If File.Exists(RutaTemp) Then
                                        Try
                                            File.Delete(RutaTemp)
                                        Catch ex As Exception
                                            Throw New PKICOAS.TSException("El fichero que quiere visualizar ya está abierto. Ciérrelo e inténtelo de nuevo", "FICHERO_ABIERTO")
                                        End Try
                                    End If
                                    Dim servidor = bdCOASVD.Utilidades.ConfiguraFTP(bd)
                                    ' The file's existence is checked on the server first, and the
                                    ' splash is closed before Process.Start opens the download
                                    ' with the program associated with its extension.
                                    If tsFluentFTP.ftp.ExisteFichero(RutaDescarga, servidor) Then
                                        tsFluentFTP.ftp.DescargaFichero(RutaTemp, RutaDescarga, servidor)
                                        If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
                                        Process.Start(RutaTemp)
                                    Else
                                        If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
                                        DevExpress.Xpf.Core.DXMessageBox.Show("El fichero que quiere visualizar no existe", "Atención")
                                    End If
                                Else
                                    If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
                                    DevExpress.Xpf.Core.DXMessageBox.Show("Documento asignado no tiene asignado ningún fichero", "Atención")
                                End If
                            Catch ex As PKICOAS.TSException
                                If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
                                DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
                            Catch ex As Exception
                                If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
                                ErrorNoControladoAp(Me, ex)
                                DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
                            End Try
                        Case "veracusederecibo"
                            VisualizaAcuseDocumentoRecibido(oficheroscolegiado)
                    End Select
                Case "tvnotasvisado"
                    ' nt is a field rather than a local, so the selected note row stays set after
                    ' this handler returns.
                    nt = Celda.RowData.Row
                    Select Case Celda.Column.FieldName.ToLower
                        Case "vernota"
                            Dim sf = ComunSolderel.WCFInterno.ObtieneBrineTor
                            Dim au = ComunSolderel.WCFInterno.CreaAutenticador(3, Comun.ServidorTiempo)
                            Try
                                ' The PDF version is tried first; if anything in it fails, the
                                ' catch falls back to opening the note's DOCX in the editor.
                                Dim pdf = sf.ObtienePDFNotaVisado(au, nt.idNota)
                                Dim vpdf = New tsWPF.ucPDFViewer(New System.IO.MemoryStream(pdf), GrupoDocumentos, "Nota Visado Nº " & nt.idNota)
                            Catch ex As Exception
                                ' The DOCX is fetched only when nt.FicheroTMP is empty, so later
                                ' opens of the same note reuse the stream already held, including
                                ' any edits kept in it.
                                If nt.FicheroTMP Is Nothing Then
                                    au = ComunSolderel.WCFInterno.CreaAutenticador(3, Comun.ServidorTiempo)
                                    nt.FicheroTMP = New System.IO.MemoryStream(sf.ObtieneDOCXNotaVisado(au, nt.idNota))
                                End If
                                ' The cached stream may have been read to its end by an earlier
                                ' editor session; rewinding it lets the editor load the whole
                                ' document instead of nothing.
                                If nt.FicheroTMP.CanSeek Then nt.FicheroTMP.Seek(0, SeekOrigin.Begin)
                                ' Opens and saves in OpenXml format, hands GuardarNota as the save
                                ' callback, and blocks with ShowDialog until the editor closes.
                                Dim edit As New tsWPF.dxwEditor(nt.FicheroTMP, DevExpress.XtraRichEdit.DocumentFormat.OpenXml, DevExpress.XtraRichEdit.DocumentFormat.OpenXml, AddressOf GuardarNota)
                                edit.ShowDialog()
                            End Try
                        Case "editarnota"
                            ' A note with idCorreoComunicacion set has already been sent and is
                            ' not opened for editing.
                            If nt.idCorreoComunicacion.HasValue Then
                                If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
                                DevExpress.Xpf.Core.DXMessageBox.Show("La nota ya fue enviada y no se puede modificar", "Atención")
                            Else
                                If nt.FicheroTMP Is Nothing Then
                                    Dim sf = ComunSolderel.WCFInterno.ObtieneBrineTor
                                    Dim au = ComunSolderel.WCFInterno.CreaAutenticador(3, Comun.ServidorTiempo)
                                    nt.FicheroTMP = New System.IO.MemoryStream(sf.ObtieneDOCXNotaVisado(au, nt.idNota))
                                End If
                                If nt.FicheroTMP.CanSeek Then nt.FicheroTMP.Seek(0, SeekOrigin.Begin)
                                Dim edit As New tsWPF.dxwEditor(nt.FicheroTMP, DevExpress.XtraRichEdit.DocumentFormat.OpenXml, DevExpress.XtraRichEdit.DocumentFormat.OpenXml, AddressOf GuardarNota)
                                edit.ShowDialog()
                            End If
                    End Select
                Case "tvficheroscoas"
                    ' The "tvficheroscoas" view belongs to gcFicherosColegio; the file type code
                    ' chooses the viewer, and codes other than the three listed do nothing.
                    Dim oficheroscolegio As FicherosColegio = gcFicherosColegio.CurrentItem
                    Select Case Celda.Column.FieldName.ToLower
                        Case "verdocumento"
                            Select Case oficheroscolegio.Enumeraciones.Codigo
                                Case "TFCOAS.DOCVIS"
                                    VisualizaDocumentoVisado()
                                Case "TFCOAS.FRA"
                                    VisualizaFactura(oficheroscolegio.NombreFichero)
                                Case "TFCOAS.NV"
                                    VisualizaNotaVisado(oficheroscolegio.NombreFichero)
                            End Select
                        Case "veracuse"
                            ' Only files with code TFCOAS.DOCVIS have an acknowledgement of
                            ' receipt to show.
                            If oficheroscolegio.Enumeraciones.Codigo = "TFCOAS.DOCVIS" Then
                                VisualizaAcuseVisadoRecibido(oficheroscolegio)
                            Else
                                DevExpress.Xpf.Core.DXMessageBox.Show("El Documento Actual no tiene acuse de recibo", "Atención")
                            End If
                    End Select
            End Select
        Catch ex As Exception
            ' Closes any splash left open by a failed branch before logging the error and showing
            ' it.
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
            ErrorNoControladoAp(Me, ex)
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' F6 opens a search only when the focused grid and its current column match; F7 copies, F9
    ''' saves, F10 deletes, F11 undoes and F12 closes. ValidaControlObjetoActual is called before
    ''' each action, which is then run through ucDocumento_EjecutarAccion with no sender or event
    ''' arguments.
    ''' </summary>
    Private Sub uc_TeclaFuncionPulsada(sender As Object, e As KeyEventArgs) Handles Me.TeclaFuncionPulsada
        Select Case e.Key
            Case Key.F6
                Select Case ObjetoActual.Name
                    Case "gcDesgloseDocumentos"
                        If gcDesgloseDocumentos.CurrentColumn.FieldName = "idTipoDocumentoSOLDEREL" Then
                            ValidaControlObjetoActual()
                            biBuscarTipoDocumentoSOLDEREL_Click(Nothing, Nothing)
                        End If
                    Case "gcUsos"
                        If gcUsos.CurrentColumn.FieldName = "idPrecioReferencia" Then
                            ValidaControlObjetoActual()
                            biBuscarPrecio_Click(Nothing, Nothing)
                        End If
                End Select
            Case Key.F7
                ValidaControlObjetoActual()
                ucDocumento_EjecutarAccion(Nothing, Nothing, TipoAcciones.AccionCopiar)
            Case Key.F9
                ValidaControlObjetoActual()
                ucDocumento_EjecutarAccion(Nothing, Nothing, TipoAcciones.AccionGuardar)
            Case Key.F10
                ValidaControlObjetoActual()
                ucDocumento_EjecutarAccion(Nothing, Nothing, TipoAcciones.AccionBorrar)
                ' Marking F10 and F11 as handled stops the key from being processed further after
                ' the action has run.
                e.Handled = True
            Case Key.F11
                ValidaControlObjetoActual()
                ucDocumento_EjecutarAccion(Nothing, Nothing, TipoAcciones.AccionDeshacer)
                e.Handled = True
            Case Key.F12
                ValidaControlObjetoActual()
                ucDocumento_EjecutarAccion(Nothing, Nothing, TipoAcciones.AccionCerrar)
            ' WPF reports F10 and Alt combinations as Key.System with the real key in SystemKey,
            ' so F10 to F12 are matched again here to run the same actions.
            Case Key.System
                Select Case e.SystemKey
                    Case Key.F10
                        ValidaControlObjetoActual()
                        ucDocumento_EjecutarAccion(Nothing, Nothing, TipoAcciones.AccionBorrar)
                        e.Handled = True
                    Case Key.F11
                        ValidaControlObjetoActual()
                        ucDocumento_EjecutarAccion(Nothing, Nothing, TipoAcciones.AccionDeshacer)
                        e.Handled = True
                    Case Key.F12
                        ValidaControlObjetoActual()
                        ucDocumento_EjecutarAccion(Nothing, Nothing, TipoAcciones.AccionCerrar)
                    Case Key.System
                        e.Handled = True
                End Select
            ' F8 is matched but does nothing.
            Case Key.F8
        End Select
    End Sub

    ''' <summary>
    ''' Reloads the whole control through RefrescaUC with True.
    ''' </summary>
    Private Sub RecargaDocumento()
        RefrescaUC(True)
    End Sub

    ''' <summary>
    ''' Runs on every state change, but only Alta and Modificacion do anything; errors are shown
    ''' with their own caption and not logged.
    ''' </summary>
    Private Sub uc_EstadoCambiado(EstadoAnterior As tsWPF.Comun.EstadosAplicacion, EstadoNuevo As tsWPF.Comun.EstadosAplicacion) Handles Me.EstadoCambiado
        Try
            Select Case EstadoNuevo
                Case tsWPF.Comun.EstadosAplicacion.Alta
                    ' The creation date is taken from the SQL Server clock through bd, not from
                    ' the client machine.
                    ra.idEstado = 2 'fRegistro
                    ra.FechaCreacion = bdCOASVD.Utilidades.AhoraSqlServer(bd)
                Case tsWPF.Comun.EstadosAplicacion.Modificacion
                    ' idEstadoActual must have a value before estadoscolegio is read; in SELLADO,
                    ' ARCHIVO or REGISTRO both sealing buttons stay disabled.
                    If ra.idEstadoActual.HasValue AndAlso (ra.estadoscolegio.Codigo = "SELLADO" OrElse ra.estadoscolegio.Codigo = "ARCHIVO" OrElse ra.estadoscolegio.Codigo = "REGISTRO") Then
                        EstableceSoloLectura(False)
                        btIniciarSF.IsEnabled = False
                        btCancelar.IsEnabled = False
                    Else
                        ' Resets the sealing panel for a new run: the button text, the PDF viewer,
                        ' the progress label and bar, and YaSellado cleared to False.
                        btIniciarSF.IsEnabled = True
                        btCancelar.IsEnabled = False
                        btIniciarSF.Content = "Iniciar Sellado"
                        VisualizadorPDF.DocumentSource = Nothing
                        lbProgreso.Content = ""
                        ProgresoGeneral.EditValue = 0
                        YaSellado = False
                    End If
                    ' A job with no assigned person gets the current user's person, and
                    ' bd.SaveChanges commits it at once together with whatever else is pending in
                    ' the shared context at that moment.
                    If Not ra.Trabajos.idPersonaAsignada.HasValue Then
                        ra.Trabajos.idPersonaAsignada = bdCOASVD.Utilidades.idPersona
                        bd.SaveChanges()
                    End If
            End Select
        Catch ex As Exception
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error en EstadoCambiado")
        End Try
    End Sub

End Class
