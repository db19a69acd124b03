' Shows one existing work record (Trabajos) and lets the user manage the PDFs of its GUMA
' processing breakdown. ObtieneBD creates the entity context held in bd, and every query and file
' change below goes through it. EstableceDCPrincipal then loads the record into ra, which the
' title, the grid handlers and the bulk action all read. The row handlers attach or remove proof
' files (acredito in Ficheros1, justificante in Ficheros) on each row's GestionDocumento. The
' download handlers build FTP paths from NRL values, cache the files in a temporary folder named
' after the work's NTL, and open them with the shell.
Imports tsl5.Extensiones.StringExtensions
Imports DevExpress.DataAccess.ConnectionParameters
Imports DevExpress.Compression
Imports tsFluentFTP
Imports tsPDFUtilsCore
Imports DevExpress.Xpf.Spreadsheet
Imports System.Linq.Dynamic
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid

Public Class ucTrabajo
    Inherits tsUserControl

    ''' <summary>
    ''' Created by ObtieneBD. Files attached or deleted by the handlers stay tracked in this context
    ''' until it is saved.
    ''' </summary>
    Private bd As bdCOASVD.COASVDEntities
    ''' <summary>
    ''' Record loaded by EstableceDCPrincipal. It is Nothing until then, yet EstableceTitulo,
    ''' uc_Enlazar and the bulk action dereference it.
    ''' </summary>
    Private ra As bdCOASVD.Trabajos
    ''' <summary>
    ''' Id given to the constructor and the only way the record is chosen. Without a value,
    ''' EstableceDCPrincipal throws.
    ''' </summary>
    Private _idTrabajo As Integer?

    ''' <summary>
    ''' Key for the open record. In Nuevo state it is "Expediente.Nuevo"; otherwise it is built from
    ''' the DataContext id, e.g. idTrabajo 42 gives "Expediente.42". It matches the docpanel.Tag
    ''' format set in EstableceTitulo, and it only works once EstableceDCPrincipal has assigned the
    ''' DataContext.
    ''' </summary>
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Estado = Comun.EstadosAplicacion.Nuevo Then
                Return "Expediente.Nuevo"
            Else
                Return "Expediente." & DirectCast(Me.DataContext, bdCOASVD.Trabajos).idTrabajo.ToString
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "expedientes"
        End Get

    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "trabajos"
        End Get
    End Property

    ''' <summary>
    ''' Fills the actions combo only when its ItemsSource is still Nothing, so repeated calls keep
    ''' the existing list. The single action has id 1, which ucTrabajo_EjecutarAccion treats as the
    ''' bulk download.
    ''' </summary>
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
        If ContenedorAplicacion.cbAcciones.ItemsSource Is Nothing Then
            Dim List = New List(Of tsWPF.Accion)
            List.Add(New tsWPF.Accion() With {
                    .idAccion = 1,
                    .Descripcion = "DESCARGAR TODOS LOS DOCUMENTOS PAGADOS/ARCHIVADOS"
                })
            ContenedorAplicacion.cbAcciones.ItemsSource = List
            ' Preselects the first action, so running the action without choosing executes id 1.
            If List.Count > 0 Then ContenedorAplicacion.beAcciones.EditValue = List.First.idAccion
        End If
    End Sub

    ''' <summary>
    ''' The caption prefers NumeroExpediente and falls back to NTL when it is Nothing. For example,
    ''' NTL "T-15" with no NumeroExpediente gives "Exp. T-15". In Modificacion state the Tag is
    ''' "Expediente." plus idTrabajo either way.
    ''' </summary>
    Public Overrides Sub EstableceTitulo()
        If Estado = Comun.EstadosAplicacion.Modificacion Then
            If ra.NumeroExpediente Is Nothing Then
                docpanel.Caption = "Exp. " & ra.NTL
                docpanel.Tag = "Expediente." & ra.idTrabajo
            Else
                docpanel.Caption = "Exp. " & ra.NumeroExpediente
                docpanel.Tag = "Expediente." & ra.idTrabajo
            End If
        Else
            docpanel.Caption = "Exp. Nuevo"
            docpanel.Tag = "Expediente.Nuevo"
        End If
    End Sub

    Public Overrides Sub Cargado()
        HabilitarRefresco = True
    End Sub

    ''' <summary>
    ''' Only opens existing records. FuerzaNuevo or a missing id throws, so the state never becomes
    ''' Nuevo here. First also throws if no row has that id.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion
        If FuerzaNuevo OrElse Not _idTrabajo.HasValue Then
            Throw New Exception("Operación no permitida")
        End If
        ra = bd.Trabajos.First(Function(x) x.idTrabajo = _idTrabajo)
        Estado = Comun.EstadosAplicacion.Modificacion

        ' When idTipoActuacion is 3, the GUMA tab and the document bar are hidden and gcDesglose
        ' is left unbound. In every other case the breakdown grid shows
        ' ra.DocumentosTramitacionGUMA. gcDocs is bound in both cases.
        If ra.idTipoActuacion = 3 Then
            tiGUMA.Visibility = Visibility.Collapsed
            BarraDocumentos.Visible = False
        Else
            BarraDocumentos.Visible = True
            tiGUMA.Visibility = Visibility.Visible
            gcDesglose.ItemsSource = ra.DocumentosTramitacionGUMA
        End If

        gcDocs.ItemsSource = ra.Documentos

        ' Assigned after the grids are bound. idRegistroAplicacionActual reads this DataContext.
        Me.DataContext = ra

        Return Estado
    End Function

    Public Overrides Function ObtieneBD() As Object
        ' Each call creates a fresh context and replaces bd, so entities loaded earlier belong to
        ' the previous context.
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Reads the "AP.VISADO" permissions for the current user, then removes delete and create
        ' rights. This matches EstableceDCPrincipal, which refuses new records.
        Dim per = bdCOASVD.permisos.ObtienePermisos(bd, "AP.VISADO", bdCOASVD.Utilidades.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\Visado\ucTrabajo.xaml.vb")
        per.Eliminar = False
        per.Nuevos = False
        Return per
    End Function

    ''' <summary>
    ''' Only stores the id. The record is loaded later by EstableceDCPrincipal, after ObtieneBD has
    ''' created bd.
    ''' </summary>
    Public Sub New(idTrabajo As Integer?)
        _idTrabajo = idTrabajo
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Handles clicks on link cells. The three document columns open ucDocumento in a tab for the
    ''' current gcDocs row. "descripciondocumento" downloads the current gcDesglose row's PDF from
    ''' FTP and opens it.
    ''' </summary>
    Private Sub uc_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        Try
            ' The field name is lowercased, so column matching ignores case. Columns not listed do
            ' nothing.
            Select Case Celda.Column.FieldName.ToLower
                Case "nrl", "numeroexpedientedocumento", "descripciontipodocumentoextendida"
                    Dim d = DirectCast(gcDocs.CurrentItem, bdCOASVD.Documentos)
                    If ra.idTipoActuacion = 3 Then
                        'GMU
                        AbrirApEnPestaña(New ucDocumento(ra.idTrabajo, d.idDocumento),
                                         OtrosParametros)
                    Else
                        AbrirApEnPestaña(New ucDocumento(ra.idTrabajo, d.idDocumento),
                                         OtrosParametros)
                    End If
                Case "descripciondocumento"
                    ' The splash is closed before the file opens, before the "not Tramitable"
                    ' warning, or in the catch block.
                    DevExpress.Xpf.Core.DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation:=WindowStartupLocation.CenterScreen)
                    DevExpress.Xpf.Core.DXSplashScreen.SetState("Descargando documento ...")
                    Dim r = DirectCast(gcDesglose.CurrentItem, bdCOASVD.DocumentoTramitacionGUMA)
                    If Not r Is Nothing Then
                        If Not r.GestionDocumento Is Nothing Then
                            Dim d = r.GestionDocumento.Documentos
                            Dim ficheroFTP As String
                            Dim rutaFTP As String
                            Dim ficheroTrabajo As String
                            Dim rutatemp As String
                            ' When Apartado is non-empty after NothingAVacio, the path depends on
                            ' whether the row is the adhesion request. Otherwise the signed visado
                            ' PDF named after the row NRL is used.
                            If Not r.Apartado.NothingAVacio = "" Then
                                If r.idEstructura And r.DescripcionDocumento = "SOLICITUD ADHESIÓN" Then
                                    'PDF_VISADOS/{2-mes}/NRLEXP1.pdf
                                    rutaFTP = "PDF_VISADOS/" & r.NRL.Split("-")(0) & "/"
                                    ficheroFTP = r.NRL & ".pdf"
                                Else
                                    'PDF_RECIBIDOS/{mes}/NRLEXP1_npres_apartado.pdf
                                    rutaFTP = "PDF_RECIBIDOS/" & r.NRL.Split("-")(0) & "/"
                                    ' Worked example: r.NRL "2305-0012", d.NRL "2305-0012",
                                    ' UltimoEnvio 7 and Apartado "B" give folder
                                    ' "PDF_RECIBIDOS/2305/" and file "2305-0012_007_B.pdf".
                                    ' PadLeft only pads, so values of three or more digits stay
                                    ' unchanged.
                                    ficheroFTP = d.NRL & "_" & d.UltimoEnvio.ToString.PadLeft(3, "0") & "_" & r.Apartado & ".pdf"
                                End If
                                ' The local name uses the row description rather than the FTP
                                ' name, e.g. "2305-0012_SOLICITUD ADHESIÓN.pdf". Two rows with the
                                ' same description therefore share one cached file.
                                ficheroTrabajo = d.NRL & "_" & r.DescripcionDocumento & ".pdf"
                            Else
                                ' PDF_VISADOS/{2-mes}/NRLEXP1.pdf
                                rutaFTP = "PDF_VISADOS/" & r.NRL.Split("-")(0) & "/"
                                ficheroFTP = r.NRL & ".pdf"
                                ' TrimEnd removes every trailing dot of the type code, e.g.
                                ' "P.1.." becomes "P.1", giving "2305-0012_P.1.pdf" rather than
                                ' "P.1...pdf".
                                ficheroTrabajo = d.NRL & "_" & d.TiposDocumentos.Codigo.TrimEnd(".") & ".pdf"
                            End If
                            ' Cache folder RutaTemporal\TRAMITESGMU\<NTL>\. The bulk action writes
                            ' to the same layout, so a file fetched by either one is reused by the
                            ' other.
                            rutatemp = RutaTemporal & "TRAMITESGMU\" & d.Trabajos.NTL & "\"
                            Dim servidorFTP = bdCOASVD.Utilidades.ConfiguraFTP(bd)
                            If Not IO.Directory.Exists(rutatemp) Then tsl5.Utilidades.CreaEstructuraDirectorio(rutatemp)
                            'Si fichero existe no descargarlo
                            If Not IO.File.Exists(rutatemp & ficheroTrabajo) Then
                                ' FtpVerify.None means the transfer is not checked after download.
                                ftp.DescargaFichero(rutatemp & ficheroTrabajo, rutaFTP & ficheroFTP, servidorFTP, Nothing, FluentFTP.FtpVerify.None)
                            End If
                            DevExpress.Xpf.Core.DXSplashScreen.Close()
                            ' Opens the PDF with the program the shell associates with its
                            ' extension.
                            Process.Start(rutatemp & ficheroTrabajo)
                        Else
                            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then
                                DevExpress.Xpf.Core.DXSplashScreen.Close()
                            End If
                            DXMessageBox.Show("El documento seleccionado no está marcado como 'Tramitable'", "Atención")

                        End If
                    End If
            End Select
        Catch ex As Exception
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then
                DevExpress.Xpf.Core.DXSplashScreen.Close()
            End If
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Sets the search control type used by the base control and enables refresh, as Cargado also
    ''' does.
    ''' </summary>
    Private Sub ucCompulsas_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Tipo_ucControlBusqueda = GetType(ucTrabajosTramitacionGUMA)
        HabilitarRefresco = True
    End Sub

    ''' <summary>
    ''' Opens the acredito stored in Ficheros1 for the current breakdown row. The bytes are written
    ''' under the original file name into a new random directory, so each view creates a new copy.
    ''' </summary>
    Private Sub VerDocumentoA(sender As Object, e As RoutedEventArgs)
        Try
            ' Posts any pending cell edit before the current row is read, so values typed but not
            ' yet committed are applied.
            gcDesglose.View.CommitEditing(True)
            'Obtenemos el registro seleccionado
            Dim dtg As bdCOASVD.DocumentoTramitacionGUMA = gcDesglose.CurrentItem
            Dim gd = dtg.GestionDocumento
            If Not gd Is Nothing AndAlso Not gd.Ficheros1 Is Nothing _
                AndAlso Not gd.Ficheros1.NombreFichero Is Nothing AndAlso Not gd.Ficheros1.Fichero Is Nothing Then
                Dim ruta As String = tsl5.Utilidades.ObtieneDirectorioAleatorio() & "\" & gd.Ficheros1.NombreFichero
                tsl5.Utilidades.ByteArrayAFichero(gd.Ficheros1.Fichero, ruta, True)
                Process.Start(ruta)
            Else
                DevExpress.Xpf.Core.DXMessageBox.Show("No existe ningún Acredito asociado a esta gestión", "Atención")
            End If
        Catch ex As Exception
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Attaches a chosen PDF as the acredito of the focused row. It checks the size limit, reads
    ''' the bytes, looks up the TIPFIC.ACREGUMA file type, fills Ficheros1, marks the row as
    ''' processed with GUMA and assigns the current user. Nothing is saved here; the changes only
    ''' live in bd.
    ''' </summary>
    Private Sub ExaminarA(sender As Object, e As RoutedEventArgs) Handles btFicheroA.DefaultButtonClick
        Try
            gcDesglose.View.CommitEditing(True)
            'Obtenemos el registro seleccionado
            Dim dtg As bdCOASVD.DocumentoTramitacionGUMA = gcDesglose.GetFocusedRow
            Dim ofd As New Microsoft.Win32.OpenFileDialog
            ofd.Filter = "Documento pdf|*.pdf"

            ' ShowDialog returns a nullable Boolean, and a cancelled dialog leaves everything
            ' unchanged.
            If ofd.ShowDialog Then

                Dim info As IO.FileInfo = New IO.FileInfo(ofd.FileName)
                ' 52428800 bytes is 50 × 1024 × 1024, the 50 Mb in the message. Larger files stop
                ' before being read.
                If info.Length > 52428800 Then
                    DevExpress.Xpf.Core.DXMessageBox.Show("El fichero no puede ser mayor de 50 Mb", "Atención")
                    Exit Sub
                End If

                Dim fichero As Byte() = IO.File.ReadAllBytes(ofd.FileName)
                'ACREDITO

                'Buscamso el nomenclador de documentación en px
                Dim tipo = bd.Enumeraciones.First(Function(x) x.Codigo = "TIPFIC.ACREGUMA").idEnumeracion
                'El tipo fichero será con el identificador IDenumeracion del código de NOMENCLADOR TIPFIC.ACRE3M
                Dim gd = dtg.GestionDocumento
                If Not gd Is Nothing Then
                    ' An existing Ficheros1 entity is reused, so choosing another file overwrites
                    ' the same record instead of adding one.
                    If gd.Ficheros1 Is Nothing Then gd.Ficheros1 = New bdCOASVD.Ficheros
                    gd.Ficheros1.NombreFichero = IO.Path.GetFileName(ofd.FileName)
                    gd.Ficheros1.Fichero = fichero
                    gd.Ficheros1.FechaCreacion = Now
                    gd.Ficheros1.Descripcion = "Acredito tramitación GUMA"
                    gd.Ficheros1.idTipo = tipo
                    dtg.FicheroAcredito = gd.Ficheros1.NombreFichero
                    dtg.TramitadoConGUMA = True

                    ' First throws if the current user id has no usuarios row. That exception ends
                    ' in the catch block before the grid is refreshed.
                    Dim usuario = bd.usuarios.First(Function(x) x.idUsuario = bdCOASVD.Utilidades.dsc.idUsuario)
                    gd.usuarios = usuario
                    ' Commits and then refreshes the focused row so the grid shows the new file
                    ' name.
                    gcDesglose.View.CommitEditing()
                    gcDesglose.RefreshRow(gcDesglose.View.FocusedRowHandle)
                Else
                    DevExpress.Xpf.Core.DXMessageBox.Show("No se pueda asignar un documento si no tiene gestión", "Error")
                End If
            End If
        Catch ex As Exception
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub


    ''' <summary>
    ''' After confirmation, marks the acredito file entity as deleted in bd and clears both the
    ''' reference and the row's FicheroAcredito.
    ''' </summary>
    Private Sub CancelarDocumentoA(sender As Object, e As RoutedEventArgs)
        Try
            gcDesglose.View.CommitEditing(True)
            'Obtenemos el registro seleccionado
            Dim r As bdCOASVD.DocumentoTramitacionGUMA = gcDesglose.CurrentItem

            If DXMessageBox.Show("¿Desea Eliminar el Acredito Asociado?", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                Dim gd = r.GestionDocumento
                ' DeleteObject only marks the entity as deleted in the context. The database row
                ' goes when the context saves.
                bd.Ficheros.DeleteObject(gd.Ficheros1)
                gd.Ficheros1 = Nothing
                gcDesglose.View.CommitEditing()
                r.FicheroAcredito = Nothing
                gcDesglose.RefreshRow(gcDesglose.View.FocusedRowHandle)
            End If
        Catch ex As Exception
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as VerDocumentoA, but for the justificante stored in Ficheros.
    ''' </summary>
    Private Sub VerDocumento(sender As Object, e As RoutedEventArgs)
        Try
            gcDesglose.View.CommitEditing(True)
            'Obtenemos el registro seleccionado
            Dim dtg As bdCOASVD.DocumentoTramitacionGUMA = gcDesglose.CurrentItem
            Dim gd = dtg.GestionDocumento
            If Not gd Is Nothing AndAlso Not gd.Ficheros Is Nothing _
                AndAlso Not gd.Ficheros.NombreFichero Is Nothing AndAlso Not gd.Ficheros.Fichero Is Nothing Then
                Dim ruta As String = tsl5.Utilidades.ObtieneDirectorioAleatorio() & "\" & gd.Ficheros.NombreFichero
                tsl5.Utilidades.ByteArrayAFichero(gd.Ficheros.Fichero, ruta, True)
                Process.Start(ruta)
            Else
                DevExpress.Xpf.Core.DXMessageBox.Show("No existe ningún justificante asociado a esta gestión", "Atención")
            End If
        Catch ex As Exception
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as ExaminarA, but stores the PDF as the justificante in Ficheros with type
    ''' TIPFIC.JUSGUMA and sets FicheroJustificante. TramitadoConGUMA is not changed here.
    ''' </summary>
    Private Sub Examinar(sender As Object, e As RoutedEventArgs) Handles btFicheroJ.DefaultButtonClick
        Try
            gcDesglose.View.CommitEditing(True)
            'Obtenemos el registro seleccionado
            Dim dtg As bdCOASVD.DocumentoTramitacionGUMA = gcDesglose.GetFocusedRow
            Dim ofd As New Microsoft.Win32.OpenFileDialog
            ofd.Filter = "Documento pdf|*.pdf"

            If ofd.ShowDialog Then

                Dim info As IO.FileInfo = New IO.FileInfo(ofd.FileName)
                If info.Length > 52428800 Then
                    DevExpress.Xpf.Core.DXMessageBox.Show("El fichero no puede ser mayor de 50 Mb", "Atención")
                    Exit Sub
                End If

                Dim fichero As Byte() = IO.File.ReadAllBytes(ofd.FileName)
                'JUSTIFICANTE

                'Buscamso el nomenclador de documentación en px
                Dim tipo = bd.Enumeraciones.First(Function(x) x.Codigo = "TIPFIC.JUSGUMA").idEnumeracion
                'El tipo fichero será con el identificador IDenumeracion del código de NOMENCLADOR TIPFIC.ACRE3M
                Dim gd = dtg.GestionDocumento
                If Not gd Is Nothing Then
                    If gd.Ficheros Is Nothing Then gd.Ficheros = New bdCOASVD.Ficheros
                    gd.Ficheros.NombreFichero = IO.Path.GetFileName(ofd.FileName)
                    gd.Ficheros.Fichero = fichero
                    gd.Ficheros.FechaCreacion = Now
                    gd.Ficheros.Descripcion = "Justificante tramitación GUMA"
                    gd.Ficheros.idTipo = tipo
                    dtg.FicheroJustificante = gd.Ficheros.NombreFichero
                    Dim usuario = bd.usuarios.First(Function(x) x.idUsuario = bdCOASVD.Utilidades.dsc.idUsuario)
                    gd.usuarios = usuario
                    gcDesglose.View.CommitEditing()
                    gcDesglose.RefreshRow(gcDesglose.View.FocusedRowHandle)
                Else
                    DevExpress.Xpf.Core.DXMessageBox.Show("No se pueda asignar un documento si no tiene gestión", "Error")
                End If
            End If
        Catch ex As Exception
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' After confirmation, marks the justificante entity as deleted and clears the reference.
    ''' FicheroJustificante is set to an empty string, whereas CancelarDocumentoA sets
    ''' FicheroAcredito to Nothing.
    ''' </summary>
    Private Sub CancelarDocumento(sender As Object, e As RoutedEventArgs)
        Try
            gcDesglose.View.CommitEditing(True)
            'Obtenemos el registro seleccionado
            Dim r As bdCOASVD.DocumentoTramitacionGUMA = gcDesglose.CurrentItem

            If DXMessageBox.Show("¿Desea Eliminar el Justificante Asociado?", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                Dim gd = r.GestionDocumento
                bd.Ficheros.DeleteObject(gd.Ficheros)
                gd.Ficheros = Nothing
                r.FicheroJustificante = ""
                gcDesglose.View.CommitEditing()
                gcDesglose.RefreshRow(gcDesglose.View.FocusedRowHandle)
            End If
        Catch ex As Exception
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Any cell edit stamps the current user on the row's GestionDocumento, but only when no user
    ''' is set yet, so an existing owner is kept.
    ''' </summary>
    Private Sub tvDesglose_CellValueChanged(sender As Object, e As DevExpress.Xpf.Grid.CellValueChangedEventArgs) Handles tvDesglose.CellValueChanged
        Dim row As bdCOASVD.DocumentoTramitacionGUMA = e.Row
        If Not row.GestionDocumento.idUsuario.HasValue Then row.GestionDocumento.idUsuario = bdCOASVD.Utilidades.idUsuario
    End Sub

    ''' <summary>
    ''' Action 1 downloads every breakdown row's PDF into the work's cache folder, then opens that
    ''' folder. Other action ids do nothing.
    ''' </summary>
    Private Sub ucTrabajo_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion
        Try
            Select Case idAccion
                Case 1
                    DevExpress.Xpf.Core.DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation:=WindowStartupLocation.CenterScreen)
                    DevExpress.Xpf.Core.DXSplashScreen.SetState("Descargando Documentos ...")
                    Dim Modelo As IEnumerable(Of bdCOASVD.DocumentoTramitacionGUMA) = ra.DocumentosTramitacionGUMA
                    ' The folder is built once from ra.NTL. The single download in uc_Enlazar
                    ' builds it from d.Trabajos.NTL.
                    Dim ruta = RutaTemporal & "TRAMITESGMU\" & ra.NTL & "\"
                    Dim servidorFTP = bdCOASVD.Utilidades.ConfiguraFTP(bd)
                    For Each r As bdCOASVD.DocumentoTramitacionGUMA In Modelo
                        If Not r Is Nothing Then
                            If Not r.GestionDocumento Is Nothing Then
                                Dim d = r.GestionDocumento.Documentos
                                Dim ficheroFTP As String
                                Dim rutaFTP As String
                                Dim ficheroTrabajo As String
                                ' Here the branch depends on idEstructura > 0, while uc_Enlazar
                                ' tests Apartado. The same row can therefore take a different path
                                ' in the two downloads.
                                If r.idEstructura > 0 Then

                                    If r.idEstructura > 0 And r.DescripcionDocumento = "SOLICITUD ADHESIÓN" Then
                                        'PDF_VISADOS/{2-mes}/NRLEXP1.pdf
                                        rutaFTP = "PDF_VISADOS/" & r.NRL.Split("-")(0) & "/"
                                        ficheroFTP = r.NRL & ".pdf"
                                    Else
                                        'PDF_RECIBIDOS/{mes}/NRLEXP1_npres_apartado.pdf
                                        rutaFTP = "PDF_RECIBIDOS/" & r.NRL.Split("-")(0) & "/"
                                        ficheroFTP = d.NRL & "_" & d.UltimoEnvio.ToString.PadLeft(3, "0") & "_" & r.Apartado & ".pdf"
                                    End If
                                    ficheroTrabajo = d.NRL & "_" & r.DescripcionDocumento & ".pdf"
                                Else
                                    'PDF_VISADOS/{2-mes}/NRLEXP1.pdf
                                    rutaFTP = "PDF_VISADOS/" & r.NRL.Split("-")(0) & "/"
                                    ficheroFTP = r.NRL & ".pdf"
                                    ficheroTrabajo = d.NRL & "_" & d.TiposDocumentos.Codigo.TrimEnd(".") & ".pdf"
                                End If

                                If Not IO.Directory.Exists(ruta) Then tsl5.Utilidades.CreaEstructuraDirectorio(ruta)
                                'Si fichero existe no descargarlo
                                DevExpress.Xpf.Core.DXSplashScreen.SetState("Descargando Documento " & ficheroFTP)
                                ' Only missing files are fetched, so running the action again
                                ' reuses earlier downloads.
                                If Not IO.File.Exists(ruta & ficheroTrabajo) Then ftp.DescargaFichero(ruta & ficheroTrabajo, rutaFTP & ficheroFTP, servidorFTP, Nothing, FluentFTP.FtpVerify.None)
                            End If
                        End If
                    Next
                    DevExpress.Xpf.Core.DXSplashScreen.Close()

                    ' Starting a directory path opens it in the Windows file explorer.
                    Process.Start(ruta)
            End Select

        Catch ex As Exception
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then
                DevExpress.Xpf.Core.DXSplashScreen.Close()
            End If
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try

    End Sub

    ''' <summary>
    ''' Rows whose RequiereGestionGUMA is false become read-only, because the editor is cancelled
    ''' and the event is marked handled.
    ''' </summary>
    Private Sub tvtvDesglose_ShowingEditor(sender As Object, e As DevExpress.Xpf.Grid.ShowingEditorEventArgs) Handles tvDesglose.ShowingEditor
        Dim r As bdCOASVD.DocumentoTramitacionGUMA = gcDesglose.GetRow(e.RowHandle)
        If Not r.RequiereGestionGUMA Then
            e.Cancel = True
            e.Handled = True
        End If
    End Sub
End Class
