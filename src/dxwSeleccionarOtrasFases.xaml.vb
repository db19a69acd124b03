' Lets the user pick one enumeration entry from the "DOF" group and hands it back as Fase. Entries
' are queried once in the constructor and bound to the grid on Loaded.
Imports System.Windows
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports tsWPF

Public Class dxwSeleccionarOtrasFases
    Private _Registros As List(Of bdCOASVD.Enumeraciones)

    ''' <summary>
    ''' Remains Nothing unless the dialog is accepted.
    ''' </summary>
    Friend Fase As bdCOASVD.Enumeraciones

    Public Sub New(ByVal bd As bdCOASVD.COASVDEntities)
        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        _Registros = bd.Enumeraciones.Where(Function(x) x.GruposEnumeraciones.Grupo = "DOF").ToList
    End Sub

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        ' Takes the focused row without checking it.
        Fase = gc.CurrentItem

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

    Private Sub dxw_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            gc.ItemsSource = _Registros
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ' Any exception from closing the splash screen is discarded, so it cannot hide the
            ' load result.
            Try
                DXSplashScreen.Close()
            Catch
            End Try
        End Try
    End Sub
End Class
