' Modal dialog that checks an entered postal-vote code against the election participants passed to
' the constructor. The part of the code before the separator must match a participant's NIF, and
' the part after it must match the same part of that participant's CodigoVotoPorCorreo. The
' participant must also have requested a postal vote, must not have handed in an envelope yet and
' must have a correct request. Only then is the participant stored in ParticipanteEncontrado and
' the dialog closed with True. Every rejection shows a message, empties the field and refocuses
' it.
Imports System.Windows

Imports DevExpress.Xpf.Core

Imports DevExpress.Xpf.Editors
Public Class dxwRecepcionVotoPorCorreo
    Friend idEleccion As Integer
    Friend idColegiadoRepresentado As Integer
    Friend _Participantes As List(Of bdCOASVD.participanteselecciones)
    Friend ParticipanteEncontrado As bdCOASVD.participanteselecciones

    Public Sub New(ByVal ListadoParticipantes As List(Of bdCOASVD.participanteselecciones))

        ' Llamada necesaria para diseñador.
        InitializeComponent()
        _Participantes = ListadoParticipantes
        ' Insertar código después de la llamada a InitializeComponent().

    End Sub

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        teCodigoQR.DoValidate()
        If teCodigoQR.EditValue IsNot Nothing Then
            Dim CodigoQR As String
            CodigoQR = teCodigoQR.EditValue
            ' Hyphens also count as separators, so "A-B" becomes "A/B" and splits into NIF "A" and
            ' code part "B"; a value with neither separator is rejected below.
            CodigoQR = CodigoQR.Replace("-", "/")
            If CodigoQR.Contains("/") Then
                Dim ParticipanteEncontrado As bdCOASVD.participanteselecciones
                Dim NIF As String

                NIF = CodigoQR.Split("/")(0)
                ParticipanteEncontrado = _Participantes.FirstOrDefault(Function(x) x.Colegiados.NIF = NIF)

                If ParticipanteEncontrado IsNot Nothing AndAlso ParticipanteEncontrado.CodigoVotoPorCorreo.Split("/")(1) = CodigoQR.Split("/")(1) Then
                    ' A postal vote counts as requested when there is an electronic request id or
                    ' an in-person request.
                    If ParticipanteEncontrado.idSolicitudElectronica.HasValue Or ParticipanteEncontrado.SolicitudVotoPresencial Then
                        ' A recorded reception time means the envelope was already handed in, so a
                        ' second one is refused and the earlier time is shown.
                        If ParticipanteEncontrado.FechaHoraRecepcionSobre.HasValue Then
                            DXMessageBox.Show("El colegiado " + ParticipanteEncontrado.Colegiados.ApellidosNombreNumeroColegiado + " ya entregó el sobre. Fecha/Hora recepción: " & ParticipanteEncontrado.FechaHoraRecepcionSobre.Value.ToString("dd/MM/yyyy HH:mm:ss"), "Atención")
                            teCodigoQR.EditValue = ""
                            teCodigoQR.Focus()
                        Else
                            If ParticipanteEncontrado.SolicitudVotoPorCorreoCorrecta Then
                                ' The local variable shadows the field, so Me is needed to pass
                                ' the match to the caller.
                                Me.ParticipanteEncontrado = ParticipanteEncontrado
                                Me.DialogResult = True
                                Me.Close()
                            Else
                                DXMessageBox.Show("El colegiado " + ParticipanteEncontrado.Colegiados.ApellidosNombreNumeroColegiado + " solicitó el voto por correo, pero la solicitud no es correcta o está pendiente de validación manual.", "Atención")
                                teCodigoQR.EditValue = ""
                                teCodigoQR.Focus()
                            End If
                        End If
                    Else
                        DXMessageBox.Show("El colegiado " + ParticipanteEncontrado.Colegiados.ApellidosNombreNumeroColegiado + " no solicitó el voto por correo", "Error")
                        teCodigoQR.EditValue = ""
                        teCodigoQR.Focus()
                    End If
                Else
                    DXMessageBox.Show("Código QR inválido", "Error")
                    teCodigoQR.EditValue = ""
                    teCodigoQR.Focus()
                End If
            Else
                DXMessageBox.Show("Código QR inválido", "Error")
                teCodigoQR.EditValue = ""
                teCodigoQR.Focus()
            End If
        Else
            DXMessageBox.Show("Código QR inválido", "Error")
            teCodigoQR.EditValue = ""
            teCodigoQR.Focus()
        End If

    End Sub
    Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub


    Private Sub dxwRecepcionVotoPorCorreo_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The code field gets focus on load so the code can be entered without clicking first.
        teCodigoQR.Focus()
    End Sub

End Class
