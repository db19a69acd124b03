' Handles the document form's menu actions, the two-step stamp-and-sign process, the viewing of
' invoices and receipts kept on the FTP server, the checks made before saving, and the cost
' calculation grids. Every part works on the loaded document ra through the context bd, and state
' changes always pass through CambiaEstado before Guardar writes them. Stamping and signing share
' YaSellado, FicheroPDFTemporalSellado and FechaVisado between clicks, so a stamp has to exist
' before signing can run. The three cost grids form a chain (calculation, breakdown line, use),
' and any edit or deletion in them recalculates the current calculation through RecalculaCalculo.
Imports tsWPF
Imports DevExpress.Xpf.PdfViewer
Imports DevExpress.Xpf.Core
Imports System.Windows.Controls
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Settings
Imports System.IO
Imports System.Windows.Input
Imports System.Windows.Threading
Imports DevExpress.Xpf.Grid
Imports bdCOASVD
Imports PKICOAS

Partial Public Class ucDocumento
    Inherits tsWPF.tsUserControl

    Dim bd As COASVDEntities
    Dim Fases As List(Of fasescostesvisado)
    Dim ra As Documentos


    Friend _idDocumento As Integer?


    Protected Friend dt As DispatcherTimer
    Friend disp As System.Windows.Threading.Dispatcher

    Dim idTr As Nullable(Of Integer)
    Dim Lprecios As List(Of preciosreferencia)
    Dim LpreciosConPadres As List(Of preciosreferencia)
    Dim lTdoSOLDEREL As List(Of tiposdocumentosSOLDEREL)
    Dim Odocs As List(Of Documentos)
    Dim nt As notasvisado
    Dim TipoNota As Integer


    Private sd As Sellador
    Private fd As Firmador
    ''' <summary>
    ''' False until a stamp succeeds. It decides whether the next click of btIniciarSF stamps or
    ''' signs, and it returns to False when the endorsement date changes.
    ''' </summary>
    Private YaSellado As Boolean
    ''' <summary>
    ''' Path of the stamped temporary PDF that Sellador produced. Firmador receives it as the file
    ''' to sign.
    ''' </summary>
    Private FicheroPDFTemporalSellado As String
    Private ifOriginal As PKI_SOLDEREL.InfoFichFirmado
    ''' <summary>
    ''' Date.MinValue means no date has been chosen yet. btIniciarSF_Click then fills it from the
    ''' server clock before stamping.
    ''' </summary>
    Private FechaVisado As Date
    Private DtosReduccionReforma As List(Of Enumeraciones)

#Region "Acciones"

    ''' <summary>
    ''' The actions that the function keys run (TeclaFuncionPulsada): each is the action whose
    ''' caption in the action list names that key.
    ''' </summary>
    Private Enum TipoAcciones
        AccionCopiar = Documentos.eAcciones.USARDESDE
        AccionGuardar = Documentos.eAcciones.NOTAPARALIZACION
        AccionBorrar = Documentos.eAcciones.RESOLVERNOTAS
        AccionDeshacer = Documentos.eAcciones.INFORMATIVA
        AccionCerrar = Documentos.eAcciones.SELLAR
    End Enum

    ''' <summary>
    ''' Runs the action whose id was picked. Any exception closes a splash screen left open, is
    ''' logged, and is shown, so a failed action leaves the form usable.
    ''' </summary>
    Private Sub ucDocumento_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion
        Try
            Select Case idAccion
                Case Documentos.eAcciones.NOTAPARALIZACION
                    GeneraNota(1)
                Case Documentos.eAcciones.RESOLVERNOTAS
                    GeneraNota(2)
                Case Documentos.eAcciones.INFORMATIVA
                    GeneraNota(3)
                Case Documentos.eAcciones.SELLAR
                    IniciaSellado()
                Case Documentos.eAcciones.REGDOCOTRAFECHA
                    ' The chosen date replaces the endorsement date that the stamp shows.
                    Dim df As New dxwFecha(Today, "Fecha de registro del documento", True)
                    If df.ShowDialog() Then
                        FechaVisado = df.Fecha
                        ' A stamp made with another date is made again.
                        YaSellado = False
                        btIniciarSF.Content = "Iniciar Sellado"
                        IniciaSellado()
                    End If
                Case Documentos.eAcciones.ESTADOS
                    ' The dialog offers every college state. The chosen id is then looked up again
                    ' in bd so that the entity attached to the context is the one recorded.
                    Dim dne As New dxwNuevoEstadoDocumento(bd.estadoscolegio.ToList)
                    If dne.ShowDialog() Then
                        CambiaEstado(bd.estadoscolegio.First(Function(x) x.idEstadoColegio = dne.Seleccionado))
                        Guardar()
                    End If
                Case Documentos.eAcciones.VERREGISTRO
                    VisualizaDocumentoVisado()
                Case Documentos.eAcciones.NUEVOCALCULO
                    NuevoCalculo()
                Case Documentos.eAcciones.USARDESDE
                    CopiaUsos()
            End Select
        Catch ex As Exception
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Adds a calculation for the document type and use chosen in dxwAgregarTdoUso. Nothing is
    ''' added when the dialog is cancelled.
    ''' </summary>
    Private Sub NuevoCalculo()
        Dim cc As New calculoscostesvisado
        Dim dtu As New dxwAgregarTdoUso(bd, cc)
        If dtu.ShowDialog() Then
            ' The number comes from the count before adding. With two calculations already
            ' present, the new one is named "Cálculo 3".
            cc.Descripcion = "Cálculo " & (ra.calculoscostesvisado.Count + 1).ToString
            ra.calculoscostesvisado.Add(cc)
            CalculoCostesVisado.AgregaTipoDocumentoUso(cc, dtu.idTipoDoc, dtu.idPrecio, dtu.Metros, dtu.GradoComplejidad, dtu.GradoReforma)
            CalculoCostesVisado.Calcula(cc)
            ' Clearing ItemsSource first makes the grid rebind, so the added item shows up.
            gcCalculos.ItemsSource = Nothing
            gcCalculos.ItemsSource = ra.calculoscostesvisado
            ' Making the new calculation current fires gcCalculos_CurrentItemChanged, which shows
            ' its breakdown lines.
            gcCalculos.CurrentItem = cc
        End If
    End Sub

    ''' <summary>
    ''' Copies the breakdown lines chosen from another document into the current calculation.
    ''' </summary>
    Private Sub CopiaUsos()
        Dim cc As calculoscostesvisado = gcCalculos.CurrentItem
        If cc Is Nothing Then
            DXMessageBox.Show("Seleccione primero el cálculo al que se copiarán los usos", "Atención")
            Return
        End If
        Dim dcu As New dxwCopiaUsos(bd, ra)
        If dcu.ShowDialog() Then
            For Each d In dcu.ld
                CalculoCostesVisado.CopiaDesglose(d, cc)
            Next
            ' The copied lines change the totals, so the calculation is worked out again before
            ' its breakdown is rebound.
            RecalculaCalculo(cc)
            gcDesgloseDocumentos.ItemsSource = Nothing
            gcDesgloseDocumentos.ItemsSource = cc.desglosedocumentos
        End If
    End Sub

    ''' <summary>
    ''' Records the new state in the history and makes it the current state of the document. The
    ''' caller saves.
    ''' </summary>
    Private Sub CambiaEstado(est As estadoscolegio)
        Dim h As New historicosestados With {.FechaHora = bdCOASVD.Utilidades.AhoraSqlServer(bd), .estadoscolegio = est}
        ra.historicosestados.Add(h)
        ra.estadoscolegio = est
        gcHistoricoEstados.ItemsSource = Nothing
        gcHistoricoEstados.ItemsSource = ra.historicosestados
    End Sub

    ''' <summary>
    ''' Sealed, archived and registered documents can no longer be changed (the rule that
    ''' EstadoCambiado applies).
    ''' </summary>
    Private Function DocumentoCerrado() As Boolean
        ' HasValue is tested first so that estadoscolegio is only read when the document has a
        ' current state.
        Return ra.idEstadoActual.HasValue AndAlso (ra.estadoscolegio.Codigo = "SELLADO" OrElse ra.estadoscolegio.Codigo = "ARCHIVO" OrElse ra.estadoscolegio.Codigo = "REGISTRO")
    End Function

#End Region

#Region "Sellado y firma"

    ''' <summary>
    ''' The click is run only while the button is enabled, so a stamp or signature already in
    ''' progress is not started a second time.
    ''' </summary>
    Private Sub IniciaSellado()
        tcPestañas.SelectedItem = tiSellarFirmar
        If btIniciarSF.IsEnabled Then btIniciarSF_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' The first run stamps the member's document and shows it; the next one signs the stamped PDF,
    ''' uploads it and moves the document to SELLADO (REGISTRO for registry works).
    ''' </summary>
    Private Async Sub btIniciarSF_Click(sender As Object, e As RoutedEventArgs) Handles btIniciarSF.Click
        Dim Registrado As Boolean = False
        ' Start is disabled and cancel is enabled for the whole run. Both are restored afterwards
        ' on success or failure, because the Catch does not rethrow.
        btIniciarSF.IsEnabled = False
        btCancelar.IsEnabled = True
        Try
            If Not YaSellado Then
                If FechaVisado = Date.MinValue Then FechaVisado = bdCOASVD.Utilidades.AhoraSqlServer(bd)
                sd = New Sellador(bd, ra, AddressOf ProgresoSF, FechaVisado)
                ' If stamping returns False, YaSellado stays False and the next click tries to
                ' stamp again.
                If Await sd.SellarDocumentoAsync() Then
                    FicheroPDFTemporalSellado = sd.FicheroPDFTemporalSellado
                    ifOriginal = sd.ifOriginal
                    VisualizadorPDF.DocumentSource = FicheroPDFTemporalSellado
                    YaSellado = True
                    btVisualizarExt.IsEnabled = True
                    btIniciarSF.Content = "Firmar y Registrar"
                End If
            Else
                fd = New Firmador(bd, ra, AddressOf ProgresoSF, FicheroPDFTemporalSellado)
                If Await fd.FirmarDocumentoAsync() Then
                    ' The final state code is chosen from the work's actuation type.
                    Dim Codigo As String = If(ra.Trabajos.idTipoActuacion = 3, "REGISTRO", "SELLADO")
                    CambiaEstado(bd.estadoscolegio.First(Function(x) x.Codigo = Codigo))
                    ' The state change is saved straight away, so the signed document and its
                    ' state are stored together.
                    Guardar()
                    Registrado = True
                End If
            End If
        Catch ex As Exception
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
        btCancelar.IsEnabled = False
        btIniciarSF.IsEnabled = True
        ' The document is reloaded only after a successful registration, and only once the buttons
        ' have been reset.
        If Registrado Then RecargaDocumento()
    End Sub

    Private Sub VisualizaFactura(Fichero As String)
        ' The invoice folder is the text before the first hyphen. For example, invoice "A-12" is
        ' read from FACTURAS/A/A-12.pdf and opened as A-12.pdf.
        VisualizaFicheroFTP("FACTURAS/" & Fichero.Split("-"c)(0) & "/" & Fichero & ".pdf", Fichero & ".pdf", "La factura " & Fichero & " no existe")
    End Sub

    Private Sub VisualizaAcuseVisadoRecibido(fc As FicherosColegio)
        Dim NRL As String = fc.Documentos.NRL
        ' The folder is the NRL prefix before its first hyphen, and the local copy gets an _ACUSE
        ' suffix so it cannot clash with the document itself.
        VisualizaFicheroFTP("ACUSES_DOC_VISADOS/" & NRL.Split("-"c)(0) & "/" & NRL & ".pdf", NRL & "_ACUSE.pdf", "No existe acuse de recibo del documento visado " & NRL)
    End Sub

    ''' <summary>
    ''' The receipt is named like the member's file it acknowledges: file 7 of NRL gives
    ''' NRL_007.pdf.
    ''' </summary>
    Private Sub VisualizaAcuseDocumentoRecibido(fc As FicherosColegiados)
        Dim Nombre As String = ra.NRL & "_" & fc.NumeroFichero.ToString.PadLeft(3, "0"c)
        ' The folder is taken from the part of Nombre before its first hyphen.
        VisualizaFicheroFTP("ACUSES_DOC_RECIBIDOS/" & Nombre.Split("-"c)(0) & "/" & Nombre & ".pdf", Nombre & "_ACUSE.pdf", "No existe acuse de recibo del documento " & Nombre)
    End Sub

    ''' <summary>
    ''' Downloads a file of the FTP server into the temporary folder and opens it.
    ''' </summary>
    Private Sub VisualizaFicheroFTP(RutaFTP As String, NombreTemporal As String, MensajeNoExiste As String)
        Try
            If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
            DXSplashScreen.SetState("Descargando fichero ...")
            Dim archivoTemp As String = Comun.RutaTemporal & NombreTemporal
            ' A copy left from an earlier viewing is removed first. If the delete fails, the file
            ' is reported as still open in another program, and no download is attempted.
            If File.Exists(archivoTemp) Then
                Try
                    File.Delete(archivoTemp)
                Catch ex As Exception
                    Throw New TSException("El fichero que quiere visualizar ya está abierto. Ciérrelo e inténtelo de nuevo", "ERROR_COMUN.FICHERO_ABIERTO")
                End Try
            End If
            Dim sp = bdCOASVD.Utilidades.ConfiguraFTP(bd)
            ' Existence is checked before downloading, so a missing file gives the caller's own
            ' message instead of an FTP error.
            If Not tsFluentFTP.ftp.ExisteFichero(RutaFTP, sp) Then Throw New TSException(MensajeNoExiste, "ERROR_COMUN.FICHERO_INEXISTENTE")
            tsFluentFTP.ftp.DescargaFichero(archivoTemp, RutaFTP, sp)
            ' The splash is closed before Process.Start, so it does not cover the program that
            ' opens the PDF.
            DXSplashScreen.Close()
            Process.Start(archivoTemp)
        Catch ex As Exception
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            ' TSExceptions in the ERROR_COMUN family are expected messages and are only shown. Any
            ' other exception is logged as well.
            If Not TSException.Es(ex, "ERROR_COMUN.*") Then Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Atención")
        End Try
    End Sub

#End Region

#Region "Guardado"

    ''' <summary>
    ''' Pending grid edits are committed, and the notes edited here (FicheroTMP) are sent to the
    ''' server, which keeps them by document and note number. Notes already sent are not touched.
    ''' </summary>
    Private Sub ucDocumento_AntesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, OpcionGuardado As Integer) Handles Me.AntesGuardar
        Dim ms As New Hashtable
        Try
            ' Commits the pending editors of all three grids, so values still being typed reach
            ' the entities before they are saved.
            tvCalculos.CommitEditing()
            tvDesgloseDocumentos.CommitEditing()
            tvUsos.CommitEditing()
            For Each n In ra.notasvisado.Where(Function(x) x.FicheroTMP IsNot Nothing AndAlso Not x.idCorreoComunicacion.HasValue)
                ' A new service client and a new authenticator are made for each note that is
                ' sent.
                Dim sf = ComunSolderel.WCFInterno.ObtieneBrineTor
                Dim au = ComunSolderel.WCFInterno.CreaAutenticador(3, Comun.ServidorTiempo)
                sf.GuardaDOCXNotaVisado(au, ra.idDocumento, n.NumeroNota, n.FicheroTMP.ToArray)
                ' Clearing FicheroTMP after the upload keeps a later save from sending the same
                ' note again.
                n.FicheroTMP = Nothing
            Next
        Catch ex As Exception
            ' Any failure, whether it comes from committing or from uploading, cancels the save
            ' and reports it under the key "Almacenar-Otros". Notes uploaded before the failure
            ' already have FicheroTMP cleared.
            ms.Add("Almacenar-Otros", ex.Message)
            Comun.ErrorNoControladoAp(Me, ex)
        End Try
        If ms.Count > 0 Then
            MensajesError = ms
            Cancelar = True
        End If
    End Sub

    Private Sub ucDocumento_CampoActualizado(sender As Object, e As System.Windows.Data.DataTransferEventArgs) Handles Me.CampoActualizado
        ' The layout item is the parent of the editor that raised the event. Senders that are not
        ' FrameworkElements, or that have no such parent, are ignored through the null-propagating
        ' TryCast chain.
        Dim li = TryCast(TryCast(sender, FrameworkElement)?.Parent, tsLayoutItem)
        If li IsNot Nothing AndAlso li.PropiedadesTS IsNot Nothing Then
            Select Case li.PropiedadesTS.NombreCampo.ToLower
                Case "nrl", "numeroexpedientedocumento", "documento"
                    ' These fields make up the tab caption.
                    EstableceTitulo()
            End Select
        End If
    End Sub

#End Region

#Region "Cálculo de costes"

    ''' <summary>
    ''' Null-safe, because the current calculation may be Nothing. RefreshData makes the grid show
    ''' the recalculated totals.
    ''' </summary>
    Private Sub RecalculaCalculo(cc As calculoscostesvisado)
        If cc Is Nothing Then Return
        CalculoCostesVisado.Calcula(cc)
        gcCalculos.RefreshData()
    End Sub

    Private Sub gcCalculos_CurrentItemChanged(sender As Object, e As CurrentItemChangedEventArgs) Handles gcCalculos.CurrentItemChanged
        Dim cc As calculoscostesvisado = gcCalculos.CurrentItem
        ' Changing the current calculation rebinds the breakdown grid. That in turn changes its
        ' current item and rebinds the uses grid, through the handler below.
        gcDesgloseDocumentos.ItemsSource = If(cc Is Nothing, Nothing, cc.desglosedocumentos)
    End Sub

    Private Sub gcDesgloseDocumentos_CurrentItemChanged(sender As Object, e As CurrentItemChangedEventArgs) Handles gcDesgloseDocumentos.CurrentItemChanged
        Dim dd As desglosedocumentos = gcDesgloseDocumentos.CurrentItem
        gcUsos.ItemsSource = If(dd Is Nothing, Nothing, dd.usosdesglosedocumentos)
    End Sub

    ''' <summary>
    ''' After a breakdown line is deleted, the calculation that held it is worked out again.
    ''' </summary>
    Private Sub gcDesgloseDocumentos_DespuesEliminar(gc As tsGridControl) Handles gcDesgloseDocumentos.DespuesEliminar
        RecalculaCalculo(gcCalculos.CurrentItem)
    End Sub

    Private Sub gcUsos_DespuesEliminar(gc As tsGridControl) Handles gcUsos.DespuesEliminar
        RecalculaCalculo(gcCalculos.CurrentItem)
    End Sub

    Private Sub tvCalculos_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles tvCalculos.CellValueChanged
        ' e.Row is the calculation that was edited, which may differ from gcCalculos.CurrentItem.
        RecalculaCalculo(e.Row)
    End Sub

    Private Sub tvDesgloseDocumentos_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles tvDesgloseDocumentos.CellValueChanged
        RecalculaCalculo(gcCalculos.CurrentItem)
    End Sub

    Private Sub tvUsos_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles tvUsos.CellValueChanged
        RecalculaCalculo(gcCalculos.CurrentItem)
    End Sub

    Private Sub tvDesgloseDocumentos_CellValueChanging(sender As Object, e As CellValueChangedEventArgs) Handles tvDesgloseDocumentos.CellValueChanging
        ' Each edit is committed as it is made, so the line holds the new value when the cost is
        ' worked out.
        tvDesgloseDocumentos.CommitEditing()
    End Sub

    Private Sub tvUsos_CellValueChanging(sender As Object, e As CellValueChangedEventArgs) Handles tvUsos.CellValueChanging
        ' Same rule as for the breakdown grid: the use keeps the new value before the cost is
        ' recalculated.
        tvUsos.CommitEditing()
    End Sub

    Private Sub tvCalculos_ShowingEditor(sender As Object, e As ShowingEditorEventArgs) Handles tvCalculos.ShowingEditor
        ' The three grids share this check, so a closed document cannot be edited in any of them.
        If DocumentoCerrado() Then e.Cancel = True
    End Sub

    Private Sub tvDesgloseDocumentos_ShowingEditor(sender As Object, e As ShowingEditorEventArgs) Handles tvDesgloseDocumentos.ShowingEditor
        If DocumentoCerrado() Then e.Cancel = True
    End Sub

    Private Sub tvUsos_ShowingEditor(sender As Object, e As ShowingEditorEventArgs) Handles tvUsos.ShowingEditor
        If DocumentoCerrado() Then e.Cancel = True
    End Sub

    ''' <summary>
    ''' The referenced documents take part in every calculation, so all of them are worked out
    ''' again. Values set while the record loads are ignored.
    ''' </summary>
    Private Sub cbDocRef_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles cbDocRef1.EditValueChanged, cbDocRef2.EditValueChanged
        ' Equals also handles Nothing on either side, so clearing a field that was already empty
        ' does nothing.
        If Not _Cargado OrElse Equals(e.OldValue, e.NewValue) Then Return
        For Each cc In ra.calculoscostesvisado
            CalculoCostesVisado.Calcula(cc)
        Next
        gcCalculos.RefreshData()
    End Sub

    Private Sub btDocumentoOtrosProyectos_Click(sender As Object, e As RoutedEventArgs) Handles btDocumentoOtrosProyectos1.Click, btDocumentoOtrosProyectos2.Click
        Dim dsd As New dxwSeleccionaDocumento(bd, ra)
        If dsd.ShowDialog() Then
            ' Setting EditValue afterwards raises cbDocRef_EditValueChanged, which recalculates
            ' every calculation.
            EstableceISDocRef(dsd._idDocumento)
            If sender Is btDocumentoOtrosProyectos1 Then cbDocRef1.EditValue = dsd._idDocumento Else cbDocRef2.EditValue = dsd._idDocumento
        End If
    End Sub

    Private Sub btCancelaDocRef_Click(sender As Object, e As RoutedEventArgs) Handles btCancelaDocRef1.Click, btCancelaDocRef2.Click
        ' Clearing the value also goes through cbDocRef_EditValueChanged and recalculates.
        If sender Is btCancelaDocRef1 Then cbDocRef1.EditValue = Nothing Else cbDocRef2.EditValue = Nothing
    End Sub

    Private Sub biBuscarTipoDocumentoSOLDEREL_Click(sender As Object, e As RoutedEventArgs) Handles biBuscarTipoDocumentoSOLDEREL.Click
        Dim dtd As New dxwTiposDocumentosSOLDEREL(lTdoSOLDEREL)
        If dtd.ShowDialog() AndAlso dtd.TipoDocumentoSOLDEREL IsNot Nothing Then
            ' The chosen type is written to the breakdown line that has focus, and then the
            ' current calculation is recalculated.
            gcDesgloseDocumentos.SetCellValue(tvDesgloseDocumentos.FocusedRowHandle, "idTipoDocumentoSOLDEREL", dtd.TipoDocumentoSOLDEREL.idTipoDocumentosSOLDEREL)
            RecalculaCalculo(gcCalculos.CurrentItem)
        End If
    End Sub

    Private Sub biBuscarPrecio_Click(sender As Object, e As RoutedEventArgs) Handles biBuscarPrecio.Click
        ' The dialog is given LpreciosConPadres rather than Lprecios.
        Dim dpr As New dxwPreciosReferencia(LpreciosConPadres)
        If dpr.ShowDialog() Then
            ' The chosen price is written to the focused use row.
            gcUsos.SetCellValue(tvUsos.FocusedRowHandle, "idPrecioReferencia", dpr.idPrecio)
            RecalculaCalculo(gcCalculos.CurrentItem)
        End If
    End Sub

    Private Sub cbTipoDocumentoDesglose_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles cbTipoDocumentoDesglose.PreviewKeyDown
        ' F6 opens the search from the open editor as well as from the column.
        If e.Key = Key.F6 Then
            biBuscarTipoDocumentoSOLDEREL_Click(Nothing, Nothing)
            ' Marking the key as handled stops F6 from also reaching the editor or the grid.
            e.Handled = True
        End If
    End Sub

#End Region

End Class
