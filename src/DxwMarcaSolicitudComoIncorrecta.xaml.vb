' Modal dialog that asks for a mandatory reason, pre-filled with the text passed to the
' constructor. Accepting stores the edited text in _Motivo and closes with DialogResult True only
' when that text is not empty, so callers read _Motivo after checking the result.
Imports DevExpress.Utils.Serializing
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports System.Windows

Public Class dxwMarcaSolicitudComoIncorrecta
    Friend _Motivo As String

    Public Sub New(Motivo As String)
        ' Llamada necesaria por el diseñador.
        InitializeComponent()
        _Motivo = Motivo
        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
    End Sub
    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        ' A Nothing EditValue compares equal to "" in Visual Basic string comparison, so an empty
        ' or cleared editor is rejected too.
        _Motivo = teMotivo.EditValue
        If _Motivo <> "" Then
            DialogResult = True
            Close()
        Else
            DXMessageBox.Show("El motivo es obligatorio", "Atención")
        End If
    End Sub

    Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub

    Private Sub dxwAgregarDelegacionVotoManual_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        teMotivo.Text = _Motivo
    End Sub
End Class
