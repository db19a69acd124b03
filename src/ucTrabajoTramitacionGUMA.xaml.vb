' Code-behind for a document panel that shows one existing Trabajos record and its GUMA processing
' documents in the gcDocumentos grid. ObtieneBD opens the data context kept in bd, and
' EstableceDCPrincipal then loads the record into ra, binds its DocumentosTramitacionGUMA to the
' grid and sets DataContext, so bd must exist before any other member queries it. Per-row handlers
' attach, open or remove two PDF files on each row's gestionesdocumentos: an acredito in Ficheros1
' and a justificante in Ficheros. A grid link and the single toolbar action fetch the stamped PDFs
' over FTP into a local cache folder named after the record's NTL, then open them.
Imports System.IO
Imports System.Windows
Imports tsl5
Imports tsWPF
Imports bdCOASVD
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports Microsoft.Win32

Partial Public Class ucTrabajoTramitacionGUMA
    Inherits tsUserControl
    ''' <summary>
    ''' Data context created only by ObtieneBD; every query and every DeleteObject in this panel
    ''' goes through it, so it also tracks the file changes made by the handlers until the base
    ''' class saves.
    ''' </summary>
    Private bd As bdCOASVD.COASVDEntities
    ''' <summary>
    ''' The Trabajos record loaded by EstableceDCPrincipal; EstableceTitulo and the bulk download
    ''' action read its NTL and idTrabajo.
    ''' </summary>
    Private ra As Trabajos

    ''' <summary>
    ''' Id passed to the constructor; it must have a value, because EstableceDCPrincipal refuses to
    ''' build a new record.
    ''' </summary>
    Private _idTrabajo As Integer?
    ''' <summary>
    ''' Key of the open record: "TrabajoGUMA.Nuevo" for new data, otherwise built from the bound
    ''' record, so idTrabajo 42 gives "TrabajoGUMA.42", the same text EstableceTitulo puts in
    ''' docpanel.Tag.
    ''' </summary>
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Estado = tsWPF.Comun.EstadosAplicacion.DatosNuevos Then Return "TrabajoGUMA.Nuevo"
            Return "TrabajoGUMA." & CType(DataContext, Trabajos).idTrabajo.ToString
        End Get
    End Property

    ''' <summary>
    ''' The id is stored before InitializeComponent; the record itself is loaded later, through
    ''' EstableceDCPrincipal.
    ''' </summary>
    Public Sub New(ByVal idTrabajo As Integer?)
        _idTrabajo = idTrabajo
        InitializeComponent()
    End Sub

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "trabajos"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "trabajos"
        End Get
    End Property

    ''' <summary>
    ''' Fills the action drop-down only when it has no items yet, so repeated calls keep the
    ''' existing list and selection; action 1 is the one handled in the EjecutarAccion handler.
    ''' </summary>
    Public Overrides Sub EstableceDataContextSecundarios(Optional ByVal Background As Boolean = False)
        If ContenedorAplicacion.cbAcciones.ItemsSource Is Nothing Then
            Dim l As New List(Of Accion)
            l.Add(New Accion() With {.idAccion = 1, .Descripcion = "DESCARGAR TODOS LOS DOCUMENTOS PAGADOS/ARCHIVADOS"})
            ContenedorAplicacion.cbAcciones.ItemsSource = l
            If l.Count > 0 Then ContenedorAplicacion.beAcciones.EditValue = l.First().idAccion
        End If
    End Sub

    ''' <summary>
    ''' Caption and Tag follow the same naming as idRegistroAplicacionActual, with the caption using
    ''' NTL and the Tag using idTrabajo.
    ''' </summary>
    Public Overrides Sub EstableceTitulo()
        If Estado = tsWPF.Comun.EstadosAplicacion.DatosAntiguos Then
            docpanel.Caption = "TrabajoGUMA " & ra.NTL
            docpanel.Tag = "TrabajoGUMA." & ra.idTrabajo
        Else
            docpanel.Caption = "TrabajoGUMA Nuevo"
            docpanel.Tag = "TrabajoGUMA.Nuevo"
        End If
    End Sub

    Public Overrides Sub Cargado()
        HabilitarRefresco = True
    End Sub

    ''' <summary>
    ''' Only existing records can be opened here: with FuerzaNuevo set or no id, an exception is
    ''' thrown, matching the Nuevos permission being switched off in ObtienePermisos.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional ByVal Background As Boolean = False, Optional ByVal FuerzaNuevo As Boolean = False, Optional ByVal Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        'Se obtienen datos para DataContext Principal
        If Not FuerzaNuevo AndAlso _idTrabajo.HasValue Then
            ' First throws if no Trabajos row has this id, so a stale id fails here rather than
            ' leaving ra empty.
            ra = bd.Trabajos.First(Function(x) x.idTrabajo = _idTrabajo)
        Else
            Throw New Exception("Operación no permitida")
        End If
        EstableceDCPrincipal = tsWPF.Comun.EstadosAplicacion.DatosAntiguos

        ' The grid is bound straight to the record's navigation collection, so edits made in the
        ' grid change the entities tracked by bd.
        gcDocumentos.ItemsSource = ra.DocumentosTramitacionGUMA

        DataContext = ra
    End Function
    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    ''' <summary>
    ''' Permissions come from the "AP.VISADOGUMA" entry for the current user, then deleting and
    ''' creating records are always turned off, whatever that entry allows.
    ''' </summary>
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ObtienePermisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.VISADOGUMA", bdCOASVD.Utilidades.idUsuario)
        ObtienePermisos.Eliminar = False
        ObtienePermisos.Nuevos = False
    End Function


    ''' <summary>
    ''' Runs when a linked cell is clicked; only the descripciondocumento column does anything,
    ''' downloading the row's PDF over FTP if it is not cached and opening it.
    ''' </summary>
    Private Sub uc_Enlazar(ByVal Celda As DevExpress.Xpf.Grid.EditGridCellData, ByVal Defecto As Boolean) Handles Me.Enlazar
        Try
            Select Case Celda.Column.FieldName.ToLower
                Case "descripciondocumento"
                    DXSplashScreen.Show(Of SplashScreenJalberen)()
                    DXSplashScreen.SetState("Descargando documento ...")

                    Dim doc As DocumentoTramitacionGUMA = gcDocumentos.CurrentItem
                    If doc Is Nothing Then Exit Sub
                    ' A row without a gestion has no Documentos record to build the file names
                    ' from, so the splash is closed and the user is told instead.
                    If doc.GestionDocumento Is Nothing Then
                        If DXSplashScreen.IsActive Then DXSplashScreen.Close()
                        DXMessageBox.Show("El documento seleccionado no está marcado como 'Tramitable'", "Atención")
                        Return
                    End If
                    Dim oDoc As Documentos = doc.GestionDocumento.Documentos

                    'Comprobamos directorio ftp
                    Dim ficheroFtp As String
                    Dim dirFtp As String
                    Dim ficheroVisadoFtp As String
                    ' A row with an Apartado normally points at the received file; for example,
                    ' oDoc.NRL "A-12", UltimoEnvio 7 and Apartado "B" give "A-12_007_B.pdf" in
                    ' "PDF_RECIBIDOS/" plus the part of doc.NRL before its first hyphen.
                    If doc.Apartado.NothingAVacio <> "" Then
                        ' VB converts the Boolean to -1 or 0 before the And, so this branch is
                        ' taken only when the description is "SOLICITUD ADHESIÓN" and idEstructura
                        ' is non-zero; such a row reads the stamped file named after doc.NRL
                        ' instead.
                        If (doc.idEstructura And (doc.DescripcionDocumento = "SOLICITUD ADHESIÓN")) <> 0 Then
                            dirFtp = "PDF_VISADOS/" & doc.NRL.Split("-"c)(0) & "/"
                            ficheroFtp = doc.NRL & ".pdf"
                        Else
                            dirFtp = "PDF_RECIBIDOS/" & doc.NRL.Split("-"c)(0) & "/"
                            ficheroFtp = oDoc.NRL & "_" &
                                         oDoc.UltimoEnvio.ToString.PadLeft(3, "0"c) & "_" &
                                         doc.Apartado &
                                         ".pdf"
                        End If
                        ' The local copy is saved under a different name from the FTP file, built
                        ' from the Documentos NRL and the row description, so the same local name
                        ' can be checked later to skip the download.
                        ficheroVisadoFtp = oDoc.NRL & "_" &
                                     doc.DescripcionDocumento & ".pdf"
                    Else
                        dirFtp = "PDF_VISADOS/" & doc.NRL.Split("-"c)(0) & "/"
                        ficheroFtp = doc.NRL & ".pdf"
                        ' Rows without an Apartado use the document type code, with any trailing
                        ' dots removed, as the suffix of the local name.
                        ficheroVisadoFtp = oDoc.NRL & "_" & oDoc.TiposDocumentos.Codigo.TrimEnd("."c) & ".pdf"
                    End If

                    'Comprobamos existencia en directorio local
                    Dim dirLocal As String = Comun.RutaTemporal & "TRAMITESGMU\" & oDoc.Trabajos.NTL & "\"
                    Dim servidor = bdCOASVD.Utilidades.ConfiguraFTP(bd)

                    If Not Directory.Exists(dirLocal) Then tsl5.Utilidades.CreaEstructuraDirectorio(dirLocal)
                    ' A file already present in the local folder is reused without contacting the
                    ' server; the download is not verified after transfer.
                    If Not File.Exists(dirLocal & ficheroVisadoFtp) Then tsFluentFTP.ftp.DescargaFichero(dirLocal & ficheroVisadoFtp, dirFtp & ficheroFtp, servidor, Nothing, FluentFTP.FtpVerify.None)

                    DXSplashScreen.Close()

                    ' Opens the PDF with the program the system associates with its extension.
                    Process.Start(dirLocal & ficheroVisadoFtp)

            End Select
        Catch ex As Exception
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' On load, the panel sets the control type used for searching and turns on refreshing.
    ''' </summary>
    Private Sub ucCompulsas_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
        Tipo_ucControlBusqueda = GetType(ucTrabajosTramitacionGUMA)
        HabilitarRefresco = True
    End Sub

    'Acredito
    Private Sub VerDocumentoA(sender As Object, e As RoutedEventArgs)
        Try
            gcDocumentos.View.CommitEditing(True, False)
            Dim doc As DocumentoTramitacionGUMA = gcDocumentos.CurrentItem
            Dim g = doc.GestionDocumento
            If g IsNot Nothing AndAlso g.Ficheros1 IsNot Nothing AndAlso g.Ficheros1.NombreFichero IsNot Nothing AndAlso g.Ficheros1.Fichero IsNot Nothing Then
                ' The bytes are written under the original file name inside a random folder, so
                ' the system picks the viewer by its extension and files with the same name do not
                ' collide.
                Dim tmpFichero = tsl5.Utilidades.ObtieneDirectorioAleatorio() & "\" & g.Ficheros1.NombreFichero
                tsl5.Utilidades.ByteArrayAFichero(g.Ficheros1.Fichero, tmpFichero, True)
                Process.Start(tmpFichero)
            Else
                DXMessageBox.Show("No existe ningún Acredito asociado a esta gestión", "Atención")
            End If
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Attaches a PDF of at most 50 MB (52,428,800 bytes) as the row's acredito, reusing the
    ''' existing Ficheros1 entity if there is one.
    ''' </summary>
    Private Sub ExaminarA(sender As Object, e As RoutedEventArgs) Handles btFicheroA.DefaultButtonClick
        Try
            gcDocumentos.View.CommitEditing(True, False)
            Dim doc As DocumentoTramitacionGUMA = gcDocumentos.GetFocusedRow()

            Dim ofd As New OpenFileDialog()
            ofd.Filter = "Documento pdf|*.pdf"
            If ofd.ShowDialog() Then

                Dim fi As New FileInfo(ofd.FileName)
                If fi.Length > 50 * 1024 * 1024 Then
                    DXMessageBox.Show("El fichero no puede ser mayor de 50 Mb", "Atención")
                    Return
                End If

                Dim fichero As Byte() = File.ReadAllBytes(ofd.FileName)
                ' First throws if the "TIPFIC.ACREGUMA" type is missing; the exception is caught
                ' below and shown to the user.
                Dim idTipoFichero As Integer = bd.Enumeraciones.First(Function(x) x.Codigo = "TIPFIC.ACREGUMA").idEnumeracion
                Dim ges As gestionesdocumentos = doc.GestionDocumento
                If ges Is Nothing Then
                    DXMessageBox.Show("No se pueda asignar un documento si no tiene gestión", "Error")
                    Return
                End If

                If ges.Ficheros1 Is Nothing Then
                    ges.Ficheros1 = New Ficheros()
                End If
                ges.Ficheros1.NombreFichero = Path.GetFileName(ofd.FileName)
                ges.Ficheros1.Fichero = fichero
                ges.Ficheros1.FechaCreacion = Now()
                ges.Ficheros1.Descripcion = "Acredito tramitación GUMA"
                ges.Ficheros1.idTipo = idTipoFichero
                doc.FicheroAcredito = ges.Ficheros1.NombreFichero
                ' Attaching an acredito also marks the row as processed with GUMA; removing it in
                ' CancelarDocumentoA does not clear this flag.
                doc.TramitadoConGUMA = True


                ' The gestion is stamped with the user taken from dsc, not the idUsuario used by
                ' the CellValueChanged handler.
                ges.usuarios = bd.usuarios.First(Function(x) x.idUsuario = bdCOASVD.Utilidades.dsc.idUsuario)

                gcDocumentos.View.CommitEditing()

                ' Redraws the focused row so the new file name shows without reloading the grid.
                gcDocumentos.RefreshRow(gcDocumentos.View.FocusedRowHandle)

            End If
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub
    ''' <summary>
    ''' After confirmation, marks the acredito entity for deletion in bd and detaches it from the
    ''' gestion; the row's FicheroAcredito becomes Nothing.
    ''' </summary>
    Private Sub CancelarDocumentoA(sender As Object, e As RoutedEventArgs)
        Try
            gcDocumentos.View.CommitEditing(True, False)

            Dim doc As DocumentoTramitacionGUMA = gcDocumentos.CurrentItem

            If DXMessageBox.Show("¿Desea Eliminar el Acredito Asociado?", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                Dim g As gestionesdocumentos = doc.GestionDocumento
                bd.Ficheros.DeleteObject(g.Ficheros1)
                g.Ficheros1 = Nothing
                gcDocumentos.View.CommitEditing()
                doc.FicheroAcredito = Nothing
                gcDocumentos.RefreshRow(gcDocumentos.View.FocusedRowHandle)
            End If

        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Same as VerDocumentoA but for the justificante held in Ficheros.
    ''' </summary>
    Private Sub VerDocumento(sender As Object, e As RoutedEventArgs)
        Try
            gcDocumentos.View.CommitEditing(True, False)
            Dim doc As DocumentoTramitacionGUMA = gcDocumentos.CurrentItem
            Dim g = doc.GestionDocumento
            If g IsNot Nothing AndAlso g.Ficheros IsNot Nothing AndAlso g.Ficheros.NombreFichero IsNot Nothing AndAlso g.Ficheros.Fichero IsNot Nothing Then
                Dim tmpFichero = tsl5.Utilidades.ObtieneDirectorioAleatorio() & "\" & g.Ficheros.NombreFichero
                tsl5.Utilidades.ByteArrayAFichero(g.Ficheros.Fichero, tmpFichero, True)
                Process.Start(tmpFichero)
            Else
                DXMessageBox.Show("No existe ningún justificante asociado a esta gestión", "Atención")
            End If
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub
    ''' <summary>
    ''' Same flow as ExaminarA for the justificante, with type "TIPFIC.JUSGUMA"; unlike ExaminarA it
    ''' leaves TramitadoConGUMA unchanged.
    ''' </summary>
    Private Sub Examinar(sender As Object, e As RoutedEventArgs) Handles btFicheroJ.DefaultButtonClick
        Try
            gcDocumentos.View.CommitEditing(True, False)
            Dim doc As DocumentoTramitacionGUMA = gcDocumentos.GetFocusedRow()

            Dim ofd As New OpenFileDialog()
            ofd.Filter = "Documento pdf|*.pdf"
            If ofd.ShowDialog() Then

                Dim fi As New FileInfo(ofd.FileName)
                If fi.Length > 50 * 1024 * 1024 Then
                    DXMessageBox.Show("El fichero no puede ser mayor de 50 Mb", "Atención")
                    Return
                End If

                Dim fichero As Byte() = File.ReadAllBytes(ofd.FileName)
                Dim idTipoFichero As Integer = bd.Enumeraciones.First(Function(x) x.Codigo = "TIPFIC.JUSGUMA").idEnumeracion
                Dim ges As gestionesdocumentos = doc.GestionDocumento
                If ges Is Nothing Then
                    DXMessageBox.Show("No se pueda asignar un documento si no tiene gestión", "Error")
                    Return
                End If

                If ges.Ficheros Is Nothing Then
                    ges.Ficheros = New Ficheros()
                End If
                ges.Ficheros.NombreFichero = Path.GetFileName(ofd.FileName)
                ges.Ficheros.Fichero = fichero
                ges.Ficheros.FechaCreacion = Now()
                ges.Ficheros.Descripcion = "Justificante tramitación GUMA"
                ges.Ficheros.idTipo = idTipoFichero
                doc.FicheroJustificante = ges.Ficheros.NombreFichero

                ges.usuarios = bd.usuarios.First(Function(x) x.idUsuario = bdCOASVD.Utilidades.dsc.idUsuario)

                gcDocumentos.View.CommitEditing()

                gcDocumentos.RefreshRow(gcDocumentos.View.FocusedRowHandle)

            End If
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub
    ''' <summary>
    ''' Deletes the justificante entity and clears FicheroJustificante to an empty string, where the
    ''' acredito version sets Nothing.
    ''' </summary>
    Private Sub CancelarDocumento(sender As Object, e As RoutedEventArgs)
        Try
            gcDocumentos.View.CommitEditing(True, False)

            Dim doc As DocumentoTramitacionGUMA = gcDocumentos.CurrentItem

            If DXMessageBox.Show("¿Desea Eliminar el Justificante Asociado?", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                Dim g As gestionesdocumentos = doc.GestionDocumento
                bd.Ficheros.DeleteObject(g.Ficheros)
                g.Ficheros = Nothing
                doc.FicheroJustificante = ""
                gcDocumentos.View.CommitEditing()
                gcDocumentos.RefreshRow(gcDocumentos.View.FocusedRowHandle)
            End If

        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Any cell edit gives the row's gestion an owner: the current user is filled in only when no
    ''' idUsuario is set yet, so an earlier owner is kept.
    ''' </summary>
    Private Sub tvDocumentos_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles tvDocumentos.CellValueChanged
        Dim oDoc As DocumentoTramitacionGUMA = e.Row
        If Not oDoc.GestionDocumento.idUsuario.HasValue Then
            oDoc.GestionDocumento.idUsuario = bdCOASVD.Utilidades.idUsuario
        End If
    End Sub

    ''' <summary>
    ''' Action 1 downloads every row's stamped PDF into the record's cache folder and then opens
    ''' that folder.
    ''' </summary>
    Private Sub ucTrabajosTramitacionGUMA_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion
        Try
            Select Case idAccion
                Case 1
                    DXSplashScreen.Show(Of SplashScreenJalberen)()
                    DXSplashScreen.SetState("Descargando Documentos ...")

                    Dim lista As List(Of DocumentoTramitacionGUMA) = gcDocumentos.ItemsSource
                    Dim dirLocal As String = Comun.RutaTemporal & "TRAMITESGMU\" & ra.NTL & "\"
                    Dim servidor = bdCOASVD.Utilidades.ConfiguraFTP(bd)

                    For Each doc As DocumentoTramitacionGUMA In lista
                        ' Rows without a document or without a gestion are skipped instead of
                        ' stopping the whole download.
                        If doc Is Nothing Then Continue For
                        If doc.GestionDocumento Is Nothing Then Continue For
                        Dim oDoc As Documentos = doc.GestionDocumento.Documentos

                        Dim ficheroFtp As String
                        Dim dirFtp As String
                        Dim ficheroVisadoFtp As String

                        'Comprobamos directorio ftp
                        If doc.idEstructura > 0 Then
                            If (doc.idEstructura > 0) And (doc.DescripcionDocumento = "SOLICITUD ADHESIÓN") Then
                                dirFtp = "PDF_VISADOS/" & doc.NRL.Split("-"c)(0) & "/"
                                ficheroFtp = doc.NRL & ".pdf"
                            Else
                                dirFtp = "PDF_RECIBIDOS/" & doc.NRL.Split("-"c)(0) & "/"
                                ficheroFtp = oDoc.NRL & "_" & oDoc.UltimoEnvio.ToString.PadLeft(3, "0"c) & "_" & doc.Apartado & ".pdf"
                            End If
                            ficheroVisadoFtp = oDoc.NRL & "_" & doc.DescripcionDocumento & ".pdf"
                        Else
                            dirFtp = "PDF_VISADOS/" & doc.NRL.Split("-"c)(0) & "/"
                            ficheroFtp = doc.NRL & ".pdf"
                            ficheroVisadoFtp = oDoc.NRL & "_" & oDoc.TiposDocumentos.Codigo.TrimEnd("."c) & ".pdf"
                        End If

                        'Comprobamos existencia en directorio local
                        If Not Directory.Exists(dirLocal) Then tsl5.Utilidades.CreaEstructuraDirectorio(dirLocal)
                        DXSplashScreen.SetState("Descargando Documento " & ficheroFtp)
                        ' Files already in the folder are not fetched again, so repeating the
                        ' action only downloads the missing ones.
                        If Not File.Exists(dirLocal & ficheroVisadoFtp) Then tsFluentFTP.ftp.DescargaFichero(dirLocal & ficheroVisadoFtp, dirFtp & ficheroFtp, servidor, Nothing, FluentFTP.FtpVerify.None)
                    Next

                    DXSplashScreen.Close()

                    Process.Start(dirLocal)
            End Select
        Catch ex As Exception
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Editing is blocked on rows whose document does not require GUMA processing; setting Handled
    ''' stops the grid from processing the event further.
    ''' </summary>
    Private Sub tvtvDocumentos_ShowingEditor(sender As Object, e As ShowingEditorEventArgs) Handles tvDocumentos.ShowingEditor
        Dim doc As DocumentoTramitacionGUMA = gcDocumentos.GetRow(e.RowHandle)
        If Not doc.RequiereGestionGUMA Then
            e.Cancel = True
            e.Handled = True
        End If
    End Sub
End Class
