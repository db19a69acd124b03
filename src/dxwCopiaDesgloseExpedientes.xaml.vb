''' <summary>
''' Modal picker listing caller-supplied calculoscostesvisado records in a searchable grid. When the
''' user accepts or double-clicks, the focused row is copied into the Friend Seleccionado field, and
''' DialogResult tells the caller whether to read it. Loaded binds the list that the constructor
''' stored, and any error raised while closing the splash screen afterwards is swallowed.
''' </summary>
Public Class dxwCopiaDesgloseExpedientes
    Friend Seleccionado As bdCOASVD.calculoscostesvisado
    Private _Registros As List(Of bdCOASVD.calculoscostesvisado)

    Private Sub dxwAgregar_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            gc.ItemsSource = _Registros
            gc.View.SearchControl.Focus()
        Catch ex As Exception
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        Finally
            Try
                DevExpress.Xpf.Core.DXSplashScreen.Close()
            Catch ex As Exception

            End Try
        End Try
    End Sub

    Public Sub New(Registros As List(Of bdCOASVD.calculoscostesvisado))
        InitializeComponent()
        _Registros = Registros
    End Sub

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        Seleccionado = gc.CurrentItem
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
