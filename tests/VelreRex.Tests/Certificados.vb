Imports Org.BouncyCastle.Asn1
Imports Org.BouncyCastle.Asn1.X509
Imports Org.BouncyCastle.Cms
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Crypto.Operators
Imports Org.BouncyCastle.Math
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509
Imports Org.BouncyCastle.X509.Store
Imports PKICOAS.PKI_SOLDEREL

''' <summary>Certificates made in the test run with BouncyCastle: a CA and certificates it signs.</summary>
Friend Class Certificados
    ''' <summary>
    ''' Each call seeds a new SecureRandom and generates a fresh 1024-bit RSA pair, so certificates
    ''' built by these helpers share keys only when the caller passes the same pair.
    ''' </summary>
    Friend Shared Function Claves() As AsymmetricCipherKeyPair
        Dim g As New RsaKeyPairGenerator()
        g.Init(New KeyGenerationParameters(New SecureRandom(), 1024))
        Return g.GenerateKeyPair()
    End Function

    ''' <summary>OCSPSigning: the certificate of an OCSP responder (extended key usage id-kp-OCSPSigning).</summary>
    Friend Shared Function Emite(sujeto As String, clavesSujeto As AsymmetricCipherKeyPair, emisor As String, clavesEmisor As AsymmetricCipherKeyPair,
                                 desde As Date, hasta As Date, Optional OCSPSigning As Boolean = False) As Byte()
        ' The subject key comes from clavesSujeto and the signature from clavesEmisor's private
        ' key. Passing the same name and pair for both sides gives a self-signed certificate, as
        ' NuevaCA does. The result is the DER encoding.
        Dim gen As New X509V3CertificateGenerator()
        ' The serial is the current clock tick count, so certificates issued in different ticks
        ' get different serials.
        gen.SetSerialNumber(BigInteger.ValueOf(Now.Ticks))
        gen.SetSubjectDN(New X509Name(sujeto))
        gen.SetIssuerDN(New X509Name(emisor))
        gen.SetNotBefore(desde)
        gen.SetNotAfter(hasta)
        gen.SetPublicKey(clavesSujeto.Public)
        ' Only OCSP responder certificates get the extended key usage, and it is added as
        ' non-critical.
        If OCSPSigning Then gen.AddExtension(X509Extensions.ExtendedKeyUsage, False, New ExtendedKeyUsage(KeyPurposeID.IdKPOcspSigning))
        Return gen.Generate(New Asn1SignatureFactory("SHA256WITHRSA", clavesEmisor.Private)).GetEncoded()
    End Function

    ' A CA as a PKICOAS key container with its private key (the format PKI_SOLDEREL reads).
    Friend Shared Function NuevaCA() As DatosCertificado
        Dim k = Claves()
        ' The container is a DER SEQUENCE of INTEGER 1, the certificate, and then the PKCS#8
        ' private key under explicit tag [0]; Firma reads items 1 and 2 back by position. The CA's
        ' validity starts a day ago, so it is already current when the tests use it.
        Dim v As New Asn1EncodableVector(New DerInteger(1), X509CertificateStructure.GetInstance(Asn1Object.FromByteArray(Emite("CN=CA Pruebas", k, "CN=CA Pruebas", k, Now.AddDays(-1), Now.AddYears(2)))))
        v.Add(New DerTaggedObject(True, 0, PrivateKeyInfoFactory.CreatePrivateKeyInfo(k.Private)))
        Return ContenedorClavesBinAdatosCertificado(New DerSequence(v).GetDerEncoded())
    End Function

    ' Signs Contenido (CMS, content inside) with the certificate and key of a container.
    Friend Shared Function Firma(Contenido As Byte(), Firmante As DatosCertificado) As Byte()
        ' Item 1 of the container is the certificate and item 2 the tagged private key, so the
        ' signer's container must carry its private key; a certificate-only container has no item
        ' 2.
        Dim s = Asn1Sequence.GetInstance(Asn1Object.FromByteArray(Firmante.ContenedorClavesBin))
        Dim cert = New X509CertificateParser().ReadCertificate(s(1).GetDerEncoded())
        Dim clave = PrivateKeyFactory.CreateKey(Org.BouncyCastle.Asn1.Pkcs.PrivateKeyInfo.GetInstance(Asn1TaggedObject.GetInstance(s(2)).GetObject()))
        Dim g As New CmsSignedDataGenerator()
        g.AddSigner(clave, cert, CmsSignedGenerator.DigestSha256)
        ' The signer's certificate also goes into the CMS, so a reader can find it without an
        ' outside store.
        g.AddCertificates(X509StoreFactory.Create("Certificate/Collection", New X509CollectionStoreParameters(New ArrayList From {cert})))
        ' True encapsulates Contenido inside the signed data, and that content is what
        ' LeerFichFirmado later hands back.
        Return g.Generate(New CmsProcessableByteArray(Contenido), True).GetEncoded()
    End Function
End Class
