' Modal dialog that shows a member's name and asks whether the postal-vote material is collected
' in person, exposing the choice in RecogidaPresencial when closed with True and returning False
' on cancel.
Imports System.Windows

Public Class dxwSolicitudVotoPorCorreoPresencial
    Friend _Colegiado As bdCOASVD.Colegiados
    Friend RecogidaPresencial As Boolean
    Public Sub New(ByVal Colegiado As bdCOASVD.Colegiados)

        ' Llamada necesaria para diseñador.
        InitializeComponent()
        _Colegiado = Colegiado
        ' Insertar código después de la llamada a InitializeComponent().

    End Sub

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        ' Only the in-person radio button is read; any other choice leaves the field False.
        RecogidaPresencial = rbRecogidaPresencial.IsChecked.Value

        Me.DialogResult = True
        Me.Close()
    End Sub
    Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub dxwAgregarDelegacionVotoManual_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        teColegiado.Text = _Colegiado.ApellidosNombreNumeroColegiado

    End Sub

End Class
