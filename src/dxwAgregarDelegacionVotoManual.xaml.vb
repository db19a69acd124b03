' Modal dialog for picking a represented and a representing member from the list given to the
' constructor. The list is kept in _Colegiados and bound to both combo boxes once the window
' loads. Accepting succeeds only when both are chosen and differ, closing with True and leaving
' their ids in the two Friend fields; cancelling closes with False.
Imports System.Windows

Imports DevExpress.Xpf.Core

Public Class dxwAgregarDelegacionVotoManual
    Friend idColegiadoRepresentante As Integer
    Friend idColegiadoRepresentado As Integer
    Friend _Colegiados As List(Of bdCOASVD.Colegiados)
    Public Sub New(ByVal ListadoColegiados As List(Of bdCOASVD.Colegiados))

        ' Llamada necesaria para diseñador.
        InitializeComponent()
        _Colegiados = ListadoColegiados
        ' Insertar código después de la llamada a InitializeComponent().

    End Sub

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        ' Both selections are mandatory; if either combo box is empty, a warning is shown and the
        ' dialog stays open.
        If cbColegiadoRepresentado.EditValue IsNot Nothing And cbColegiadoRepresentante.EditValue IsNot Nothing Then
            idColegiadoRepresentado = cbColegiadoRepresentado.EditValue
            idColegiadoRepresentante = cbColegiadoRepresentante.EditValue
            ' A member cannot delegate a vote to themselves, so equal ids keep the dialog open.
            If idColegiadoRepresentado = idColegiadoRepresentante Then
                DXMessageBox.Show("El colegiado Representado y Representante no pueden ser los mismos")
            Else
                Me.DialogResult = True
                Me.Close()
            End If
        Else
            DXMessageBox.Show("Los colegiados Representante y Representado son obligatorios", "Atención")
        End If
    End Sub
    Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub dxwAgregarDelegacionVotoManual_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        cbColegiadoRepresentado.ItemsSource = _Colegiados
        cbColegiadoRepresentante.ItemsSource = _Colegiados

    End Sub
End Class
