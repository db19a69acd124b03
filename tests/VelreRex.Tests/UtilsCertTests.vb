Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Ocsp
Imports Org.BouncyCastle.X509
Imports VelreRex

''' <summary>
''' UtilsCert: what the signature checks of vote delegations and votes by mail (ucCompruebaFirmasDelegacionDeVotos,
''' ucEleccion) rest on: the signer's issuer, DN attributes, validity, and the OCSP response kept with the check.
''' </summary>
Public Class UtilsCertTests
    ''' <summary>
    ''' Both key pairs and certificates are shared by every test. The CA is self-signed, and Usuario
    ''' is issued by it, valid from 2024 to 2026, with its NIF as SERIALNUMBER.
    ''' </summary>
    Private Shared ReadOnly ClavesCA = Certificados.Claves()
    Private Shared ReadOnly ClavesUsuario = Certificados.Claves()
    Private Shared ReadOnly CA As Byte() = Certificados.Emite("CN=CA Pruebas,O=Colegio", ClavesCA, "CN=CA Pruebas,O=Colegio", ClavesCA, #1/1/2020#, #1/1/2040#)
    Private Shared ReadOnly Usuario As Byte() = Certificados.Emite("CN=Colegiado Uno,SERIALNUMBER=12345678Z", ClavesUsuario, "CN=CA Pruebas,O=Colegio", ClavesCA, #1/1/2024#, #1/1/2026#)

    <Fact>
    Public Sub CalcularSHA1Str_DaElHashEnHexadecimal()
        ' CalcularSHA1Str returns upper-case hex.
        Assert.Equal("A9993E364706816ABA3E25717850C26C9CD0D89D", UtilsCert.CalcularSHA1Str(Text.Encoding.ASCII.GetBytes("abc")))
    End Sub

    <Fact>
    Public Sub ValidoCertSinRevoc_ComprobaEmisorFirmaYVigencia()
        Dim msj As String = Nothing
        ' Checked at a given date: inside the validity period the result is True and msj Nothing;
        ' after it, False with "caducado".
        Assert.True(UtilsCert.ValidoCertSinRevoc(Usuario, CA, #6/1/2025#, msj))
        Assert.Null(msj)
        Assert.False(UtilsCert.ValidoCertSinRevoc(Usuario, CA, #6/1/2027#, msj))
        Assert.Contains("caducado", msj)
        ' This issuer has the CA's exact name but a different public key, so Usuario's signature
        ' fails against it; the name alone does not make it the issuer.
        Dim otro = Certificados.Emite("CN=CA Pruebas,O=Colegio", Certificados.Claves(), "CN=CA Pruebas,O=Colegio", ClavesCA, #1/1/2020#, #1/1/2040#)
        Assert.False(UtilsCert.ValidoCertSinRevoc(Usuario, otro, #6/1/2025#, msj))
        Assert.Contains("Firma NO válida", msj)
    End Sub

    <Fact>
    Public Sub BuscarCertPadre_EligeElQueFirma()
        Dim otraCA = Certificados.Emite("CN=Otra,O=Colegio", Certificados.Claves(), "CN=Otra,O=Colegio", ClavesCA, #1/1/2020#, #1/1/2040#)
        ' BuscarCertPadre returns the index of the candidate whose key verifies the certificate,
        ' or -1 when none does.
        Assert.Equal(1, UtilsCert.BuscarCertPadre(Usuario, {otraCA, CA}))
        Assert.Equal(-1, UtilsCert.BuscarCertPadre(Usuario, {otraCA}))
    End Sub

    <Fact>
    Public Sub ObtenerValorAtributoDN_LeeCNYNumeroDeSerie()
        ' By default the CN of the subject is read. delSubject:=False reads the issuer, an OID
        ' picks another attribute, and an absent attribute gives Nothing.
        Assert.Equal("Colegiado Uno", UtilsCert.ObtenerValorAtributoDN(Usuario))
        Assert.Equal("CA Pruebas", UtilsCert.ObtenerValorAtributoDN(Usuario, delSubject:=False))
        ' The signer's NIF (serialNumber) and a missing attribute (surname).
        Assert.Equal("12345678Z", UtilsCert.ObtenerValorAtributoDN(Usuario, "2.5.4.5", True))
        Assert.Null(UtilsCert.ObtenerValorAtributoDN(Usuario, "2.5.4.4"))
    End Sub

    ' An OCSP response on Cert (issued by CA) signed by Firmante; Cadena goes inside the response.
    Private Shared Function Ocsp(Firmante As AsymmetricCipherKeyPair, Cert As Byte(), Estado As CertificateStatus, Optional Cadena As Byte() = Nothing) As Byte()
        ' The CertificateID is always built with CA as issuer, whoever signs. The response is
        ' produced at 1 June 2025, inside every validity period used here.
        Dim g As New BasicOcspRespGenerator(Firmante.Public)
        Dim p As New X509CertificateParser()
        g.AddResponse(New CertificateID(CertificateID.HashSha1, p.ReadCertificate(CA), p.ReadCertificate(Cert).SerialNumber), Estado)
        Dim cadenaX = If(Cadena Is Nothing, Nothing, {p.ReadCertificate(Cadena)})
        Return New OcspRespGenerator().Generate(OcspRespGenerator.Successful, g.Generate("SHA256WITHRSA", Firmante.Private, cadenaX, #6/1/2025#)).GetEncoded()
    End Function

    <Fact>
    Public Sub IntegrosCertYRespuestaOCSP_FirmaDelEmisorODeSuResponderYMismoCertificado()
        Dim msj As String = Nothing, responder As Byte() = Nothing
        ' Signed by the CA's own key, the response is accepted and responder returns the CA
        ' certificate.
        Assert.True(UtilsCert.IntegrosCertYRespuestaOCSP(Usuario, {CA}, Ocsp(ClavesCA, Usuario, CertificateStatus.Good), #6/1/2025#, Nothing, Nothing, Nothing, responder, msj))
        Assert.Null(msj)
        Assert.Equal(CA, responder)

        ' A responder of the CA (OCSPSigning) inside the response signs for it, while it is valid.
        Dim ClavesResponder = Certificados.Claves()
        ' r is issued by the CA and valid from 2024 to 2026. Embedded in the response, it becomes
        ' the returned responder, and at a 2027 date its expiry makes the check fail.
        Dim r = Certificados.Emite("CN=OCSP Pruebas", ClavesResponder, "CN=CA Pruebas,O=Colegio", ClavesCA, #1/1/2024#, #1/1/2026#, True)
        Assert.True(UtilsCert.IntegrosCertYRespuestaOCSP(Usuario, {CA}, Ocsp(ClavesResponder, Usuario, CertificateStatus.Good, r), #6/1/2025#, Nothing, Nothing, Nothing, responder, msj))
        Assert.Equal(r, responder)
        Assert.False(UtilsCert.IntegrosCertYRespuestaOCSP(Usuario, {CA}, Ocsp(ClavesResponder, Usuario, CertificateStatus.Good, r), #6/1/2027#, Nothing, Nothing, Nothing, responder, msj))
        Assert.Contains("Validando Responder", msj)

        ' Signed by another key, about another certificate, or the signer's issuer not among the trusted ones.
        Assert.False(UtilsCert.IntegrosCertYRespuestaOCSP(Usuario, {CA}, Ocsp(Certificados.Claves(), Usuario, CertificateStatus.Good), #6/1/2025#, Nothing, Nothing, Nothing, responder, msj))
        Assert.Contains("Firma NO válida", msj)
        Dim otro = Certificados.Emite("CN=Colegiado Dos", Certificados.Claves(), "CN=CA Pruebas,O=Colegio", ClavesCA, #1/1/2024#, #1/1/2026#)
        Assert.False(UtilsCert.IntegrosCertYRespuestaOCSP(Usuario, {CA}, Ocsp(ClavesCA, otro, CertificateStatus.Good), #6/1/2025#, Nothing, Nothing, Nothing, responder, msj))
        Assert.Contains("NO corresponde a la respuesta OCSP", msj)
        ' With only r trusted, the signer's issuer is missing, and responder is reset to Nothing
        ' on this failure.
        Assert.False(UtilsCert.IntegrosCertYRespuestaOCSP(Usuario, {r}, Ocsp(ClavesCA, Usuario, CertificateStatus.Good), #6/1/2025#, Nothing, Nothing, Nothing, responder, msj))
        Assert.Contains("No se ha encontrado certificado emisor", msj)
        Assert.Null(responder)
    End Sub

    <Fact>
    Public Sub RespuestaOCSP_CamposYTextoQueSeGuardanConLaComprobacion()
        ' A UTC revocation time with reason 1 is read back unchanged, and the serial matches the
        ' certificate's serial bytes.
        Dim revocadoEl = New Date(2025, 5, 1, 0, 0, 0, DateTimeKind.Utc)
        Dim revocado = Ocsp(ClavesCA, Usuario, New RevokedStatus(revocadoEl, 1))
        Dim c = UtilsCert.LeerCamposRespuestaOCSP(revocado)
        Assert.Equal(UtilsCert.EstadoRevocEnum.Revocado, c.certStatus)
        Assert.Equal(1, c.revocationReason)
        Assert.Equal(revocadoEl, c.revocationTimeUTC)
        Assert.Equal(New X509CertificateParser().ReadCertificate(Usuario).SerialNumber.ToByteArray, c.certSerialNumber)
        ' The text form puts one "name: value" field per piece, joined by the separator given.
        Dim t = UtilsCert.RespuestaOCSPToString(revocado, "|").Split("|"c)
        Assert.Equal("responseStatus: 0", t(0))
        Assert.Contains("certStatus: 1 (revoked)", t)
        Assert.Contains("revocationReason: 1", t)
        Assert.Equal("Clave comprometida (CodRev=1)", UtilsCert.RevocationReasonToString(c.revocationReason))
        Assert.Equal("Correcto (no revocado)", UtilsCert.EstadoRevocToString(UtilsCert.LeerCamposRespuestaOCSP(Ocsp(ClavesCA, Usuario, CertificateStatus.Good)).certStatus))

        ' A response that is not 'successful' carries only its status.
        Dim masTarde = New OcspRespGenerator().Generate(OcspRespGenerator.TryLater, Nothing).GetEncoded()
        Assert.Equal("responseStatus: 3", UtilsCert.RespuestaOCSPToString(masTarde))
        Assert.Equal(0, UtilsCert.LeerCamposRespuestaOCSP(masTarde).numResponses)
        ' Without a responder URL in the certificate or given, no query is made.
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() UtilsCert.ConsultarInfoRevoc(Usuario, {CA}))
        Assert.Contains("No se dispone de la URL del Responder OCSP", ex.Message)
    End Sub
End Class
