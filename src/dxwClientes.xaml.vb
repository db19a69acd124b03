' Dialog for picking one client from a list the caller passes in. The constructor stores the list,
' and the Loaded handler binds it to the grid. Enter, a double-click on the view and the accept
' button all run the same accept routine. That routine copies the current row's id, CIF and Tipo
' into Friend fields and closes the dialog with DialogResult True. Cancel closes it with False.
Imports System.Windows
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Core

Public Class dxwClientes
    ''' <summary>
    ''' These three fields are set only when a row is accepted, so the caller should read them only
    ''' after ShowDialog returns True.
    ''' </summary>
    Friend idCliente As Integer
    Friend CIF As String
    Friend Tipo As bdCOASVD.Clientes.TipoClienteENUM
    Private _lClientes As List(Of bdCOASVD.Clientes)

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        ' If no row is current, nothing happens and the window stays open.
        If gc.CurrentItem IsNot Nothing Then
            With CType(gc.CurrentItem, bdCOASVD.Clientes)
                idCliente = .id
                CIF = .CIF
                Tipo = .Tipo
            End With
            DialogResult = True
            Close()
        End If
    End Sub

    Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub

    Private Sub dxwColegiados_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            gc.ItemsSource = _lClientes
            ' Focus goes to the search box, so the user can start filtering right away.
            gc.View.SearchControl.Focus()
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ' This window never opens a splash screen itself. It closes one the caller may have
            ' left active.
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try
    End Sub

    Public Sub New(lClientes As List(Of bdCOASVD.Clientes))
        InitializeComponent()

        _lClientes = lClientes
    End Sub

    Private Sub dxw_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.PreviewKeyDown
        If e.Key = Input.Key.Enter Then
            ' Marking Enter as handled stops it from also reaching the focused control, such as
            ' the search box.
            e.Handled = True
            btAceptar_Click(Nothing, Nothing)
        End If
    End Sub

    Private Sub tv_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles tv.MouseDoubleClick
        btAceptar_Click(Nothing, Nothing)
    End Sub
End Class
