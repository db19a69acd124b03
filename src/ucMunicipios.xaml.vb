' Lists municipalities in a grid, filtered by free search text and optionally by province code
' "41". The host framework calls the overrides for the title, identifiers, database context and
' permissions; ObtieneBD sets the shared context that the permission and query methods then use.
' Each search goes through ObtieneMunicipiosAsync. It reads the search box and checkbox, then runs
' ObtieneMunicipios either on a worker task with the container disabled or directly behind a
' splash screen. The result is bound to the grid and to the DataContext. Creating a record, or
' linking from a code cell, opens ucMunicipio.
Imports bdCOASVD
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports System.Threading.Tasks
Imports System.Windows
Imports tsWPF
Imports tsWPF.Comun
Imports System.Linq.Dynamic

Public Class ucMunicipios
    Inherits tsWPF.tsUserControl
    ''' <summary>
    ''' Entity context shared by ObtienePermisos and ObtieneMunicipios; it is assigned only in
    ''' ObtieneBD, so that call must come first.
    ''' </summary>
    Dim bd As bdCOASVD.COASVDEntities
    Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    '----------------PROPIEDADES OBLIGATORIAS QUE HAY QUE DECIMARLAS
    Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "Municipios"
        End Get
    End Property
    Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "" '--No hay documentación.
        End Get
    End Property

    Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "Municipios"
        End Get

    End Property

    '-Establece los dataContext de los controles secundarios (lookUpEdits) u otros DataContext
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    '-Establecer el titulo de la Ap.
    Overrides Sub EstableceTitulo()
        CType(Me.docpanel, DevExpress.Xpf.Docking.BaseLayoutItem).Caption = "Municipios"
    End Sub
    Overrides Sub Cargado()
        '---Ponemos la Grid de Seleccion (sólo si la aplicación lo usa)
        GridSeleccion = gc
    End Sub
    Private Sub Nuevo() Handles MyBase.BotonNuevoPulsado
        Dim uc As New ucMunicipio("")
        ' Opens an empty ucMunicipio in the document group of the hosting window, so this control
        ' must sit inside a dxwInicio window for the cast to succeed.
        FuncionesDinamicas.AbrirUcCL(uc, CType(System.Windows.Window.GetWindow(Me), dxwInicio).grupodoc, Nothing, Comun.dcfg, Comun.dcn, 0, bdCOASVD.Utilidades.dsc, "", Nothing, True)
    End Sub

    Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        Try
            ' Reloads only on an explicit refresh, or on a background call once the grid already
            ' holds data. The Async Sub is not awaited, so Buscar is returned before the list
            ' arrives, and load errors are shown by ObtieneMunicipiosAsync instead of reaching
            ' this Catch.
            If (Background AndAlso gc.ItemsSource IsNot Nothing) Or Refrescar Then ObtieneMunicipiosAsync(Background)
            Return Me.EstadoAplicacion.Buscar
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function

    Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd

    End Function

    Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Whatever the stored permissions say, deleting and creating are switched off for this
        ' view.
        Dim p = bdCOASVD.permisos.ObtienePermisos(bd, "AP.CPP", bdCOASVD.Utilidades.idUsuario)
        '-Que no haga nada cuando es eliminar. Que no se pueda borrar
        p.Eliminar = False
        p.Nuevos = False
        Return p
    End Function

    Function ObtieneMunicipios(ByRef Background As Boolean, TextoBusqueda As String, SoloSevilla As Boolean) As List(Of Municipios)
        Dim q As List(Of Municipios) = Nothing
        Dim queri As IQueryable(Of Municipios) = Nothing
        Dim NumIntentos = 0
reintento:
        Try
            queri = bd.Municipios.AsQueryable
            If SoloSevilla = False Then
                queri = bd.Municipios.OrderBy(Function(x) x.Nombre).AsQueryable
            Else
                queri = bd.Municipios.Where(Function(x) x.Provincias.CodigoProvincia = "41").OrderBy(Function(x) x.Nombre)
            End If
            'Usamos Dynamic linq para poder hacer búsqueda sobre propiedades anidadas de los objetos
            Dim args() As Object = Nothing
            ' Parsed as (TextoBusqueda = "") = False, so the dynamic filter is applied only for
            ' non-empty text.
            If TextoBusqueda = "" = False Then
                Dim camposBusqueda() As String = {"Nombre", "Provincias.Nombre", "Provincias.CodigoProvincia"}
                ' Builds a Dynamic LINQ predicate over the direct and nested fields, combining
                ' terms with "and"; args starts as Nothing and comes back with the values the
                ' expression refers to.
                Dim expresionbusqueda = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, Nothing, Nothing, camposBusqueda, Nothing, args, Nothing, "and")
                queri = queri.Where(expresionbusqueda, args)
            End If
            ' ToList runs the query, so database errors surface here, inside the retry block.
            q = queri.ToList
        Catch ex As Exception
            ' Foreground errors are rethrown at once. Background errors retry through GoTo, which
            ' rebuilds the query. The counter reaches 1, 2, 3 with a retry each time and throws at
            ' 4, so there are four attempts in all.
            If Background = False Then
                Throw New Exception(ex.Message, ex)
            Else
                NumIntentos += 1
                If NumIntentos > 3 Then
                    Throw New Exception(ex.Message, ex)
                Else
                    GoTo reintento
                End If
            End If
        End Try
        Return q
    End Function

    Async Sub ObtieneMunicipiosAsync(Background As Boolean)
        Try
            Dim lista As New List(Of Municipios)
            ' Control values are read here on the UI thread, because the worker task only receives
            ' copies of them.
            Dim TextoBusqueda As String = teBusqueda.Text.Trim
            Dim SoloSevilla As Boolean? = cbSoloSevilla.IsChecked
            If Background Then
                ' Blocks user input during the background load; the Finally block re-enables it on
                ' both success and error.
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub() lista = ObtieneMunicipios(Background, TextoBusqueda, SoloSevilla.Value))
            Else
                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation.CenterScreen, Nothing, SplashScreenClosingMode.Default)
                DXSplashScreen.SetState("Buscando Municipios ...")
                lista = ObtieneMunicipios(Background, TextoBusqueda, SoloSevilla.Value)
            End If
            gc.ItemsSource = lista
            Me.DataContext = lista
        Catch ex As Exception
            ' Closes the splash before the message box so that the error is not hidden behind it.
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try
    End Sub

    Private Sub ap_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles MyBase.Enlazar
        Dim codigoMunicipio As String = CType(gc.CurrentItem, Municipios).CodigoMunicipio
        ' Only the code column acts on a link; other columns are ignored.
        Select Case Celda.Column.FieldName.ToLower
            Case "codigomunicipio"
                FuncionesDinamicas.AbrirApEnPestaña(New ucMunicipio(codigoMunicipio), OtrosParametros)
        End Select
    End Sub

    Private Sub btBuscar_Click(sender As Object, e As RoutedEventArgs) Handles btBuscar.Click
        ' An explicit search always runs in the foreground, behind the splash screen.
        ObtieneMunicipiosAsync(False)
    End Sub

End Class
