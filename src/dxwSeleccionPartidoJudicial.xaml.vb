' Modal multi-select dialog for partidosjudiciales. The grid lists the selectable partidos and
' starts with the already-added ones preselected. On accept, every selected row is returned in
' PartidosSeleccionados, sorted by Nombre. Accept can be reached by the button, by pressing Enter
' anywhere in the window, or by double-clicking the tree view, and it will not close the dialog
' while nothing is selected.
Imports System.Data.Entity

Public Class dxwSeleccionPartidoJudicial
    Inherits DevExpress.Xpf.Core.DXWindow

    Friend _bd As bdCOASVD.COASVDEntities
    Private _PartidosSeleccionables As List(Of bdCOASVD.partidosjudiciales)
    Private _PartidosYaAñadidos As List(Of bdCOASVD.partidosjudiciales)
    Friend PartidosSeleccionados As List(Of bdCOASVD.partidosjudiciales)

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        If gc.ElementosSeleccionados IsNot Nothing AndAlso gc.ElementosSeleccionados.Count > 0 Then
            ' The grid's selection order is discarded and the result is sorted alphabetically by
            ' Nombre, so picking B and then A returns A, B.
            PartidosSeleccionados = gc.ElementosSeleccionados.Cast(Of bdCOASVD.partidosjudiciales).OrderBy(Function(x) x.Nombre).ToList()
            Me.DialogResult = True
            Me.Close()
        Else
            DevExpress.Xpf.Core.DXMessageBox.Show("Seleccione antes algún partido judicial", "Atención")
        End If
    End Sub

    Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub dxwPartidos_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            ' ToList hands the grid new lists, so the lists the caller passed in are not the ones
            ' the grid holds.
            gc.ItemsSource = _PartidosSeleccionables.ToList()
            gc.SelectedItems = _PartidosYaAñadidos.ToList()
            gc.View.SearchControl.Focus()
        Catch ex As Exception
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        Finally
            ' Close is called only when a splash screen is active.
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
        End Try
    End Sub

    Sub New(PartidosSeleccionables As List(Of bdCOASVD.partidosjudiciales), PartidosYaAñadidos As List(Of bdCOASVD.partidosjudiciales))
        InitializeComponent()
        _PartidosSeleccionables = PartidosSeleccionables
        _PartidosYaAñadidos = PartidosYaAñadidos
    End Sub

    ''' <summary>
    ''' PreviewKeyDown on the window catches Enter before any child control, including the search
    ''' box, so Enter always attempts to accept.
    ''' </summary>
    Private Sub dxw_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.PreviewKeyDown
        If e.Key = Input.Key.Enter Then
            btAceptar_Click(Nothing, Nothing)
        End If
    End Sub

    Private Sub tv_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles tv.MouseDoubleClick
        btAceptar_Click(Nothing, Nothing)
    End Sub

End Class
