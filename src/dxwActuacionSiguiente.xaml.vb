' Modal picker: the caller passes a list of tiposactuacionestramites to the constructor, the grid
' gc shows it once the window has loaded, and the chosen row is read from actsig after the dialog
' returns True. Accepting, by button or double-click, copies the grid's current row into actsig,
' while cancelling sets DialogResult False and leaves actsig as it was.
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Ink
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports bdCOASVD
Imports tsWPF
Public Class dxwActuacionSiguiente
    Inherits DXWindow
    Public actsig As tiposactuacionestramites
    Dim _lta As List(Of tiposactuacionestramites)

    Private Sub dxwAgregar_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            gc.ItemsSource = _lta
            gc.View.SearchControl.Focus()
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            Try
                DXSplashScreen.Close()
            Catch

            End Try
        End Try
    End Sub

    Sub New(lta As List(Of tiposactuacionestramites))
        ' esta llamada es exigida por el diseñador.
        InitializeComponent()
        _lta = lta
        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
    End Sub

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        ' Nothing when the grid has no current row, as with an empty list.
        actsig = gc.CurrentItem
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub gc_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        btAceptar_Click(Nothing, Nothing)
    End Sub
End Class
