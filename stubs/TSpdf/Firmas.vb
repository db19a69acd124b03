' Working replacement of the maker's TSpdf (signatures: the signatures of a PDF, their PKCS#7 data
' and their check over the /ByteRange; commons.bouncycastle.cert: the signer's certificate), written
' from its callers in VelreRex over PDFsharp and the BouncyCastle package.
Imports System.IO
Imports Org.BouncyCastle.Cms
Imports PdfSharp.Pdf

Namespace TSpdf.signatures

    ''' <summary>The signature fields of a PDF and the parts of the file each signature covers.</summary>
    Public Class SignatureUtil
        Private ReadOnly _doc As TSpdf.kernel.pdf.PdfDocument

        Public Sub New(Documento As TSpdf.kernel.pdf.PdfDocument)
            _doc = Documento
        End Sub

        ''' <summary>Byte range of each signed signature field (/FT /Sig with a /V holding /ByteRange), by field name.</summary>
        Private Function Rangos() As Dictionary(Of String, Long())
            Dim res As New Dictionary(Of String, Long())
            Dim campos = _doc.Campos()
            If campos Is Nothing Then Return res
            For Each c In campos
                Dim tipo = TryCast(TSpdf.kernel.pdf.PdfDocument.Heredado(c.Value, "/FT"), PdfName)
                Dim firma = TryCast(TSpdf.kernel.pdf.PdfDocument.Heredado(c.Value, "/V"), PdfDictionary)
                If tipo Is Nothing OrElse tipo.Value <> "/Sig" OrElse firma Is Nothing Then Continue For
                Dim r = firma.Elements.GetArray("/ByteRange")
                If r Is Nothing OrElse r.Elements.Count <> 4 Then Continue For
                res.Add(c.Key, Enumerable.Range(0, 4).Select(Function(i) CLng(TSpdf.kernel.pdf.PdfDocument.Texto(r.Elements(i)))).ToArray)
            Next
            Return res
        End Function

        Private Function Rango(Nombre As String) As Long()
            Dim r As Long() = Nothing
            If Not Rangos.TryGetValue(Nombre, r) Then Throw New ArgumentException("El documento no tiene la firma " & Nombre)
            Return r
        End Function

        ''' <summary>Names of the signed signature fields, in signing order (the first revision's first).</summary>
        Public Function GetSignatureNames() As IList(Of String)
            Return Rangos.OrderBy(Function(r) r.Value(2) + r.Value(3)).Select(Function(r) r.Key).ToList
        End Function

        ''' <summary>The PKCS#7 of the signature (the /Contents between the two parts of its /ByteRange) and the bytes it signs; Nothing for no signature of that name.</summary>
        Public Function ReadSignatureData(Nombre As String) As PdfPKCS7
            Dim r As Long() = Nothing
            If Not Rangos.TryGetValue(Nombre, r) Then Return Nothing
            Dim b = _doc.Lector.Bytes
            Dim firmados(CInt(r(1) + r(3)) - 1) As Byte
            Array.Copy(b, r(0), firmados, 0, r(1))
            Array.Copy(b, r(2), firmados, r(1), r(3))
            Dim hex As New Text.StringBuilder
            For i = r(0) + r(1) To r(2) - 1
                If Uri.IsHexDigit(ChrW(b(i))) Then hex.Append(ChrW(b(i)))
            Next
            If hex.Length Mod 2 = 1 Then hex.Append("0"c)
            Dim contenido(hex.Length \ 2 - 1) As Byte
            For i = 0 To contenido.Length - 1
                contenido(i) = Convert.ToByte(hex.ToString(i * 2, 2), 16)
            Next
            Return New PdfPKCS7(contenido, firmados)
        End Function

        ''' <summary>True when the signature's byte range reaches the end of the file (nothing was added after it).</summary>
        Public Function SignatureCoversWholeDocument(Nombre As String) As Boolean
            Dim r = Rango(Nombre)
            Return r(2) + r(3) = _doc.Lector.Bytes.Length
        End Function

        ''' <summary>The file as it was when the signature was made: its bytes up to the end of the signature's byte range.</summary>
        Public Function ExtractRevision(Nombre As String) As Stream
            Dim r = Rango(Nombre)
            Return New MemoryStream(_doc.Lector.Bytes, 0, CInt(r(2) + r(3)), False)
        End Function
    End Class

    ''' <summary>The PKCS#7 (CMS SignedData) of a PDF signature together with the bytes its /ByteRange covers.</summary>
    Public Class PdfPKCS7
        Private ReadOnly _firmado As CmsSignedData
        Private ReadOnly _firmante As SignerInformation
        Private ReadOnly _certificado As Org.BouncyCastle.X509.X509Certificate
        Private ReadOnly _datos As Byte()

        Friend Sub New(Contenido As Byte(), Datos As Byte())
            _firmado = New CmsSignedData(Contenido)
            _firmante = _firmado.GetSignerInfos.GetSigners.Cast(Of SignerInformation).First
            _certificado = _firmado.GetCertificates("Collection").GetMatches(_firmante.SignerID).Cast(Of Org.BouncyCastle.X509.X509Certificate).FirstOrDefault
            _datos = Datos
        End Sub

        ''' <summary>The certificate of the signer, among those the PKCS#7 carries; Nothing if it carries none.</summary>
        Public Function GetSigningCertificate() As TSpdf.commons.bouncycastle.cert.IX509Certificate
            If _certificado Is Nothing Then Return Nothing
            Return New TSpdf.commons.bouncycastle.cert.CertificadoX509(_certificado)
        End Function

        ''' <summary>
        ''' True when the signature is the signer certificate's over the bytes of the /ByteRange
        ''' (detached PKCS#7: the signed digest equals the digest of those bytes).
        ''' </summary>
        Public Function VerifySignatureIntegrityAndAuthenticity() As Boolean
            If _certificado Is Nothing Then Return False
            Try
                Dim conDatos As New CmsSignedData(New CmsProcessableByteArray(_datos), _firmado.GetEncoded)
                Return conDatos.GetSignerInfos.GetFirstSigner(_firmante.SignerID).Verify(_certificado.GetPublicKey)
            Catch ex As CmsException
                ' The digest of the bytes is not the one signed.
                Return False
            End Try
        End Function
    End Class

End Namespace

Namespace TSpdf.commons.bouncycastle.cert

    ''' <summary>An X.509 certificate.</summary>
    Public Interface IX509Certificate
        ''' <summary>The DER encoding of the certificate.</summary>
        Function GetEncoded() As Byte()
        ''' <summary>Throws when the certificate is not valid (expired or not yet valid) at the given time.</summary>
        Sub CheckValidity(Fecha As Date)
    End Interface

    ''' <summary>IX509Certificate over a BouncyCastle certificate.</summary>
    Friend Class CertificadoX509
        Implements IX509Certificate
        Private ReadOnly _cert As Org.BouncyCastle.X509.X509Certificate

        Friend Sub New(Cert As Org.BouncyCastle.X509.X509Certificate)
            _cert = Cert
        End Sub

        Public Function GetEncoded() As Byte() Implements IX509Certificate.GetEncoded
            Return _cert.GetEncoded
        End Function

        Public Sub CheckValidity(Fecha As Date) Implements IX509Certificate.CheckValidity
            _cert.CheckValidity(Fecha.ToUniversalTime)
        End Sub
    End Class

End Namespace
