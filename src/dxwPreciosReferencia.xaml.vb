' Dialog for picking one reference price from a grouped grid. The constructor keeps the full list
' and a subset limited to the current price year. On load the grid shows that subset, and the
' check box switches between the full list and the subset. The Accept button, the Enter key and a
' double-click all run btAceptar_Click. It turns down group rows, otherwise stores the chosen
' idPrecio and closes with DialogResult True.
Imports System.Windows
Imports System.Windows.Input
Imports bdCOASVD
Imports DevExpress.Xpf.Core
Imports tsWPF
Public Class dxwPreciosReferencia
    ''' <summary>
    ''' Set only when a non-group row is accepted, so callers should read it only after DialogResult
    ''' is True.
    ''' </summary>
    Friend idPrecio As Integer
    Private _Lprecios As List(Of preciosreferencia)
    Private _LpreciosActuales As List(Of preciosreferencia)

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        If gc.CurrentItem IsNot Nothing Then
            Dim pr As preciosreferencia = CType(gc.CurrentItem, preciosreferencia)
            ' Group rows carry no selectable price, so the dialog stays open after the warning.
            If pr.EsGrupo Then
                DXMessageBox.Show("Seleccione un precio final, no un grupo de precios", "Atención")
            Else
                idPrecio = pr.idPrecio
                DialogResult = True
                Close()
            End If
        End If
    End Sub

    Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub

    Private Sub dxwPrecios_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            gc.ItemsSource = _LpreciosActuales
            gc.ExpandAllGroups()
            gc.View.SearchControl.Focus()
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ' Runs in Finally so a splash screen still open is closed even if binding or focusing
            ' fails.
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
        End Try
    End Sub

    Public Sub New(lprecios As List(Of preciosreferencia))

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        _Lprecios = lprecios

        ' Only rows whose AnnoPrecio equals preciosreferencia.AñoPrecioActual show at first; the
        ' other years appear only with full search checked.
        Me._LpreciosActuales = lprecios.Where(Function(x) x.AnnoPrecio = preciosreferencia.AñoPrecioActual).ToList

    End Sub
    ''' <summary>
    ''' Evento que significa que se ha pulsado en 'Enter'
    ''' </summary>
    Private Sub dxw_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        If (e.Key = Key.Enter) Then
            ' Passes Nothing for sender and args, which btAceptar_Click does not read.
            btAceptar_Click(Nothing, Nothing)
        End If
    End Sub

    Private Sub tv_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles tvPrecios.MouseDoubleClick
        btAceptar_Click(Nothing, Nothing)
    End Sub

    Private Sub cbBusquedacompleta_Cambiado(sender As Object, e As RoutedEventArgs)
        If cbBusquedacompleta.IsChecked Then 'Maneja la logica del checkedit
            ' After each swap of source the groups are expanded again so rows show as they do at
            ' load.
            gc.ItemsSource = _Lprecios
            gc.ExpandAllGroups()
        Else
            gc.ItemsSource = _LpreciosActuales
            gc.ExpandAllGroups()
        End If

    End Sub
End Class
