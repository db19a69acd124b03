' Modal picker that shows a caller-supplied list of Departamentos in a grid. Accepting, by button
' or double-click, stores the current row's idDepartamento in Seleccionado and closes with
' DialogResult True, while cancel closes with False.
Imports tsWPF.xamlcs.dev
Imports bdCOASVD
Imports tsl5.Extensiones.StringExtensions
Imports DevExpress.Xpf.Grid

Public Class dxwDepartamentos

    Public Seleccionado As Integer
    ''' <summary>
    ''' Stored before InitializeComponent and bound to the grid only on Loaded.
    ''' </summary>
    Private _ld As List(Of Departamentos)

    Private Sub dxwAgregar_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded

        Try
            gc.ItemsSource = _ld
        Catch ex As Exception
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        Finally

            Try
                ' Errors from closing the splash screen are ignored.
                DevExpress.Xpf.Core.DXSplashScreen.Close()
            Catch : End Try

        End Try

    End Sub

    Public Sub New(ld As List(Of Departamentos))
        MyBase.New

        ' Llamada necesaria para el diseñador.
        _ld = ld
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada InitializeComponent().

    End Sub

    Private Sub btAceptar_Click(sender As Object, e As Windows.RoutedEventArgs)

        ' With no current row, the dialog stays open and Seleccionado keeps its previous value.
        If gc.CurrentItem Is Nothing Then Exit Sub
        Seleccionado = CType(gc.CurrentItem, Departamentos).idDepartamento

        Me.DialogResult = True
        Me.Close()

    End Sub

    Private Sub btCancelar_Click(sender As Object, e As Windows.RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub gc_MouseDoubleClick(sender As Object, e As Windows.Input.MouseButtonEventArgs)
        ' Reuses the accept logic, which ignores its arguments.
        btAceptar_Click(Nothing, Nothing)
    End Sub
End Class
