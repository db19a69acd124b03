' A pick-list dialog that shows the Enumeraciones records of one type and hands back the one the
' user chooses. The constructor filters the records once, Loaded binds them to the grid, and
' accepting, whether by button or double click, stores the current row in Enumeracion and closes
' with DialogResult True.
Imports System.Data.Entity
Imports System.Data.SqlClient
Imports System.Windows
Imports bdCOASVD
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports tsl5.Extensiones.StringExtensions

Public Partial Class dxwTiposInformacion
    Public Enumeracion As Enumeraciones
    Private _Registros As List(Of Enumeraciones)

    Private Sub dxwAgregar_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            gc.ItemsSource = _Registros
            gc.View.SearchControl.Focus()
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            Try
                ' Runs in Finally so the splash closes even after an error, and any failure while
                ' closing it is swallowed.
                DXSplashScreen.Close()
            Catch
                ' ¿? no se cierra solo
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' A Nothing list gives an empty grid; a record is kept only if ValorAlfabetico1, after
    ''' NothingAVacio, equals Tipo exactly.
    ''' </summary>
    Public Sub New(
                              Optional ByVal Registros As List(Of Enumeraciones) = Nothing,
                              Optional ByVal Tipo As String = "")
        ' Llamada necesaria para el diseñador.
        InitializeComponent()
        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        _Registros = If(Registros, New List(Of Enumeraciones)).Where(Function(x) x.ValorAlfabetico1.NothingAVacio() = Tipo).ToList
    End Sub

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        ' Callers read Enumeracion only after ShowDialog returns True.
        Enumeracion = gc.CurrentItem
        DialogResult = True
        Close()
    End Sub

    Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub

    Private Sub gc_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)
        btAceptar_Click(Nothing, Nothing)
    End Sub

End Class
