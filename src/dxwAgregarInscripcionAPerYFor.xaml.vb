' Modal picker that shows a caller-supplied list of inscripcionesperitosyforenses records in a
' grid and hands the focused one back in the public inscripcion field. The constructor stores the
' list, Loaded binds it and focuses the search box, and accepting or double-clicking sets
' DialogResult True, so the caller should read inscripcion only after ShowDialog returns True.
Imports tsWPF.tsWPF

Public Class dxwAgregarInscripcionAPerYFor
    Public inscripcion As bdCOASVD.inscripcionesperitosyforenses
    Private _Registros As List(Of bdCOASVD.inscripcionesperitosyforenses)

    Private Sub dxwAgregar_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try

            gc.ItemsSource = _Registros
            gc.View.SearchControl.Focus()
        Catch ex As Exception
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        Finally
            Try
                ' Closing the splash screen has its own Try, so any exception it raises is
                ' swallowed and cannot escape the Finally.
                DevExpress.Xpf.Core.DXSplashScreen.Close()
            Catch ex As Exception

            End Try
        End Try
    End Sub

    Public Sub New(Registros As List(Of bdCOASVD.inscripcionesperitosyforenses))
        InitializeComponent()
        _Registros = Registros
    End Sub

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        inscripcion = gc.CurrentItem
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
