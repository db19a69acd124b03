' Dialog for choosing one entity, returned through Ent. The grid shows the list given to the
' constructor or, when none is given, every entity with EsComunicante set, ordered by RazonSocial
' and converted through EntidadReducida.ListadoEntidadesReducidas. The accept button and a grid
' double-click both store the current row and close with True.
Imports DevExpress.Xpf.Grid
Imports bdCOASVD
Imports tsWPF
Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.Xpf.Core

Public Class dxwSeleccionaEntidad

    Private _bd As COASVDEntities
    Private _Registros As List(Of EntidadReducida)
    Friend Ent As EntidadReducida
    Private Sub dxwAgregar_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            ' Only Nothing triggers the query; an empty list passed in shows an empty grid.
            If _Registros Is Nothing Then
            gc.ItemsSource = EntidadReducida.ListadoEntidadesReducidas(_bd.Entidades.Where(Function(x) x.EsComunicante).OrderBy(Function(y) y.RazonSocial)).ToList 'para la copia de batchs viene un listado con los seleccionados
            Else
                gc.ItemsSource = _Registros
            End If
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ' Any exception from closing the splash screen is swallowed here.
            Try
                DXSplashScreen.Close()
            Catch
            End Try
        End Try
    End Sub
    Public Sub New(bd As COASVDEntities, Optional Registros As List(Of EntidadReducida) = Nothing)
        InitializeComponent()
        _bd = bd
        _Registros = Registros
    End Sub
    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)

        ' There is no check for a current row, so the dialog can return True with Ent set to
        ' Nothing.
        Ent = gc.CurrentItem


        DialogResult = True
        Close()
    End Sub

    Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)

        ' Cancel leaves Ent as it was.
        DialogResult = False
        Close()
    End Sub

    Private Sub gc_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        btAceptar_Click(Nothing, Nothing)
    End Sub
End Class
