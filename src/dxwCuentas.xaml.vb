' Dialog for picking an account from the caller's database context, limited to one idEjercicio
' given at construction. On Loaded it shows a splash screen while it queries the accounts, and
' closes the splash screen in Finally. Only accounts marked as final in that idEjercicio appear,
' sorted by NumeroCuenta. Accepting the current row by button, Enter or double-click stores its
' idCuenta and closes with DialogResult True. Cancel closes with False.
Imports System.Windows
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Core

Public Class dxwCuentas
    Friend _bd As bdCOASVD.COASVDEntities
    ''' <summary>
    ''' This value is fixed by the constructor and filters the query in the Loaded handler.
    ''' </summary>
    Private _idEjercicio As Integer
    Public idCuenta As Integer

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        ' With no current row, nothing happens and the dialog stays open.
        If gc.CurrentItem IsNot Nothing Then
            With CType(gc.CurrentItem, bdCOASVD.cuentas)
                idCuenta = .idCuenta
            End With
            DialogResult = True
            Close()
        End If
    End Sub

    Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub

    Private Sub dxwEntidades_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
            DXSplashScreen.SetState("Cargando Datos ...")

            ' Rows need EsCuentaFinal True and a matching idEjercicio. ToList runs the query at
            ' once, so any failure lands in the Catch.
            gc.ItemsSource = (From c In _bd.cuentas
                              Where c.EsCuentaFinal = True And c.idEjercicio = _idEjercicio
                              Order By c.NumeroCuenta).ToList
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try
    End Sub

    Public Sub New(bd As bdCOASVD.COASVDEntities, idEjercicio As Integer)
        InitializeComponent()

        _bd = bd
        _idEjercicio = idEjercicio
    End Sub

    Private Sub dxw_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.PreviewKeyDown
        ' Enter is left unhandled, so it still reaches the focused control after accept.
        If e.Key = Input.Key.Enter Then btAceptar_Click(Nothing, Nothing)
    End Sub

    Private Sub tv_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles tv.MouseDoubleClick
        btAceptar_Click(Nothing, Nothing)
    End Sub
End Class
