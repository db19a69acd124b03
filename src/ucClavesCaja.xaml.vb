' Shows the clavescaja records in a read-only grid that can be searched, and opens single records
' in ucClaveCaja tabs. The framework sets the shared context bd through ObtieneBD.
' EstableceDCPrincipal and the search button then call ObtieneClavesCajaAsync, which reads the
' search text and runs ObtieneClavesCaja against bd. The query runs either on a worker thread or
' on the UI thread behind a splash screen. The resulting list is bound to the grid gc and to
' DataContext.
Imports bdCOASVD
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports tsWPF
Imports System.Linq.Dynamic
Imports tsl5.Extensiones
Imports tsWPF.Utilidades
Imports System.Windows.Controls
Imports System.Windows

Public Class ucClavesCaja
    Inherits tsUserControl
    ''' <summary>
    ''' Context shared by the permission check and the queries. ObtieneBD replaces it.
    ''' </summary>
    Private bd As bdCOASVD.COASVDEntities
    ''' <summary>
    ''' Field names passed to GeneraExpresionBusqueda to build the dynamic Where filter from the
    ''' search text.
    ''' </summary>
    Private _CamposBusquedaNumericos() As String = New String() {"idClave"}
    Private _CamposBusquedaAlfabeticos() As String = New String() {"Codigo", "Descripcion"}

    Public Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub

    ''' <summary>
    ''' The list is read-only, so the save button and the state item are hidden.
    ''' </summary>
    Public Overrides Sub Cargado()
        ContenedorAplicacion.btGuardar.IsVisible = False
        ContenedorAplicacion.siEstado.IsVisible = False
    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion
        ' Data loads only for a background load or a refresh. The result is always the Leer state.
        If Background Or Refrescar Then ObtieneClavesCajaAsync(bd, Background)
        Return Comun.EstadosAplicacion.Leer
    End Function

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Claves Caja"
    End Sub

    'Identificador único de la aplicación
    Public Overrides ReadOnly Property idRegistroAplicacionActual() As String
        Get
            Return "ClavesCaja"
        End Get
    End Property

    'Nombre de la tabla principal de la aplicación
    Public Overrides ReadOnly Property NombreTablaBase() As String
        Get
            Return "clavescaja"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro() As String
        Get
            Return "Claves Caja"
        End Get
    End Property

    ''' <summary>
    ''' Esta función la utiliza el motor del framework para obtener un nuevo contexto (BD) bd de la aplicación.
    ''' </summary>
    Public Overrides Function ObtieneBD() As Object
        bd = NuevoContextoCOASVD()
        Return bd
    End Function

    ''' <summary>
    ''' Permite obtener los permisos de la aplicación
    ''' </summary>
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Reads permissions for "AP.ADMINISTRATIVOS" and the current user through the context that
        ' ObtieneBD stored in bd.
        Return bdCOASVD.permisos.ObtienePermisos(bd, "AP.ADMINISTRATIVOS", bdCOASVD.Utilidades.idUsuario)
    End Function

#Region " Inicialización de Datos "

    'Crea un nuevo registro, base de datos y herramientas para insertarlo
    Private Sub Nuevo() Handles Me.BotonNuevoPulsado
        ' An editor built without an id is opened for a new record.
        AbrirApEnPestaña(New ucClaveCaja, OtrosParametros)
    End Sub


#End Region

    Private Sub ap_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        Dim pRegistro As clavescaja = CType(gc.CurrentItem, clavescaja)
        ' Only the codigo column opens the record. The name is compared in lower case.
        Select Case Celda.Column.FieldName.ToLower
            Case "codigo"
                ' The id of the selected row is passed to the editor so it opens that existing
                ' record.
                Dim id As Integer = pRegistro.idClave
                AbrirApEnPestaña(New ucClaveCaja(id), OtrosParametros)
        End Select
    End Sub

    Private Sub ap_AntesGuardar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, OpcionGuardado As Integer) Handles Me.AntesGuardar

    End Sub


    Function ObtieneClavesCaja(ByRef DataContext As Object, TextoBusqueda As String) As List(Of clavescaja)
        Dim pRegistros As IQueryable(Of clavescaja)
        Dim Respuesta As New List(Of clavescaja)
        Dim contador As Integer = 0
        ' Each failed query is retried. After the fourth failure the exception is rethrown, so
        ' query errors reach the caller's error message.
        Do
            Try
                If TextoBusqueda <> "" Then
                    ' A one-element argument array, still Nothing, is handed to the dynamic Where
                    ' together with the generated expression.
                    Dim args(0) As Object
                    Dim strWhere As String = GeneraExpresionBusqueda(TextoBusqueda, _CamposBusquedaNumericos, _CamposBusquedaAlfabeticos)
                    pRegistros = bd.clavescaja.Where(strWhere, args)
                Else
                    ' Filtered results keep the database order. Unfiltered ones are sorted by
                    ' Descripcion, descending.
                    pRegistros = bd.clavescaja.OrderByDescending(Function(x) x.Descripcion)
                End If

                ' ToList runs the query, so connection and query errors are raised here, inside
                ' the retry Try.
                Respuesta = pRegistros.ToList
                Exit Do
            Catch ex As Exception
                contador += 1
                If contador > 3 Then
                    Throw
                End If
            End Try
        Loop
        Return Respuesta
    End Function

    ''' <summary>
    ''' Async Sub, so callers continue without waiting.
    ''' </summary>
    Public Async Sub ObtieneClavesCajaAsync(bd As bdCOASVD.COASVDEntities, Background As Boolean)
        Try
            Dim Registros As New List(Of clavescaja)
            ' The search text is read on the UI thread before any Task.Run, because the worker
            ' thread must not touch WPF controls.
            Dim TextoBusqueda As String = ObjetoNothingAVacio(teBusqueda.EditValue)
            If Background Then
                ContenedorAplicacion.IsEnabled = False
                ' After the Await the code resumes on the UI thread, so the grid can be assigned
                ' below.
                Await Task.Run(Sub() Registros = ObtieneClavesCaja(bd, TextoBusqueda))
            Else
                ' The splash is shown only if one is not already open. Only this foreground path
                ' uses it.
                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen, Nothing, SplashScreenClosingMode.Default)
                DXSplashScreen.SetState("Buscando Conceptos ...")
                Registros = ObtieneClavesCaja(bd, TextoBusqueda)
            End If
            gc.ItemsSource = Registros
            DataContext = Registros
        Catch ex As Exception
            ' The splash is closed before the error box so it does not cover the message.
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ' Runs on success and on failure, so the container is re-enabled even when the load
            ' failed.
            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try
    End Sub

    Private Sub BtBuscar_Click(sender As Object, e As RoutedEventArgs)
        ' The search button always runs in the foreground, with the splash screen.
        ObtieneClavesCajaAsync(bd, False)
    End Sub
End Class
