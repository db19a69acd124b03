' Lists judicial districts in a grid, filtered by the search box text and sorted by name, and
' opens one district in its own tab from a grid cell or the New button. ObtieneBD must run before
' any query or permission lookup, because both read the bd field it fills. The search button and
' EstableceDCPrincipal both go through ObtienePartidosJudicialesAsync. It runs the query either on
' a worker thread with the container disabled, or on the UI thread behind a splash screen, and
' then binds the result to the grid and DataContext.
Imports bdCOASVD
Imports tsWPF
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Core
Imports DevExpress.RichEdit.Export.Rtf
Imports System.Linq.Dynamic
Imports System.Windows

Public Class ucPartidosJudiciales
    Inherits tsUserControl

    Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub

#Region "Variables Privadas"

    ''' <summary>
    ''' Stays Nothing until ObtieneBD is called, and each call to ObtieneBD replaces it with a new
    ''' context.
    ''' </summary>
    Private bd As COASVDEntities
    ''' <summary>
    ''' Field names handed to GeneraExpresionBusqueda; Nombre is the only one this control supplies,
    ''' and the numeric list is empty.
    ''' </summary>
    Private _CamposBusquedaAlfabeticos As String() = {"Nombre"}
    Private _CamposBusquedaNumericos As String() = {}

#End Region

#Region "Variables Públicas"

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "PartidosJudiciales"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Partido Judicial"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "partidosjudiciales"
        End Get
    End Property

#End Region

#Region "Procedimientos Públicos"

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    Public Overrides Sub EstableceTitulo()
        Me.docpanel.Caption = "Partidos Judiciales"
    End Sub

    Public Overrides Sub Cargado()

    End Sub

    ''' <summary>
    ''' Obtiene los partidos judiciales que cumplen el texto de búsqueda, ordenados por nombre
    ''' </summary>
    Public Function ObtienePartidosJudiciales(BackGround As Boolean, TextoBusqueda As String) As List(Of partidosjudiciales)

        Dim _Consulta As List(Of partidosjudiciales) = Nothing
        Dim Intentos As Integer = 0


        ' A foreground call rethrows on the first failure. A background call retries: Intentos
        ' reaches 1, 2, 3 and continues, and the fourth failure makes it 4 > 3 and throws, so
        ' there are four attempts in all.
        Do
            Try

                Dim _ListaRetrasados As IQueryable(Of partidosjudiciales) = Nothing

                ' The caller trims the text, so whitespace-only input becomes empty and returns
                ' every row; in VB, Nothing also compares equal to "".
                If TextoBusqueda <> "" Then
                    Dim Consulta As Object() = New Object(0) {}
                    Dim Expresion As String = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, _CamposBusquedaNumericos, _CamposBusquedaAlfabeticos, Nothing, Nothing, "and")

                    ' Where takes a string predicate from System.Linq.Dynamic, and Consulta
                    ' supplies a single Nothing parameter value.
                    _ListaRetrasados = bd.partidosjudiciales.Where(Expresion, Consulta)
                Else
                    _ListaRetrasados = bd.partidosjudiciales.AsQueryable
                End If

                ' ToList runs the query here, inside the Try, so database errors are caught by the
                ' retry logic.
                _Consulta = _ListaRetrasados.OrderBy(Function(x) x.Nombre).ToList()

            Catch ex As Exception

                If BackGround = False Then
                    Throw New Exception(ex.Message, ex)
                End If

                Intentos += 1
                If Intentos > 3 Then
                    Throw New Exception(ex.Message, ex)
                End If
                Continue Do

            End Try

            ' Reached only on success; the Catch path either throws or jumps back with Continue
            ' Do.
            Exit Do

        Loop


        Return _Consulta


    End Function

    ''' <summary>
    ''' Async Sub, so callers cannot await it; every error is handled inside.
    ''' </summary>
    Public Async Sub ObtienePartidosJudicialesAsync(Background As Boolean)

        Try

            Dim _Lista As New List(Of partidosjudiciales)
            ' The text is read on the UI thread before Task.Run, because the worker thread must
            ' not touch controls.
            Dim TextoBusqueda As String = teBusqueda.Text.Trim

            If Background Then
                ContenedorAplicacion.IsEnabled = False
                ' The lambda assigns the captured _Lista; the code after Await resumes on the UI
                ' thread, so setting gc is allowed.
                Await Task.Run(Sub() _Lista = ObtienePartidosJudiciales(Background, TextoBusqueda))
            Else
                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen, Nothing, SplashScreenClosingMode.Default)
                DXSplashScreen.SetState("Buscando PartidosJudiciales ...")
                _Lista = ObtienePartidosJudiciales(Background, TextoBusqueda)
            End If

            gc.ItemsSource = _Lista
            Me.DataContext = _Lista

        Catch ex As Exception

            Comun.ErrorNoControladoAp(Me, ex)
            ' The splash is closed before the message box so the box is not hidden behind it.
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")

        Finally

            ' Re-enables the container in both modes, even though only background mode disabled
            ' it.
            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()

        End Try

    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion

        ' A background refresh happens only once the grid already has data, and Refrescar forces a
        ' load either way. For example, Background=True on an empty grid loads nothing, yet
        ' Cargando is still returned.
        If (Background AndAlso gc.ItemsSource IsNot Nothing) Or Refrescar Then
            ObtienePartidosJudicialesAsync(Background)
        End If

        Return tsWPF.Comun.EstadosAplicacion.Cargando

    End Function

    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim _Permisos As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.COLEGIADOS", bdCOASVD.Utilidades.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\Secretaria\ucPartidosJudiciales.xaml.vb")
        ' Delete is always turned off, whatever the permission lookup returned.
        _Permisos.Eliminar = False
        Return _Permisos
    End Function

#End Region

#Region "Procedimientos Privados"

    ''' <summary>
    ''' La celda idpartidojudicial de la grid abre el partido judicial en una pestaña
    ''' </summary>
    Private Sub ucPartidosJudiciales_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar

        Dim _partidojudicial As partidosjudiciales = gc.CurrentItem
        ' The field name is lower-cased, so a column named idPartidoJudicial matches.
        Select Case Celda.Column.FieldName.ToLower

            Case "idpartidojudicial"
                FuncionesDinamicas.AbrirApEnPestaña(New ucPartidoJudicial(_partidojudicial.idPartidoJudicial), OtrosParametros)

        End Select


    End Sub

    Private Sub BtBuscar_Click(sender As Object, e As RoutedEventArgs)

        ObtienePartidosJudicialesAsync(False)

    End Sub

    Private Sub ucPartidosJudiciales_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded


        Me.HabilitarRefresco = True

    End Sub

    Private Sub ucPartidosJudiciales_BotonNuevoPulsado() Handles Me.BotonNuevoPulsado

        ' Passes Nothing where the Enlazar handler passes the selected row's id.
        FuncionesDinamicas.AbrirApEnPestaña(New ucPartidoJudicial(Nothing), OtrosParametros)

    End Sub


#End Region

#Region "Funciones"

#End Region

End Class
