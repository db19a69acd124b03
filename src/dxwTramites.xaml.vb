' A search dialog that lists trámites for the current Utilidades.idPersona and returns the one the
' user picks. The constructor receives the COASVDEntities context and keeps it for every search.
' Loaded sets default filters: a start date one month back and every state selected. It then runs
' the search at once. btBuscar_Click turns the date, state, unviewed and text filters into
' arguments for tramites.ObtieneTramites and binds the result to the grid. Accepting requires a
' current row and stores it in Tramite.
Imports System.Data.Entity
Imports System.Data.SqlClient
Imports System.Windows
Imports bdCOASVD
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports tsl5
Imports tsWPF

Public Class dxwTramites
    Private _bd As COASVDEntities
    Friend Tramite As bdCOASVD.tramites

    Private Sub dxwAgregar_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        teBusqueda.Focus()
        ' For example, opening on 15 March gives 15 February as the start date.
        teFechaInicio.EditValue = Today.AddMonths(-1)
        ' rellena el desplegable de estados
        Dim ids = DescripcionValor.EnumADescripcionValor(GetType(tramites.EstadoTramiteEnum), Nothing).ToList
        cbEstados.ItemsSource = ids
        ' Selects every state by default, as a List(Of Object), which is the shape btBuscar_Click
        ' casts EditValue back to.
        cbEstados.EditValue = ids.Select(Function(x) CObj(x.Valor)).ToList
        btBuscar_Click(Nothing, Nothing)
    End Sub
    Public Sub New(ByVal bd As COASVDEntities)
        ' Llamada necesaria para el diseñador.
        InitializeComponent()
        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        _bd = bd
    End Sub

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        ' Blocks accepting until a search has filled the grid and a row is current.
        If gcTramites.ItemsSource Is Nothing OrElse gcTramites.CurrentItem Is Nothing Then
            DXMessageBox.Show("Seleccione primero un trámite", "Atención")
        Else
            Tramite = gcTramites.CurrentItem
            DialogResult = True
            Close()
        End If
    End Sub

    Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub

    Private Sub gc_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)
        btAceptar_Click(Nothing, Nothing)
    End Sub

    Private Sub btBuscar_Click(sender As Object, e As RoutedEventArgs) Handles btBuscar.Click
        Try
            Dim fi As DateTime?
            Dim ff As DateTime?
            Dim ids As List(Of Integer)
            Dim filtro As String
            fi = Nothing
            ff = Nothing
            If teFechaInicio.EditValue IsNot Nothing Then
                fi = teFechaInicio.EditValue
            End If
            If teFechaFin.EditValue IsNot Nothing Then
                ff = teFechaFin.EditValue
                ' The end date is sent as the following day, so 10 May is passed as 11 May.
                ff = ff.Value.AddDays(1)
            End If
            Dim nov = cbNoVisualizados.IsChecked.Value
            ' Having no state selected sends an empty id list rather than Nothing.
            If cbEstados.EditValue Is Nothing Then
                ids = New List(Of Integer)
            Else
                Dim colusuarios As List(Of Object) = TryCast(cbEstados.EditValue, List(Of Object))
                ids = colusuarios.Select(Function(x) CInt(x)).ToList
            End If
            filtro = teBusqueda.Text.Trim
            ' Shows the splash only if none is already active, so a repeated search does not open
            ' a second one.
            If Not DXSplashScreen.IsActive Then
                DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
                DXSplashScreen.SetState("Buscando Trámites ...")
            End If

            Dim tra = bdCOASVD.tramites.ObtieneTramites(bdCOASVD.Utilidades.idPersona, _bd, False, fi, ff, ids, nov, filtro, Nothing)
            gcTramites.ItemsSource = tra
            DXSplashScreen.Close()
        Catch ex As Exception
            ' The splash screen is closed and the error is shown.
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub
End Class
