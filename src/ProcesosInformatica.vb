' Administrative maintenance actions for the digital signing and PKI service, each a shared method
' called independently from the user interface. They read and change records in the COASVD context
' and in the certificate database reached at "localhost", so the certificate actions must run on
' the server machine itself. Results are shown in DevExpress message boxes or a
' tsWPF.VentanaMensajes window. Unexpected failures are logged through ErrorNoControlado and then
' shown to the user; the two file-information viewers only show the message.
Imports bdCOASVD
Imports BBDDServidor
Imports DevExpress.Xpf.Core
Imports Microsoft.Win32
Imports PKICOAS
Imports System.Windows
Imports tsWPF.UtilidadesWPF

Public Class ProcesosInformatica
    Public Shared Sub RelanzaServicioVerifactu()
        Try
            Dim dbCV As COASVDEntities = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
            ' First throws if there is no "VF.CONF" row; the outer Catch then logs it and shows
            ' the error. Clearing Fecha2 and saving is the only data change behind the relaunch
            ' message.
            Dim ServicioVerifactu As Enumeraciones = dbCV.Enumeraciones.First(Function(x) x.Codigo = "VF.CONF")
            ServicioVerifactu.Fecha2 = Nothing
            dbCV.SaveChanges()
            DXMessageBox.Show("Se relanzará de nuevo los procesos verifactu", "Información")
        Catch ex As Exception
            bdCOASVD.Utilidades.ErrorNoControlado("RelanzaServicioVerifactu", ex, Nothing)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    Public Shared Sub MuestraInfoFich()
        Dim ofd As New OpenFileDialog
        ' Nothing happens if the dialog is cancelled, because ShowDialog returns a Boolean? that
        ' is False or Nothing.
        If ofd.ShowDialog Then
            Try
                Dim dbCV As COASVDEntities = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
                ' The second argument is passed as True, the same value used for the signed-file
                ' variant below. The result's ToString text is what the window displays.
                Dim infoF As PKI_SOLDEREL.InfoFich = PKI_SOLDEREL.LeerInfoFich(ofd.FileName, True)
                Dim vm As New tsWPF.VentanaMensajes
                vm.Texto.Text = infoF.ToString
                vm.Titulo.Content = "Información de Fichero PKI: " & ofd.FileName
                vm.ShowDialog()
            Catch ex As Exception
                DXMessageBox.Show(ex.Message, "Error Mostrando Información de Fichero PKI")
            End Try
        End If
    End Sub

    Public Shared Sub MuestraInfoFichFirmado()
        Dim ofd As New OpenFileDialog
        If ofd.ShowDialog Then
            Try
                Dim dbCV As COASVDEntities = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
                ' Unlike the unsigned reader, this reader also receives the value Enlace_PKI.dv
                ' builds from the new COASVD context.
                Dim infoF As PKI_SOLDEREL.InfoFichFirmado = PKI_SOLDEREL.LeerInfoFichFirmado(ofd.FileName, Enlace_PKI.dv(dbCV, Nothing), True)
                Dim vm As New tsWPF.VentanaMensajes
                vm.Texto.Text = infoF.ToString
                vm.Titulo.Content = "Información de Fichero Firmado: " & ofd.FileName
                vm.ShowDialog()
            Catch ex As Exception
                DXMessageBox.Show(ex.Message, "Error Mostrando Información de Fichero Firmado")
            End Try
        End If
    End Sub

    Public Shared Sub EstadisticasCertificadosEF()
        Try
            DXMessageBox.Show("Atención esta utilidad solo se puede ejecutar desde los servidores visdig", "Atención")
            ' Both dates are later read with .Value, so an empty date fails there and is reported
            ' by the Catch.
            Dim cfr As New tsWPF.dxwIntervaloFechas(Nothing, Nothing, "Introduzca intervalo de Fechas", True, True)
            If cfr.ShowDialog Then
                Dim dbCV As COASVDEntities = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
                Dim cbd As tCAD = BBDDServidor.Utilidades.ObtieneCBD(False, "localhost")
                Dim DBSV As BBDDServidor.servidorveEntities = BBDDServidor.Utilidades.NuevaConexion(cbd, "localhost")
                ' Base set: every "CERTIFICADO" row whose code starts with "CLG-". It is loaded
                ' into memory because the later grouping and Contains checks run on these lists.
                Dim cniff As List(Of certificados) = (From x In DBSV.certificados Where x.Tipo = "CERTIFICADO" And x.Codigo.StartsWith("CLG-")).ToList
                ' Holds the IDs of certificates whose revocation was published before the end
                ' date; this feeds the active count below.
                Dim cniffr As List(Of String) = (From x In DBSV.revocaciones Where x.Fecha_Publicacion_CRL < cfr.FechaFinal.Value Select x.CERT_ID).ToList
                ' Groups by DNI, so each holder is counted at most once in the new-sign-up and
                ' renewal figures.
                Dim cgcff = cniff.GroupBy(Function(x) x.DNI).ToList
                Dim cniffSEV As List(Of String) = (From X In dbCV.Colegiados Where X.ProvinciaResidencia = "SEVILLA" Select X.NIF).ToList
                Dim ncc As Integer = 0
                Dim ncsev As Integer = 0
                Dim ncre As Integer = 0
                For Each cc As IGrouping(Of String, certificados) In cgcff
                    ' A holder's earliest certificate decides whether they are a new sign-up.
                    Dim cccs As certificados = cc.OrderBy(Function(x) x.Fecha_Creacion).First
                    ' If the earliest creation date is Nothing, the comparison gives Nothing, and
                    ' VB's If treats it as False, sending the holder to the renewal branch.
                    Dim CREAEnIntervalo As Boolean? = (cccs.Fecha_Creacion >= cfr.FechaInicial) And (cccs.Fecha_Creacion <= cfr.FechaFinal)
                    If CREAEnIntervalo Then
                        ncc += 1
                        If cniffSEV.Contains(cccs.DNI) Then ncsev += 1
                    Else
                        ' Renewal rule: the first certificate predates the interval and at least
                        ' one certificate falls inside it. Example for the interval 2023-01-01 to
                        ' 2023-12-31: certificates from 2020 and 2023-06 give one renewal, while a
                        ' single certificate from 2020 gives none.
                        Dim TieneAnteriores As Boolean? = cccs.Fecha_Creacion < cfr.FechaInicial.Value
                        TieneAnteriores = If(cc.Any(Function(x) (x.Fecha_Creacion >= cfr.FechaInicial.Value) And (x.Fecha_Creacion <= cfr.FechaFinal.Value)), TieneAnteriores, False)
                        If TieneAnteriores Then ncre += 1
                    End If
                Next
                Dim ccAct As List(Of certificados) = (From x In cniff Where x.Fecha_Caducidad > cfr.FechaFinal.Value And Not (cniffr.Contains(x.CERT_ID))).ToList
                Dim ncactt As Integer = ccAct.Count
                Dim ncactts As Integer = (From x In ccAct Where cniffSEV.Contains(x.DNI)).Count
                ' N0 formats the counts with thousands separators for the current culture.
                Dim msg As String = "Número de altas en el sistema de Visado Digital: " & ncc.ToString("N0") & vbCrLf
                msg &= "Número de altas en el sistema de Visado Digital (Colegiados de Sevilla): " & ncsev.ToString("N0") & vbCrLf
                msg &= "Número de certificados activos a fecha  " & cfr.FechaFinal.Value.ToString("dd-MM-yyyy") & ": " & ncactt.ToString("N0") & vbCrLf
                msg &= "Número de certificados activos a fecha  " & cfr.FechaFinal.Value.ToString("dd-MM-yyyy") & " (Colegiados de Sevilla): " & ncactts.ToString("N0") & vbCrLf
                msg &= "Número de certificados renovados (" & cfr.FechaInicial.Value.ToString("dd-MM-yyyy") & " - " & cfr.FechaFinal.Value.ToString("dd-MM-yyyy") & "): " & ncre.ToString("N0") & vbCrLf
                Dim vm As New tsWPF.VentanaMensajes
                vm.Title = "Estadísticas de certificados"
                vm.Texto.Text = msg
                vm.Titulo.Content = "Estadísticas de certificados " & cfr.FechaInicial.Value.ToString("dd-MM-yyyy") & " - " & cfr.FechaFinal.Value.ToString("dd-MM-yyyy")
                vm.ShowDialog()
            End If
        Catch ex As Exception
            bdCOASVD.Utilidades.ErrorNoControlado("EstadisticasCertificadosEF", ex, Nothing)
            DXMessageBox.Show(ex.Message, "Error en Estadisticas Certificados")
        End Try
    End Sub

    Public Shared Sub FuerzaActualizacionCRLs()
        Try
            ' The aPKI(True) call is paired with aPKI(False) in the Finally block, so the second
            ' call also runs when the update throws.
            Enlace_PKI.aPKI(True)
            ProcesosServidor.Enlace_PKI.FuerzaActualizacionCRL()
            DXMessageBox.Show("Actualización finalizada", "Atención")
        Catch ex As Exception
            bdCOASVD.Utilidades.ErrorNoControlado("FuerzaActualizacionCRLs", ex, Nothing)
            DXMessageBox.Show(ex.Message, "Error en Estadisticas Certificados")
        Finally
            Enlace_PKI.aPKI(False)
        End Try
    End Sub
    Public Shared Sub CopiaCRLSaSQLS()
        Try
            ' Its error handler logs under the name "FuerzaActualizacionCRLs", so log entries from
            ' both CRL actions share that label.
            ProcesosServidor.Enlace_PKI.COPIACRLASQLS()
            DXMessageBox.Show("Actualización finalizada", "Atención")
        Catch ex As Exception
            bdCOASVD.Utilidades.ErrorNoControlado("FuerzaActualizacionCRLs", ex, Nothing)
            DXMessageBox.Show(ex.Message, "Error en Estadisticas Certificados")
        End Try
    End Sub
    Public Shared Sub GeneraNuevoCertificadoREGENTDIG()
        Try
            If DXMessageBox.Show("Atención solo se puede ejecutar desde VISDIG1. ¿Desea Continuar?", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                Dim srch As String = "REGENTDIG"
                Dim arch As String = "CA-COLEGIO"
                ' Answering No switches both the new record's code and the issuing CA record to
                ' their G2 forms.
                If DXMessageBox.Show("¿CA G1?", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.No Then
                    srch = "REGENTDIG-G2"
                    arch = "CA-COLEGIO-G2"
                End If
                Dim dbCV As COASVDEntities = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
                Dim cbd As tCAD = BBDDServidor.Utilidades.ObtieneCBD(False, "localhost")
                Dim DBSV As BBDDServidor.servidorveEntities = BBDDServidor.Utilidades.NuevaConexion(cbd, "localhost")
                ' The CA record is converted with RegistroADatosCertificado and passed as the
                ' first argument to CrearCertificado; First throws if no record has that code.
                Dim cCRE As PKI_SOLDEREL.DatosCertificado = Enlace_PKI.RegistroADatosCertificado(DBSV.certificados.First(Function(x) x.Codigo = arch))
                Dim dc As PKICOAS.PKI_SOLDEREL.DatosCertificado = PKICOAS.PKI_SOLDEREL.CrearCertificado(cCRE, PKI_SOLDEREL.TipoCertificadoEnum.Certificado, Enlace_PKI.dv(dbCV, Nothing), "Registro de Entrada Digital", Nothing, Nothing, Nothing, 0, -1, Nothing)
                Dim newCertSRV As New certificados
                ' The new row joins the context before its fields are filled. Nothing is written
                ' until SaveChanges. Each run adds another row and leaves earlier ones with the
                ' same code in place.
                DBSV.certificados.AddObject(newCertSRV)
                newCertSRV.Codigo = srch
                newCertSRV.Tipo = "REGENTDIG"
                newCertSRV.Titulo = dc.Titulo
                newCertSRV.Tipo_Contenido = dc.TipoContenido
                newCertSRV.CERT_ID = dc.CertIDhex
                newCertSRV.Fecha_Creacion = Now
                newCertSRV.Fecha_Validez = dc.ValidoDesde
                newCertSRV.Fecha_Caducidad = dc.ValidoHasta
                newCertSRV.Contenedor_Claves = dc.ContenedorClavesBin
                DBSV.SaveChanges()
            End If
        Catch ex As Exception
            bdCOASVD.Utilidades.ErrorNoControlado("GeneraNuevoCertificadoREGENTDIG", ex, Nothing)
            DXMessageBox.Show(ex.Message, "Error en Estadisticas Certificados")
        End Try
    End Sub

    Public Shared Sub GeneraAlmacenContrasennas()
        Try
            If DXMessageBox.Show("Atención solo se puede ejecutar desde VISDIG1. ¿Desea Continuar?", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                ' The store password is built by concatenating "c" with a Replace applied to a
                ' fixed literal; the resulting string is passed to CrearAlmacenContraseñas.
                Dim cs_Pub As String = "c" & "<CLAVE_ALMACEN_CONTRASENNAS>".Replace("ñ", "Public Shared ")
                Dim cbd As tCAD = BBDDServidor.Utilidades.ObtieneCBD(False, "localhost")
                Dim DBSV As BBDDServidor.servidorveEntities = BBDDServidor.Utilidades.NuevaConexion(cbd, "localhost")
                Dim archSalida As String = "C:\TMP\msdgl32.ocx"
                Dim ccreg As List(Of certificados) = (From x In DBSV.certificados Where x.Tipo = "REGENTDIG").ToList
                ' Upper bound count+2 gives count+3 slots: all REGENTDIG records and then three CA
                ' records. Example: with 2 REGENTDIG rows, indices 0-1 hold them and 2, 3 and 4
                ' hold the three certificates added below.
                Dim cpwdSRV(1 + ccreg.Count + 1) As PKI_SOLDEREL.DatosCertificado
                ' Starts at 0 and continues after the loop, so the fixed certificates follow the
                ' REGENTDIG entries directly.
                Dim i As Integer
                For Each cpwd As certificados In ccreg
                    cpwdSRV(i) = Enlace_PKI.RegistroADatosCertificado(cpwd)
                    i += 1
                Next
                ' Ordering by Fecha_Validez descending picks the record that became valid most
                ' recently when a code has several rows.
                Dim cpt As PKI_SOLDEREL.DatosCertificado = Enlace_PKI.RegistroADatosCertificado((From x In DBSV.certificados Where x.Codigo = "CA-COLEGIADOS" Order By x.Fecha_Validez Descending).First)
                cpwdSRV(i) = cpt
                i += 1
                Dim cpt2 As PKI_SOLDEREL.DatosCertificado = Enlace_PKI.RegistroADatosCertificado((From x In DBSV.certificados Where x.Codigo = "CA-COLEGIADOS-G2" Order By x.Fecha_Validez Descending).First)
                cpwdSRV(i) = cpt2
                i += 1
                Dim cptpsi As PKI_SOLDEREL.DatosCertificado = Enlace_PKI.RegistroADatosCertificado((From x In DBSV.certificados Where x.Codigo = "CONTABILIDAD" Order By x.Fecha_Validez Descending).First)
                cpwdSRV(i) = cptpsi
                ' Any existing output file is deleted before the new store is written to that
                ' path.
                If System.IO.File.Exists(archSalida) Then System.IO.File.Delete(archSalida)
                UtilsBArray.Array2Fichero(PKI_SOLDEREL.CrearAlmacenContraseñas(cpwdSRV, cs_Pub), "Guardando en disco PasswordStore del " &
                                                        "Servidor.", archSalida, False)
            End If
        Catch ex As Exception
            bdCOASVD.Utilidades.ErrorNoControlado("GeneraAlmacenContrasennas", ex, Nothing)
            DXMessageBox.Show(ex.Message, "Error en Estadisticas Certificados ")
        End Try
    End Sub

End Class
