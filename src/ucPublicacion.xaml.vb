' Provides the editing screen for one publication record held in an Entity Framework context. It
' creates a new record with default values or loads an existing one, binds the record and its
' lookup lists to the form, and hosts a local HTML editor page in a WebView2 control. Before a
' save, it checks file names and type-specific requirements. It then reads the editor's HTML back
' through a script call and stores the HTML and image bytes as file entities. After a save, it
' uploads any newly chosen file by FTP to a folder named after the parent publication's id. The
' field bd is assigned only in ObtieneBD, so that method must run before anything here queries it.
Imports System.Collections
Imports System.Data.Entity.Infrastructure
Imports System.Windows.Threading
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Grid
Imports tsWPF
Imports tsWPF.Comun
Imports System.Collections.Generic
Imports System.Text
Imports FluentFTP
Imports System.Windows
Imports System.Windows.Data
Imports bdCOASVD
Imports bdCOASVD.Estados
Imports System.Threading
Imports DevExpress.Xpf.Editors
Imports tsFluentFTP
Imports tsl5.Extensiones
Imports System.Text.RegularExpressions
Imports System.Windows.Controls
Imports System.ComponentModel
Imports Microsoft.Web.WebView2.Core
Imports System.ServiceModel

Partial Public Class ucPublicacion
    Inherits tsUserControl

    ''' <summary>
    ''' Context from ObtieneBD; every query, insert and delete on this screen goes through it.
    ''' </summary>
    Private bd As COASVDEntities
    ''' <summary>
    ''' Nothing means the screen edits a new record; DespuesGuardar sets it to the saved id so a
    ''' later reload fetches that row.
    ''' </summary>
    Dim _idpublicacion As Integer?
    ''' <summary>
    ''' The publication being edited, also used as the screen's DataContext.
    ''' </summary>
    Dim ra As publicaciones
    ''' <summary>
    ''' Stays False until the editor page sends its first web message; until then AntesGuardar does
    ''' not read the editor, so an unloaded page cannot overwrite stored HTML with empty text.
    ''' </summary>
    Dim htmlCargado As Boolean = False
    ''' <summary>
    ''' Holds the image bytes apart from the entity, so loading and rotating change only this holder
    ''' until AntesGuardar copies them into the record.
    ''' </summary>
    Private FicherosImagenes As _FicherosImagenes

    ''' <summary>
    ''' Raises change notifications so the Foto control, bound to this object, redraws whenever the
    ''' bytes are replaced, for example after a rotation.
    ''' </summary>
    Private Class _FicherosImagenes
        Implements INotifyPropertyChanged

        Private _FicheroImagen As Byte()
        Public Property FicheroImagen As Byte()
            Get
                Return _FicheroImagen
            End Get
            Set(ByVal value As Byte())
                _FicheroImagen = value
                OnPropertyChanged(NameOf(FicheroImagen))
            End Set
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Protected Sub OnPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub
    End Class

    Public Overrides Async Sub Cargado()
        Me.Tipo_ucControlBusqueda = GetType(ucPublicaciones)

        Dim Destino = AppDomain.CurrentDomain.BaseDirectory.Replace("\", "/") + "WebView/RichTextEditor.html"
        Destino = "file:///" + Destino
        Try
            ' CoreWebView2 is only usable after this initialization completes, so navigation has
            ' to follow the await.
            Await webView.EnsureCoreWebView2Async(Nothing)
            webView.CoreWebView2.Navigate(Destino)
        Catch ex As Exception
            Dim xe As New Exception("Error abriendo el fichero en webview " + Destino, ex)
            ErrorNoControladoAp(Me, xe)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Constructor del ap.Lanza el initializecomponent y pude cargar los distintos tipos de datos
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(Optional ByVal idpublicacion As Integer? = Nothing)
        _idpublicacion = idpublicacion
        ' Llamada necesaria para el diseñador.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Returns Nuevo or Modificando; FuerzaNuevo wins over a stored id and clears it, so the rest
    ''' of the screen treats the record as new.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional ByVal Background As Boolean = False, Optional ByVal FuerzaNuevo As Boolean = False, Optional ByVal Refrescar As Boolean = False) As EstadosAplicacion
        Dim resultado As EstadosAplicacion
        ' A fresh holder on each call keeps an image from the previously shown record from
        ' carrying over.
        FicherosImagenes = New _FicherosImagenes

        If FuerzaNuevo = True OrElse Not _idpublicacion.HasValue Then
            ra = New publicaciones
            ra.FechaCreacion = Now
            ra.Fecha = Now
            ra.FechaInicio = Now
            ra.Descripcion = ""
            Me.DataContext = ra
            ' Numeric defaults for the display options bound to the size, height, title-position
            ' and ordering combos.
            ra.Tamano = 8
            ra.Altura = 50
            ra.PosicionTitulo = 6
            ra.Orden = 0
            ra.Prioridad = 0
            ra.FormaOrdenacion = 0
            _idpublicacion = Nothing
            resultado = EstadosAplicacion.Nuevo
        Else
            ' First throws if no publication with that id exists.
            ra = (From x In bd.publicaciones Where x.idPublicacion = _idpublicacion).First
            resultado = EstadosAplicacion.Modificando
        End If

        ' Image bytes are loaded only when the record links to an image file.
        If ra.idFicheroMultimedia.HasValue Then FicherosImagenes.FicheroImagen = ra.FicheroImagen.Fichero

        ' Foto gets its own DataContext so it binds to the holder rather than to the entity.
        Foto.DataContext = FicherosImagenes

        gcCategorias.ItemsSource = ra.categoriaspublicaciones
        cbTipo.ItemsSource = tsl5.DescripcionValor.EnumADescripcionValor(GetType(TipoPublicacionesEnum))
        cbTamaño.ItemsSource = tsl5.DescripcionValor.EnumADescripcionValor(GetType(TamañoPublicacionesEnum))
        cbAltura.ItemsSource = tsl5.DescripcionValor.EnumADescripcionValor(GetType(AlturaPublicacionesEnum))
        cbPosicionTitulo.ItemsSource = tsl5.DescripcionValor.EnumADescripcionValor(GetType(PosicionTituloEnum))
        cbFormaOrdenacion.ItemsSource = tsl5.DescripcionValor.EnumADescripcionValor(GetType(FormaOrdenacionEnum))

        ' ToList builds a separate list sorted by Orden, so later changes to the child collection
        ' reach the grid only if ItemsSource is reassigned.
        gcPublicaciones.ItemsSource = ra.publicaciones1.OrderBy(Function(x As publicaciones) x.Orden).ToList

        'Asignamos el Datacontext a la página
        Me.DataContext = ra

        Return resultado
    End Function

    ''' <summary>
    ''' Fills the parent-group combo with publications marked ContieneHijos, sorted by detailed
    ''' description. Category choices are loaded only for an existing record with a parent.
    ''' </summary>
    Public Overrides Sub EstableceDataContextSecundarios(Optional ByVal Background As Boolean = False)
        'idPublicacionPadre
        cbGrupo.ItemsSource = (From x As publicaciones In bd.publicaciones Where x.ContieneHijos).ToList.Select(Function(x As publicaciones) x.APublicacionesReducidas).OrderBy(Function(x) x.DescripcionDetallada).ToList


        If Me.Estado = EstadosAplicacion.Modificando AndAlso ra.idPublicacionPadre.HasValue Then
            EstableceDatosCategorias()
        Else
            'IdCategoria
            cbCategoria.ItemsSource = Nothing
        End If
    End Sub


    ''' <summary>
    ''' The parent's Codigo decides which categories are allowed: AGENDA keeps agenda categories,
    ''' NOTICIAS keeps news categories, and any other code or no parent allows none. Categories
    ''' already on the record that are not allowed are removed, so the record matches what the combo
    ''' offers.
    ''' </summary>
    Public Sub EstableceDatosCategorias()
        If ra.idPublicacionPadre.HasValue Then
            ' NothingAVacio turns a missing code into "", which falls to Case Else; First throws
            ' if the parent id is not found.
            Select Case bd.publicaciones.Where(Function(x) x.idPublicacion = ra.idPublicacionPadre).First.Codigo.NothingAVacio
                Case "AGENDA"
                    ' ToList copies the matches first, so removing from the collection does not
                    ' change what the loop is enumerating; each removal takes the first entry with
                    ' that idCategoria.
                    For Each cat In ra.categoriaspublicaciones.Where(Function(X) X.Enumeraciones.EsAgenda = False).ToList
                        ra.categoriaspublicaciones.Remove(ra.categoriaspublicaciones.Where(Function(x) x.idCategoria = cat.idCategoria).First)
                    Next
                    ' Only enumerations of group CATPUB are offered, sorted by description, then
                    ' narrowed in memory to agenda ones.
                    cbCategoria.ItemsSource = bd.Enumeraciones.Where(Function(x) x.GruposEnumeraciones.Grupo = "CATPUB").OrderBy(Function(X) X.Descripcion).ToList.Where(Function(x) x.EsAgenda).ToList
                Case "NOTICIAS"
                    For Each cat In ra.categoriaspublicaciones.Where(Function(X) X.Enumeraciones.EsNoticia = False).ToList
                        ra.categoriaspublicaciones.Remove(ra.categoriaspublicaciones.Where(Function(x) x.idCategoria = cat.idCategoria).First)
                    Next
                    cbCategoria.ItemsSource = bd.Enumeraciones.Where(Function(x) x.GruposEnumeraciones.Grupo = "CATPUB").OrderBy(Function(X) X.Descripcion).ToList.Where(Function(x) x.EsNoticia).ToList
                Case Else
                    ' Any other parent code allows no categories, so all are removed.
                    For Each cat In ra.categoriaspublicaciones.ToList
                        ra.categoriaspublicaciones.Remove(ra.categoriaspublicaciones.Where(Function(x) x.idCategoria = cat.idCategoria).First)
                    Next

                    cbCategoria.ItemsSource = Nothing
            End Select
        Else
            ' Without a parent no categories apply.
            For Each cat In ra.categoriaspublicaciones.ToList
                ra.categoriaspublicaciones.Remove(ra.categoriaspublicaciones.Where(Function(x) x.idCategoria = cat.idCategoria).First)
            Next
            cbCategoria.ItemsSource = Nothing
        End If


    End Sub
    ''' <summary>
    ''' For id 42 the caption is "Publicación Nº 42" and the tag "Publicacion.42"; new records get
    ''' fixed texts.
    ''' </summary>
    Public Overrides Sub EstableceTitulo()
        If Estado = EstadosAplicacion.Modificando Then
            docpanel.Caption = "Publicación Nº " + ra.idPublicacion.ToString
            docpanel.Tag = "Publicacion." + ra.idPublicacion.ToString
        Else
            docpanel.Caption = "Publicación Nueva"
            docpanel.Tag = "Publicacion.Nueva"
        End If
    End Sub

    ''' <summary>
    ''' Gives keys such as "publicaciones.42" or "publicaciones.Nuevo"; it casts DataContext, so
    ''' that must be a publicaciones.
    ''' </summary>
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Estado = EstadosAplicacion.Nuevo Then
                Return "publicaciones.Nuevo"
            Else
                Return "publicaciones." + CType(DataContext, publicaciones).idPublicacion.ToString
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "publicaciones"
        End Get
    End Property


    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "publicacion"
        End Get
    End Property

    ''' <summary>
    ''' Each call creates a new connection and replaces bd, dropping the entities tracked by the old
    ''' one.
    ''' </summary>
    Public Overrides Function ObtieneBD() As Object
        bd = Utilidades.NuevaConexion
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Permissions are those of the current user for the "AP.GESTIONWEB" key.
        Return bdCOASVD.permisos.ObtienePermisos(bd, "AP.GESTIONWEB", Utilidades.idUsuario)
    End Function

    ''' <summary>
    ''' Collects errors in a table keyed by code; any entry cancels the save and returns the
    ''' messages. It also writes the editor HTML and the image into file entities so they are saved
    ''' with the record.
    ''' </summary>
    Private Sub ucPublicacion_AntesGuardar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, ByVal EliminacionManual As Integer) Handles Me.AntesGuardar
        Dim ms As New Hashtable

        ' File names must be unique among siblings, because the FTP folder is the parent id, or 0
        ' without a parent. Two children of parent 5 named "a.pdf" conflict; one under parent 5
        ' and one under parent 6 do not.
        If Not ra.idPublicacionPadre.HasValue Then
            If ra.NombreFichero.NothingAVacio <> "" AndAlso (From x In bd.publicaciones Where x.NombreFichero = ra.NombreFichero And x.idPublicacion <> ra.idPublicacion And x.idPublicacionPadre Is Nothing).Any Then
                ms.Add("Almacenar-NombreFicheroDuplicado", "Ya existe una publicación de este grupo con el mismo nombre de fichero. Cambie el nombre del fichero y vuélvalo a adjuntar.")
            End If
        Else
            If ra.NombreFichero.NothingAVacio <> "" AndAlso (From x In bd.publicaciones Where x.NombreFichero = ra.NombreFichero And x.idPublicacion <> ra.idPublicacion And x.idPublicacionPadre = ra.idPublicacionPadre).Any Then
                ms.Add("Almacenar-NombreFicheroDuplicado", "Ya existe una publicación de este grupo con el mismo nombre de fichero. Cambie el nombre del fichero y vuélvalo a adjuntar.")
            End If
        End If

        ' These two checks share a key, but Tipo holds one value, so at most one can add it.
        If ra.Tipo = TipoPublicacionesEnum.Fichero AndAlso ra.NombreFichero.NothingAVacio = "" Then
            ms.Add("Almacenar-FaltaAdjuntarFichero", "Si el tipo de publicación es fichero, es necesario adjuntar uno.")
        End If
        If ra.Tipo = TipoPublicacionesEnum.URL AndAlso ra.urlExterna.NothingAVacio = "" Then
            ms.Add("Almacenar-FaltaAdjuntarFichero", "Si el tipo de publicación es url, es necesario adjuntar una.")
        End If

        Try

            ' Records the current user on the publication; First throws if the user is missing,
            ' which the Catch below turns into a save error.
            ra.usuarios = (From x In bd.usuarios Where x.idUsuario = Utilidades.idUsuario).First
            If htmlCargado Then
                ' The script result is JSON text, such as the quoted string "<p>a</p>"; Unescape
                ' resolves escapes and the two Removes strip the surrounding quotes, leaving
                ' <p>a</p>.
                Dim texContent = CustomWait(webView.ExecuteScriptAsync(("document.getElementById('editor').innerHTML")))
                texContent = Regex.Unescape(texContent)
                texContent = texContent.Remove(0, 1)
                texContent = texContent.Remove(texContent.Length - 1, 1)
                Debug.WriteLine(texContent)
                Dim fh As Ficheros = Nothing
                ' With an existing HTML file, empty text deletes it and other text updates it;
                ' without one, a new file entity is created and linked.
                If ra.idFicheroHTML.HasValue Then
                    If texContent = "" Then
                        bd.Ficheros.DeleteObject(ra.Ficheros)
                    Else
                        fh = ra.Ficheros
                    End If
                Else
                    fh = New Ficheros
                    ra.Ficheros = fh
                End If
                If Not IsNothing(fh) Then
                    With fh
                        .FechaCreacion = Now
                        .Fichero = Encoding.UTF8.GetBytes(texContent)
                        .NombreFichero = "publicacion.html"
                        ' First throws if the TIPFIC.HTMLPUB enumeration is missing.
                        .idTipo = (From x In bd.Enumeraciones Where x.Codigo = "TIPFIC.HTMLPUB").First.idEnumeracion
                    End With
                End If
                ' fh is Nothing when the stored HTML was just deleted, which also fails this rule.
                If ra.Tipo = TipoPublicacionesEnum.HTML AndAlso (fh Is Nothing OrElse fh.Fichero.Count = 0) Then
                    ms.Add("Almacenar-FaltaAdjuntarHTML", "Si el tipo de publicación es HTML, es necesario adjuntar el código html.")
                End If
            End If

            ' With no image bytes, the linked image file is deleted and unlinked. With bytes, a
            ' file entity is created if none is linked, and its bytes are then overwritten.
            If FicherosImagenes.FicheroImagen Is Nothing Then
                If ra.idFicheroMultimedia.HasValue Then
                    bd.Ficheros.DeleteObject((From x As Ficheros In bd.Ficheros Where x.idFichero = ra.idFicheroMultimedia).First)
                    ra.idFicheroMultimedia = Nothing
                End If
            Else
                If Not ra.idFicheroMultimedia.HasValue Then
                    ra.FicheroImagen = New Ficheros
                    With ra.FicheroImagen
                        .idTipo = (From x In bd.Enumeraciones Where x.Codigo = "TIPFIC.IMGPUB").First.idEnumeracion
                        ' The description is cut to 100 characters.
                        .Descripcion = ("Imagen Publicación " & ra.Titulo).Acortar(100)
                        .NombreFichero = "Publicacion.png"
                        .FechaCreacion = Now
                    End With
                End If
                ra.FicheroImagen.Fichero = FicherosImagenes.FicheroImagen
            End If

        Catch ex As Exception
            ' Any exception during preparation becomes an error entry, so the save is cancelled.
            ms.Add("Almacenar-Otros", ex.Message)
            ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try


        ' MensajesError and Cancelar are touched only when there are errors.
        If ms.Count > 0 Then
            MensajesError = ms
            Cancelar = True
        End If
    End Sub

    ''' <summary>
    ''' Stores the chosen local path and its file name; the upload happens only after a successful
    ''' save, in DespuesGuardar.
    ''' </summary>
    Private Sub BeDocumentoAdjunto_DefaultButtonClick(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            Dim ofd As New Microsoft.Win32.OpenFileDialog
            If ofd.ShowDialog Then
                ra.RutaCompletaFicheroExternoTMP = ofd.FileName
                ra.NombreFichero = System.IO.Path.GetFileName(ofd.FileName)
            End If
        Catch ex As Exception
            ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub
    ''' <summary>
    ''' Only clears the record's references; nothing is removed from the FTP server here.
    ''' </summary>
    Private Sub BiEliminar_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            ra.RutaCompletaFicheroExternoTMP = ""
            ra.NombreFichero = ""
        Catch ex As Exception
            ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub
    ''' <summary>
    ''' With no file name it warns. A chosen local file not yet uploaded is opened directly;
    ''' otherwise the file is fetched from the server.
    ''' </summary>
    Private Sub BiVer_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            If ra.NombreFichero.NothingAVacio = "" Then
                DXMessageBox.Show("La publicación no tiene ningún documento adjunto.", "Atención")
            Else
                If ra.RutaCompletaFicheroExternoTMP.NothingAVacio = "" Then
                    VisualizaDocumentoFTP()
                Else
                    If System.IO.File.Exists(ra.RutaCompletaFicheroExternoTMP) Then
                        ' Process.Start with a file path opens it in the program associated with
                        ' its extension.
                        Process.Start(ra.RutaCompletaFicheroExternoTMP)
                    Else
                        DXMessageBox.Show("No se encuentra el Fichero Adjuntado", "Atención")
                    End If

                End If
            End If
        Catch ex As Exception
            ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the same remote path used for upload, for example parent 5 and "a.pdf" give
    ''' "WEBCOAS/5/a.pdf", and without a parent "WEBCOAS/0/a.pdf". It downloads the file into the
    ''' temporary folder and opens it.
    ''' </summary>
    Private Sub VisualizaDocumentoFTP()
        Dim ms As String
        Dim ruta As String

        If ra Is Nothing = False Then
            Try
                ruta = RutaTemporal & ra.NombreFichero
                If ra.idPublicacionPadre.HasValue Then
                    ms = "WEBCOAS/" & ra.idPublicacionPadre.ToString & "/" & ra.NombreFichero
                Else
                    ms = "WEBCOAS/0/" & ra.NombreFichero
                End If
                ' An older local copy is deleted first; if deletion fails, the file is taken to be
                ' open in another program.
                If IO.File.Exists(ruta) Then
                    Try
                        System.IO.File.Delete(ruta)
                    Catch ex As Exception
                        Throw New PKICOAS.TSException("El fichero que quiere visualizar ya está abierto. Ciérrelo e inténtelo de nuevo", "FICHERO_ABIERTO")
                    End Try
                End If

                Dim servidor As ServidorFTP = Utilidades.ConfiguraFTP(bd)
                ftp.DescargaFichero(ruta, ms, servidor)
                Process.Start(ruta)
            Catch tex As PKICOAS.TSException
                DXMessageBox.Show(tex.Message, "Atención")
            Catch ex As Exception
                GeneraRegistroCorreoExcepcion(Nothing, ex, "ucRegistroEntrada")
                DXMessageBox.Show(ex.Message, "Atención")
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Waits for the script task without blocking the UI thread: a nested dispatcher frame keeps
    ''' processing messages, which WebView2 needs in order to finish the script, until the
    ''' continuation ends the frame.
    ''' </summary>
    Private Function CustomWait(task As Task(Of String)) As String
        Try
            Dim timer = New Timers.Timer()
            Dim frame As DispatcherFrame = New DispatcherFrame()
            Dim result = "Empty"
            task.ContinueWith(Function(__)
                                  ' A faulted script leaves no result text, and its exception is
                                  ' raised once the frame is left.
                                  If task.IsFaulted Then
                                      result = Nothing
                                  Else
                                      result = task.Result
                                  End If
                                  frame.[Continue] = False
                                  Return Nothing
                              End Function)
            timer.Enabled = True
            frame.[Continue] = True
            ' Returns only after the continuation sets Continue to False.
            Dispatcher.PushFrame(frame)
            timer.Enabled = False
            ' A failed task is rethrown here, shown by the Catch, and the function then returns
            ' Nothing.
            If task.IsFaulted Then Throw task.Exception
            Return result
        Catch ex As Exception
            ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Function

    ''' <summary>
    ''' Action 1 sends the stored HTML back into the editor; if no HTML file is linked, the
    ''' exception is caught and shown. The script call is not awaited.
    ''' </summary>
    Private Sub ucPublicacion_EjecutarAccion(sender As Object, e As ItemClickEventArgs, ByVal idAccion As Integer) Handles Me.EjecutarAccion
        Try
            Select Case idAccion

                Case 1
                    Dim html As String = Encoding.UTF8.GetString(ra.Ficheros.Fichero).ToString
                    ' The HTML is sent as Base64, as in webView_WebMessageReceived, so quotes and
                    ' backslashes in it cannot break the script literal.
                    html = Convert.ToBase64String(Encoding.UTF8.GetBytes(html))
                    webView.ExecuteScriptAsync("PegarHTML('" + html + "');")
            End Select
        Catch ex As Exception
            ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub


    ''' <summary>
    ''' Any message from the page marks the editor as loaded. WebMessageAsJson keeps the JSON
    ''' quotes, hence the comparison with a quoted "ObtenerTexto".
    ''' </summary>
    Private Sub webView_WebMessageReceived(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs) Handles webView.WebMessageReceived
        Try
            htmlCargado = True
            Dim message = e.WebMessageAsJson
            If message = """ObtenerTexto""" Then
                If Not ra.Ficheros Is Nothing Then
                    ' Line feeds are stripped before encoding, and content is sent only when an
                    ' HTML file is linked.
                    Dim html As String = Encoding.UTF8.GetString(ra.Ficheros.Fichero).ToString.Replace(vbLf, "")

                    Dim byteArray As Byte() = Encoding.UTF8.GetBytes(html)

                    webView.ExecuteScriptAsync("PegarHTML('" + Convert.ToBase64String(byteArray) + "');")
                    webView.Focus()

                End If
            End If
        Catch ex As Exception
            ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try

    End Sub

    ''' <summary>
    ''' Rotates the image 90 degrees clockwise and re-encodes it as PNG whatever its original
    ''' format; the holder's notification redraws Foto. The change reaches the record on the next
    ''' save.
    ''' </summary>
    Private Sub btRotarFoto_Click(sender As Object, e As RoutedEventArgs)
        If Not FicherosImagenes.FicheroImagen Is Nothing Then

            Try

                Dim img = System.Drawing.Image.FromStream(New IO.MemoryStream(FicherosImagenes.FicheroImagen))
                img.RotateFlip(System.Drawing.RotateFlipType.Rotate90FlipNone)

                Dim stream As New IO.MemoryStream()
                img.Save(stream, System.Drawing.Imaging.ImageFormat.Png)
                FicherosImagenes.FicheroImagen = stream.ToArray
                img.Dispose()

            Catch ex As Exception
                DXMessageBox.Show(ex.Message, "Error")
            End Try
        End If
    End Sub

    Private Sub TabControl_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles TabControl.PreviewKeyDown
    End Sub


    ''' <summary>
    ''' Keeps the saved id for reloads, uploads a newly chosen file to the parent-based folder, then
    ''' warns about data the chosen type will ignore; these warnings come after the save has
    ''' completed.
    ''' </summary>
    Private Sub ucPublicacion_DespuesGuardar(sender As Object, e As ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar
        _idpublicacion = ra.idPublicacion

        Try
            ' Only a file picked through the attach button has a local path to upload.
            If ra.RutaCompletaFicheroExternoTMP.NothingAVacio <> "" Then
                Dim r As String
                If ra.idPublicacionPadre.HasValue Then
                    r = "WEBCOAS/" & ra.idPublicacionPadre.ToString & "/" & ra.NombreFichero
                Else
                    r = "WEBCOAS/" & "0" & "/" & ra.NombreFichero
                End If
                EnviaFicheroFTP(bd, ra.RutaCompletaFicheroExternoTMP, r)

            End If
            Select Case ra.Tipo
                Case TipoPublicacionesEnum.HTML
                    If ra.NombreFichero.NothingAVacio <> "" OrElse ra.urlExterna.NothingAVacio <> "" Then
                        DXMessageBox.Show("A pesar de que el tipo de publicación es HTML, la publicación tiene asignado un fichero o una url que no se tendrán en cuenta", "Atención")
                    End If
                Case TipoPublicacionesEnum.Fichero
                    If ra.urlExterna.NothingAVacio <> "" OrElse ra.idFicheroHTML IsNot Nothing Then
                        DXMessageBox.Show("A pesar de que el tipo de publicación es FICHERO, la publicación tiene asignado una URL o un código HTML que no se tendrán en cuenta", "Atención")
                    End If
                Case TipoPublicacionesEnum.URL
                    If ra.NombreFichero.NothingAVacio <> "" OrElse ra.idFicheroHTML IsNot Nothing Then
                        DXMessageBox.Show("A pesar de que el tipo de publicación es una URL, la publicación tiene asignado un Fichero o un código HTML que no se tendrán en cuenta", "Atención")
                    End If
            End Select

        Catch ex As Exception
            ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try

    End Sub

    ''' <summary>
    ''' Deletion is refused while the publication still has child publications.
    ''' </summary>
    Private Sub ucPublicacion_AntesEliminar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, ByRef OmitirPreguntaContinuar As Boolean) Handles Me.AntesEliminar
        Dim ms As New Hashtable
        If ra.publicaciones1.Count > 0 Then
            ms.Add("Almacenar-PUBLICACION_CON_HIJOS", "Esta publicación tiene hijos, elimínelos antes.")
        End If

        If ms.Count > 0 Then
            MensajesError = ms
            Cancelar = True
        End If
    End Sub

    ''' <summary>
    ''' Opens the grid's current child publication in a new tab; DirectCast fails if the current row
    ''' is not a publicaciones.
    ''' </summary>
    Private Sub ap_Enlazar(ByVal Celda As EditGridCellData, ByVal Defecto As Boolean) Handles Me.Enlazar
        Dim idpublicacion As Integer
        idpublicacion = DirectCast(gcPublicaciones.CurrentItem, publicaciones).idPublicacion
        AbrirApEnPestaña(New ucPublicacion(idpublicacion), Me.OtrosParametros)
    End Sub

    ''' <summary>
    ''' sender.parent is late-bound, and only a change to the parent field recalculates the allowed
    ''' categories, removing any that no longer apply.
    ''' </summary>
    Private Sub ucPublicacion_CampoActualizado(sender As Object, e As DataTransferEventArgs) Handles Me.CampoActualizado
        'Si cambio el registro padre tenemos que sacar los datos de las categorías
        Dim tslc As tsLayoutItem = sender.parent
        Select Case tslc.PropiedadesTS.NombreCampo.ToLower
            Case "idpublicacionpadre"
                EstableceDatosCategorias()
            Case Else
        End Select

    End Sub
End Class
