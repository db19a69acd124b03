' An email compose dialog. The constructor keeps recipients, copies, subject, body and attachment
' in Friend fields, and Loaded copies them into the text boxes. On accept the addresses and
' subject are checked; if they pass, the edited values go back into the same fields and the dialog
' closes with True. The marker "** VARIOS **" stands for several recipients: it locks the
' recipient box and skips its address check.
Imports System.Windows
Imports DevExpress.Xpf.Core
Imports tsl5.Extensiones
Public Class dxwEnvioCorreo
    Friend _Destinatarios As String
    Friend _CC As String
    Friend _BCC As String
    Friend _Asunto As String
    Friend _Cuerpo As String
    Friend _Adjunto As String

    Private Sub dxw_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        teDestinatario.Text = _Destinatarios
        teCuerpo.Text = _Cuerpo
        teAdjunto.Text = _Adjunto
        teCopia.Text = _CC
        teCopiaOculta.Text = _BCC
        teAsunto.Text = _Asunto

        ' Si hay varios no lo dejo modificar.
        If _Destinatarios = "** VARIOS **" Then
            teDestinatario.IsReadOnly = True
        End If

        teDestinatario.Focus()
    End Sub

    Public Sub New(Destinatarios As String, CC As String, BCC As String, Asunto As String, Cuerpo As String, Adjunto As String)

        ' Llamada necesaria para el diseñador.
        _Destinatarios = Destinatarios
        ' The fields are set before InitializeComponent, but they are only read in Loaded.
        _CC = CC
        _BCC = BCC
        _Asunto = Asunto
        _Cuerpo = Cuerpo
        _Adjunto = Adjunto
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub

    Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' The marker is compared trimmed and lower-cased, so only a real address reaches
            ' EsEmailValido.
            If teDestinatario.Text.Trim.ToLower <> "** varios **" AndAlso
                Not teDestinatario.Text.Trim.ToLower.EsEmailValido() Then Throw New Exception("El correo del destinatario es incorrecto")
            ' Copy and blind copy are optional: blank passes, otherwise the trimmed lower-case
            ' text must pass EsEmailValido.
            If teCopia.Text.Trim <> "" AndAlso
            Not teCopia.Text.ToLower.Trim.EsEmailValido Then Throw New Exception("El correo copia es incorrecto")
            If teCopiaOculta.Text.Trim <> "" AndAlso
                Not teCopiaOculta.Text.ToLower.Trim.EsEmailValido Then Throw New Exception("El correo copia oculta es incorrecto")

            If teAsunto.Text.Trim = "" Then Throw New Exception("El asunto es obligatorio")


            ' Only the recipient is stored trimmed and lower-cased, so the marker comes back as
            ' "** varios **"; the other fields keep the text as typed.
            _Destinatarios = teDestinatario.Text.Trim.ToLower
            _Cuerpo = teCuerpo.Text
            _Adjunto = teAdjunto.Text
            _CC = teCopia.Text
            _BCC = teCopiaOculta.Text
            _Asunto = teAsunto.Text

            Me.DialogResult = True

            Me.Close()

        Catch ex As Exception
            ' A failed check lands here: it is logged and shown, and the dialog stays open for
            ' correction.
            Comun.ErrorNoControladoAp("dxwEnvioCorreo", ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try

    End Sub

End Class
