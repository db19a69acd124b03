' Lets the user pick a municipality from a grid and returns its code in CodigoMunicipio, closing
' with DialogResult True. The constructor receives the data context and a province code. Loaded
' fills the grid, filtered by that province when one is given and sorted by name, then focuses the
' search box. Pressing Enter or double-clicking tv confirms the same way as the accept button.
Imports System.Windows
Imports DevExpress.Xpf.Core
Imports bdCOASVD

Public Class dxwMunicipios
    Inherits DXWindow

    Friend CodigoMunicipio As String
    Dim _CodigoProvincia As String
    Friend _bd As COASVDEntities

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        ' With no current row, accept does nothing and the dialog stays open.
        If gc.CurrentItem IsNot Nothing Then
            Dim datos As Municipios = CType(gc.CurrentItem, Municipios)
            CodigoMunicipio = datos.CodigoMunicipio
            Me.DialogResult = True
            Me.Close()
        End If
    End Sub

    Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub dxwMunicipios_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            ' An empty province code lists every municipality; in VB a Nothing string also
            ' compares equal to "".
            If _CodigoProvincia <> "" Then
                gc.ItemsSource = _bd.Municipios.Include("Provincias").Where(Function(x) x.CodigoProvincia = _CodigoProvincia).OrderBy(Function(x) x.Nombre).ToList
            Else
                gc.ItemsSource = _bd.Municipios.Include("Provincias").OrderBy(Function(x) x.Nombre).ToList
            End If
            gc.View.SearchControl.Focus()
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ' Runs in Finally so any active splash screen closes even when the query fails.
            If DXSplashScreen.IsActive Then
                DXSplashScreen.Close()
            End If
        End Try
    End Sub

    Sub New(bd As COASVDEntities, CodigoProvincia As String)
        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        _CodigoProvincia = CodigoProvincia
        _bd = bd

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub

    Private Sub dxw_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.PreviewKeyDown
        If e.Key = Windows.Input.Key.Enter Then
            ' The accept handler ignores its arguments, so passing Nothing is enough here.
            btAceptar_Click(Nothing, Nothing)
        End If
    End Sub

    Private Sub tv_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles tv.MouseDoubleClick
        btAceptar_Click(Nothing, Nothing)
    End Sub
End Class
