' Modal picker whose grid lists the members of EstadoTramiteEnum as DescripcionValor rows. Accept
' or double-click stores the current row's Valor in Seleccionado and closes with DialogResult
' True, while cancel closes with False.
Imports tsWPF.xamlcs.dev
Imports bdCOASVD
Imports tsl5.Extensiones.StringExtensions
Imports DevExpress.Xpf.Grid

Public Class dxwEstadoTramite

    Public Seleccionado As Integer

    Private Sub dxwAgregar_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded

        Try
            ' Rows are built from the enum type when the window loads, so nothing is passed in.
            gc.ItemsSource = tsl5.DescripcionValor.EnumADescripcionValor(GetType(bdCOASVD.tramites.EstadoTramiteEnum), Nothing).ToList
        Catch ex As Exception
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        Finally

            Try
                ' Errors from closing the splash screen are ignored.
                DevExpress.Xpf.Core.DXSplashScreen.Close()
            Catch : End Try

        End Try

    End Sub

    Public Sub New()
        MyBase.New

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada InitializeComponent().

    End Sub

    Private Sub btAceptar_Click(sender As Object, e As Windows.RoutedEventArgs)

        ' Without a current row, the click does nothing.
        If gc.CurrentItem Is Nothing Then Exit Sub
        Seleccionado = CType(gc.CurrentItem, tsl5.DescripcionValor).Valor

        Me.DialogResult = True
        Me.Close()

    End Sub

    Private Sub btCancelar_Click(sender As Object, e As Windows.RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub gc_MouseDoubleClick(sender As Object, e As Windows.Input.MouseButtonEventArgs)
        ' Double-click runs the accept logic.
        btAceptar_Click(Nothing, Nothing)
    End Sub
End Class
