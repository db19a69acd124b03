' Edits one modificaciones record tied to a publication, inside a docking panel, with an HTML body
' edited in a WebView2 page. ObtieneBD opens the two entity contexts. EstableceDCPrincipal then
' loads or creates the record, fills the combo sources and sets the record as DataContext. Cargado
' sends the WebView to a local editor page, and the page's messages push the stored HTML into it.
' Before saving, the editor HTML is read back by script into the linked ficheros row; after
' saving, the new id is kept so later reloads open the stored record.
Imports System.ComponentModel
Imports bdCOASVD
Imports DevExpress.Xpf.Grid
Imports System.Data.Entity
Imports DevExpress.Xpf.Core
Imports bdOficinaConcursos
Imports DevExpress.XtraScheduler
Imports System.Collections.Generic
Imports Microsoft.Web.WebView2.Core
Imports System.Web
Imports System.Text
Imports System.Windows.Input
Imports System.Windows.Threading
Public Class ucModificacionOC

#Region "Atributos"
    ''' <summary>
    ''' Context used for permissions and configuration lookups. It is assigned only in ObtieneBD, so
    ''' that must run before ObtienePermisos or Cargado.
    ''' </summary>
    Private bdc As bdCOASVD.COASVDEntities
    ''' <summary>
    ''' Context holding publications, modifications, lookup tables and files. It is also assigned
    ''' only in ObtieneBD.
    ''' </summary>
    Private bd As bdOficinaConcursos.OFICINACONCURSOSEntities

    ''' <summary>
    ''' When empty, EstableceDCPrincipal builds a new record instead of loading one. DespuesGuardar
    ''' fills it once the record is saved.
    ''' </summary>
    Private _idModificacion As Integer?
    Private _idPublicacion As Integer?
    ''' <summary>
    ''' The record being edited and the form's DataContext. Every save and title step reads it.
    ''' </summary>
    Private ra As modificaciones
    ''' <summary>
    ''' Set when the editor page posts any message. Until then AntesGuardar leaves the stored HTML
    ''' untouched, so an editor that never loaded cannot blank the file.
    ''' </summary>
    Private htmlCargado As Boolean = False

#End Region

#Region "Cargar datos"

    Public Sub New(Optional idModificacion As Integer? = Nothing, Optional idpublicacion As Integer? = Nothing)

        ' Llamada necesaria para el diseñador.
        _idModificacion = idModificacion
        _idPublicacion = idpublicacion
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub


    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional ByVal Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion


        ' A new record is built if a new one is forced or no modification id was given. Otherwise
        ' the existing record is loaded.
        If FuerzaNuevo OrElse Not _idModificacion.HasValue Then
            Dim dato = (From x In bd.publicaciones Where x.idPublicacion = _idPublicacion.Value).FirstOrDefault

            ' If the parent publication is not found, the panel closes itself and reports Cerrando
            ' rather than opening an orphan record.
            If dato Is Nothing Then

                tsWPF.Comun.dm.DockController.RemovePanel(docpanel)
                Return tsWPF.Comun.EstadosAplicacion.Cerrando

            Else
                ra = New modificaciones
                ra.idPublicacion = _idPublicacion
                ra.publicaciones = dato
                ra.FechaAparicionNoticia = Now
                ra.VisibleEnWeb = True
                ' The default type and appeal are the lowest ids in their tables. First throws if
                ' either table is empty.
                ra.idTipoModificacion = (From x In bd.tiposmodificaciones Order By x.idTipo).First.idTipo
                ra.idTipoRecurso = (From x In bd.tiposrecursos Order By x.idTipoRecurso).First.idTipoRecurso

                ra.Organismo = ""
                ra.Fuente = ""
                ra.NumeroCircular = ""

                Estado = tsWPF.Comun.EstadosAplicacion.Nuevo
            End If
        Else
            ' First throws if the id no longer exists, so a deleted record fails here rather than
            ' showing a blank form.
            ra = (From x In bd.modificaciones Where x.idModificacion = _idModificacion).First
            Estado = tsWPF.Comun.EstadosAplicacion.Normal

        End If
        ' The combos are filled on every call, for new and existing records, and sorted by their
        ' visible text.
        cbTipoRecurso.ItemsSource = (From x In bd.tiposrecursos Order By x.Descripcion).ToList
        cbTipoModificacion.ItemsSource = (From x In bd.tiposmodificaciones Order By x.Descripcion).ToList
        cbEstado.ItemsSource = tsl5.DescripcionValor.EnumADescripcionValor(GetType(modificaciones.EstadoEnum), Nothing)
        cbAviso.ItemsSource = (From x In bd.tiposavisos Order By x.Aviso).ToList
        cbAmbito.ItemsSource = (From x In bd.ambitos Order By x.Descripcion).ToList
        cbDescriptor.ItemsSource = (From x In bd.descriptores Order By x.Descripcion).ToList
        cbTipoPublicacion.ItemsSource = tsl5.DescripcionValor.EnumADescripcionValor(GetType(publicaciones.TipoPublicacionEnum), Nothing)


        Me.DataContext = ra
        Return Estado
    End Function


    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)


    End Sub

    Public Overrides Sub EstableceTitulo()
        ' The Tag carries the record id, or Nueva for a new one, so panels can tell records apart.
        If Estado = tsWPF.Comun.EstadosAplicacion.Normal Then
            docpanel.Caption = "Modificación Nº " & ra.idModificacion.ToString
            docpanel.Tag = "Modificacion." & ra.idModificacion.ToString
        Else
            docpanel.Caption = "Modificación Nueva"
            docpanel.Tag = "Modificacion.Nueva"
        End If
    End Sub
#End Region

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Estado = tsWPF.Comun.EstadosAplicacion.Nuevo Then
                Return "modificaciones.Nuevo"
            Else
                ' The id is read from the current DataContext, which EstableceDCPrincipal sets to
                ' ra.
                Return "modificaciones." & CType(Me.DataContext, modificaciones).idModificacion.ToString
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "modificaciones"
        End Get
    End Property


    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "modificación"
        End Get
    End Property

#Region "Guardado"


    Public Overrides Function ObtieneBD() As Object

        bdc = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        bd = bdOficinaConcursos.Utilidades.NuevaConexion(False, False, Nothing)
        Return bd

    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos

        Dim permisos = bdCOASVD.permisos.ObtienePermisos(bdc, "AP.OFICINACONCURSOS", bdCOASVD.Utilidades.idUsuario)

        Return permisos

    End Function

    Private Sub ucModificacion_AntesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, EliminacionManual As Integer) Handles Me.AntesGuardar

        Dim mensajes As New Hashtable

        Try
            ra.idUsuario = bdCOASVD.Utilidades.idUsuario
            If htmlCargado Then
                ' ExecuteScriptAsync returns the result as JSON. This waits for it without
                ' blocking the UI dispatcher.
                Dim htmlFichero As String = CustomWait(webView.ExecuteScriptAsync("document.getElementById('editor').innerHTML"))
                ' The JSON result is a quoted string with backslash escapes. Unescaping and then
                ' dropping the first and last characters leaves the raw markup. For example,
                ' "<p>a<\/p>" becomes <p>a</p>.
                htmlFichero = System.Text.RegularExpressions.Regex.Unescape(htmlFichero)
                htmlFichero = htmlFichero.Remove(0, 1)
                htmlFichero = htmlFichero.Remove(htmlFichero.Length - 1, 1)
                Debug.WriteLine(htmlFichero)

                Dim _fichero As ficheros = Nothing
                ' Cases: with an existing file and empty HTML, the file row is deleted and no
                ' message is raised. With an existing file and non-empty HTML, the file is
                ' overwritten. With no file yet, a new one is created even if the HTML is empty.
                If ra.idFicheroHTML.HasValue Then
                    If htmlFichero = "" Then
                        bd.ficheros.DeleteObject(ra.ficheros)
                    Else
                        _fichero = ra.ficheros
                    End If
                Else
                    _fichero = New ficheros
                    ra.ficheros = _fichero
                End If

                If Not _fichero Is Nothing Then
                    With _fichero
                        .FechaCreacion = Now
                        .Fichero = Encoding.UTF8.GetBytes(htmlFichero)
                        .NombreFichero = "publicacion.html"
                        .Tipo = ficheros.TipoFichero.OficinaConcursosHTML
                    End With
                End If

                ' This is reached only for a newly created file with empty HTML. Zero bytes adds
                ' the error, and the save is cancelled below.
                If _fichero IsNot Nothing AndAlso _fichero.Fichero.Count = 0 Then
                    mensajes.Add("Almacenar-FaltaAdjuntarHTML", "Es necesario adjuntar el código html.")
                End If
            End If


        Catch ex As Exception
            ' Errors, including a faulted script call passed on by CustomWait, are shown and also
            ' returned as messages so the save is cancelled.
            mensajes.Add("Almacenar-Otros", ex.Message)
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try

        ' MensajesError and Cancelar are ByRef, so the caller sees them only when at least one
        ' message was collected.
        If mensajes.Count > 0 Then
            MensajesError = mensajes
            Cancelar = True
        End If
    End Sub
    ''' <summary>
    ''' Blocks until the WebView2 script result is ready while still pumping the UI dispatcher
    ''' through a nested frame. The task completes on the UI thread, so waiting on Result directly
    ''' would never return. A faulted task's error is thrown to the caller.
    ''' </summary>
    Private Function CustomWait(task As System.Threading.Tasks.Task(Of String)) As String
        Try
            Dim CurrentFrame = New DispatcherFrame()

            Dim taskadded = "Empty"
            ' The continuation stores the result, or the fault text, and ends the nested frame.
            ' That lets PushFrame return.
            task.ContinueWith(Function(__)
                                  If task.IsFaulted Then
                                      taskadded = task.Exception.Message
                                  Else
                                      taskadded = task.Result
                                  End If

                                  CurrentFrame.Continue = False
                                  Return Nothing
                              End Function)

            Dim WaitedTimer As New Timers.Timer()
            WaitedTimer.Enabled = True
            CurrentFrame.Continue = True
            Dispatcher.PushFrame(CurrentFrame)
            WaitedTimer.Enabled = False
            If task.IsFaulted Then Throw task.Exception.InnerException
            Return taskadded
        Catch ex As Exception When Not task.IsFaulted
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")

        End Try
    End Function
    Private Sub webView_WebMessageReceived(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs) Handles webView.WebMessageReceived
        Try
            htmlCargado = True
            Dim message As String = e.WebMessageAsJson
            ' WebMessageAsJson keeps the JSON quotes, so the page's request text is compared with
            ' its quotes included.
            If message = """ObtenerTexto""" Then
                If Not ra.ficheros Is Nothing Then
                    ' Line feeds are removed, then the HTML is Base64-encoded. This lets it sit
                    ' inside a single-quoted script string whatever quotes or characters it holds,
                    ' and the page decodes it in PegarHTML.
                    Dim htmlFichero As String = System.Text.Encoding.UTF8.GetString(ra.ficheros.Fichero).ToString.Replace(vbLf, "")

                    Dim bytes = Encoding.UTF8.GetBytes(htmlFichero)
                    webView.ExecuteScriptAsync($"PegarHTML('{Convert.ToBase64String(bytes)}');")

                End If
            End If

            ' This closes the splash opened in Cargado once the page has talked back.
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        Catch ex As Exception
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")

        End Try
    End Sub
    Private Sub TabControl_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles TabControl.PreviewKeyDown

    End Sub

    Private Sub ucModificacion_DespuesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar
        ' Keeping the generated id makes a later EstableceDCPrincipal load this record instead of
        ' creating another.
        _idModificacion = ra.idModificacion

    End Sub


#End Region

#Region "Eliminacion"

    Private Sub ucModificacion_AntesEliminar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, ByRef OmitirPreguntaContinuar As Boolean) Handles Me.AntesEliminar


    End Sub

#End Region

#Region "Relacion con grids"
    Private Sub ap_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar

    End Sub

    Private Sub ucModificacion_CampoActualizado(sender As Object, e As System.Windows.Data.DataTransferEventArgs) Handles Me.CampoActualizado

    End Sub

#End Region

#Region "Editor HTML"

    ''' <summary>
    ''' This shows a splash that stays up until the page's first message arrives in
    ''' webView_WebMessageReceived.
    ''' </summary>
    Public Overrides Async Sub Cargado()
        If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(System.Windows.WindowStartupLocation.CenterScreen, Nothing, SplashScreenClosingMode.Default)
        DXSplashScreen.SetState("Cargando HTML ...")

        Dim ruta As String
        ' A configuration value chooses between two local editor pages by checking whether it
        ' starts with a given prefix. First throws if that configuration entry is missing.
        If (From x In bdc.Enumeraciones Where x.Codigo = "CONF.URLWC").First.ValorAlfabeticoLargo.StartsWith("http://webcoas.") Then
            ruta = "file:///" & AppDomain.CurrentDomain.BaseDirectory.Replace("\", "/") & "WebView/RichTextEditor.html"
        Else
            ruta = "file:///" & AppDomain.CurrentDomain.BaseDirectory.Replace("\", "/") & "WebView/RichTextEditorwww.html"
        End If

        Try
            ' The WebView2 core must be initialised before Navigate can be called on CoreWebView2.
            Await webView.EnsureCoreWebView2Async(Nothing)
            webView.CoreWebView2.Navigate(ruta)
        Catch ex As Exception
            ' The failing path is wrapped into the logged error so a missing page file can be
            ' identified.
            Dim exError As New Exception("Error abriendo el fichero en webview " & ruta, ex)
            Comun.ErrorNoControladoAp(Me, exError)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

#End Region


End Class
