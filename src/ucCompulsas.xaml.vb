' Lists "compulsas" records in a grid, filtered by a creation-date range and an optional free-text
' search. Cargado sets up the columns and default dates, EstableceDCPrincipal triggers reloads and
' fills the actions combo, and ObtieneCompulsasAsync reads the filters and runs ObtieneCompulsas
' either on a background task or behind a splash screen. The shared context bd is created in
' ObtieneBD, and the query, permissions and document viewing all depend on it. Grid links and
' actions open documents or a detail tab through ucCompulsa.
Imports System.Linq.Dynamic
Imports System.Windows
Imports bdCOASVD

Public Class ucCompulsas
    Inherits tsWPF.tsUserControl

    ''' <summary>
    ''' Entity context shared by every query and document call; it is assigned only in ObtieneBD, so
    ''' it stays Nothing until that has run.
    ''' </summary>
    Private bd As COASVDEntities

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "compulsas"
        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Compulsa"
        End Get
    End Property
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "compulsas"
        End Get
    End Property
    ''' <summary>
    ''' Field paths fed to the dynamic search expression; dotted names reach into the related
    ''' Colegiados record.
    ''' </summary>
    Dim _CamposBusquedaAlfabeticos() As String = {"Observaciones", "Colegiados.Apellidos", "Colegiados.Nombre", "Colegiados.NumeroColegiado"}
    ''' <summary>
    ''' Empty, so no numeric field takes part in the text search.
    ''' </summary>
    Dim _CamposBusquedaNumericos() As String = {}

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Compulsas"
    End Sub

    Public Overrides Sub Cargado()

        tsWPF.modExtensiones.AgregaTodosCampos(gc, GetType(compulsas), False, True)

        Me.HabilitarRefresco = True
        ' Default window is one month back to today; for example, 15 March gives 15 February to 15
        ' March.
        teFechaInicio.EditValue = Today.AddMonths(-1)
        teFechaFin.EditValue = Today

    End Sub

    ''' <summary>
    ''' Async Sub, so callers cannot await it and every error is handled here. Filter values are
    ''' read from the controls before any Task.Run, while still on the UI thread.
    ''' </summary>
    Async Sub ObtieneCompulsasAsync(Background As Boolean)
        Try
            Dim FechaInicio As Date? = Nothing
            Dim FechaFin As Date? = Nothing
            Dim Datos As New List(Of compulsas)
            If teFechaInicio.EditValue IsNot Nothing Then FechaInicio = CDate(teFechaInicio.EditValue)
            If teFechaFin.EditValue IsNot Nothing Then
                FechaFin = CDate(teFechaFin.EditValue)
                ' Moves the end to 23:59:59 so records from the whole last day pass the <= filter;
                ' for example, 10 May becomes 10 May 23:59:59.
                FechaFin = New Date(FechaFin.Value.Year, FechaFin.Value.Month, FechaFin.Value.Day, 23, 59, 59)
            End If
            Dim TextoBusqueda As String = teBusqueda.Text.Trim
            ' Only the background path disables the container; Finally re-enables it in both
            ' modes.
            If Background Then Me.ContenedorAplicacion.IsEnabled = False
            If Background Then
                ' The lambda writes the captured Datos; after the Await, execution returns to the
                ' UI context before the grid is assigned.
                Await Task.Run(Sub() Datos = ObtieneCompulsas(Background, FechaInicio, FechaFin, TextoBusqueda))
            Else
                ' Foreground path: the query runs on the UI thread under a splash that is shown
                ' only if none is already open.
                If Not DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation.CenterScreen, Nothing, DevExpress.Xpf.Core.SplashScreenClosingMode.Default)
                DevExpress.Xpf.Core.DXSplashScreen.SetState("Buscando Compulsas ...")
                Datos = ObtieneCompulsas(Background, FechaInicio, FechaFin, TextoBusqueda)
            End If

            gc.ItemsSource = Datos
            Me.DataContext = Datos
        Catch ex As Exception
            ErrorNoControladoAp(Me, ex)
            ' Closes the splash before the error box appears; Finally closes it again only if it
            ' is still active.
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        Finally
            Me.ContenedorAplicacion.IsEnabled = True
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
        End Try


    End Sub

    ''' <summary>
    ''' Loops until a list is loaded. In the foreground any failure is rethrown at once. In the
    ''' background, failures 1 to 3 are retried and the fourth throws, because Tentativas 4 &gt; 3,
    ''' so there are at most four attempts.
    ''' </summary>
    Function ObtieneCompulsas(BackGround As Boolean, FechaInicio As Date?, FechaFin As Date?, TextoBusqueda As String) As List(Of compulsas)
        Dim Tentativas As Integer = 0
        Dim Datos As List(Of compulsas) = Nothing
        While Datos Is Nothing
            Try
                Dim res As IQueryable(Of compulsas) = Nothing
                If TextoBusqueda <> "" Then
                    ' One-element parameter array, holding Nothing, passed to the Dynamic LINQ
                    ' Where.
                    Dim param(0) As Object
                    ' Builds a text predicate over the field lists, with terms combined using
                    ' "and".
                    Dim exp As String = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, _CamposBusquedaNumericos, _CamposBusquedaAlfabeticos, Nothing, Nothing, "and")
                    res = bd.compulsas.Where(exp, param)
                Else
                    res = bd.compulsas.AsQueryable
                End If
                If FechaInicio IsNot Nothing Then res = res.Where(Function(x) x.FechaCreacion >= FechaInicio)
                If FechaFin IsNot Nothing Then res = res.Where(Function(x) x.FechaCreacion <= FechaFin)
                ' Newest first; equal creation times are ordered by descending idCompulsa so the
                ' row order is deterministic.
                Datos = res.OrderByDescending(Function(x) x.FechaCreacion).ThenByDescending(Function(x) x.idCompulsa).ToList()

            Catch ex As Exception
                If Not BackGround Then
                    Throw New Exception(ex.Message, ex)
                Else
                    Tentativas += 1
                    If Tentativas > 3 Then Throw New Exception(ex.Message, ex)
                End If
            End Try
        End While
        Return Datos
    End Function

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        ' Reloads on a background refresh only once the grid already holds data, or whenever
        ' Refrescar is set; otherwise the first load comes from the search button.
        If (Background AndAlso (gc.ItemsSource IsNot Nothing)) Or Refrescar Then ObtieneCompulsasAsync(Background)
        ' The action list is built only once, while the combo is empty, and its first entry (id 3)
        ' is preselected.
        If ContenedorAplicacion.cbAcciones.ItemsSource Is Nothing Then
            Dim listaacc As New List(Of tsWPF.Accion)
            Dim a As New tsWPF.Accion
            a.idAccion = 3
            a.Descripcion = "VISUALIZA DOCUMENTO COMPULSADO"
            listaacc.Add(a)
            Dim a2 As New tsWPF.Accion
            a2.idAccion = 2
            a2.Descripcion = "VISUALIZA DOCUMENTO ORIGINAL"
            listaacc.Add(a2)

            ContenedorAplicacion.cbAcciones.ItemsSource = listaacc
            If listaacc.Count > 0 Then ContenedorAplicacion.beAcciones.EditValue = listaacc.First.idAccion
        End If

        Return tsWPF.Comun.EstadosAplicacion.Normal
    End Function

    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim p As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.COMPULSAS", bdCOASVD.Utilidades.idUsuario)
        ' Deleting is disabled here regardless of the stored permissions.
        p.Eliminar = False
        Return p
    End Function

    ''' <summary>
    ''' Link cells are dispatched by their lower-cased field name: True shows the original document,
    ''' False the certified one, and the id cell opens the record in a tab.
    ''' </summary>
    Private Sub ucCompulsas_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        Dim item As compulsas = CType(gc.CurrentItem, compulsas)
        Select Case Celda.Column.FieldName.ToLower
            Case "verdocumentooriginal"
                ucCompulsa.VisualizaDocumento(bd, item, True)
            Case "verdocumentocompulsado"
                ucCompulsa.VisualizaDocumento(bd, item, False)
            Case "idcompulsa"
                FuncionesDinamicas.AbrirApEnPestaña(New ucCompulsa(item.idCompulsa), OtrosParametros)
        End Select

    End Sub

    Private Sub BtBuscar_Click(sender As Object, e As RoutedEventArgs)
        ObtieneCompulsasAsync(False)
    End Sub

    Private Sub ucCompulsas_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.HabilitarRefresco = True
    End Sub

    Private Sub ap_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByVal idAccion As Integer) Handles Me.EjecutarAccion
        Try
            Select Case idAccion
                ' Ids 1 and 3 both show the certified document and 2 the original, though the
                ' combo offers only 2 and 3.
                Case 1, 3
                    Dim s As compulsas = CType(gc.CurrentItem, compulsas)
                    If s IsNot Nothing Then
                        ucCompulsa.VisualizaDocumento(bd, s, False)
                    End If

                Case 2
                    Dim s As compulsas = CType(gc.CurrentItem, compulsas)
                    If s IsNot Nothing Then
                        ucCompulsa.VisualizaDocumento(bd, s, True)
                    End If
            End Select
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
        Catch ex As Exception
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        End Try

    End Sub

    Private Sub ucCompulsas_BotonNuevoPulsado() Handles Me.BotonNuevoPulsado
        ' Passing Nothing opens the detail control for a new record.
        FuncionesDinamicas.AbrirApEnPestaña(New ucCompulsa(Nothing), OtrosParametros)
    End Sub
End Class
