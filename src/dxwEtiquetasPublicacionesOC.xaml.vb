' Shows a list of tags in the grid gc, pre-selects the rows whose idEtiqueta appears in the array
' given to the constructor, and on accept exposes the rows then selected as EtiquetasSeleccionadas
' with DialogResult True. The constructor stores both inputs, the Loaded handler binds and selects
' them, and a double-click on the grid behaves like the accept button.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input

Partial Public Class dxwEtiquetasPublicacionesOC
    Public EtiquetasSeleccionadas As List(Of bdOficinaConcursos.etiquetas)
    Private _YaSeleccionados() As Integer

    Private Sub dxwAgregar_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Try
            gc.ItemsSource = _Etiquetas
            Dim i As Integer
            ' i follows the position in _Etiquetas, and GetRowHandleByListIndex turns that
            ' data-source index into the grid's row handle.
            For Each et In _Etiquetas
                ' If _YaSeleccionados is Nothing, Any throws, and the Catch shows the message.
                If _YaSeleccionados.Any(Function(x) x = et.idEtiqueta) Then
                    Dim RowHandle = gc.GetRowHandleByListIndex(i)
                    gc.SelectItem(RowHandle)
                End If
                i += 1
            Next
            gc.View.SearchControl.Focus()
        Catch ex As Exception
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        Finally
            Try
                ' Any error from closing the splash screen is ignored.
                DevExpress.Xpf.Core.DXSplashScreen.Close()
            Catch

            End Try
        End Try
    End Sub

    Sub New(Etiquetas As List(Of bdOficinaConcursos.etiquetas), Yaseleccionados() As Integer)
        ' This call is required by the designer.
        InitializeComponent()
        _Etiquetas = Etiquetas
        _YaSeleccionados = Yaseleccionados
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        ' EtiquetasSeleccionadas is filled only here; cancelling leaves it unset.
        EtiquetasSeleccionadas = gc.ElementosSeleccionados.Cast(Of bdOficinaConcursos.etiquetas).ToList()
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

    Private _Etiquetas As List(Of bdOficinaConcursos.etiquetas)


End Class
