' Receives several postal-vote envelopes in one session by reading their QR codes, then prints one
' delivery receipt for the whole batch. Each accepted code stamps the participant's reception time
' and saves it at once. It also adds the participant to GrupoSobres and their colegiado to
' Participantes, the grid's list, so both lists grow together. Printing relies on that state: it
' writes the deliverer's name onto every envelope in GrupoSobres, saves, and prints the JUSENTVOT
' template built from Participantes.
Imports System.Windows
Imports System.Windows.Input
Imports bdCOASVD
Imports DevExpress.Xpf.Core
Imports ComunSolderel
Imports tsl5



Public Class dxwRecepcionVotoPorCorreoMultiple
    Private _ListadoParticipantes As List(Of participanteselecciones)
    Private Participantes As New List(Of Colegiados)
    Friend PersonaQueEntrega As String
    Friend _bd As COASVDEntities

        Private Sub dxwMunicipios_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
            Try
                teCodigoQR.Focus()
            Catch ex As Exception
                DXMessageBox.Show(ex.Message, "Error")
            Finally
                If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            End Try
        End Sub
        Private GrupoSobres As New List(Of bdCOASVD.participanteselecciones)
        Public Sub New(bd As COASVDEntities, ListadoParticipantes As List(Of participanteselecciones))
            ' Llamada necesaria para el diseñador.
            InitializeComponent()

            _ListadoParticipantes = ListadoParticipantes
            _bd = bd
        End Sub

        Private Sub dxw_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
            If e.Key = Key.Return Then
                ' DoValidate commits the text in the editor, so EditValue holds it before the add
                ' step reads it.
                teCodigoQR.DoValidate()
                e.Handled = True
                btAgregarSobre_Click(Nothing, Nothing)
            End If

        End Sub

        Private Sub btAgregarSobre_Click(sender As Object, e As RoutedEventArgs)
            If teCodigoQR.EditValue IsNot Nothing Then
                Dim CodigoQr As String = teCodigoQR.EditValue
                ' Dashes become slashes. Segment 0 is matched against the NIF, and segment 1
                ' against the second segment of CodigoVotoPorCorreo. Example: 'X-Y' becomes 'X/Y'
                ' and cdm is 'X'. The envelope is accepted only if CodigoVotoPorCorreo's part
                ' after its first slash is 'Y'.
                CodigoQr = CodigoQr.Replace("-", "/")
                If CodigoQr.Contains("/") Then
                    Dim cdm As String = CodigoQr.Split("/")(0)
                    Dim p As participanteselecciones = _ListadoParticipantes.FirstOrDefault(Function(x) x.Colegiados.NIF = cdm)
                    If p IsNot Nothing Then
                        If p.CodigoVotoPorCorreo.Split("/")(1) = CodigoQr.Split("/")(1) Then
                            ' Passes when the participant has an electronic request id or
                            ' SolicitudVotoPresencial is set. Otherwise the envelope is rejected
                            ' as having no postal-vote request.
                            If p.idSolicitudElectronica IsNot Nothing Or p.SolicitudVotoPresencial Then
                                ' A repeated scan shows the earlier reception time instead of
                                ' overwriting it.
                                If Not p.FechaHoraRecepcionSobre Is Nothing Then
                                    DXMessageBox.Show("El colegiado " & p.Colegiados.ApellidosNombreNumeroColegiado & " ya entregó el sobre. Fecha/Hora recepción: " & p.FechaHoraRecepcionSobre.Value.ToString("dd/MM/yyyy HH:mm:ss"), "Atención")
                                Else
                                    If p.SolicitudVotoPorCorreoCorrecta Then
                                        ' The stamp is saved immediately, so it persists even if
                                        ' no receipt is printed.
                                        p.FechaHoraRecepcionSobre = Now()
                                        _bd.SaveChanges()
                                        GrupoSobres.Add(p)
                                        Participantes.Add(p.Colegiados)
                                        ' Reassigning the list and refreshing makes the grid show
                                        ' the newly added colegiado.
                                        gc.ItemsSource = Participantes
                                        gc.RefreshData()
                                    Else
                                        DXMessageBox.Show("El colegiado " & p.Colegiados.ApellidosNombreNumeroColegiado & " solicitó el voto por correo, pero la solicitud no es correcta o está pendiente de validación manual.", "Atención")

                                    End If
                                End If
                            Else
                                DXMessageBox.Show("El colegiado " & p.Colegiados.ApellidosNombreNumeroColegiado & " no solicitó el voto por correo", "Error")

                            End If
                        Else
                            DXMessageBox.Show("Código QR inválido", "Error")

                        End If
                    Else
                        DXMessageBox.Show("Código QR inválido", "Error")

                    End If

                Else
                    DXMessageBox.Show("Código QR inválido", "Error")

                End If
            Else
                DXMessageBox.Show("Código QR inválido", "Error")

            End If
            ' Whatever the outcome, the editor is cleared and refocused for the next scan.
            teCodigoQR.EditValue = ""
            teCodigoQR.Focus()
        End Sub

        Private Sub btImprimirJustificante_Click(sender As Object, e As RoutedEventArgs)
            If GrupoSobres.Count > 0 Then
                Dim PersonaQueEntrega = tePersona.EditText
                ' Needs at least one received envelope and a non-empty deliverer name. The name is
                ' stored on every envelope of the batch before printing.
                If PersonaQueEntrega <> "" Then
                    For Each sobre In GrupoSobres
                        sobre.PersonaQueEntregaVoto = PersonaQueEntrega
                    Next
                    _bd.SaveChanges()
                    ' The election date on the receipt comes from the first envelope only.
                    Dim eleccion As bdCOASVD.elecciones = GrupoSobres.First.elecciones
                    Dim jev As New JustificanteEntregaVotos
                    With jev
                        .PersonaQueEntrega = PersonaQueEntrega
                        .Colegiados = Participantes
                        .Fecha = Now()
                        .FechaElecciones = Utilidades.FechaEnCastellano(eleccion.FechaEleccion, FormatoFechasEnum.FechaLarga)
                        .NumeroVotos = Participantes.Count
                    End With

                    Dim p As plantillas = _bd.plantillas.First(Function(x) x.Codigo = "JUSENTVOT")


                    Dim lista As New List(Of JustificanteEntregaVotos)
                    lista.Add(jev)
                    ' The receipt goes as a one-item list carrying all received colegiados and
                    ' their count.
                    ImprimirPlantilla(_bd, p.idPlantilla, lista, False, 1, Nothing)
                Else
                    DXMessageBox.Show("Antes debe rellenar el nombre de la persona que los entrega", "Atención")
                End If
            Else
                DXMessageBox.Show("Primero debe recepcionar algún sobre", "Atención")
            End If
        End Sub


    End Class
