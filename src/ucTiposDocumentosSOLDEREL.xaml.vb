' Lists tiposdocumentosSOLDEREL records in grid gc, filtered by the search box text and the
' annulled checkbox. The host container calls ObtieneBD to create bd, then EstableceDCPrincipal,
' which starts ObtienePagosAsync. That method reads the filters on the UI thread and calls
' ObtienePagos, either on a worker thread with retries or synchronously behind a splash screen.
' The list becomes both the grid source and the DataContext, and the new button or a grid link
' opens ucTipoDocumentoSOLDEREL in a tab.
Imports System.ComponentModel
Imports System.Windows.Controls.Primitives
Imports bdCOASVD
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.LayoutControl
Imports System.Windows.Markup
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Editors.Helpers
Imports DevExpress.XtraScheduler.Drawing
Imports System.IO.Compression
Imports System.Linq.Dynamic
Imports ComunSolderel.Comunes
Imports InformesSOLDEREL.Informes

Public Class ucTiposDocumentosSOLDEREL

    ''' <summary>
    ''' Set by ObtieneBD and read by ObtienePagos and ObtienePermisos, so ObtieneBD must run before
    ''' either of them.
    ''' </summary>
    Private bd As COASVDEntities
#Region "Creacion"
    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
    End Sub

#End Region

#Region "Eventos delegados desde ContendorAp"
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    Public Overrides Sub EstableceTitulo()
        Me.docpanel.Caption = "Tipos Documentos SOLDEREL"
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "TiposDocumentosSOLDEREL"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Tipo Documento SOLDEREL"
        End Get
    End Property
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "tiposdocumentosSOLDEREL"
        End Get
    End Property
    Public Overrides Sub Cargado()
        Me.ContenedorAplicacion.btGuardar.IsVisible = True
        Me.ContenedorAplicacion.siEstado.IsVisible = False
        Me.HabilitarRefresco = False
        ' Registers gc as the grid the container uses for the current selection.
        Me.GridSeleccion = Me.gc
    End Sub
    Private Sub Nuevo() Handles Me.BotonNuevoPulsado
        Dim uc As New ucTipoDocumentoSOLDEREL(Nothing)
        ' Passes Nothing where the grid link below passes the selected row's id.
        FuncionesDinamicas.AbrirApEnPestaña(New ucTipoDocumentoSOLDEREL(Nothing), "")
    End Sub

    ''' <summary>
    ''' Refresco de datos de los formularios
    ''' </summary>
    ''' <param name="Background"></param>
    ''' <param name="FuerzaNuevo"></param>
    ''' <param name="Refrescar"></param>
    ''' <returns>Si se han cargado los datos correctamente</returns>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion
        Try
            ' ObtienePagosAsync is an Async Sub, so this returns CargadoCorrectamente once loading
            ' has started, and load errors are shown by that method's own handler rather than
            ' caught here.
            ObtienePagosAsync(Background)
            Return Comun.EstadosAplicacion.CargadoCorrectamente
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function
    ''' <summary>
    ''' Obtiene el contexto de datos
    ''' </summary>
    Public Overrides Function ObtieneBD() As Object
        Me.bd = Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return Me.bd
    End Function
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim permisos1 = permisos.ObtienePermisos(Me.bd, "AP.ADMINISTRADORES", Utilidades.idUsuario)
        Return permisos1
    End Function

#End Region

    Function ObtienePagos(ByRef Background As Boolean, TextoBusqueda As String, Anulados As Boolean) As List(Of tiposdocumentosSOLDEREL)
        Dim result As List(Of tiposdocumentosSOLDEREL) = Nothing

        Dim query As IQueryable(Of tiposdocumentosSOLDEREL) = Nothing
        Dim intentos As Integer = 0
        ' The query is rebuilt on each attempt. With Background true, failures one to three loop
        ' again and the fourth throws, so there are at most four attempts. With Background false,
        ' the first failure is rethrown.
        Do
            Try
                query = Me.bd.tiposdocumentosSOLDEREL.AsQueryable

                Dim lstValores() As Object = Nothing
                ' With Anulados False only rows with Anulado = False remain. With True no filter
                ' applies, so annulled and active rows both appear.
                If Anulados = False Then
                    query = query.Where(Function(x) x.Anulado = False)
                End If

                If Not TextoBusqueda = "" Then
                    Dim CamposBusqueda() As String = {"Descripcion"}
                    ' predB is a Dynamic LINQ string over Descripcion joined with "and".
                    ' lstValores supplies the values its placeholders refer to in the Where call
                    ' below.
                    Dim predB As String = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, Nothing, Nothing, CamposBusqueda, Nothing, lstValores, Nothing, "and")
                    query = query.Where(predB, lstValores)
                End If

                ' The database is only queried here, so data errors surface at this point and
                ' reach the retry handler.
                result = query.ToList()
                Exit Do
            Catch ex As Exception
                If Background = True Then
                    intentos += 1
                    If intentos > 3 Then
                        Throw New Exception(ex.Message, ex)
                    End If
                Else
                    Throw New Exception(ex.Message, ex)
                End If
            End Try
        Loop
        Return result
    End Function

    Public Async Sub ObtienePagosAsync(Background As Boolean)
        Try
            Dim lst As New List(Of tiposdocumentosSOLDEREL)
            ' The filters are read before Task.Run because the worker thread cannot touch the
            ' controls.
            Dim TextoBusqueda As String = Me.teBusqueda.Text.Trim
            Dim Anulados As Boolean? = Me.checkAnulados.IsChecked
            If Background Then
                ' Disabled while the query runs off the UI thread. The Finally block re-enables
                ' it.
                Me.ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub()
                                   lst = Me.ObtienePagos(Background, TextoBusqueda, Anulados.Value)
                               End Sub)
            Else
                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation.CenterScreen, Nothing, SplashScreenClosingMode.Default)
                DXSplashScreen.SetState("Buscando Tipos Documentos SOLDEREL ...")
                lst = Me.ObtienePagos(Background, TextoBusqueda, Anulados.Value)
            End If
            ' This runs after the await, back on the UI thread, so setting the grid and
            ' DataContext here is allowed.
            Me.gc.ItemsSource = lst
            Me.DataContext = lst
        Catch ex As Exception
            ' The splash is closed before the message box so the message appears on its own.
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            Me.ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try
    End Sub

    Private Sub ap_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        'La columna que hay que enlazar
        Dim columna As String = Celda.Column.FieldName.ToLower

        Select Case columna
            Case "idtipodocumentossolderel"
                ' Takes the id from the grid's current row and opens its detail control in a new
                ' tab with OtrosParametros.
                Dim idTipoDocumentosSOLDEREL As Integer = CType(Me.gc.CurrentItem, tiposdocumentosSOLDEREL).idTipoDocumentosSOLDEREL
                FuncionesDinamicas.AbrirApEnPestaña(New ucTipoDocumentoSOLDEREL(idTipoDocumentosSOLDEREL), Me.OtrosParametros)
        End Select
    End Sub

    Private Sub btBuscar_Click(sender As Object, e As RoutedEventArgs)
        ' A search from the button always loads in foreground mode, behind the splash screen.
        ObtienePagosAsync(False)
    End Sub
End Class
