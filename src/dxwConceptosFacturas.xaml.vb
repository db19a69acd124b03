' Shows a caller-supplied list of conceptosfacturas in a grid and hands back the chosen row's
' idConcepto with DialogResult True. The accept button, the Enter key and a double click on
' tvProductos all go through btAceptar_Click, while cancel sets DialogResult False.
Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.Xpf.Editors
Imports bdCOASVD


Public Class dxwConceptosFacturas

    Friend idConcepto As Integer
    Friend _bd As COASVDEntities

    Private _LConceptos As List(Of conceptosfacturas)

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)

        ' With no current row the window stays open and idConcepto keeps its earlier value.
        If gc.CurrentItem IsNot Nothing Then
            Dim Concept = CType(gc.CurrentItem, conceptosfacturas)
            idConcepto = Concept.idConcepto
            Me.DialogResult = True

            Me.Close()
        End If

    End Sub

    Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub dxwproductos_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Try


            ' The list from the constructor is bound on Loaded, and the grid's search box then
            ' gets focus so typing goes straight into it.
            gc.ItemsSource = _LConceptos

            Dim searchControl = CType(gc.View.SearchControl, SearchControl)
            searchControl.Focus()


        Catch ex As Exception
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        Finally
            ' Any splash screen still showing is closed whether or not binding failed.
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then
                DevExpress.Xpf.Core.DXSplashScreen.Close()
            End If
        End Try


    End Sub

    Sub New(lConceptos As List(Of conceptosfacturas))

        InitializeComponent()
        _LConceptos = lConceptos
    End Sub

    Private Sub dxw_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        ' PreviewKeyDown tunnels, so Enter pressed anywhere in the window, the search box
        ' included, accepts the current row.
        If e.Key = Key.Enter Then
            btAceptar_Click(Nothing, Nothing)
        End If
    End Sub

    Private Sub tv_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles tvProductos.MouseDoubleClick
        btAceptar_Click(Nothing, Nothing)
    End Sub

End Class
