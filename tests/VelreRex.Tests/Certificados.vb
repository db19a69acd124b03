Imports Org.BouncyCastle.Asn1.X509
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Crypto.Operators
Imports Org.BouncyCastle.Math
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509

''' <summary>Certificates made in the test run with BouncyCastle: a CA and certificates it signs.</summary>
Friend Class Certificados
    Friend Shared Function Claves() As AsymmetricCipherKeyPair
        Dim g As New RsaKeyPairGenerator()
        g.Init(New KeyGenerationParameters(New SecureRandom(), 1024))
        Return g.GenerateKeyPair()
    End Function

    Friend Shared Function Emite(sujeto As String, clavesSujeto As AsymmetricCipherKeyPair, emisor As String, clavesEmisor As AsymmetricCipherKeyPair,
                                 desde As Date, hasta As Date) As Byte()
        Dim gen As New X509V3CertificateGenerator()
        gen.SetSerialNumber(BigInteger.ValueOf(Now.Ticks))
        gen.SetSubjectDN(New X509Name(sujeto))
        gen.SetIssuerDN(New X509Name(emisor))
        gen.SetNotBefore(desde)
        gen.SetNotAfter(hasta)
        gen.SetPublicKey(clavesSujeto.Public)
        Return gen.Generate(New Asn1SignatureFactory("SHA256WITHRSA", clavesEmisor.Private)).GetEncoded()
    End Function
End Class
