' Modal picker for document types, read back through TipoDocumentoSOLDEREL once the dialog returns
' True, with the same accept and cancel flow as the other pickers. It also accepts on Enter, and
' it has a checkbox that switches the grid search between matching anywhere in a value and
' matching only its start.
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Ink
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports bdCOASVD
Public Class dxwTiposDocumentosSOLDEREL
    Inherits DXWindow

    Public TipoDocumentoSOLDEREL As tiposdocumentosSOLDEREL
    Dim _ListaTiposDocumentos As List(Of bdCOASVD.tiposdocumentosSOLDEREL)

    Private Sub dxwAgregar_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            gc.ItemsSource = _ListaTiposDocumentos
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

    ''' <summary>
    ''' The list may be omitted, and then the grid is bound to Nothing on load and shows no rows.
    ''' </summary>
    Sub New(Optional ByVal ListaTiposDocumentos As List(Of bdCOASVD.tiposdocumentosSOLDEREL) = Nothing)
        ' esta llamada es exigida por el diseñador.
        _ListaTiposDocumentos = ListaTiposDocumentos
        InitializeComponent()
        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
    End Sub

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        TipoDocumentoSOLDEREL = gc.CurrentItem
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub gc_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        btAceptar_Click(Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' Handled at window level before the focused control sees the key, so Enter typed in the
    ''' search box also accepts. With no current row nothing happens.
    ''' </summary>
    Private Sub dxwTiposDocumentosSOLDEREL_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        Select Case e.Key
            Case Key.Enter
                If gc.CurrentItem IsNot Nothing Then btAceptar_Click(Nothing, Nothing)
        End Select
    End Sub

    Private Sub cbBusquedacompleta_Cambiado(sender As Object, e As RoutedEventArgs)
        ' IsChecked of Nothing counts as not checked, so the search falls back to StartsWith.
        If cbBusquedacompleta.IsChecked Then
            tv.SearchPanelFindFilter = DevExpress.Data.Filtering.FilterCondition.Contains
        Else
            tv.SearchPanelFindFilter = DevExpress.Data.Filtering.FilterCondition.StartsWith
        End If
    End Sub
End Class
