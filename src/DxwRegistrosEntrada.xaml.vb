' Modal picker of entry records. Loading sets a start date one month back and runs a search. Each
' search loads records by date range, pending flag and trimmed text. When an exclusion list was
' given, it keeps only records with no idTramite whose id is not in that list. Accepting, by
' button or double-click, copies the grid selection into RegistrosSeleccionados.
Imports DevExpress.Utils.Serializing
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports System.Windows
Imports System.Windows.Input
Imports tsWPF
Imports bdCOASVD

Public Class dxwRegistrosEntrada
    Private _bd As COASVDEntities
    ''' <summary>
    ''' When Nothing, no exclusion is applied, and records that already have an idTramite are also
    ''' shown.
    ''' </summary>
    Friend _RegistrosYaExistentes As List(Of Integer)
    ''' <summary>
    ''' Set only on a valid accept, sorted ascending by idRegistroEntrada; it stays Nothing after a
    ''' cancel.
    ''' </summary>
    Friend RegistrosSeleccionados As List(Of RegistroEntrada)

    Private Sub dxwAgregar_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        teBusqueda.Focus()
        ' AddMonths clamps to the month's last day, so 31 March gives 28 or 29 February.
        teFechaInicio.EditValue = Today.AddMonths(-1)
        ' Runs the first search right away so the grid opens filled; the handler ignores its
        ' arguments.
        btBuscar_Click(Nothing, Nothing)
    End Sub

    Public Sub New(bd As COASVDEntities, RegistrosYaExistentes As List(Of Integer))
        ' Llamada necesaria por el diseñador.
        InitializeComponent()
        _bd = bd
        _RegistrosYaExistentes = RegistrosYaExistentes
        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
    End Sub

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        ' ItemsSource is still Nothing if no search has succeeded yet.
        If gcRegistroEntrada.ItemsSource Is Nothing OrElse gcRegistroEntrada.ElementosSeleccionados.Count = 0 Then
            DXMessageBox.Show("Seleccione primero los registros a añadir", "Atención")
            Return
        End If

        RegistrosSeleccionados = gcRegistroEntrada.ElementosSeleccionados.Cast(Of RegistroEntrada).OrderBy(Function(x) x.idRegistroEntrada).ToList
        DialogResult = True
        Close()
    End Sub

    Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub

    ''' <summary>
    ''' Double-click goes through the same selection check as the accept button.
    ''' </summary>
    Private Sub gc_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles gcRegistroEntrada.MouseDoubleClick
        btAceptar_Click(Nothing, Nothing)
    End Sub

    Private Sub btBuscar_Click(sender As Object, e As RoutedEventArgs)

        Try
            If Not DXSplashScreen.IsActive Then
                DXSplashScreen.Show(Of SplashScreenJalberen)()
            End If
            DXSplashScreen.SetState("Buscando Registros Entrada ...")
            Dim Lista = New List(Of RegistroEntrada)
            Dim FechaInicio As Date? = Nothing
            Dim FechaFin As Date? = Nothing
            ' An empty date editor leaves that end of the range open.
            If teFechaInicio.EditValue IsNot Nothing Then FechaInicio = teFechaInicio.EditValue
            If teFechaFin.EditValue IsNot Nothing Then FechaFin = teFechaFin.EditValue
            Dim Pendientes = cbPendientes.IsChecked.Value
            Dim TextoBusqueda = teBusqueda.Text.Trim
            If Not DXSplashScreen.IsActive Then
                DXSplashScreen.Show(Of SplashScreenJalberen)()
            End If
            DXSplashScreen.SetState("Buscando Registros de Entrada ...")
            Lista = ucRegistrosEntrada.ObtieneRegistrosEntrada(_bd, False, FechaInicio, FechaFin, Pendientes, TextoBusqueda)

            If _RegistrosYaExistentes IsNot Nothing Then
                ' With existing ids {5, 7}, records 5, 6 and 7 with no idTramite give only 6.
                Lista = Lista.Where(Function(x) x.idTramite Is Nothing AndAlso Not _RegistrosYaExistentes.Contains(x.idRegistroEntrada)).ToList
            End If

            gcRegistroEntrada.ItemsSource = Lista

            DXSplashScreen.Close()
        Catch ex As Exception
            ' The splash is closed on failure too, so it never stays over the error message.
            If DXSplashScreen.IsActive Then
                DXSplashScreen.Close()
            End If
            DXMessageBox.Show("Error al buscar los registros de entrada: " & ex.Message, "Error")
        End Try
    End Sub
End Class
