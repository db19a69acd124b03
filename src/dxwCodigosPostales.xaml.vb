' Dialog for picking a postal code, listing each code with its municipality and province from the
' database context. When a non-empty code is passed to the constructor only that code is shown,
' otherwise all are, always sorted by municipality name. The accept button, the Enter key and a
' double-click on the view all go through the same accept handler, which fills CodigoMunicipio and
' CodigoPostal and closes with True.
Imports bdCOASVD
Imports DevExpress.Xpf.Grid
Imports tsWPF
Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.Xpf.Core

Public Class dxwCodigosPostales
    Friend CodigoMunicipio As String
    Friend CodigoPostal As String
    ''' <summary>
    ''' Filter received in the constructor, kept apart from CodigoPostal, which holds the chosen
    ''' result.
    ''' </summary>
    Private _CodigoPostal As String
    Friend _bd As COASVDEntities

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        ' With no current row nothing happens and the dialog stays open.
        If gc.CurrentItem IsNot Nothing Then
            Dim cp As CodigosPostales = gc.CurrentItem
            CodigoMunicipio = cp.CodigoMunicipio
            CodigoPostal = cp.CodigoPostal
            DialogResult = True
            Close()
        End If
    End Sub
    Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)

        DialogResult = False
        Close()
    End Sub
    Private Sub dxwMunicipios_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try


            ' In VB a Nothing string equals "", so passing Nothing also loads every code.
            If _CodigoPostal <> "" Then
            ' Include loads municipality and province with each row; ToList runs the query before
            ' binding.
            gc.ItemsSource = _bd.CodigosPostales.Include("Municipios.Provincias").Where(Function(x) x.CodigoPostal = _CodigoPostal).OrderBy(Function(x) x.Municipios.Nombre).ToList
        Else
            gc.ItemsSource = _bd.CodigosPostales.Include("Municipios.Provincias").OrderBy(Function(x) x.Municipios.Nombre).ToList

        End If
        gc.View.SearchControl.Focus()
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ' The splash screen is closed on success or error, but only if one is active.
            If DXSplashScreen.IsActive Then
                DXSplashScreen.Close()
            End If
        End Try
    End Sub
    Public Sub New(bd As COASVDEntities, CodigoPostal As String)
        InitializeComponent()
        _CodigoPostal = CodigoPostal
        _bd = bd
    End Sub

    ''' <summary>
    ''' Preview catches Enter before child controls handle it; the accept handler ignores both
    ''' arguments.
    ''' </summary>
    Private Sub dxw_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        If e.Key = Key.Enter Then
            btAceptar_Click(Nothing, Nothing)
        End If
    End Sub

    Private Sub tv_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles tv.MouseDoubleClick
        btAceptar_Click(Nothing, Nothing)
    End Sub
End Class
