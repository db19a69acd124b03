' Modal picker that shows ColegiadoReducido rows built from the context's Colegiados, sorted by
' ApellidosNombre, and returns the chosen row's id in idColegiado with DialogResult True. The
' context comes from the constructor and is read on Loaded. Enter, double-click on tv and the
' accept button all go through btAceptar_Click, while cancel returns False.
Imports System.Linq
Imports bdCOASVD
Imports DevExpress.Xpf.Core
Imports System.Windows
Imports System.Windows.Input

Public Class dxwColegiados
    Friend idColegiado As Integer
    Friend _bd As COASVDEntities

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        ' With no current row the dialog stays open and idColegiado keeps its previous value.
        If gc.CurrentItem Is Nothing Then Exit Sub
        Dim ColR As ColegiadoReducido = CType(gc.CurrentItem, ColegiadoReducido)

        idColegiado = ColR.idColegiado
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub dxwColegiados_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            Dim l As List(Of ColegiadoReducido) = ColegiadoReducido.ListadoColegiadoReducido(_bd.Colegiados.AsQueryable)
            Dim lOrdenada As List(Of ColegiadoReducido) = l.OrderBy(Function(x) x.ApellidosNombre).ToList


            gc.ItemsSource = lOrdenada

            ' Focus goes to the search box so typing filters the grid at once.
            gc.View.SearchControl.Focus()

        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ' Closes a splash screen left open by the caller, even when loading fails.
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try

    End Sub

    Public Sub New(bd As COASVDEntities)

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        _bd = bd
    End Sub

    Private Sub dxw_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        If e.Key = Key.Enter Then
            ' Marking Enter handled keeps it from reaching the focused control, and the Nothing
            ' arguments are never read by btAceptar_Click.
            e.Handled = True
            btAceptar_Click(Nothing, Nothing)
        End If
    End Sub

    Private Sub tv_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles tv.MouseDoubleClick
        btAceptar_Click(Nothing, Nothing)
    End Sub
End Class
