' Lets the user pick one registry-entry type from a grid built from the values of
' bdCOASVD.RegistroEntrada.TipoRegistroEntradaEnum. Setting DialogResult only works when the
' window is shown with ShowDialog, so the caller opens it that way, checks the result and then
' reads Seleccionado.
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports tsWPF

Public Class dxwClaseRegistroEntrada
    ''' <summary>
    ''' Holds the Valor of the accepted row. It keeps its default of 0 when the dialog is cancelled.
    ''' </summary>
    Public Seleccionado As Integer


    Private Sub dxwAgregar_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            gc.ItemsSource = tsl5.DescripcionValor.EnumADescripcionValor(GetType(bdCOASVD.RegistroEntrada.TipoRegistroEntradaEnum), Nothing).ToList
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            Try
                DXSplashScreen.Close()
            Catch
            End Try
        End Try
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        Seleccionado = DirectCast(gc.CurrentItem, tsl5.DescripcionValor).Valor
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub gc_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)
        btAceptar_Click(Nothing, Nothing)
    End Sub
End Class
