' Working replacement of PKICOAS's PKI_SOLDEREL (the association's PKI), written from its callers in VelreRex,
' over BouncyCastle. Formats of this replacement (DER):
'   key container  SEQUENCE { INTEGER 1, Certificate, [0] EXPLICIT PrivateKeyInfo OPTIONAL } (a bare certificate is read too)
'   CRL container  SEQUENCE { INTEGER 1, CertificateList, Certificate of the issuer }
'   signed file    CMS SignedData with the content inside
'   password store "PKIALM1", salt, IV, AES-256-CBC of SEQUENCE OF { CertIDhex, key container }, HMAC-SHA256
' A certificate's id (CertIDhex) is the SHA-1 of its DER encoding in upper-case hex.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports Org.BouncyCastle.Asn1
Imports Org.BouncyCastle.Asn1.X509
Imports Org.BouncyCastle.Cms
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Crypto.Operators
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509
Imports Org.BouncyCastle.X509.Extension
Imports BigInteger = Org.BouncyCastle.Math.BigInteger
Imports X509Certificate = Org.BouncyCastle.X509.X509Certificate

Namespace PKICOAS
    Public Class PKI_SOLDEREL

        Public Enum TipoCertificadoEnum
            ''' <summary>A certificate of a service (e.g. the digital entry register); policy Servicio.</summary>
            Certificado
            ''' <summary>Policy Profesional.</summary>
            ArquitectoVisado
            ''' <summary>Policy Administrativo.</summary>
            AdministrativoVisado
        End Enum

        <Flags>
        Public Enum PoliticasCertEnum
            ''' <summary>No policy is required of the signer's certificate.</summary>
            Ninguna = 0
            Profesional = 1
            Administrativo = 2
            Servicio = 4
            ''' <summary>Qualified certificate on a secure device (ETSI QCP-n-qscd / QCP-l-qscd).</summary>
            QSCD = 8
        End Enum

        Public Enum LocalizacionEnum
            Gestion
            ''' <summary>Only here may a CA's key sign a CRL.</summary>
            Servidor
        End Enum

        Public Enum ModoValidacionEnum
            ''' <summary>Every certificate of the chain needs a current CRL of its issuer.</summary>
            CRLObligatoria
            ''' <summary>A CRL is checked when the issuer has one; an issuer without a CRL is accepted.</summary>
            CVOn_CRLDisponible
        End Enum

        Public Const TipoContenidoCertificado As Integer = 1
        Public Const TipoContenidoCertificadoYClave As Integer = 2

        Private Const OidPoliticas As String = "2.25.296278981700025421619480157165568878651"
        Private Shared ReadOnly OidsQSCD As String() = {"0.4.0.194112.1.2", "0.4.0.194112.1.3"}
        Private Const AlfabetoCodigo As String = "ABCDEFGHJKLMNPQRSTUVWXYZ23456789"
        Private Shared ReadOnly MarcaAlmacen As Byte() = Encoding.ASCII.GetBytes("PKIALM1")

        ''' <summary>Where this process runs; set by A.</summary>
        Public Shared Property Localizacion As LocalizacionEnum = LocalizacionEnum.Gestion

        ''' <summary>Marks the point of the program that uses the PKI and where it runs (Servidor or Gestion).</summary>
        Public Shared Sub A(Registro As Byte(), Localizacion As LocalizacionEnum, Progreso As Progreso)
            PKI_SOLDEREL.Localizacion = Localizacion
        End Sub

#Region "Hashes y códigos secretos"
        Public Shared Function CalcularHashSHA256(Datos As Byte()) As String
            Using sha = SHA256.Create()
                Return AHex(sha.ComputeHash(Datos))
            End Using
        End Function

        ''' <summary>The SHA-256 of the file's bytes, in upper-case hex.</summary>
        Public Shared Function CalcularHashSHA256(Fichero As String) As String
            Using sha = SHA256.Create(), fs = File.OpenRead(Fichero)
                Return AHex(sha.ComputeHash(fs))
            End Using
        End Function

        ''' <summary>
        ''' A new random code "XXXX-XXXX-XXXX" (letters and digits that can't be confused); its last character is a
        ''' check of the person's document and personal number, so a code given to one person fails for another.
        ''' </summary>
        Public Shared Function GenerarCodigoSecreto(DocIdentidad As String, NumPersonal As String) As String
            If NormalizaCodigo(DocIdentidad) = "" AndAlso NormalizaCodigo(NumPersonal) = "" Then
                Throw New TSException("El código secreto necesita el documento de identidad o el número personal", "PKI.CODIGO_SIN_TITULAR")
            End If
            Dim azar(10) As Byte
            Using rng = RandomNumberGenerator.Create()
                rng.GetBytes(azar)
            End Using
            Dim cuerpo As New StringBuilder
            For Each b In azar
                cuerpo.Append(AlfabetoCodigo(b Mod AlfabetoCodigo.Length))
            Next
            Dim control = CalcularHashSHA256(Encoding.UTF8.GetBytes(NormalizaCodigo(DocIdentidad) & "|" & NormalizaCodigo(NumPersonal) & "|" & cuerpo.ToString))
            Dim codigo = cuerpo.ToString & AlfabetoCodigo(Convert.ToInt32(control.Substring(0, 2), 16) Mod AlfabetoCodigo.Length)
            Return codigo.Substring(0, 4) & "-" & codigo.Substring(4, 4) & "-" & codigo.Substring(8, 4)
        End Function

        ''' <summary>The hash kept for a secret code; case, spaces and dashes of the typed code don't count.</summary>
        Public Shared Function HashCodigoSecreto(CodigoSecreto As String) As String
            Dim c = NormalizaCodigo(CodigoSecreto)
            If c = "" Then Throw New TSException("El código secreto está vacío", "PKI.CODIGO_VACIO")
            Return CalcularHashSHA256(Encoding.UTF8.GetBytes(c))
        End Function

        Private Shared Function NormalizaCodigo(Texto As String) As String
            Return If(Texto, "").ToUpperInvariant.Replace("-", "").Replace(" ", "").Trim
        End Function

        Private Shared Function AHex(b As Byte()) As String
            Return BitConverter.ToString(b).Replace("-", "")
        End Function
#End Region

#Region "Certificados"
        Public Class DatosCertificado
            Public Property CertIDhex As String
            Public Property ContenedorClavesBin As Byte()
            Public Property DocIdentidad As String
            Public Property NumPersonal As String
            ''' <summary>TipoContenidoCertificado or TipoContenidoCertificadoYClave.</summary>
            Public Property TipoContenido As Integer
            Public Property Titulo As String
            Public Property ValidoDesde As Date
            Public Property ValidoHasta As Date

            Friend Function Certificado() As X509Certificate
                Dim c As X509Certificate = Nothing
                LeeContenedorClaves(ContenedorClavesBin, c, Nothing)
                Return c
            End Function

            Public Overrides Function ToString() As String
                Return Titulo & " [" & CertIDhex & "] " & If(DocIdentidad <> "", DocIdentidad & " ", "") &
                    "válido del " & ValidoDesde.ToString("dd/MM/yyyy HH:mm") & " al " & ValidoHasta.ToString("dd/MM/yyyy HH:mm")
            End Function
        End Class

        Public Shared Function ContenedorClavesBinAdatosCertificado(ContenedorClavesBin As Byte()) As DatosCertificado
            Dim c As X509Certificate = Nothing, k As AsymmetricKeyParameter = Nothing
            LeeContenedorClaves(ContenedorClavesBin, c, k)
            Return New DatosCertificado With {
                .CertIDhex = CertID(c), .ContenedorClavesBin = ContenedorClavesBin,
                .Titulo = ValorNombre(c.SubjectDN, X509Name.CN), .DocIdentidad = ValorNombre(c.SubjectDN, X509Name.SerialNumber),
                .NumPersonal = ValorNombre(c.SubjectDN, X509Name.UID),
                .TipoContenido = If(k Is Nothing, TipoContenidoCertificado, TipoContenidoCertificadoYClave),
                .ValidoDesde = c.NotBefore.ToLocalTime, .ValidoHasta = c.NotAfter.ToLocalTime}
        End Function

        ''' <summary>
        ''' Issues a certificate signed by Emisor (whose container must hold its key and which must be valid at dv's date):
        ''' subject CN=Titulo, SERIALNUMBER=DocIdentidad, UID=NumPersonal, E=Email (empty parts left out), the policy
        ''' of its type, a new 2048-bit RSA key, AñosValidez years (≤ 0: 5 for Certificado, 3 for people) but never past
        ''' the issuer's end. NumeroSerie ≤ 0 takes a random serial. Returns the new container with its key.
        ''' </summary>
        Public Shared Function CrearCertificado(Emisor As DatosCertificado, Tipo As TipoCertificadoEnum, dv As DatosValidacion, Titulo As String,
                                                DocIdentidad As String, NumPersonal As String, Email As String, NumeroSerie As Long,
                                                AñosValidez As Double, Progreso As Progreso) As DatosCertificado
            Progreso.Inicia(Progreso, 3)
            If String.IsNullOrWhiteSpace(Titulo) Then Throw New TSException("El certificado necesita un título", "PKI.TITULO_OBLIGATORIO")
            Dim ce As X509Certificate = Nothing, clave As AsymmetricKeyParameter = Nothing
            LeeContenedorClaves(Emisor.ContenedorClavesBin, ce, clave)
            If clave Is Nothing Then Throw New TSException("El contenedor del emisor no tiene su clave privada", "PKI.EMISOR_SIN_CLAVE")
            ' The issuer must be within its validity period at dv's date (now without dv). Its chain is not checked against
            ' dv's roots: the G1 CA issues under the dv of the current roots (GeneraNuevoCertificadoREGENTDIG).
            Dim fecha = If(dv Is Nothing, Date.Now, dv.FechaReferencia)
            If Not ce.IsValid(fecha.ToUniversalTime) Then
                Throw New TSException("El certificado emisor " & ValorNombre(ce.SubjectDN, X509Name.CN) & " no es válido en la fecha " & fecha.ToString("dd/MM/yyyy HH:mm"), "PKI.EMISOR_NO_VALIDO")
            End If
            Progreso.Avanza(Progreso, 1)

            Dim gk As New RsaKeyPairGenerator()
            gk.Init(New KeyGenerationParameters(New SecureRandom(), 2048))
            Dim claves = gk.GenerateKeyPair()
            Progreso.Avanza(Progreso, 2)

            Dim oids As New ArrayList From {X509Name.CN}, valores As New ArrayList From {Titulo}
            For Each p In {New KeyValuePair(Of DerObjectIdentifier, String)(X509Name.SerialNumber, DocIdentidad),
                           New KeyValuePair(Of DerObjectIdentifier, String)(X509Name.UID, NumPersonal),
                           New KeyValuePair(Of DerObjectIdentifier, String)(X509Name.EmailAddress, Email)}
                If Not String.IsNullOrWhiteSpace(p.Value) Then oids.Add(p.Key) : valores.Add(p.Value.Trim)
            Next
            If AñosValidez <= 0 Then AñosValidez = If(Tipo = TipoCertificadoEnum.Certificado, 5, 3)
            Dim desde = Date.UtcNow.AddMinutes(-5)
            Dim hasta = desde.AddDays(365.25 * AñosValidez)
            If hasta > ce.NotAfter Then hasta = ce.NotAfter

            Dim g As New X509V3CertificateGenerator()
            g.SetSerialNumber(If(NumeroSerie > 0, BigInteger.ValueOf(NumeroSerie), New BigInteger(63, New SecureRandom()).Add(BigInteger.One)))
            g.SetIssuerDN(ce.SubjectDN)
            g.SetSubjectDN(New X509Name(oids, valores))
            g.SetNotBefore(desde)
            g.SetNotAfter(hasta)
            g.SetPublicKey(claves.Public)
            g.AddExtension(X509Extensions.BasicConstraints, True, New BasicConstraints(False))
            g.AddExtension(X509Extensions.KeyUsage, True, New KeyUsage(KeyUsage.DigitalSignature Or KeyUsage.NonRepudiation Or KeyUsage.KeyEncipherment))
            g.AddExtension(X509Extensions.CertificatePolicies, False, New CertificatePolicies(New PolicyInformation(New DerObjectIdentifier(OidPoliticas & "." & CInt(PoliticaDe(Tipo)).ToString))))
            g.AddExtension(X509Extensions.SubjectKeyIdentifier, False, New SubjectKeyIdentifierStructure(claves.Public))
            g.AddExtension(X509Extensions.AuthorityKeyIdentifier, False, New AuthorityKeyIdentifierStructure(ce))
            Dim nuevo = g.Generate(New Asn1SignatureFactory(AlgoritmoFirma(clave), clave))
            Progreso.Avanza(Progreso, 3)
            Return ContenedorClavesBinAdatosCertificado(CreaContenedorClaves(nuevo, claves.Private))
        End Function

        Private Shared Function PoliticaDe(Tipo As TipoCertificadoEnum) As PoliticasCertEnum
            Select Case Tipo
                Case TipoCertificadoEnum.ArquitectoVisado : Return PoliticasCertEnum.Profesional
                Case TipoCertificadoEnum.AdministrativoVisado : Return PoliticasCertEnum.Administrativo
                Case Else : Return PoliticasCertEnum.Servicio
            End Select
        End Function

        ''' <summary>The policies (of this PKI, or ETSI QSCD) that a certificate carries.</summary>
        Friend Shared Function PoliticasDe(c As X509Certificate) As PoliticasCertEnum
            Dim r = PoliticasCertEnum.Ninguna
            Dim ext = c.GetExtensionValue(X509Extensions.CertificatePolicies)
            If ext Is Nothing Then Return r
            For Each pi As PolicyInformation In CertificatePolicies.GetInstance(X509ExtensionUtilities.FromExtensionValue(ext)).GetPolicyInformation()
                Dim id = pi.PolicyIdentifier.Id
                If OidsQSCD.Contains(id) Then
                    r = r Or PoliticasCertEnum.QSCD
                ElseIf id.StartsWith(OidPoliticas & ".") Then
                    Dim v As Integer
                    If Integer.TryParse(id.Substring(OidPoliticas.Length + 1), v) Then r = r Or CType(v, PoliticasCertEnum)
                End If
            Next
            Return r
        End Function

        Friend Shared Sub LeeContenedorClaves(Contenedor As Byte(), ByRef Cert As X509Certificate, ByRef Clave As AsymmetricKeyParameter)
            If Contenedor Is Nothing OrElse Contenedor.Length = 0 Then Throw New TSException("El contenedor de claves está vacío", "PKI.CONTENEDOR_VACIO")
            Dim s As Asn1Sequence
            Try
                s = Asn1Sequence.GetInstance(Asn1Object.FromByteArray(Contenedor))
                If TypeOf s(0) Is Asn1Sequence Then ' a bare certificate
                    Cert = New X509Certificate(X509CertificateStructure.GetInstance(s))
                    Clave = Nothing
                    Return
                End If
                Cert = New X509Certificate(X509CertificateStructure.GetInstance(s(1)))
                Clave = If(s.Count > 2, PrivateKeyFactory.CreateKey(Org.BouncyCastle.Asn1.Pkcs.PrivateKeyInfo.GetInstance(Asn1TaggedObject.GetInstance(s(2)).GetObject())), Nothing)
            Catch ex As Exception
                Throw New TSException("El contenedor de claves no es válido", ex, "PKI.CONTENEDOR_NO_VALIDO")
            End Try
        End Sub

        Friend Shared Function CreaContenedorClaves(Cert As X509Certificate, Clave As AsymmetricKeyParameter) As Byte()
            Dim v As New Asn1EncodableVector(New DerInteger(1), Cert.CertificateStructure)
            If Clave IsNot Nothing Then v.Add(New DerTaggedObject(True, 0, PrivateKeyInfoFactory.CreatePrivateKeyInfo(Clave)))
            Return New DerSequence(v).GetDerEncoded()
        End Function

        Friend Shared Function CertID(c As X509Certificate) As String
            Using sha = SHA1.Create()
                Return AHex(sha.ComputeHash(c.GetEncoded()))
            End Using
        End Function

        Private Shared Function ValorNombre(n As X509Name, oid As DerObjectIdentifier) As String
            Dim v = n.GetValueList(oid)
            Return If(v.Count > 0, CStr(v(0)), "")
        End Function

        Private Shared Function AlgoritmoFirma(Clave As AsymmetricKeyParameter) As String
            Return If(TypeOf Clave Is ECPrivateKeyParameters, "SHA256WITHECDSA", "SHA256WITHRSA")
        End Function

        Private Shared Function FirmadoPor(c As X509Certificate, Emisor As X509Certificate) As Boolean
            If Not c.IssuerDN.Equivalent(Emisor.SubjectDN) Then Return False
            Try
                c.Verify(Emisor.GetPublicKey())
                Return True
            Catch
                Return False
            End Try
        End Function
#End Region

#Region "CRL"
        Public Class DatosCRL
            Public Property CertIDemisorHex As String
            Public Property ContenedorCRLbin As Byte()
            Public Property FechaCreacion As Date
            Public Property NumeroCRL As Long
            Public Property ProximaActualizacion As Date
            Public Property TipoContenidoEmisor As Integer
            Public Property TituloEmisor As String

            Public Overrides Function ToString() As String
                Return "CRL nº " & NumeroCRL.ToString & " de " & TituloEmisor & " [" & CertIDemisorHex & "] creada el " &
                    FechaCreacion.ToString("dd/MM/yyyy HH:mm") & ", próxima actualización " & ProximaActualizacion.ToString("dd/MM/yyyy HH:mm")
            End Function
        End Class

        ''' <summary>Reads a CRL container; its CRL must verify with the issuer certificate that it carries.</summary>
        Public Shared Function ContenedorCRLbinAdatosCRL(ContenedorCRLbin As Byte()) As DatosCRL
            Dim crl As X509Crl = Nothing, emisor As X509Certificate = Nothing
            LeeContenedorCRL(ContenedorCRLbin, crl, emisor)
            Return New DatosCRL With {
                .CertIDemisorHex = CertID(emisor), .ContenedorCRLbin = ContenedorCRLbin, .FechaCreacion = crl.ThisUpdate.ToLocalTime,
                .NumeroCRL = NumeroDe(crl), .ProximaActualizacion = If(crl.NextUpdate Is Nothing, Date.MaxValue, crl.NextUpdate.Value.ToLocalTime),
                .TipoContenidoEmisor = TipoContenidoCertificado, .TituloEmisor = ValorNombre(emisor.SubjectDN, X509Name.CN)}
        End Function

        ''' <summary>
        ''' A new CRL of Emisor (container with its key) listing those of Revocados (certificate, revocation date)
        ''' that it issued. Only a process that declared itself Servidor (A) may sign CRLs.
        ''' </summary>
        Public Shared Function CrearCRL(Emisor As DatosCertificado, Revocados As IDictionary(Of DatosCertificado, Date), NumeroCRL As Long,
                                        ProximaActualizacion As Date) As DatosCRL
            If Localizacion <> LocalizacionEnum.Servidor Then
                Throw New TSException("Las CRL solo se firman en el servidor", "PKI.LOCALIZACION_NO_PERMITIDA")
            End If
            Dim ce As X509Certificate = Nothing, clave As AsymmetricKeyParameter = Nothing
            LeeContenedorClaves(Emisor.ContenedorClavesBin, ce, clave)
            If clave Is Nothing Then Throw New TSException("El contenedor del emisor no tiene su clave privada", "PKI.EMISOR_SIN_CLAVE")
            Dim g As New X509V2CrlGenerator()
            g.SetIssuerDN(ce.SubjectDN)
            g.SetThisUpdate(Date.UtcNow)
            g.SetNextUpdate(ProximaActualizacion.ToUniversalTime)
            If Revocados IsNot Nothing Then
                For Each r In Revocados
                    Dim c = r.Key.Certificado()
                    If FirmadoPor(c, ce) Then g.AddCrlEntry(c.SerialNumber, r.Value.ToUniversalTime, CrlReason.Unspecified)
                Next
            End If
            g.AddExtension(X509Extensions.CrlNumber, False, New CrlNumber(BigInteger.ValueOf(NumeroCRL)))
            g.AddExtension(X509Extensions.AuthorityKeyIdentifier, False, New AuthorityKeyIdentifierStructure(ce))
            Dim crl = g.Generate(New Asn1SignatureFactory(AlgoritmoFirma(clave), clave))
            Dim cont = New DerSequence(New DerInteger(1), CertificateList.GetInstance(Asn1Object.FromByteArray(crl.GetEncoded())), ce.CertificateStructure).GetDerEncoded()
            Return ContenedorCRLbinAdatosCRL(cont)
        End Function

        Friend Shared Sub LeeContenedorCRL(Contenedor As Byte(), ByRef Crl As X509Crl, ByRef Emisor As X509Certificate)
            If Contenedor Is Nothing OrElse Contenedor.Length = 0 Then Throw New TSException("El contenedor CRL está vacío", "PKI.CONTENEDOR_VACIO")
            Try
                Dim s = Asn1Sequence.GetInstance(Asn1Object.FromByteArray(Contenedor))
                Crl = New X509Crl(CertificateList.GetInstance(s(1)))
                Emisor = New X509Certificate(X509CertificateStructure.GetInstance(s(2)))
            Catch ex As Exception
                Throw New TSException("El contenedor CRL no es válido", ex, "PKI.CONTENEDOR_NO_VALIDO")
            End Try
            Try
                Crl.Verify(Emisor.GetPublicKey())
            Catch ex As Exception
                Throw New TSException("La firma de la CRL no corresponde a su emisor", ex, "PKI.CRL_NO_VALIDA")
            End Try
        End Sub

        Private Shared Function NumeroDe(Crl As X509Crl) As Long
            Dim ext = Crl.GetExtensionValue(X509Extensions.CrlNumber)
            If ext Is Nothing Then Return 0
            Return DerInteger.GetInstance(X509ExtensionUtilities.FromExtensionValue(ext)).Value.LongValue
        End Function
#End Region

#Region "Validación"
        ''' <summary>What a certificate is checked against: roots, CRLs and the reference date.</summary>
        Public Class DatosValidacion
            Public Property FechaReferencia As Date
            Public Property Raices As DatosCertificado()
            Public Property CRLs As DatosCRL()
            ''' <summary>CA certificates that chains may use besides those that a signed file carries.</summary>
            Public Property Intermedios As DatosCertificado()
            ''' <summary>Certificate ids that are refused even when their chain is valid.</summary>
            Public Property CertIDsRechazados As String()
            ''' <summary>Policies of which the signer's certificate needs one; Ninguna: any.</summary>
            Public Property FlagsPoliticasCertPermitidas As PoliticasCertEnum
            Public Property ModoValidacion As ModoValidacionEnum = ModoValidacionEnum.CRLObligatoria

            Public Sub New(FechaReferencia As Date, Raices As DatosCertificado(), CRLs As DatosCRL(), Optional Intermedios As DatosCertificado() = Nothing,
                           Optional CertIDsRechazados As String() = Nothing, Optional FlagsPoliticas As PoliticasCertEnum = PoliticasCertEnum.Ninguna)
                Me.FechaReferencia = FechaReferencia
                Me.Raices = Raices
                Me.CRLs = CRLs
                Me.Intermedios = Intermedios
                Me.CertIDsRechazados = CertIDsRechazados
                FlagsPoliticasCertPermitidas = FlagsPoliticas
            End Sub

            ''' <summary>
            ''' Whether c is valid at FechaReferencia: each certificate of its chain in its period, not refused, signed
            ''' by the next and not revoked by the next's CRL, up to one of the roots. Motivo says why not.
            ''' </summary>
            Friend Function Valida(c As X509Certificate, Adicionales As IEnumerable(Of X509Certificate), ComprobarPoliticas As Boolean, ByRef Motivo As String) As Boolean
                Dim fecha = FechaReferencia.ToUniversalTime
                Dim raicesC = Certificados(Raices)
                Dim idsRaices = raicesC.Select(Function(x) CertID(x)).ToList
                Dim candidatos = raicesC.Concat(Certificados(Intermedios)).Concat(If(Adicionales, {})).ToList
                If ComprobarPoliticas AndAlso FlagsPoliticasCertPermitidas <> PoliticasCertEnum.Ninguna AndAlso
                   (PoliticasDe(c) And FlagsPoliticasCertPermitidas) = PoliticasCertEnum.Ninguna Then
                    Motivo = "El certificado no tiene ninguna de las políticas admitidas (" & FlagsPoliticasCertPermitidas.ToString & ")"
                    Return False
                End If
                Dim actual = c
                For profundidad = 0 To 8
                    Dim id = CertID(actual)
                    Dim titulo = ValorNombre(actual.SubjectDN, X509Name.CN)
                    If CertIDsRechazados IsNot Nothing AndAlso CertIDsRechazados.Contains(id, StringComparer.OrdinalIgnoreCase) Then
                        Motivo = "El certificado " & titulo & " no se admite"
                        Return False
                    End If
                    If Not actual.IsValid(fecha) Then
                        Motivo = "El certificado " & titulo & " no es válido en la fecha " & FechaReferencia.ToString("dd/MM/yyyy HH:mm")
                        Return False
                    End If
                    If idsRaices.Contains(id) Then Return True
                    Dim emisor = candidatos.FirstOrDefault(Function(x) FirmadoPor(actual, x))
                    If emisor Is Nothing Then
                        Motivo = "No se encuentra una cadena de confianza para el certificado " & titulo
                        Return False
                    End If
                    If Not NoRevocado(actual, emisor, fecha, Motivo) Then Return False
                    actual = emisor
                Next
                Motivo = "La cadena de certificación es demasiado larga"
                Return False
            End Function

            Private Function NoRevocado(c As X509Certificate, Emisor As X509Certificate, Fecha As Date, ByRef Motivo As String) As Boolean
                Dim idEmisor = CertID(Emisor)
                Dim titulo = ValorNombre(c.SubjectDN, X509Name.CN)
                Dim crl = (From d In If(CRLs, {}) Where d IsNot Nothing AndAlso String.Equals(d.CertIDemisorHex, idEmisor, StringComparison.OrdinalIgnoreCase)
                           Let x = LeeCRL(d.ContenedorCRLbin) Where x.ThisUpdate <= Fecha Order By x.ThisUpdate Descending, NumeroDe(x) Descending Select x).FirstOrDefault
                If crl Is Nothing OrElse (crl.NextUpdate IsNot Nothing AndAlso crl.NextUpdate.Value < Fecha) Then
                    If ModoValidacion = ModoValidacionEnum.CVOn_CRLDisponible AndAlso crl Is Nothing Then Return True
                    Motivo = "No hay una CRL vigente del emisor de " & titulo
                    Return False
                End If
                Dim entrada = crl.GetRevokedCertificate(c.SerialNumber)
                If entrada IsNot Nothing AndAlso entrada.RevocationDate <= Fecha Then
                    Motivo = "El certificado " & titulo & " está revocado desde el " & entrada.RevocationDate.ToLocalTime.ToString("dd/MM/yyyy HH:mm")
                    Return False
                End If
                Return True
            End Function

            Private Shared Function LeeCRL(Contenedor As Byte()) As X509Crl
                Dim crl As X509Crl = Nothing
                LeeContenedorCRL(Contenedor, crl, Nothing)
                Return crl
            End Function

            Private Shared Function Certificados(d As DatosCertificado()) As List(Of X509Certificate)
                Return (From x In If(d, {}) Where x IsNot Nothing Select x.Certificado()).ToList
            End Function
        End Class
#End Region

#Region "Ficheros firmados"
        Public Class InfoFirmante
            Public Property Certificado As DatosCertificado
            Public Property FechaFirma As Date?
            Public Property Valida As Boolean
            Public Property Motivo As String
        End Class

        Public Class InfoFichFirmado
            Public Property Firmantes As New List(Of InfoFirmante)
            Public Property SHA256Contenido As String
            Public Property TamañoContenido As Long
            ''' <summary>ToString adds each signer's certificate period and id.</summary>
            Public Property Detallado As Boolean

            Public ReadOnly Property FirmasValidas As Boolean
                Get
                    Return Firmantes.Count > 0 AndAlso Firmantes.All(Function(f) f.Valida)
                End Get
            End Property

            Public Overrides Function ToString() As String
                Dim sb As New StringBuilder
                sb.AppendLine("Contenido: " & TamañoContenido.ToString("N0") & " bytes, SHA-256 " & SHA256Contenido)
                sb.AppendLine("Firmas: " & Firmantes.Count.ToString & If(FirmasValidas, " (todas válidas)", " (no todas válidas)"))
                For Each f In Firmantes
                    sb.Append("- " & If(f.Certificado Is Nothing, "(certificado desconocido)", f.Certificado.Titulo))
                    If f.FechaFirma.HasValue Then sb.Append(", firmado el " & f.FechaFirma.Value.ToString("dd/MM/yyyy HH:mm:ss"))
                    sb.AppendLine(If(f.Valida, ": válida", ": NO válida. " & f.Motivo))
                    If Detallado AndAlso f.Certificado IsNot Nothing Then sb.AppendLine("  " & f.Certificado.ToString)
                Next
                Return sb.ToString
            End Function
        End Class

        ''' <summary>
        ''' Checks every signature of the signed file under dv and writes its content to FicheroSalida (Descomprimir:
        ''' the one entry of the ZIP it holds). ExigirFirmasValidas: a file with an invalid signature is an error.
        ''' </summary>
        Public Shared Function LeerFichFirmado(Fichero As String, dv As DatosValidacion, FicheroSalida As String, Progreso As Progreso,
                                               Cancelacion As CancellationTokenSource, Descomprimir As Boolean, ExigirFirmasValidas As Boolean) As InfoFichFirmado
            If dv Is Nothing Then Throw New ArgumentNullException(NameOf(dv))
            Progreso.Inicia(Progreso, 3)
            Dim datos = File.ReadAllBytes(Fichero)
            Progreso.Avanza(Progreso, 1)
            Dim contenido As Byte() = Nothing
            Dim info = Lee(datos, dv, contenido, Cancelacion)
            Progreso.Avanza(Progreso, 2)
            If ExigirFirmasValidas Then ExigeValidas(info)
            If Descomprimir Then contenido = UnicaEntradaZip(contenido)
            File.WriteAllBytes(FicheroSalida, contenido)
            Progreso.Avanza(Progreso, 3)
            Return info
        End Function

        ''' <summary>The content of a signed file held in memory; Info tells its signatures.</summary>
        Public Shared Function LeerFichFirmado(Datos As Byte(), dv As DatosValidacion, ByRef Info As InfoFichFirmado, ExigirFirmasValidas As Boolean) As Byte()
            If dv Is Nothing Then Throw New ArgumentNullException(NameOf(dv))
            Dim contenido As Byte() = Nothing
            Info = Lee(Datos, dv, contenido, Nothing)
            If ExigirFirmasValidas Then ExigeValidas(Info)
            Return contenido
        End Function

        ''' <summary>Writes the content of a signed file to FicheroSalida without checking its signatures.</summary>
        Public Shared Sub LeerFichFirmadoSinValidarFirmas(Fichero As String, FicheroSalida As String, Progreso As Progreso,
                                                          Cancelacion As CancellationTokenSource, Sobreescribir As Boolean)
            Progreso.Inicia(Progreso, 2)
            Dim contenido As Byte() = Nothing
            Lee(File.ReadAllBytes(Fichero), Nothing, contenido, Cancelacion)
            Progreso.Avanza(Progreso, 1)
            UtilsBArray.Array2Fichero(contenido, "", FicheroSalida, Sobreescribir)
            Progreso.Avanza(Progreso, 2)
        End Sub

        Public Shared Function LeerInfoFichFirmado(Fichero As String, dv As DatosValidacion, Detallado As Boolean) As InfoFichFirmado
            If dv Is Nothing Then Throw New ArgumentNullException(NameOf(dv))
            Dim info = Lee(File.ReadAllBytes(Fichero), dv, Nothing, Nothing)
            info.Detallado = Detallado
            Return info
        End Function

        Private Shared Sub ExigeValidas(Info As InfoFichFirmado)
            If Info.FirmasValidas Then Return
            Dim f = Info.Firmantes.FirstOrDefault(Function(x) Not x.Valida)
            Throw New TSException("Firma no válida: " & If(f Is Nothing, "el fichero no tiene firmas", f.Motivo), "PKI.FIRMA_NO_VALIDA", Info)
        End Sub

        ''' <summary>Reads a CMS signed file; without dv its signatures are listed but not checked.</summary>
        Private Shared Function Lee(Datos As Byte(), dv As DatosValidacion, ByRef Contenido As Byte(), Cancelacion As CancellationTokenSource) As InfoFichFirmado
            Dim cms As CmsSignedData
            Try
                cms = New CmsSignedData(Datos)
            Catch ex As Exception
                Throw New TSException("El fichero no es un fichero firmado", ex, "PKI.FICHERO_NO_FIRMADO")
            End Try
            If cms.SignedContent Is Nothing Then Throw New TSException("El fichero firmado no contiene el documento", "PKI.FICHERO_SIN_CONTENIDO")
            Using ms As New MemoryStream
                cms.SignedContent.Write(ms)
                Contenido = ms.ToArray
            End Using
            Dim info As New InfoFichFirmado With {.SHA256Contenido = CalcularHashSHA256(Contenido), .TamañoContenido = Contenido.LongLength}
            Dim almacen = cms.GetCertificates("Collection")
            Dim todos = almacen.GetMatches(Nothing).Cast(Of X509Certificate).ToList
            For Each s As SignerInformation In cms.GetSignerInfos().GetSigners()
                If Cancelacion IsNot Nothing Then Cancelacion.Token.ThrowIfCancellationRequested()
                Dim f As New InfoFirmante
                info.Firmantes.Add(f)
                Dim c = almacen.GetMatches(s.SignerID).Cast(Of X509Certificate).FirstOrDefault
                Dim atributos = s.SignedAttributes
                If atributos IsNot Nothing AndAlso atributos(Org.BouncyCastle.Asn1.Cms.CmsAttributes.SigningTime) IsNot Nothing Then
                    f.FechaFirma = Org.BouncyCastle.Asn1.Cms.Time.GetInstance(atributos(Org.BouncyCastle.Asn1.Cms.CmsAttributes.SigningTime).AttrValues(0)).Date.ToLocalTime
                End If
                If c Is Nothing Then
                    f.Motivo = "El fichero no contiene el certificado del firmante"
                    Continue For
                End If
                f.Certificado = ContenedorClavesBinAdatosCertificado(CreaContenedorClaves(c, Nothing))
                If dv Is Nothing Then
                    f.Motivo = "Firma sin comprobar"
                    Continue For
                End If
                Try
                    f.Valida = s.Verify(c)
                Catch
                    f.Valida = False
                End Try
                If Not f.Valida Then
                    f.Motivo = "La firma no corresponde al documento"
                Else
                    f.Valida = dv.Valida(c, todos, True, f.Motivo)
                End If
            Next
            Return info
        End Function

        Private Shared Function UnicaEntradaZip(Datos As Byte()) As Byte()
            Try
                Using z As New System.IO.Compression.ZipArchive(New MemoryStream(Datos), System.IO.Compression.ZipArchiveMode.Read)
                    Dim entradas = z.Entries.Where(Function(e) Not e.FullName.EndsWith("/")).ToList
                    If entradas.Count <> 1 Then Throw New TSException("El ZIP firmado contiene " & entradas.Count.ToString & " ficheros", "PKI.ZIP_NO_UNICO")
                    Using s = entradas(0).Open(), ms As New MemoryStream
                        s.CopyTo(ms)
                        Return ms.ToArray
                    End Using
                End Using
            Catch ex As InvalidDataException
                Throw New TSException("El contenido firmado no es un ZIP", ex, "PKI.CONTENIDO_NO_ZIP")
            End Try
        End Function
#End Region

#Region "Información de ficheros y almacén de contraseñas"
        Public Class InfoFich
            Public Property Fichero As String
            Public Property Tipo As String
            Public Property Tamaño As Long
            Public Property SHA256 As String
            Public Property Detalle As String

            Public Overrides Function ToString() As String
                Return "Fichero: " & Fichero & vbCrLf & "Tipo: " & Tipo & vbCrLf & "Tamaño: " & Tamaño.ToString("N0") & " bytes" & vbCrLf &
                    "SHA-256: " & SHA256 & If(String.IsNullOrEmpty(Detalle), "", vbCrLf & Detalle)
            End Function
        End Class

        ''' <summary>
        ''' Tells which PKI file Fichero is (key container, CRL container, signed file, password store) and what it
        ''' holds; Detallado adds the certificates, revoked serials or signers.
        ''' </summary>
        Public Shared Function LeerInfoFich(Fichero As String, Detallado As Boolean) As InfoFich
            Dim b = File.ReadAllBytes(Fichero)
            Dim r As New InfoFich With {.Fichero = Fichero, .Tamaño = b.LongLength, .SHA256 = CalcularHashSHA256(b), .Tipo = "Desconocido"}
            If b.Length > MarcaAlmacen.Length AndAlso b.Take(MarcaAlmacen.Length).SequenceEqual(MarcaAlmacen) Then
                r.Tipo = "Almacén de contraseñas (cifrado)"
                Return r
            End If
            Try
                Dim d = ContenedorClavesBinAdatosCertificado(b)
                r.Tipo = If(d.TipoContenido = TipoContenidoCertificadoYClave, "Contenedor de claves (certificado y clave privada)", "Contenedor de claves (certificado)")
                r.Detalle = d.ToString
                If Detallado Then
                    Dim c = d.Certificado()
                    r.Detalle &= vbCrLf & "Sujeto: " & c.SubjectDN.ToString & vbCrLf & "Emisor: " & c.IssuerDN.ToString & vbCrLf &
                        "Número de serie: " & c.SerialNumber.ToString(16).ToUpperInvariant & vbCrLf & "Políticas: " & PoliticasDe(c).ToString
                End If
                Return r
            Catch ex As TSException
            End Try
            Try
                Dim d = ContenedorCRLbinAdatosCRL(b)
                Dim crl As X509Crl = Nothing
                LeeContenedorCRL(b, crl, Nothing)
                Dim revocados = If(crl.GetRevokedCertificates(), New HashSet(Of Object))
                r.Tipo = "Contenedor CRL"
                r.Detalle = d.ToString & vbCrLf & "Certificados revocados: " & revocados.Count.ToString
                If Detallado Then
                    For Each e As X509CrlEntry In revocados
                        r.Detalle &= vbCrLf & "- " & e.SerialNumber.ToString(16).ToUpperInvariant & " el " & e.RevocationDate.ToLocalTime.ToString("dd/MM/yyyy HH:mm")
                    Next
                End If
                Return r
            Catch ex As TSException
            End Try
            Try
                Dim i = Lee(b, Nothing, Nothing, Nothing)
                i.Detallado = Detallado
                r.Tipo = "Fichero firmado (firmas sin comprobar)"
                r.Detalle = i.ToString
            Catch ex As TSException
            End Try
            Return r
        End Function

        ''' <summary>
        ''' The password store of the server: the key containers of Certificados, by id, encrypted with AES-256
        ''' under a key derived from Clave (PBKDF2) and sealed with HMAC-SHA256.
        ''' </summary>
        Public Shared Function CrearAlmacenContraseñas(Certificados As DatosCertificado(), Clave As String) As Byte()
            If String.IsNullOrEmpty(Clave) Then Throw New TSException("El almacén necesita una clave", "PKI.ALMACEN_SIN_CLAVE")
            Dim v As New Asn1EncodableVector()
            For Each d In If(Certificados, {})
                If d Is Nothing Then Continue For
                Dim c = d.Certificado()
                v.Add(New DerSequence(New DerUtf8String(CertID(c)), New DerOctetString(d.ContenedorClavesBin)))
            Next
            Dim claro = New DerSequence(v).GetDerEncoded()
            Dim sal(15) As Byte
            Using rng = RandomNumberGenerator.Create()
                rng.GetBytes(sal)
            End Using
            Dim material As Byte()
            Using kdf As New Rfc2898DeriveBytes(Clave, sal, 20000)
                material = kdf.GetBytes(64)
            End Using
            Using aes = Security.Cryptography.Aes.Create(), ms As New MemoryStream
                aes.Key = material.Take(32).ToArray
                aes.GenerateIV()
                ms.Write(MarcaAlmacen, 0, MarcaAlmacen.Length)
                ms.Write(sal, 0, sal.Length)
                ms.Write(aes.IV, 0, aes.IV.Length)
                Using cifrador = aes.CreateEncryptor()
                    Dim cifrado = cifrador.TransformFinalBlock(claro, 0, claro.Length)
                    ms.Write(cifrado, 0, cifrado.Length)
                End Using
                Using hmac As New HMACSHA256(material.Skip(32).ToArray)
                    Dim sello = hmac.ComputeHash(ms.ToArray)
                    ms.Write(sello, 0, sello.Length)
                End Using
                Return ms.ToArray
            End Using
        End Function
#End Region
    End Class
End Namespace
