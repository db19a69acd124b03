' Lets the user pick several tiposnotasvisado records from a list the caller supplies, shown in a
' grouped, searchable grid. Accepting copies the selected rows into TiposSeleccionados and returns
' DialogResult True. Cancelling returns False and leaves TiposSeleccionados as it was.
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports tsWPF

Public Class dxwSeleccionTiposIncidenciasNV
    Public TiposSeleccionados As List(Of bdCOASVD.tiposnotasvisado)
    Private _Registros As List(Of bdCOASVD.tiposnotasvisado)


    Private Sub dxwAgregar_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            gc.ItemsSource = _Registros
            gc.View.SearchControl.Focus()
            ' Groups start expanded so every row can be seen and selected without opening each
            ' group.
            gc.ExpandAllGroups()
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            Try
                DXSplashScreen.Close()
            Catch
            End Try
        End Try
    End Sub

    Public Sub New(Optional Registros As List(Of bdCOASVD.tiposnotasvisado) = Nothing)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _Registros = Registros
    End Sub

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        ' The selected rows are cast to the record type and copied into a new list, which the
        ' caller reads after the dialog closes.
        TiposSeleccionados = gc.ElementosSeleccionados.Cast(Of bdCOASVD.tiposnotasvisado).ToList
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
