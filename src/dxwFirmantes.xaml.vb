Imports DevExpress.Xpf.Core
Imports tsWPF

''' <summary>
''' Lets the user choose one signer, with a position and a name, from a list the caller supplies,
''' shown in a searchable grid. Accepting by button or double-click stores the focused row in
''' Firmante and returns DialogResult True. Cancelling returns False and leaves Firmante untouched.
''' </summary>
Public Class dxwFirmantes
    Public Firmante As DatosFirmante
    Private _Registros As List(Of DatosFirmante)


    Private Sub dxwAgregar_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            gc.ItemsSource = _Registros
            ' Focus goes to the grid's search box so the user can type to filter the signers at
            ' once.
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

    Public Sub New(Optional Registros As List(Of DatosFirmante) = Nothing)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _Registros = Registros
    End Sub

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        Firmante = gc.CurrentItem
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


    Public Class DatosFirmante
        Property Cargo As String
        Property Nombre As String
    End Class
End Class
