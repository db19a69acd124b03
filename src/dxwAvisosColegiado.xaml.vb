' Shows the caller's list of notice records in a read-only grid, under a title chosen by the
' caller. The window returns no selection or dialog result; every action in it just closes it.
Imports DevExpress.Xpf.Core
Imports tsWPF

Public Class dxwAvisosColegiado
    Private _Registros As List(Of bdCOASVD.avisoscolegiados)


    Private Sub dxwAgregar_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            gcAvisos.ItemsSource = _Registros
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            Try
                ' Any error from closing the splash screen is ignored, so it never reaches the
                ' user after the grid has loaded.
                DXSplashScreen.Close()
            Catch
            End Try
        End Try
    End Sub

    Public Sub New(Registros As List(Of bdCOASVD.avisoscolegiados), Titulo As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _Registros = Registros
        Title = Titulo
    End Sub

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub gc_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)
        ' A double-click on a row only closes the window, like Aceptar.
        btAceptar_Click(Nothing, Nothing)
    End Sub
End Class
