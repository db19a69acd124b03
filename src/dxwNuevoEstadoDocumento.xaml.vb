' Modal dialog that lets the user pick one estadoscolegio from a caller-supplied list and returns
' its idEstadoColegio in Seleccionado. Loaded binds the list to the grid and then tries to close
' the splash screen, swallowing any error from that. Accepting, by button or by double-click,
' succeeds only when a row is focused, and then sets DialogResult True.
Imports System.Data.Entity
Imports tsWPF.tsWPF

Public Class dxwNuevoEstadoDocumento
    ''' <summary>
    ''' Holds the accepted row's idEstadoColegio and keeps its default 0 when the dialog is
    ''' cancelled.
    ''' </summary>
    Public Seleccionado As Integer
    Private _ListaEstados As List(Of bdCOASVD.estadoscolegio)

    Private Sub dxwAgregar_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            gc.ItemsSource = _ListaEstados
        Catch ex As Exception
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        Finally
            Try
                DevExpress.Xpf.Core.DXSplashScreen.Close()
            Catch ex As Exception

            End Try
        End Try
    End Sub

    Public Sub New(ListaEstados As List(Of bdCOASVD.estadoscolegio))
        _ListaEstados = ListaEstados
        InitializeComponent()
    End Sub

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        ' Only the key is handed back, not the entity. With no focused row the dialog stays open
        ' and nothing is handed back.
        If gc.CurrentItem Is Nothing Then Return
        Seleccionado = CType(gc.CurrentItem, bdCOASVD.estadoscolegio).idEstadoColegio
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
