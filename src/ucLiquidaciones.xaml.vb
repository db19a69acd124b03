' Lists settlement records in a grid and opens one settlement in its own tab, either blank or for
' the clicked row. ObtieneLiquidacionesAsync reads the filter controls (search text, date range,
' pending-only check), passes them to ObtieneLiquidaciones to query the context in bd, and binds
' the result to both the grid and the DataContext. ObtieneBD assigns bd, and the queries and
' permission lookups all depend on it. EstableceDCPrincipal triggers refreshes and fills the
' container's shared actions combo once.
Imports tsWPF
Imports tsWPF.Utilidades
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Core
Imports bdCOASVD
Imports bdCOASVD.Utilidades
Imports System.Data.Entity
Imports System.Linq.Dynamic
Imports System.Windows

Public Class ucLiquidaciones
    Inherits tsUserControl

    ''' <summary>
    ''' Context created by ObtieneBD and reused by the query, both permission lookups and every
    ''' refresh.
    ''' </summary>
    Dim bd As COASVDEntities
    ''' <summary>
    ''' Field lists handed to GeneraExpresionBusqueda when search text is entered.
    ''' </summary>
    Private _CamposBusquedaAlfabeticos() As String = {"", ""}
    Private _CamposBusquedaNumericos() As String = {""}
    Public Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()
    End Sub
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            idRegistroAplicacionActual = "Liquidaciones"
        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            DescripcionRegistro = "Liquidaciones"
        End Get
    End Property
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            NombreTablaBase = "liquidaciones"
        End Get
    End Property


    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Liquidaciones"
    End Sub


    ''' <summary>
    ''' Adds a grid column for the properties of the liquidaciones type, then lets the host refresh
    ''' the list.
    ''' </summary>
    Public Overrides Sub Cargado()

        Dim t As Type = GetType(liquidaciones)
        gc.AgregaTodosCampos(t, False, True)
        HabilitarRefresco = True

    End Sub

    ''' <summary>
    ''' Each filter composes onto the same IQueryable, so the database runs a single query when
    ''' ToList is called. Rows come newest first, with a higher id first among rows sharing a date.
    ''' A foreground failure is rethrown at once. In background mode, failures 1 to 3 are printed to
    ''' the debug output and the whole query is retried, and the fourth failure is rethrown, so
    ''' there are at most four attempts.
    ''' </summary>
    Public Function ObtieneLiquidaciones(BackGround As Boolean, SoloPendientes As Boolean, FechaInicio As Date?, FechaFin As Date?, TextoBusqueda As String) As List(Of liquidaciones)
        Dim Reintentos As Integer = 0
        ObtieneLiquidaciones = Nothing
        Do While (True)
            Try
                Dim q As IQueryable(Of liquidaciones) = Nothing
                ' The caller trims the text, so text of only spaces takes the unfiltered branch.
                ' Otherwise a Dynamic LINQ string expression is built, with ArgsBusquedas as its
                ' parameter array.
                If TextoBusqueda <> "" Then
                    Dim ArgsBusquedas(0) As Object
                    Dim expresion As String = GeneraExpresionBusqueda(TextoBusqueda, _CamposBusquedaNumericos, _CamposBusquedaAlfabeticos, Nothing, Nothing, "and")
                    q = bd.liquidaciones.Where(expresion, ArgsBusquedas)
                Else
                    q = From a In bd.liquidaciones
                End If

                If SoloPendientes Then
                    ' Pending means not yet posted: the row has neither an entry id nor a posting
                    ' date.
                    q = From a In q Where a.idAsiento Is Nothing And a.FechaContabilizacion Is Nothing

                End If
                ' Both date bounds are inclusive, and either one may be left open.
                If FechaInicio IsNot Nothing Then
                    Dim fi As Date = FechaInicio.Value
                    q = From a In q Where a.FechaLiquidacion >= fi
                End If
                If FechaFin IsNot Nothing Then
                    Dim ff As Date = FechaFin.Value
                    q = From a In q Where a.FechaLiquidacion <= ff
                End If

                q = From a In q Order By a.FechaLiquidacion Descending, a.idLiquidacion Descending
                ObtieneLiquidaciones = q.ToList
                Exit Do

            Catch ex As Exception
                Reintentos += 1
                If BackGround = False Then
                    Throw New Exception(ex.Message, ex)
                Else
                    If Reintentos > 3 Then
                        Throw New Exception(ex.Message, ex)
                    End If
                    Debug.Print("contabilidad/ucliquidaciones.xaml.vb BACKGROUND Error al refrescar:" + ex.Message)
                End If
            End Try
        Loop
    End Function

    Private Sub ucLiquidaciones_BotonNuevoPulsado() Handles Me.BotonNuevoPulsado
        ' Nothing as the id opens a blank settlement.
        AbrirApEnPestaña(New ucLiquidacion(Nothing), OtrosParametros)

    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion

        ' A background call refreshes only once the grid already has rows, so the first background
        ' call loads nothing. An explicit Refrescar always refreshes.
        If (Background AndAlso gc.ItemsSource IsNot Nothing) Or Refrescar Then ObtieneLiquidacionesAsync(bd, Background)

        'estos acciones pertenecerian al control/Page que muestra las filas del grid .Ahora el control Menu tiene un control que muestra estas Acciones
        If ContenedorAplicacion.cbAcciones.ItemsSource Is Nothing Then
            ' Runs only while the combo has no source, so the list is built once. Consultar
            ' permission under "AP.ADMINISTRATIVOS" adds two actions and preselects the first.
            ' Without it, an empty list is set and nothing is selected.
            Dim l As New List(Of Accion)
            Dim p As tsWPF.Permisos
            p = bdCOASVD.permisos.ObtienePermisos(bd, "AP.ADMINISTRATIVOS", bdCOASVD.Utilidades.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\Contabilidad\ucLiquidaciones.xaml.vb")
            If p.Consultar Then
                l.Add(New Accion With {.idAccion = 1, .Descripcion = "ACCIÓN 1"})
                l.Add(New Accion With {.idAccion = 2, .Descripcion = "ACCIÓN 2"})
            End If
            ContenedorAplicacion.cbAcciones.ItemsSource = l
            If l.Count > 0 Then ContenedorAplicacion.beAcciones.EditValue = l.First.idAccion
        End If
        ' Every path reports no changes.
        Return Comun.EstadosAplicacion.sinCambios
    End Function

    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Uses a different permission key from the actions list and needs bd to be set already.
        ObtienePermisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.CONTABILIDAD", bdCOASVD.Utilidades.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\Contabilidad\ucLiquidaciones.xaml.vb")
    End Function

    Private Sub ucLiquidaciones_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar

        Dim idRegistro As Integer

        ' The grid's current row gives the id of the existing settlement to open.
        idRegistro = CType(gc.CurrentItem, liquidaciones).idLiquidacion

        AbrirApEnPestaña(New ucLiquidacion(idRegistro), OtrosParametros)

    End Sub


    Private Sub BtBuscar_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btBuscar.Click
        ' Foreground search: the query runs on the UI thread behind the splash screen, and errors
        ' are rethrown without retry.
        ObtieneLiquidacionesAsync(bd, False)
    End Sub

    Private Sub ucLiquidaciones_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        teBusqueda.SelectAll()
        HabilitarRefresco = True ' Como primera vez no influye
    End Sub

    ''' <summary>
    ''' The control values are read before any Await, while still on the UI thread. In background
    ''' mode the query runs on a worker via Task.Run, and the code after Await resumes on the UI
    ''' thread to bind the grid. Any error is shown in a message box, and Finally re-enables the
    ''' container and closes the splash on both paths.
    ''' </summary>
    Async Sub ObtieneLiquidacionesAsync(bd As COASVDEntities, Background As Boolean)

        Try
            Dim l As New List(Of liquidaciones)
            Dim FechaInicio As Date? = Nothing
            Dim FechaFin As Date? = Nothing
            Dim SoloPendientes As Boolean
            Dim TextoBusqueda As String

            If teFechaInicio.EditValue IsNot Nothing Then FechaInicio = teFechaInicio.EditValue
            If teFechaFin.EditValue IsNot Nothing Then FechaFin = teFechaFin.EditValue
            SoloPendientes = cbPendientesCont.IsChecked
            TextoBusqueda = teBusqueda.Text.Trim

            If Background = True Then
                ' Blocks user input while the worker query runs; Finally undoes this even on
                ' failure.
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub()
                                   l = ObtieneLiquidaciones(Background, SoloPendientes, FechaInicio, FechaFin, TextoBusqueda)
                               End Sub)
            Else
                ' Shows the splash only if none is already open, so nested searches reuse it.
                If DXSplashScreen.IsActive = False Then DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen, Nothing, SplashScreenClosingMode.Default)
                DXSplashScreen.SetState("Buscando Liquidaciones ...")
                l = ObtieneLiquidaciones(Background, SoloPendientes, FechaInicio, FechaFin, TextoBusqueda)
            End If

            gc.ItemsSource = l
            DataContext = l
        Catch ex As Exception
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try
    End Sub

End Class
