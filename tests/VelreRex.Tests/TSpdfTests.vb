Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports ComponentAce.Compression.Archiver
Imports Org.BouncyCastle.Cms
Imports Org.BouncyCastle.X509
Imports Org.BouncyCastle.X509.Store
Imports PdfSharp.Pdf

Public Class TSpdfTests
    ''' <summary>
    ''' Shared initializers run in textual order, so Claves exists before Cert below uses it.
    ''' </summary>
    Private Shared ReadOnly Claves = Certificados.Claves()
    ''' <summary>
    ''' Cert carries Claves' public key but is signed by a throwaway key. The 2024 to 2030 validity
    ''' is what the checks at dates in 2025 and 2031 rely on.
    ''' </summary>
    Private Shared ReadOnly Cert As Byte() = Certificados.Emite("CN=Colegiado Uno,SERIALNUMBER=12345678Z", Claves, "CN=CA Pruebas", Certificados.Claves(), #1/1/2024#, #1/1/2030#)

    ''' <summary>A one-page PDF made with PDFsharp: a text field, a check box, a field whose kid inherits its value and, when Firmar, a signature field signed (detached CMS over /ByteRange) in the test with BouncyCastle.</summary>
    Private Shared Function Pdf(Firmar As Boolean) As Byte()
        Dim doc As New PdfDocument
        doc.AddPage()
        Dim campos As New PdfArray(doc)
        ' Each dictionary is registered as an indirect object so it can be referenced from /Fields
        ' and /Kids, and it gets its /T name.
        Dim nuevo = Function(t As String) As PdfDictionary
                        Dim d As New PdfDictionary(doc)
                        doc.Internals.AddObject(d)
                        d.Elements("/T") = New PdfString(t)
                        Return d
                    End Function
        Dim numero = nuevo("AGO_numerocolegiado_1")
        numero.Elements("/FT") = New PdfName("/Tx")
        numero.Elements("/V") = New PdfString("1.234")
        Dim envio = nuevo("envio")
        envio.Elements("/FT") = New PdfName("/Btn")
        envio.Elements("/V") = New PdfName("/Si")
        Dim datos = nuevo("datos"), hijo = nuevo("nombre")
        datos.Elements("/FT") = New PdfName("/Tx")
        datos.Elements("/V") = New PdfString("Ana Pérez")
        datos.Elements("/Kids") = New PdfArray(doc, hijo.Reference)
        ' The kid has no /V of its own and points back to datos. Its full name is therefore
        ' "datos.nombre", and it takes its value from the parent.
        hijo.Elements("/Parent") = datos.Reference
        campos.Elements.Add(numero.Reference) : campos.Elements.Add(envio.Reference) : campos.Elements.Add(datos.Reference)
        If Firmar Then
            Dim firma As New PdfDictionary(doc)
            doc.Internals.AddObject(firma)
            firma.Elements("/Type") = New PdfName("/Sig")
            firma.Elements("/SubFilter") = New PdfName("/adbe.pkcs7.detached")
            ' The placeholder is exactly 36 characters, so the real range can later be written
            ' over it without shifting any offset.
            firma.Elements("/ByteRange") = New PdfLiteral("[0 0000000000 0000000000 0000000000]")
            ' The placeholder is 8192 hex zeros plus the two angle brackets, 8194 bytes in all,
            ' which leaves room for a CMS of up to 4096 bytes.
            firma.Elements("/Contents") = New PdfLiteral("<" & New String("0"c, 8192) & ">")
            Dim campo = nuevo("Firma1")
            campo.Elements("/FT") = New PdfName("/Sig")
            campo.Elements("/V") = firma.Reference
            campos.Elements.Add(campo.Reference)
        End If
        Dim acro As New PdfDictionary(doc)
        acro.Elements("/Fields") = campos
        doc.Internals.Catalog.Elements("/AcroForm") = acro
        Dim b As Byte()
        Using ms As New MemoryStream
            ' False keeps the MemoryStream open, so ToArray can still read it.
            doc.Save(ms, False)
            b = ms.ToArray
        End Using
        If Not Firmar Then Return b

        ' Code page 28591 maps each byte to one character, so string indexes equal byte offsets.
        Dim texto = Encoding.GetEncoding(28591).GetString(b)
        Dim iRango = texto.IndexOf("[0 0000000000", StringComparison.Ordinal)
        ' ini is the "<" of the Contents placeholder, the first "<0000" in the file, and fin lies
        ' just past its ">".
        Dim ini = texto.IndexOf("<0000", StringComparison.Ordinal), fin = ini + 8194
        ' The range skips only the hex string. For example, with ini 1000 and a 12000-byte file it
        ' becomes [0 1000 9194 2806].
        Encoding.ASCII.GetBytes(String.Format("[0 {0} {1} {2}]", ini, fin, b.Length - fin).PadRight(36)).CopyTo(b, iRango)
        ' The ranges are filled in before hashing, so the range values themselves are covered by
        ' the signature.
        Dim firmados = b.Take(ini).Concat(b.Skip(fin)).ToArray
        Dim x509 = New X509CertificateParser().ReadCertificate(Cert)
        Dim gen As New CmsSignedDataGenerator
        gen.AddSigner(Claves.Private, x509, CmsSignedGenerator.DigestSha256)
        gen.AddCertificates(X509StoreFactory.Create("Certificate/Collection", New X509CollectionStoreParameters(New List(Of X509Certificate) From {x509})))
        ' False leaves the content out (a detached CMS), matching /adbe.pkcs7.detached.
        Dim p7 = gen.Generate(New CmsProcessableByteArray(firmados), False).GetEncoded
        ' The hex goes right after "<", and the unused zeros stay as padding inside the brackets.
        Encoding.ASCII.GetBytes(String.Concat(p7.Select(Function(x) x.ToString("X2")))).CopyTo(b, ini + 1)
        Return b
    End Function

    Private Shared Function Abre(b As Byte()) As TSpdf.kernel.pdf.PdfDocument
        Dim f = Path.GetTempFileName
        File.WriteAllBytes(f, b)
        Dim d = New TSpdf.kernel.pdf.PdfDocument(New TSpdf.kernel.pdf.PdfReader(f))
        File.Delete(f)
        Return d
    End Function

    <Fact>
    Public Sub PdfFirmado_CamposYFirmaIntegra_RotaSiCambiaUnByte()
        Dim b = Pdf(True)
        Dim doc = Abre(b)
        Dim campos = TSpdf.forms.PdfAcroForm.GetAcroForm(doc, False).GetAllFormFields
        Assert.Equal("1.234", campos("AGO_numerocolegiado_1").GetValueAsString)
        Assert.Equal("Si", campos("envio").GetValueAsString)
        Assert.Equal("Ana Pérez", campos("datos.nombre").GetValueAsString)
        Assert.Equal("", campos("Firma1").GetValueAsString)

        Dim su As New TSpdf.signatures.SignatureUtil(doc)
        Assert.Equal({"Firma1"}, su.GetSignatureNames.ToArray)
        Dim p7 = su.ReadSignatureData("Firma1")
        Assert.Equal(Cert, p7.GetSigningCertificate.GetEncoded)
        p7.GetSigningCertificate.CheckValidity(#6/1/2025#)
        Assert.ThrowsAny(Of Exception)(Sub() p7.GetSigningCertificate.CheckValidity(#6/1/2031#))
        Assert.True(p7.VerifySignatureIntegrityAndAuthenticity)
        ' The second range reaches the end of the file, so the signature covers the whole
        ' document.
        Assert.True(su.SignatureCoversWholeDocument("Firma1"))
        Assert.Null(su.ReadSignatureData("otra"))

        ' Something added after the signature: still intact, no longer the whole document; the revision is the signed file.
        Dim mas = Abre(b.Concat(Encoding.ASCII.GetBytes(vbLf & "% añadido" & vbLf)).ToArray)
        Dim su2 As New TSpdf.signatures.SignatureUtil(mas)
        Assert.True(su2.ReadSignatureData("Firma1").VerifySignatureIntegrityAndAuthenticity)
        Assert.False(su2.SignatureCoversWholeDocument("Firma1"))
        Using ms As New MemoryStream
            su2.ExtractRevision("Firma1").CopyTo(ms)
            Assert.Equal(b, ms.ToArray)
        End Using

        ' One byte of the signed range changed (the binary comment of the header).
        Dim roto = CType(b.Clone, Byte())
        ' Two bytes past the first LF falls on the comment line after the header, inside the first
        ' signed range, so the digest no longer matches.
        roto(Array.IndexOf(roto, CByte(10)) + 2) = CByte(AscW("x"c))
        Assert.False(New TSpdf.signatures.SignatureUtil(Abre(roto)).ReadSignatureData("Firma1").VerifySignatureIntegrityAndAuthenticity)
    End Sub

    <Fact>
    Public Sub PdfSinFirmaNiFormulario()
        Dim sinFirma = Abre(Pdf(False))
        Assert.Empty(New TSpdf.signatures.SignatureUtil(sinFirma).GetSignatureNames)
        Dim d As New PdfDocument
        d.AddPage()
        Dim sinForm As Byte()
        Using ms As New MemoryStream
            d.Save(ms, False)
            sinForm = ms.ToArray
        End Using
        Dim doc = Abre(sinForm)
        ' With False, a missing form is not created and Nothing is returned. With True, an empty
        ' form comes back.
        Assert.Null(TSpdf.forms.PdfAcroForm.GetAcroForm(doc, False))
        Assert.Empty(TSpdf.forms.PdfAcroForm.GetAcroForm(doc, True).GetAllFormFields)
        Assert.Empty(New TSpdf.signatures.SignatureUtil(doc).GetSignatureNames)
    End Sub

    ' --- tsZIP ---

    Private Avances As New List(Of Double)
    Private Cancelar As Boolean

    ''' <summary>
    ''' Every report is recorded, and setting the ByRef cancel from Cancelar lets a test stop the
    ''' extraction from inside the callback.
    ''' </summary>
    Private Sub Avance(sender As Object, progress As Double, timeElapsed As TimeSpan, timeLeft As TimeSpan, operation As ProcessOperation, progressPhase As ProgressPhase, ByRef cancel As Boolean)
        Avances.Add(progress)
        cancel = Cancelar
    End Sub

    <Fact>
    Public Sub ExtraeDeZip_EscribeLaEntradaYAvisaDelAvance()
        Dim zipF = Path.GetTempFileName, destino = Path.GetTempFileName
        Dim contenido = Enumerable.Range(0, 200000).Select(Function(i) CByte(i Mod 251)).ToArray
        Using a As New ZipArchive(File.Create(zipF), ZipArchiveMode.Create)
            Using s = a.CreateEntry("otro.txt").Open
                s.WriteByte(1)
            End Using
            Using s = a.CreateEntry("dir/NRL_007.pdf").Open
                s.Write(contenido, 0, contenido.Length)
            End Using
        End Using
        Dim d As BaseArchiver.OnOverallProgressDelegate = AddressOf Avance
        ' The entry is found by file name alone, without its folder and regardless of case, so
        ' "nrl_007.PDF" matches "dir/NRL_007.pdf".
        tsZIP.zip.ExtraeDeZip(zipF, "nrl_007.PDF", destino, d)
        Assert.Equal(contenido, File.ReadAllBytes(destino))
        ' The content is large enough that more than one progress report is expected, and the last
        ' one reaches 100.
        Assert.True(Avances.Count > 1)
        Assert.Equal(100, Avances.Last)

        ' A name that matches no entry raises FileNotFoundException.
        Assert.Throws(Of FileNotFoundException)(Sub() tsZIP.zip.ExtraeDeZip(zipF, "NRL_008.pdf", destino, d))
        Cancelar = True
        Avances.Clear()
        Assert.Throws(Of OperationCanceledException)(Sub() tsZIP.zip.ExtraeDeZip(zipF, "NRL_007.pdf", destino, d))
        Assert.Single(Avances)
        ' Cancelling on the first report stops after a single callback. destino was created by
        ' GetTempFileName, so its absence shows that the partial output is deleted.
        Assert.False(File.Exists(destino))
        File.Delete(zipF)
    End Sub
End Class
