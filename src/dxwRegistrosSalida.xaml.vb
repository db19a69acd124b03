' Shows a searchable grid of exit registrations so the caller can pick several to add. The search
' runs once automatically on load, with the start date one month back, and again whenever the
' search button is pressed. Each search asks ucRegistrosSalida.ObtieneRegistrosSalida for rows
' matching the optional date range and trimmed text. When a list of existing ids was passed in, it
' also drops rows that have an idTramite or whose id is already in that list. On accept, the
' caller reads RegistrosSeleccionados once DialogResult is True.
Imports System.Windows
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports tsWPF
Imports bdCOASVD.Utilidades

Public Class dxwRegistrosSalida
    Private _bd As bdCOASVD.COASVDEntities
    ''' <summary>
    ''' Ids to leave out of the results; when Nothing, the search applies neither this filter nor
    ''' the idTramite filter.
    ''' </summary>
    Friend _RegistrosYaExistentes As List(Of Integer)
    ''' <summary>
    ''' Stays Nothing unless the dialog is accepted with at least one row selected.
    ''' </summary>
    Friend RegistrosSeleccionados As List(Of bdCOASVD.RegistroSalida)

    Public Sub New(bd As bdCOASVD.COASVDEntities, RegistrosYaExistentes As List(Of Integer))
        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().


        _bd = bd
        _RegistrosYaExistentes = RegistrosYaExistentes
    End Sub

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        ' ItemsSource is still Nothing if the search failed before binding, so accepting then only
        ' shows the warning.
        If gcRegistrosSalida.ItemsSource Is Nothing OrElse gcRegistrosSalida.ElementosSeleccionados.Count = 0 Then
            DXMessageBox.Show("Seleccione primero los registros a añadir", "Atención")
        Else
            ' Selected ids 7 and 3 come back as 3, 7, whatever order they were picked in.
            RegistrosSeleccionados = gcRegistrosSalida.ElementosSeleccionados.Cast(Of bdCOASVD.RegistroSalida).OrderBy(Function(x) x.idRegistroSalida).ToList
            DialogResult = True
            Close()
        End If
    End Sub


    Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub

    Private Sub gc_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles gcRegistrosSalida.MouseDoubleClick
        ' Double-click goes through the same path as accepting, so an empty selection warns
        ' instead of closing.
        btAceptar_Click(Nothing, Nothing)
    End Sub

    Private Sub btBuscar_Click(sender As Object, e As RoutedEventArgs)
        Try
            If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)
            DXSplashScreen.SetState("Buscando Registros Salida ...")

            Dim _Registros As New List(Of bdCOASVD.RegistroSalida)

            Dim FechaInicio As Date? = Nothing
            Dim FechaFin As Date? = Nothing
            ' An empty date editor leaves that bound as Nothing.
            If teFechaInicio.EditValue IsNot Nothing Then
                FechaInicio = teFechaInicio.EditValue
            End If
            If teFechaFin.EditValue IsNot Nothing Then
                FechaFin = teFechaFin.EditValue
            End If
            Dim Busqueda As String = teBusqueda.Text.Trim

            If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)
            DXSplashScreen.SetState("Buscando Registros de Salida ...")


            _Registros = ucRegistrosSalida.ObtieneRegistrosSalida(_bd, False, False, False, FechaInicio, FechaFin, Busqueda)


            If _RegistrosYaExistentes IsNot Nothing Then
                ' With existing ids {3}, rows 3, 5 (idTramite set) and 8 reduce to just 8.
                _Registros = _Registros.Where(Function(x) Not x.idTramite.HasValue AndAlso Not _RegistrosYaExistentes.Contains(x.idRegistroSalida)).ToList
            End If


            gcRegistrosSalida.ItemsSource = _Registros

            DXSplashScreen.Close()
        Catch ex As Exception
            ' On failure the grid keeps whatever the previous search bound.
            ErrorNoControlado("dxwRegistroSalida", ex)
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message)
        End Try

    End Sub

    Private Sub dxwAgregar_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        teBusqueda.Focus()
        ' Only the start date gets a default; the end date stays empty, so the first search has no
        ' upper bound.
        teFechaInicio.EditValue = Today.AddMonths(-1)
        btBuscar_Click(Nothing, Nothing)
    End Sub
End Class
