' Shows a modal picker of tiposgestionestramites records whose GestionAutomatica is False. The
' caller reads the chosen row from gt once DialogResult is True. The constructor filters the
' supplied list, the Loaded handler binds it to the grid, and Aceptar, or a double-click, stores
' the current row and closes.
Imports System.Windows
Imports tsWPF, bdCOASVD, DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Core
Public Class dxwTiposGestionesTramites
    Public gt As tiposgestionestramites

    Private Sub dxwAgregar_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            ' If the constructor got no list, _Registros stays Nothing and the grid shows no rows.
            Me.gc.ItemsSource = _Registros
            Me.gc.View.SearchControl.Focus()
        Catch ex As Exception
            DXMessageBox.Show(ex.Message(), "Error")
        Finally
            ' Closing the splash is wrapped so that a missing or already closed splash cannot
            ' raise a second error.
            Try
                DXSplashScreen.Close()
            Catch
            End Try

        End Try
    End Sub
    Dim _Registros As List(Of tiposgestionestramites)
    Sub New(Optional ByVal Registros As List(Of tiposgestionestramites) = Nothing)
        InitializeComponent()
        If Registros IsNot Nothing Then
            _Registros = (From x In Registros Where x.GestionAutomatica = False).ToList
        End If
    End Sub

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        ' If no row is current, gt ends up Nothing even though DialogResult is True.
        Me.gt = DirectCast(Me.gc.CurrentItem(), tiposgestionestramites)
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
