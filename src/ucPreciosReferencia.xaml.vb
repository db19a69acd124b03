' Lists the reference prices marked as groups in a grid, filtered by a date range and free text,
' and opens a detail editor for a chosen or new price. ObtieneBD creates the context kept in bd,
' which ObtienePermisos and ObtienePrecios then query. The search button, and EstableceDCPrincipal
' when refreshing, call ObtienePreciosAsync. It reads the filter editors, runs ObtienePrecios on a
' worker task or on the UI thread behind a splash screen, and binds the list to the grid and
' DataContext.
Imports System.Windows
Imports System.Linq.Dynamic

Public Class ucPreciosReferencia
    Public Sub New()
        InitializeComponent()
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "preciosreferencia"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Precios de Referencia"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "preciosreferencia"
        End Get
    End Property
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Precios de Referencia"
    End Sub

    Public Overrides Sub Cargado()
        HabilitarRefresco = True
        ' The default range starts on January 1 of the current year and has no end.
        teFechaInicio.EditValue = New DateTime(Today.Year, 1, 1)
        teFechaFin.EditValue = Nothing
    End Sub

    Private bd As bdCOASVD.COASVDEntities
    ''' <summary>
    ''' These are the fields the free-text search expression is built over.
    ''' </summary>
    Private _CamposBusquedaAlfabeticos As String() = {"Descripcion"}

    ''' <summary>
    ''' In background mode a failure is retried: the fourth consecutive failure makes intentos 4,
    ''' which exceeds 3, so the error is thrown after four attempts. In foreground mode the first
    ''' failure is rethrown, wrapped.
    ''' </summary>
    Public Function ObtienePrecios(BackGround As Boolean, FechaInicio As Date?, FechaFin As Date?, TextoBusqueda As String) As List(Of bdCOASVD.preciosreferencia)

        Dim res As List(Of bdCOASVD.preciosreferencia) = Nothing
        Dim intentos = 0

        While True
            Try

                Dim bdPrecios = From x In bd.preciosreferencia
                                    Where x.EsGrupo

                If TextoBusqueda <> "" Then
                    ' This one-element array is passed as the parameter list of the dynamic Where,
                    ' and its element stays Nothing.
                    Dim Parametros(0) As Object
                    Dim expresionBusqueda = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, Nothing, _CamposBusquedaAlfabeticos, Nothing, Nothing, "and")
                    bdPrecios = bdPrecios.Where(expresionBusqueda, Parametros)
                End If


                If FechaInicio.HasValue Then
                    bdPrecios = bdPrecios.Where(Function(x) x.FechaInicio >= FechaInicio)
                End If

                If FechaFin.HasValue Then
                    ' Once an end filter is set, records with no FechaFin are excluded.
                    bdPrecios = bdPrecios.Where(Function(x) x.FechaFin.HasValue AndAlso x.FechaFin <= FechaFin)
                End If

                ' ToList executes the query here, so database errors are raised inside the Try.
                ' The highest Codigo comes first.
                res = bdPrecios.OrderByDescending(Function(x) x.Codigo).ToList
            Catch ex As Exception
                If Not BackGround Then Throw New Exception(ex.Message, ex)
                intentos += 1
                If intentos > 3 Then Throw New Exception(ex.Message, ex)
                ' This jumps past Exit While to the loop end and starts another attempt. Only a
                ' successful pass reaches Exit While.
                GoTo siguiente
            End Try

            Exit While
siguiente:
        End While

        Return res

    End Function


    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        ' A background refresh reloads only once the grid already has data, while Refrescar always
        ' reloads. The state is EnConsulta either way.
        If (Background AndAlso gc.ItemsSource IsNot Nothing) Or Refrescar Then ObtienePreciosAsync(Background)
        Return tsWPF.Comun.EstadosAplicacion.EnConsulta

    End Function

    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim p = bdCOASVD.permisos.ObtienePermisos(bd, "AP.ADMINISTRADOR", bdCOASVD.Utilidades.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\Visado\ucPreciosReferencia.xaml.vb")
        ' Deletion is disabled whatever the permission lookup returns.
        p.Eliminar = False
        Return p
    End Function

    ''' <summary>
    ''' Only the Codigo column reacts, opening the editor for the current row's idPrecio.
    ''' </summary>
    Private Sub ucpreciosreferencia_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        Dim unidadbase = DirectCast(gc.CurrentItem, bdCOASVD.preciosreferencia)
        Dim columna = Celda.Column.FieldName.ToLower
        Select Case columna
            Case "codigo"
                Dim ap As New ucPrecioReferencia(unidadbase.idPrecio)
                AbrirApEnPestaña(ap, OtrosParametros)
        End Select


    End Sub

    Private Sub BtBuscar_Click(sender As Object, e As RoutedEventArgs)
        ObtienePreciosAsync(False)
    End Sub

    Private Sub ucpreciosreferencia_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        HabilitarRefresco = True
    End Sub

    Private Sub ap_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion


    End Sub

    Private Sub ucpreciosreferencia_BotonNuevoPulsado() Handles Me.BotonNuevoPulsado

        ' Passing Nothing as the id opens the editor for a new record.
        Dim ap As New ucPrecioReferencia(Nothing)
        AbrirApEnPestaña(ap, OtrosParametros)

    End Sub

    ''' <summary>
    ''' As an Async Sub it cannot be awaited by callers, so every error is handled here.
    ''' </summary>
    Public Async Sub ObtienePreciosAsync(Background As Boolean)

        Try
            Dim Precios As List(Of bdCOASVD.preciosreferencia) = New List(Of bdCOASVD.preciosreferencia)

            Dim FechaInicio As Date? = Nothing
            Dim FechaFin As Date? = Nothing

            If teFechaInicio.EditValue IsNot Nothing Then FechaInicio = teFechaInicio.EditValue
            If teFechaFin.EditValue IsNot Nothing Then
                FechaFin = teFechaFin.EditValue
                ' The end date is moved to 23:59:59 so records ending any time that day pass the
                ' <= filter; 31 March becomes 31 March 23:59:59.
                FechaFin = New Date(FechaFin.Value.Year, FechaFin.Value.Month, FechaFin.Value.Day, 23, 59, 59)
            End If
            Dim Busqueda = teBusqueda.Text.Trim

            If Background Then
                ' The container stays disabled while the worker task runs, and Finally re-enables
                ' it in both modes.
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub() Precios = ObtienePrecios(Background, FechaInicio, FechaFin, Busqueda))
            Else
                If Not DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)()
                DevExpress.Xpf.Core.DXSplashScreen.SetState("Buscando Precios Referencia ...")
                Precios = ObtienePrecios(Background, FechaInicio, FechaFin, Busqueda)
            End If

            gc.ItemsSource = Precios
            DataContext = Precios

        Catch ex As Exception
            ErrorNoControladoAp(Me, ex)
            ' The splash is closed before the message box so it does not cover the error.
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        Finally
            ContenedorAplicacion.IsEnabled = True
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
        End Try


    End Sub


End Class
