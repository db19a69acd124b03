' Working replacement of the maker's TSpdfUtils.Firmas (signing a PDF with a PFX certificate),
' written from its callers in VelreRex over PDFsharp and the BouncyCastle package.
Imports System.IO
Imports System.Text
Imports Org.BouncyCastle.Asn1
Imports Org.BouncyCastle.Asn1.Pkcs
Imports Org.BouncyCastle.Cms
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.Tsp
Imports Org.BouncyCastle.X509.Store
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.Advanced

Namespace TSpdfUtils

    Public NotInheritable Class Firmas
        Private Sub New()
        End Sub

        Private Const TamañoFirma As Integer = 16384
        Private Const MarcaRango As String = "[0 0000000000 0000000000 0000000000]"

        ''' <summary>
        ''' Signs the PDF (adbe.pkcs7.detached) with the key of the PFX and writes the signed PDF to
        ''' Salida. UrlSelloTiempo, when given, is a time-stamp server whose token is added to the
        ''' signature. EliminaFirmasAnteriores drops the signatures the PDF had (saving the PDF again
        ''' breaks them anyway). ResumenSHA256: SHA-256, else SHA-1. A protected PDF is rebuilt
        ''' without its protection when ObviarSeguridad. Certificar makes it a certifying signature
        ''' that allows only form filling and signing; Comprimir compresses the page contents.
        ''' </summary>
        Public Shared Sub FirmaPDF(Certificado As Byte(), Contraseña As String, UrlSelloTiempo As String, Pdf As Byte(), Salida As Stream,
                                   Razon As String, Contacto As String, Localizacion As String, EliminaFirmasAnteriores As Boolean,
                                   ResumenSHA256 As Boolean, ObviarSeguridad As Boolean, Certificar As Boolean, Comprimir As Boolean)
            Firma(Certificado, Contraseña, UrlSelloTiempo, Pdf, Salida, Razon, Contacto, Localizacion, EliminaFirmasAnteriores, ResumenSHA256, ObviarSeguridad, "", Certificar, Comprimir)
        End Sub

        ''' <summary>
        ''' As above, the signature going into the empty signature field NombreCampo (made when the
        ''' PDF has none of that name); the PDF's protection is not bypassed.
        ''' </summary>
        Public Shared Sub FirmaPDF(Certificado As Byte(), Contraseña As String, UrlSelloTiempo As String, Pdf As Byte(), Salida As Stream,
                                   Razon As String, Contacto As String, Localizacion As String, EliminaFirmasAnteriores As Boolean,
                                   ResumenSHA256 As Boolean, NombreCampo As String, Certificar As Boolean, Comprimir As Boolean)
            Firma(Certificado, Contraseña, UrlSelloTiempo, Pdf, Salida, Razon, Contacto, Localizacion, EliminaFirmasAnteriores, ResumenSHA256, False, NombreCampo, Certificar, Comprimir)
        End Sub

        Private Shared Sub Firma(Certificado As Byte(), Contraseña As String, UrlSelloTiempo As String, Pdf As Byte(), Salida As Stream,
                                 Razon As String, Contacto As String, Localizacion As String, EliminaFirmasAnteriores As Boolean,
                                 ResumenSHA256 As Boolean, ObviarSeguridad As Boolean, NombreCampo As String, Certificar As Boolean, Comprimir As Boolean)
            Dim almacen As New Pkcs12Store(New MemoryStream(Certificado), If(Contraseña, "").ToCharArray)
            Dim aliasClave = almacen.Aliases.Cast(Of String).FirstOrDefault(Function(a) almacen.IsKeyEntry(a))
            If aliasClave Is Nothing Then Throw New Exception("El certificado no contiene ninguna clave privada")
            Dim cadena = almacen.GetCertificateChain(aliasClave).Select(Function(c) c.Certificate).ToList

            Dim bytesPdf As Byte()
            Using doc = tsPDFUtilsCore.AbrePdf(Pdf, ObviarSeguridad)
                doc.Options.CompressContentStreams = Comprimir
                Dim acro = Formulario(doc)
                Dim campos = acro.Elements.GetArray("/Fields")
                If EliminaFirmasAnteriores Then QuitaFirmas(doc, campos)

                Dim firma As New PdfDictionary(doc)
                firma.Elements("/Type") = New PdfName("/Sig")
                firma.Elements("/Filter") = New PdfName("/Adobe.PPKLite")
                firma.Elements("/SubFilter") = New PdfName("/adbe.pkcs7.detached")
                firma.Elements("/M") = New PdfDate(Now)
                firma.Elements("/Name") = New PdfString(cadena(0).SubjectDN.ToString, PdfStringEncoding.Unicode)
                If Not String.IsNullOrEmpty(Razon) Then firma.Elements("/Reason") = New PdfString(Razon, PdfStringEncoding.Unicode)
                If Not String.IsNullOrEmpty(Contacto) Then firma.Elements("/ContactInfo") = New PdfString(Contacto, PdfStringEncoding.Unicode)
                If Not String.IsNullOrEmpty(Localizacion) Then firma.Elements("/Location") = New PdfString(Localizacion, PdfStringEncoding.Unicode)
                firma.Elements("/ByteRange") = New PdfLiteral(MarcaRango)
                firma.Elements("/Contents") = New PdfLiteral("<" & New String("0"c, TamañoFirma * 2) & ">")
                doc.Internals.AddObject(firma)
                If Certificar Then
                    firma.Elements("/Reference") = New PdfLiteral("[<</Type/SigRef/TransformMethod/DocMDP/TransformParams<</Type/TransformParams/P 2/V/1.2>>>>]")
                    Dim perms As New PdfDictionary(doc)
                    perms.Elements("/DocMDP") = firma.Reference
                    doc.Internals.Catalog.Elements("/Perms") = perms
                End If

                Dim campo = CampoFirma(doc, campos, If(String.IsNullOrEmpty(NombreCampo), "Firma" & (campos.Elements.Count + 1).ToString, NombreCampo))
                campo.Elements("/V") = firma.Reference
                acro.Elements("/SigFlags") = New PdfInteger(3)

                Using ms As New MemoryStream
                    doc.Save(ms, False)
                    bytesPdf = ms.ToArray
                End Using
            End Using

            ' Fill the byte range and the signature over everything but the /Contents value.
            Dim texto = Encoding.GetEncoding(28591).GetString(bytesPdf)
            Dim iRango = texto.LastIndexOf(MarcaRango, StringComparison.Ordinal)
            Dim iContenido = texto.IndexOf("<" & New String("0"c, TamañoFirma * 2) & ">", iRango, StringComparison.Ordinal)
            If iContenido < 0 Then iContenido = texto.LastIndexOf("<" & New String("0"c, TamañoFirma * 2) & ">", StringComparison.Ordinal)
            Dim finContenido = iContenido + TamañoFirma * 2 + 2
            Dim rango = String.Format("[0 {0} {1} {2}]", iContenido, finContenido, bytesPdf.Length - finContenido).PadRight(MarcaRango.Length)
            Encoding.ASCII.GetBytes(rango).CopyTo(bytesPdf, iRango)
            Dim datos(iContenido + bytesPdf.Length - finContenido - 1) As Byte
            Array.Copy(bytesPdf, 0, datos, 0, iContenido)
            Array.Copy(bytesPdf, finContenido, datos, iContenido, bytesPdf.Length - finContenido)

            Dim pkcs7 = FirmaCms(datos, almacen.GetKey(aliasClave).Key, cadena, ResumenSHA256, UrlSelloTiempo)
            If pkcs7.Length > TamañoFirma Then Throw New Exception("La firma no cabe en el documento")
            Encoding.ASCII.GetBytes(String.Concat(pkcs7.Select(Function(b) b.ToString("X2")))).CopyTo(bytesPdf, iContenido + 1)
            Salida.Write(bytesPdf, 0, bytesPdf.Length)
        End Sub

        ''' <summary>The detached CMS signature of the data, with the time-stamp token when a server is given.</summary>
        Private Shared Function FirmaCms(Datos As Byte(), Clave As Org.BouncyCastle.Crypto.AsymmetricKeyParameter, Cadena As List(Of Org.BouncyCastle.X509.X509Certificate),
                                         ResumenSHA256 As Boolean, UrlSelloTiempo As String) As Byte()
            Dim gen As New CmsSignedDataGenerator
            gen.AddSigner(Clave, Cadena(0), If(ResumenSHA256, CmsSignedGenerator.DigestSha256, CmsSignedGenerator.DigestSha1))
            gen.AddCertificates(X509StoreFactory.Create("Certificate/Collection", New X509CollectionStoreParameters(Cadena)))
            Dim firmado = gen.Generate(New CmsProcessableByteArray(Datos), False)
            If String.IsNullOrEmpty(UrlSelloTiempo) Then Return firmado.GetEncoded

            Dim si = firmado.GetSignerInfos.GetSigners.Cast(Of SignerInformation).First
            Dim resumen = Org.BouncyCastle.Security.DigestUtilities.CalculateDigest("SHA-256", si.GetSignature)
            Dim peticion As New TimeStampRequestGenerator
            peticion.SetCertReq(True)
            Dim tsq = peticion.Generate(TspAlgorithms.Sha256, resumen, New Org.BouncyCastle.Math.BigInteger(64, New Random))
            Dim web = CType(Net.WebRequest.Create(UrlSelloTiempo), Net.HttpWebRequest)
            web.Method = "POST"
            web.ContentType = "application/timestamp-query"
            Dim cuerpo = tsq.GetEncoded
            Using s = web.GetRequestStream
                s.Write(cuerpo, 0, cuerpo.Length)
            End Using
            Dim tsr As TimeStampResponse
            Using r = web.GetResponse, s = r.GetResponseStream
                tsr = New TimeStampResponse(s)
            End Using
            tsr.Validate(tsq)
            If tsr.TimeStampToken Is Nothing Then Throw New Exception("El servidor de sellos de tiempo no ha dado sello: " & tsr.GetStatusString)
            Dim atr As New Asn1EncodableVector(New Org.BouncyCastle.Asn1.Cms.Attribute(PkcsObjectIdentifiers.IdAASignatureTimeStampToken,
                                                    New DerSet(Asn1Object.FromByteArray(tsr.TimeStampToken.GetEncoded))))
            Dim si2 = SignerInformation.ReplaceUnsignedAttributes(si, New Org.BouncyCastle.Asn1.Cms.AttributeTable(atr))
            Return CmsSignedData.ReplaceSigners(firmado, New SignerInformationStore(New List(Of SignerInformation) From {si2})).GetEncoded
        End Function

        ''' <summary>The document's form (made when it has none), with its /Fields array.</summary>
        Private Shared Function Formulario(doc As PdfDocument) As PdfDictionary
            Dim acro = doc.Internals.Catalog.Elements.GetDictionary("/AcroForm")
            If acro Is Nothing Then
                acro = New PdfDictionary(doc)
                doc.Internals.AddObject(acro)
                doc.Internals.Catalog.Elements("/AcroForm") = acro.Reference
            End If
            If acro.Elements.GetArray("/Fields") Is Nothing Then acro.Elements("/Fields") = New PdfArray(doc)
            Return acro
        End Function

        ''' <summary>The empty signature field of that name, or a new invisible one on the first page.</summary>
        Private Shared Function CampoFirma(doc As PdfDocument, Campos As PdfArray, Nombre As String) As PdfDictionary
            For Each c In Campos.Elements.Select(Function(x) TryCast(If(TypeOf x Is PdfReference, CType(x, PdfReference).Value, x), PdfDictionary))
                If c IsNot Nothing AndAlso c.Elements.GetName("/FT") = "/Sig" AndAlso c.Elements.GetString("/T") = Nombre AndAlso Not c.Elements.ContainsKey("/V") Then Return c
            Next
            Dim pagina = doc.Pages(0)
            Dim campo As New PdfDictionary(doc)
            campo.Elements("/FT") = New PdfName("/Sig")
            campo.Elements("/T") = New PdfString(Nombre)
            campo.Elements("/Type") = New PdfName("/Annot")
            campo.Elements("/Subtype") = New PdfName("/Widget")
            campo.Elements("/Rect") = New PdfLiteral("[0 0 0 0]")
            campo.Elements("/F") = New PdfInteger(132)
            doc.Internals.AddObject(campo)
            campo.Elements("/P") = pagina.Reference
            Campos.Elements.Add(campo.Reference)
            Dim anotaciones = pagina.Elements.GetArray("/Annots")
            If anotaciones Is Nothing Then
                anotaciones = New PdfArray(doc)
                pagina.Elements("/Annots") = anotaciones
            End If
            anotaciones.Elements.Add(campo.Reference)
            Return campo
        End Function

        ''' <summary>Removes the signed signature fields from the form and their widgets from the pages.</summary>
        Private Shared Sub QuitaFirmas(doc As PdfDocument, Campos As PdfArray)
            For i = Campos.Elements.Count - 1 To 0 Step -1
                Dim r = TryCast(Campos.Elements(i), PdfReference)
                Dim c = TryCast(If(r IsNot Nothing, r.Value, Campos.Elements(i)), PdfDictionary)
                If c Is Nothing OrElse c.Elements.GetName("/FT") <> "/Sig" OrElse Not c.Elements.ContainsKey("/V") Then Continue For
                Campos.Elements.RemoveAt(i)
                For Each p As PdfPage In doc.Pages
                    Dim a = p.Elements.GetArray("/Annots")
                    If a Is Nothing Then Continue For
                    For j = a.Elements.Count - 1 To 0 Step -1
                        Dim ra = TryCast(a.Elements(j), PdfReference)
                        If ra IsNot Nothing AndAlso ra.Value Is c Then a.Elements.RemoveAt(j)
                    Next
                Next
            Next
        End Sub

    End Class

End Namespace
