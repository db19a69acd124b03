' Start window for account lookups. It turns the typed text into a search expression, or records
' another choice (advanced search, new record, other options) in Respuesta. The caller should
' check DialogResult first, then read Respuesta and, for the default search, ExpresionBusqueda.
' The constructor also fills the fiscal-year and account-level combos from a database context it
' creates itself.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.LayoutControl
Imports tsWPF
Imports tsWPF.Utilidades

Public Class dxwInicioCuentas
    
    Inherits DevExpress.Xpf.Core.DXWindow

    Public Respuesta As RespuestaInicioAplicacion
    Public ExpresionBusqueda As String
    Private _CamposBusquedaAlfabeticos() As String
    Private _CamposBusquedaAlfabeticosPorIgualdad() As String
    Private _CamposBusquedaNumericos() As String
    ''' <summary>
    ''' Created in the constructor and used there only to load the fiscal years.
    ''' </summary>
    Private bd As bdCOASVD.COASVDEntities

    Public Sub New(ByVal Titulo As String, ByVal TituloCamposBusqueda As String, ByVal CamposBusquedaAlfabeticos() As String, ByVal CamposBusquedaAlfabeticosPorIgualdad() As String, ByVal CamposBusquedaNumericos() As String, ByVal TextoABuscar As String, ByVal PermitirNuevos As Boolean, ByVal PermitirBusquedaAvanzada As Boolean, Optional ByVal TextoNuevos As String = "", Optional ByVal TextoOtrasOpciones As String = "")

        ' Llamada necesaria para el diseñador.
        InitializeComponent()


        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)

        Me.Title = Titulo
        _CamposBusquedaAlfabeticos = CamposBusquedaAlfabeticos
        _CamposBusquedaAlfabeticosPorIgualdad = CamposBusquedaAlfabeticosPorIgualdad
        _CamposBusquedaNumericos = CamposBusquedaNumericos
        tbCamposBusqueda.Text = TituloCamposBusqueda

        teBusqueda.Text = TextoABuscar
        If Not PermitirBusquedaAvanzada Then tbBusquedaAvanzada.Visibility = Visibility.Collapsed
        If Not PermitirNuevos Then tbNuevo.Visibility = Visibility.Collapsed
        ' The options group is hidden only when both of its links are hidden.
        If Not PermitirBusquedaAvanzada And Not PermitirNuevos Then lgOtrasOpciones.Visibility = Visibility.Collapsed
        ' An empty string keeps the text defined in the markup.
        If TextoNuevos <> "" Then
            tbNuevo.Text = TextoNuevos
        End If
        If TextoOtrasOpciones <> "" Then
            tbOtrasOpciones.Text = TextoOtrasOpciones
            tbcOtrasOpciones.Visibility = Visibility.Visible
        End If

        'cargamos el comboBox y el nivel de ejercicio
        Dim listadoEjercicios = bd.ejercicioscontables.OrderByDescending(Function(x) x.FechaInicio).ToList()
        'cargamos el combo de ejercicios (ComboBoxEdit)
        cbEjercicios.ItemsSource = listadoEjercicios
        ' Preselects the ids of every year with no FechaCierre, so the list may hold several ids
        ' or none.
        cbEjercicios.EditValue = (From x In listadoEjercicios Where Not x.FechaCierre.HasValue Select x.idEjercicio).ToList


        'cargamos el rango de niveles disponible
        cbNivel.ItemsSource = bdCOASVD.cuentas.ListadoGruposCuentas()
        ' The level combo starts on the final account length.
        cbNivel.EditValue = bdCOASVD.cuentas.LongitudCuentaFinal

    End Sub
    Private Sub HlBusquedaAvanzada_Click(sender As Object, e As RoutedEventArgs)

        DialogResult = True
        Respuesta = RespuestaInicioAplicacion.BusquedaAvanzada
        Close()

    End Sub

    Private Sub HlNuevoRegistro_Click(sender As Object, e As RoutedEventArgs)

        DialogResult = True
        Respuesta = RespuestaInicioAplicacion.Nuevo
        Close()

    End Sub


    Private Sub BtBuscar_Click(sender As Object, e As RoutedEventArgs)

        ' Whitespace-only text counts as empty, so the generator is not called and
        ' ExpresionBusqueda becomes "".
        If teBusqueda.Text.Trim <> "" Then
            ' The search fields are passed as numeric, alphabetic and exact-match alphabetic
            ' groups, and "and" is the joining operator.
            ExpresionBusqueda = Varias.GeneraExpresionBusqueda(teBusqueda.Text.Trim, _CamposBusquedaNumericos, _CamposBusquedaAlfabeticos, _CamposBusquedaAlfabeticosPorIgualdad, Nothing, "and")
        Else
            Me.ExpresionBusqueda = ""
        End If
        Respuesta = RespuestaInicioAplicacion.BusquedaPorDefecto
        DialogResult = True
        Me.Close()

    End Sub

    ''' <summary>
    ''' Closes with a False DialogResult and does not touch Respuesta, so it may still hold an
    ''' earlier value.
    ''' </summary>
    Private Sub CommandBinding_Executed(sender As Object, e As ExecutedRoutedEventArgs)

        DialogResult = False
        Me.Close()

    End Sub
    Private Sub dxwInicioAplicacion_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        teBusqueda.Focus()

    End Sub

    Private Sub HlOtrasOpciones_Click(sender As Object, e As RoutedEventArgs)

        DialogResult = True
        Respuesta = RespuestaInicioAplicacion.OtrosNuevos
        Me.Close()

    End Sub


End Class
