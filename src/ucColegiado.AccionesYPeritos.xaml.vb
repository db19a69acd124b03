' Dispatches the numbered actions raised through EjecutarAccion: a contract PDF produced by a
' remote service, a revocation request for the newest valid certificate, a certificate document
' for a chosen signer, clearing one of four address slots on ra, or adding an inscription. Every
' action runs inside one Try block, so a failure is logged and shown rather than escaping the
' handler. The other handlers keep dependent data in step: the district detail grids follow the
' current row of their master grids, a changed type clears the subtype, and a changed province
' code refills the province name. Grids are bound to list snapshots, so they are reassigned
' whenever the underlying collections change.
Imports System.Data.Objects
Imports System.Windows
Imports System.Windows.Data
Imports bdCOASVD
Imports ComunSolderel
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports DevExpress.XtraRichEdit
Imports InformesSOLDEREL.CombinacionCorrespondencia
Imports IVisadoDigitalRemoto
Imports tsPDFUtilsCore

Partial Public Class ucColegiado
    Inherits tsWPF.tsUserControl

    Private Sub ucColegiado_EjecutarAccion(sender As Object, e As ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion
        Try
            ' Cases 11 to 14 clear address slots 1 to 4, and case 15 adds an inscription; any
            ' other idAccion falls through and does nothing.
            Select Case idAccion
                Case 1
                    Dim VdRemoto As IVisadoDigitalRemoto.IVisadoDigitalRemoto = ObtieneVdRemoto()
                    Dim autenticador As Byte() = WCFInterno.CreaAutenticador(5, _urlNR.Split(":")(1).Substring(2))
                    Dim pref As Boolean
                    ' pref is left unset here, passed to CompruebaCertificados, and then handed
                    ' unchanged to GenContrato below.
                    Dim msg As String = VdRemoto.CompruebaCertificados(autenticador, ra.NIF, pref)

                    ' The service message is shown first; answering No ends the action before any
                    ' contract is requested.
                    If DXMessageBox.Show($"{msg}" & vbCrLf & "¿Desea continuar?", "¡Atención!", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then

                        Dim buffer As Byte() = Nothing
                        ' A new autenticador, built with a different first argument, is created
                        ' for the contract call instead of reusing the one from the certificate
                        ' check.
                        autenticador = WCFInterno.CreaAutenticador(1, _urlNR.Split(":")(1).Substring(2))
                        VdRemoto.GenContrato(autenticador, ra.NumeroColegiado, ra.NIF, ra.Nombre, ra.Apellidos, ra.Email, Utilidades.Usuario.Usuario, bd.ip, buffer, pref)
                        Dim carpetaFichero As String = $"{RutaTemporal}{ra.NumeroColegiado}"
                        ' The suggested name is the temporary folder plus the member number; with
                        ' RutaTemporal "C:\Temp\" and number 123, the dialog proposes
                        ' "C:\Temp\123.pdf" once the extension is appended below.
                        Dim saveFileDialog As New Microsoft.Win32.SaveFileDialog() With {.FileName = carpetaFichero, .Filter = "Fichero pdf | *.pdf", .DefaultExt = "pdf"}
                        With saveFileDialog
                            .FileName &= ".pdf"
                            .AddExtension = True

                            ' ShowDialog returns a nullable Boolean, and only an explicit
                            ' confirmation equals True, so cancelling writes nothing.
                            If .ShowDialog() = True Then
                                carpetaFichero = .FileName
                                System.IO.File.WriteAllBytes(carpetaFichero, buffer)
                                ' The saved PDF is opened with whatever application the shell
                                ' associates with the file.
                                Process.Start(carpetaFichero)
                            End If
                        End With
                    End If

                Case 2
                    If gcCertificados.ItemsSource IsNot Nothing Then
                        ' The grid source is cast to a certificate array; any other source type
                        ' throws and is handled by the Catch below.
                        Dim certificados As ServicioWCFInterno.Certificado() = gcCertificados.ItemsSource
                        ' A certificate counts as current only if its Tipo is "CERTIFICADO", it
                        ' has not expired, and no revocation has been requested for it yet.
                        Dim certsVigentes As IEnumerable(Of ServicioWCFInterno.Certificado) = certificados.Where(Function(x) x.Tipo = "CERTIFICADO" AndAlso x.FechaCaducidad > Now AndAlso Not x.FechaPeticionRevocacion.HasValue)
                        ' Only the most recently started current certificate is offered; with two
                        ' current ones starting on different days, the later one is chosen and the
                        ' other is left alone.
                        Dim certValidoUltimo As ServicioWCFInterno.Certificado = certsVigentes.OrderByDescending(Function(x) x.FechaInicioValidez).FirstOrDefault
                        If certValidoUltimo IsNot Nothing Then
                            If DXMessageBox.Show($"Atención, se va a solicitar la revocación del certificado con ID: {certValidoUltimo.CERT_ID} ¿Desea continuar?", "¡Atención!", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                                Dim wci As ServicioWCFInterno.BrineTorClient = WCFInterno.ObtieneBrineTor()
                                Dim autenticador As Byte() = WCFInterno.ObtieneAutenticador(wci, TipoServicio.GestionCertificados)
                                ' The revocation reason is always sent as the fixed text "CLAVE
                                ' COMPROMETIDA".
                                wci.GeneraPeticionRevocacion(autenticador, ra.NIF, certValidoUltimo.CERT_ID, "CLAVE COMPROMETIDA")

                                ' This confirmation is reached only when the request returns
                                ' without throwing.
                                DXMessageBox.Show("Petición de revocación realizada correctamente")
                            End If
                        Else
                            DXMessageBox.Show("No existen certificados vigentes que revocar", "Atención")
                        End If
                    Else
                        DXMessageBox.Show("No existen certificados vigentes que revocar", "Atención")
                    End If
                Case 3, 4, 5

                    Dim evento As String = ""
                    ' Each action number maps to an event code that is passed on to
                    ' GeneraCertificadoColegiado.
                    Select Case idAccion
                        Case 3
                            evento = "CERINC"
                        Case 4
                            evento = "CERSS"
                        Case 5
                            evento = "CERALT.RS"
                    End Select

                    ' The inner ToList runs the query on active signers (those with no FechaBaja)
                    ' first, so the projection into DatosFirmante happens in memory.
                    Dim lstFirmantes As List(Of dxwFirmantes.DatosFirmante) = (From X In (From F In bd.FirmantesRegistro Where Not F.FechaBaja.HasValue).ToList Select New dxwFirmantes.DatosFirmante With {.Cargo = X.Cargo, .Nombre = X.ApellidosNombre}).ToList
                    Dim dx As New dxwFirmantes(lstFirmantes)
                    ' A nullable dialog result of Nothing counts as False here, so a closed dialog
                    ' produces no document.
                    If dx.ShowDialog Then
                        Dim cargo As String = dx.Firmante.Cargo
                        Dim buffer As Byte() = DatosCertificacion.GeneraCertificadoColegiado(bd, "", ra, evento, cargo, False)
                        ' The generated bytes open in an editor as OpenXml, which is used both as
                        ' the input format and the output format.
                        Dim dxCertificado As New tsWPF.dxwEditor(New IO.MemoryStream(buffer), DocumentFormat.OpenXml, DocumentFormat.OpenXml, Nothing, Nothing, False)
                        dxCertificado.ShowDialog()

                    End If

                Case 11
                    ' The type ids are set to Nothing and the text fields to empty strings; cases
                    ' 12 to 14 do the same for slots 2 to 4.
                    ra.idTipoDomicilio1 = Nothing
                    ra.idTipoDireccion1 = Nothing
                    ra.Domicilio1 = ""
                    ra.Nacion1 = ""
                    ra.Poblacion1 = ""
                    ra.Provincia1 = ""
                    ra.CodigoPostal1 = ""
                    ra.Email1 = ""
                    ra.Telefono11 = ""
                    ra.Telefono21 = ""
                Case 12
                    ra.idTipoDomicilio2 = Nothing
                    ra.idTipoDireccion2 = Nothing
                    ra.Domicilio2 = ""
                    ra.Nacion2 = ""
                    ra.Poblacion2 = ""
                    ra.Provincia2 = ""
                    ra.CodigoPostal2 = ""
                    ra.Email2 = ""
                    ra.Telefono12 = ""
                    ra.Telefono22 = ""
                Case 13
                    ra.idTipoDomicilio3 = Nothing
                    ra.idTipoDireccion3 = Nothing
                    ra.Domicilio3 = ""
                    ra.Nacion3 = ""
                    ra.Poblacion3 = ""
                    ra.Provincia3 = ""
                    ra.CodigoPostal3 = ""
                    ra.Email3 = ""
                    ra.Telefono13 = ""
                    ra.Telefono23 = ""
                Case 14
                    ra.idTipoDomicilio4 = Nothing
                    ra.idTipoDireccion4 = Nothing
                    ra.Domicilio4 = ""
                    ra.Nacion4 = ""
                    ra.Poblacion4 = ""
                    ra.Provincia4 = ""
                    ra.CodigoPostal4 = ""
                    ra.Email4 = ""
                    ra.Telefono14 = ""
                    ra.Telefono24 = ""
                Case 15
                    InscribirEnListadoPYF()
            End Select
        Catch ex As Exception
            ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub
    Private Sub InscribirEnListadoPYF()
        ' These are the inscription ids ra already holds, so they can be excluded from the offer.
        Dim TiposActuales As List(Of Integer) = (From X In ra.datosperitos Select X.idInscripcion).ToList
        ' Only inscriptions whose window contains the current moment and that ra does not already
        ' hold are offered; if ra holds id 3 and ids 3 and 5 are open, only 5 is listed.
        Dim Inscripciones As List(Of inscripcionesperitosyforenses) = (From x In bd.inscripcionesperitosyforenses Where x.InicioPlazoInscripcion <= Now AndAlso x.FinPlazoInscripcion >= Now AndAlso Not TiposActuales.Contains(x.idInscripcion)).ToList
        If Inscripciones.Count = 0 Then
            DXMessageBox.Show("No existen inscripciones disponibles para este colegiado a día de hoy", "Atención")
            Exit Sub
        End If
        Dim Dx As New dxwAgregarInscripcionAPerYFor(Inscripciones)
        If Dx.ShowDialog Then
            ' The new record starts with every flag False and today's timestamp, linked to the
            ' inscription chosen in the dialog.
            Dim Nuevo As New datosperitos()
            With Nuevo
                .inscripcionesperitosyforenses = Dx.inscripcion
                .CesionDatos = False
                .PerteneceAPYFCOAS = False
                .QuierePertenecerAPYFCOAS = False
                .JusticiaGratuita = False
                .FechaInscripcion = Now()
            End With
            ra.datosperitos.Add(Nuevo)
            ' The grid is rebound so the added record appears.
            EstableceItemssourcePYF()
        End If
    End Sub
    Private Sub tvExpediente_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles tvExpediente.CellValueChanged
        Dim Fila As expedientescolegiados = gcExpediente.GetRow(e.RowHandle)

        ' The column name is lowercased so the match does not depend on the casing of FieldName.
        Dim colu As String = e.Column.FieldName.ToLower
        Select Case colu
            Case "idtipo"
                ' Clearing the subtype when the type changes keeps a subtype from the old type
                ' from staying on the row.
                Fila.idSubtipo = Nothing

        End Select
    End Sub
    Private Sub ucColegiado_CampoActualizado(sender As Object, e As DataTransferEventArgs) Handles Me.CampoActualizado
        ' sender is late-bound, so if its parent has no propiedadests member, the lookup throws
        ' rather than returning Nothing.
        Dim Dep As tsWPF.PropiedadesTS = sender.parent.propiedadests
        If Dep Is Nothing Then Exit Sub
        Select Case Dep.NombreCampo.ToLower
            Case "codigoprovinciaresidencia"
                ' The code is looked up in Provincias. If it does not exist, FirstOrDefault returns
                ' Nothing and the province name is left empty.
                ra.ProvinciaResidencia = bd.Provincias.FirstOrDefault(Function(x) x.CodigoProvincia = ra.CodigoProvinciaResidencia)?.Nombre
        End Select
    End Sub
    Private Sub gcDPJudiciales_CurrentItemChanged(sender As Object, e As CurrentItemChangedEventArgs) Handles gcDPJudiciales.CurrentItemChanged
        Dim dph As datosperitos = gcDPJudiciales.CurrentItem
        If dph Is Nothing Then
            gcPartidosJudiciales.ItemsSource = Nothing
        Else
            ' The detail grid gets a snapshot list, which is why it is reassigned after every edit
            ' to the collection.
            gcPartidosJudiciales.ItemsSource = dph.datospartidosjudiciales.ToList
        End If

    End Sub
    Private Sub btAEAmbitosPJ_Click(sender As Object, e As RoutedEventArgs)
        Dim todos As List(Of partidosjudiciales) = (From x In bd.partidosjudiciales Order By x.Nombre).ToList
        Dim dph As datosperitos = gcDPJudiciales.CurrentItem
        If dph Is Nothing Then Exit Sub
        ' The current assignments are restricted to links whose peritos record belongs to ra, so
        ' they can be preselected in the dialog.
        Dim partidos = (From x In dph.datospartidosjudiciales Where x.datosperitos.idColegiado = ra.idColegiado Select x.partidosjudiciales).ToList()
        Dim Dx As New dxwSeleccionPartidoJudicial(todos, partidos)
        If Dx.ShowDialog Then
            ' Existing links are replaced rather than compared: with A and B assigned and B and C
            ' selected, A and B are deleted and B and C are re-added. Counting down keeps each
            ' index valid even if a deletion shrinks the collection.
            For g = dph.datospartidosjudiciales.Count - 1 To 0 Step -1
                bd.datospartidosjudiciales.DeleteObject(dph.datospartidosjudiciales(g))
            Next
            For Each p In Dx.PartidosSeleccionados
                Dim Nuevo As New datospartidosjudiciales
                With Nuevo
                    .datosperitos = dph
                    .partidosjudiciales = p
                End With
                dph.datospartidosjudiciales.Add(Nuevo)
            Next
            ' The grid is rebound to a fresh snapshot, because the previous list does not see the
            ' deletions and additions.
            gcPartidosJudiciales.ItemsSource = dph.datospartidosjudiciales.ToList
        End If
    End Sub
    ''' <summary>
    ''' Works like btAEAmbitosPJ_Click, but reads from the tasadores master grid and refreshes its
    ''' own detail grid.
    ''' </summary>
    Private Sub btAEAmbitosPT_Click(sender As Object, e As RoutedEventArgs)
        Dim todos As List(Of partidosjudiciales) = (From x In bd.partidosjudiciales Order By x.Nombre).ToList
        Dim dph As datosperitos = gcDPTasadores.CurrentItem
        If dph Is Nothing Then Exit Sub
        Dim partidos = (From x In dph.datospartidosjudiciales Where x.datosperitos.idColegiado = ra.idColegiado Select x.partidosjudiciales).ToList()
        Dim Dx As New dxwSeleccionPartidoJudicial(todos, partidos)
        If Dx.ShowDialog Then
            For g = dph.datospartidosjudiciales.Count - 1 To 0 Step -1
                bd.datospartidosjudiciales.DeleteObject(dph.datospartidosjudiciales(g))
            Next
            For Each p In Dx.PartidosSeleccionados
                Dim Nuevo As New datospartidosjudiciales
                With Nuevo
                    .datosperitos = dph
                    .partidosjudiciales = p
                End With
                dph.datospartidosjudiciales.Add(Nuevo)
            Next
            gcPartidosJudicialesTas.ItemsSource = dph.datospartidosjudiciales.ToList

        End If
    End Sub

    Private Sub gcDPTasadores_CurrentItemChanged(sender As Object, e As CurrentItemChangedEventArgs) Handles gcDPTasadores.CurrentItemChanged
        Dim dph As datosperitos = gcDPTasadores.CurrentItem
        If dph Is Nothing Then
            gcPartidosJudicialesTas.ItemsSource = Nothing
        Else
            gcPartidosJudicialesTas.ItemsSource = dph.datospartidosjudiciales.ToList
        End If
    End Sub

    Private Sub tvAvisos_InitNewRow(sender As Object, e As DevExpress.Xpf.Grid.InitNewRowEventArgs) Handles tvAvisos.InitNewRow
        ' New notice rows are stamped with today's date, with no time part.
        gcAvisos.SetCellValue(e.RowHandle, "Fecha", Date.Today)
    End Sub

    Private Sub cbPendientesPago_Checked(sender As Object, e As RoutedEventArgs)
        ' Checking and unchecking both run the same refresh, so the invoice list is rebuilt on
        ' either change.
        EstableceItemsSourceFras()
    End Sub

    Private Sub cbPendientesPago_Unchecked(sender As Object, e As RoutedEventArgs)
        EstableceItemsSourceFras()
    End Sub
End Class
