Imports System.IO
Imports System.IO.Compression
Imports Org.BouncyCastle.Asn1
Imports PKICOAS
Imports PKICOAS.PKI_SOLDEREL

''' <summary>
''' The association's libraries: PKICOAS (coded errors, hashes, certificates, CRLs, signed files),
''' ComunSolderel (authenticators of the internal service) and InformesSOLDEREL (invoice data, mail merge).
''' </summary>
<Collection("Localización PKI")>
Public Class SyslibsTests

    ''' <summary>
    ''' A minimal Progreso with plain auto-properties, so a test can read back the final Valor and
    ''' Maximo that PKICOAS sets.
    ''' </summary>
    Private Class ProgresoPrueba
        Inherits Progreso
        Public Overrides Property Minimo As Double
        Public Overrides Property Maximo As Double
        Public Overrides Property Valor As Double
    End Class

    <Fact>
    Public Sub TSException_Es_BuscaElCodigoEnLaCadenaDeExcepciones()
        Dim interna As New TSException("El código postal no es correcto", "ERROR_SIMPLE.CodigoPostal1_INCORRECTO", Nothing)
        Dim envuelta As New Exception(interna.Message, interna)
        ' Es walks the inner-exception chain. The wrapping Exception has no code, but its inner
        ' TSException's code matches.
        Assert.True(TSException.Es(envuelta, "ERROR_SIMPLE.*"))
        ' The default mode is a case-insensitive wildcard match where ? stands for one character
        ' and * for any run; here "1" fills the ?.
        Assert.True(TSException.Es(interna, "error_simple.codigopostal?_*"))
        Assert.False(TSException.Es(envuelta, "ERROR_GENERICO.*"))
        ' In wildcard mode the dot is literal, so ERROR_SIMPLEX does not match "ERROR_SIMPLE."
        ' followed by anything.
        Assert.False(TSException.Es(New TSException("x", "ERROR_SIMPLEX", Nothing), "ERROR_SIMPLE.*"), "el punto del patrón es literal")
        Assert.True(TSException.Es(New TSException("x", "ERROR_SIMPLEX"), "ERROR_SIMPLE.*", TSException.ModoBusquedaEnum.Expresion), "en una expresión el punto es cualquier carácter")
        ' An exception without a code never matches, even against "*".
        Assert.False(TSException.Es(New Exception("sin código"), "*", Nothing))
        Dim conInterna As New TSException("Fallo", New IOException("disco"), "GUARDANDO_COMPULSA.DESCONOCIDO", Nothing)
        ' The constructor taking an inner exception still gives the TSException its own code, and
        ' that code is the one matched.
        Assert.True(TSException.Es(conInterna, "GUARDANDO_COMPULSA.*"))
    End Sub

    <Fact>
    Public Sub Hashes_Y_Ficheros()
        Dim abc = Text.Encoding.ASCII.GetBytes("abc")
        ' The digest comes out as uppercase hex with no separators.
        Assert.Equal("BA7816BF8F01CFEA414140DE5DAE2223B00361A396177A9CB410FF61F20015AD", CalcularHashSHA256(abc))
        ' The path runs through two folders that do not exist yet, and the write is expected to
        ' create them.
        Dim f = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString, "sub", "abc.bin")
        UtilsBArray.Array2Fichero(abc, "Prueba", f, False)
        Assert.Equal(CalcularHashSHA256(abc), CalcularHashSHA256(f))
        ' With False as the last argument, an existing file is not overwritten and TSException is
        ' raised. True overwrites it, shown by the one-byte length after.
        Assert.Throws(Of TSException)(Sub() UtilsBArray.Array2Fichero(abc, "Prueba", f, False))
        UtilsBArray.Array2Fichero({1}, "Prueba", f, True)
        Assert.Equal(1, File.ReadAllBytes(f).Length)

    End Sub

    <Fact>
    Public Sub Certificados_Y_CRL_SeEmitenDesdeLaCA_Y_SeLeenDeSusContenedores()
        Dim ca = Certificados.NuevaCA()
        Assert.Equal(TipoContenidoCertificadoYClave, ca.TipoContenido)
        Assert.Equal("CA Pruebas", ca.Titulo)
        Dim der = Asn1Sequence.GetInstance(Asn1Object.FromByteArray(ca.ContenedorClavesBin))(1).GetDerEncoded()
        ' CertIDhex is the SHA-1 of the certificate's DER (item 1 of the container) in uppercase
        ' hex. BitConverter gives pairs such as "AB-CD", and the hyphens are removed.
        Assert.Equal(BitConverter.ToString(Security.Cryptography.SHA1.Create().ComputeHash(der)).Replace("-", ""), ca.CertIDhex)

        Dim dv As New DatosValidacion(Now, {ca}, Nothing)
        ' dv holds no CRL for the CA. CVOn_CRLDisponible is the mode under which these tests
        ' accept a missing CRL.
        dv.ModoValidacion = ModoValidacionEnum.CVOn_CRLDisponible
        Dim p As New ProgresoPrueba
        Dim av = CrearCertificado(ca, TipoCertificadoEnum.ArquitectoVisado, dv, "Arquitecto de Visado 12", "12345678Z", "AV-12", Nothing, 0, -1.0, p)
        Assert.Equal("Arquitecto de Visado 12", av.Titulo)
        Assert.Equal("12345678Z", av.DocIdentidad)
        Assert.Equal("AV-12", av.NumPersonal)
        Assert.Equal(TipoContenidoCertificadoYClave, av.TipoContenido)
        ' The issued certificate never outlives its CA, and it is already valid now.
        Assert.True(av.ValidoHasta <= ca.ValidoHasta AndAlso av.ValidoDesde <= Now)
        ' Issuing drives the progress all the way to its maximum.
        Assert.Equal(p.Maximo, p.Valor)
        ' Parsing the bare certificate DER gives a certificate-only container with no key. Issuing
        ' from it therefore fails with PKI.EMISOR_SIN_CLAVE.
        Dim soloPublico = ContenedorClavesBinAdatosCertificado(der)
        Assert.Equal(TipoContenidoCertificado, soloPublico.TipoContenido)
        Assert.Equal("PKI.EMISOR_SIN_CLAVE", Assert.Throws(Of TSException)(Sub() CrearCertificado(soloPublico, TipoCertificadoEnum.Certificado, Nothing, "X", "", "", "", 0, 0, Nothing)).Codigo)

        A(Nothing, LocalizacionEnum.Gestion, Nothing)
        Dim revocados As New Dictionary(Of DatosCertificado, Date) From {{av, Now.AddMinutes(-1)}}
        ' After A is called with Gestion, CrearCRL is expected to refuse; after A is called with
        ' Servidor it succeeds. These test classes share the xUnit collection "Localización PKI",
        ' so they do not run at the same time.
        Assert.Equal("PKI.LOCALIZACION_NO_PERMITIDA", Assert.Throws(Of TSException)(Function() CrearCRL(ca, revocados, 7, Now.AddDays(1))).Codigo)
        A(Nothing, LocalizacionEnum.Servidor, Nothing)
        Dim crl = CrearCRL(ca, revocados, 7, Now.AddDays(1))
        ' Reading the container back recovers the CRL number, the issuer's ID and the issuer's
        ' title.
        Dim leida = ContenedorCRLbinAdatosCRL(crl.ContenedorCRLbin)
        Assert.Equal(7L, leida.NumeroCRL)
        Assert.Equal(ca.CertIDhex, leida.CertIDemisorHex)
        Assert.Equal("CA Pruebas", leida.TituloEmisor)
        ' The container is cloned so crl keeps its intact bytes. Flipping the low bit of the byte
        ' a third of the way in must make the read fail.
        Dim alterada = CType(crl.ContenedorCRLbin.Clone, Byte())
        alterada(alterada.Length \ 3) = alterada(alterada.Length \ 3) Xor CByte(1)
        Assert.Throws(Of TSException)(Function() ContenedorCRLbinAdatosCRL(alterada))

        Dim almacen = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString & ".ocx")
        ' A Nothing entry in the list is accepted. An empty password is rejected, as the last
        ' assertion shows.
        File.WriteAllBytes(almacen, CrearAlmacenContraseñas({ca, av, Nothing}, "clave"))
        Assert.StartsWith("Almacén de contraseñas", LeerInfoFich(almacen, False).Tipo)
        Assert.DoesNotContain(Text.Encoding.ASCII.GetString(File.ReadAllBytes(almacen)), "CA Pruebas")
        Assert.Throws(Of TSException)(Function() CrearAlmacenContraseñas({ca}, ""))
    End Sub

    <Fact>
    Public Sub CrearCertificado_EmisorVigenteFueraDeLasRaicesDeDv_Y_EmisorCaducado()
        ' As GeneraNuevoCertificadoREGENTDIG under CA-COLEGIO (G1): dv holds only the G2 root and its CRL.
        Dim g1 = Certificados.NuevaCA()
        Dim g2 = Certificados.NuevaCA()
        A(Nothing, LocalizacionEnum.Servidor, Nothing)
        Dim dv As New DatosValidacion(Now, {g2}, {CrearCRL(g2, Nothing, 1, Now.AddDays(1))}, Nothing, Nothing, Nothing)
        ' G1 is not among dv's roots, yet it can still issue while current. The issued
        ' certificate's end is capped by G1's end.
        Dim rd = CrearCertificado(g1, TipoCertificadoEnum.Certificado, dv, "Registro de Entrada Digital", Nothing, Nothing, Nothing, 0, -1, Nothing)
        Assert.Equal("Registro de Entrada Digital", rd.Titulo)
        Assert.True(rd.ValidoHasta <= g1.ValidoHasta)

        Dim k = Certificados.Claves()
        Dim cert = Certificados.Emite("CN=CA Caducada", k, "CN=CA Caducada", k, Now.AddYears(-3), Now.AddDays(-1))
        Dim v As New Asn1EncodableVector(New DerInteger(1), Org.BouncyCastle.Asn1.X509.X509CertificateStructure.GetInstance(Asn1Object.FromByteArray(cert)))
        v.Add(New DerTaggedObject(True, 0, Org.BouncyCastle.Pkcs.PrivateKeyInfoFactory.CreatePrivateKeyInfo(k.Private)))
        ' The same container layout NuevaCA builds, but valid from three years ago until
        ' yesterday, so the issuer has already expired.
        Dim caducada = ContenedorClavesBinAdatosCertificado(New DerSequence(v).GetDerEncoded())
        Dim dvCaducada As New DatosValidacion(Now, {caducada}, Nothing) With {.ModoValidacion = ModoValidacionEnum.CVOn_CRLDisponible}
        ' The expired issuer is refused with PKI.EMISOR_NO_VALIDO even in CVOn_CRLDisponible mode.
        Assert.Equal("PKI.EMISOR_NO_VALIDO", Assert.Throws(Of TSException)(Function() CrearCertificado(caducada, TipoCertificadoEnum.Certificado, dvCaducada, "X", Nothing, Nothing, Nothing, 0, -1, Nothing)).Codigo)
    End Sub

    <Fact>
    Public Sub FicherosFirmados_SeLeenSiElFirmanteEsValidoEnLaFecha_PoliticaYCRL()
        Dim ca = Certificados.NuevaCA()
        ' With Nothing for dv, the signer is issued without validating the CA.
        Dim firmante = CrearCertificado(ca, TipoCertificadoEnum.ArquitectoVisado, Nothing, "Arquitecto de Visado 7", "", "AV-7", Nothing, 0, 1, Nothing)
        Dim contenido = Text.Encoding.UTF8.GetBytes("documento visado")
        Dim fir = Certificados.Firma(contenido, firmante)
        A(Nothing, LocalizacionEnum.Servidor, Nothing)
        Dim crlVacia = CrearCRL(ca, Nothing, 1, Now.AddDays(1))
        ' CRL 1 revokes nothing. CRL 2 lists the signer as revoked a minute ago.
        Dim crlRevocado = CrearCRL(ca, New Dictionary(Of DatosCertificado, Date) From {{firmante, Now.AddMinutes(-1)}}, 2, Now.AddDays(1))

        Dim info As InfoFichFirmado = Nothing
        Dim dv As New DatosValidacion(Now.AddSeconds(2), {ca}, {crlVacia}, Nothing, Nothing, Nothing)
        ' The flags combine, so either policy admits the ArquitectoVisado certificate.
        dv.FlagsPoliticasCertPermitidas = PoliticasCertEnum.Profesional Or PoliticasCertEnum.QSCD
        ' The byte-array form returns the encapsulated content and fills info through its ByRef
        ' argument.
        Assert.Equal(contenido, LeerFichFirmado(fir, dv, info, True))
        Assert.True(info.FirmasValidas)
        Assert.Equal("Arquitecto de Visado 7", info.Firmantes.Single.Certificado.Titulo)
        Assert.Equal(CalcularHashSHA256(contenido), info.SHA256Contenido)
        Assert.True(info.Firmantes.Single.FechaFirma.HasValue)

        dv.FlagsPoliticasCertPermitidas = PoliticasCertEnum.Administrativo
        ' Under a policy the certificate lacks, the True form throws PKI.FIRMA_NO_VALIDA. The
        ' False forms below report through info instead.
        Assert.Equal("PKI.FIRMA_NO_VALIDA", Assert.Throws(Of TSException)(Function() LeerFichFirmado(fir, dv, info, True)).Codigo)
        dv.FlagsPoliticasCertPermitidas = PoliticasCertEnum.Ninguna
        dv.CRLs = {crlVacia, crlRevocado}
        LeerFichFirmado(fir, dv, info, False)
        ' With the CRL listing the signer present, the signer's reason names revocation.
        Assert.Contains("revocado", info.Firmantes.Single.Motivo)
        dv.CRLs = Nothing
        LeerFichFirmado(fir, dv, info, False)
        ' In the default mode, a missing CRL for the issuer makes the signatures invalid.
        Assert.False(info.FirmasValidas, "sin CRL del emisor y con CRL obligatoria")
        dv.ModoValidacion = ModoValidacionEnum.CVOn_CRLDisponible
        ' Under CVOn_CRLDisponible the same read passes even with True, with no CRLs at all.
        LeerFichFirmado(fir, dv, info, True)
        LeerFichFirmado(fir, New DatosValidacion(Now, {Certificados.NuevaCA()}, Nothing) With {.ModoValidacion = ModoValidacionEnum.CVOn_CRLDisponible}, info, False)
        ' A DV whose only root is an unrelated fresh CA cannot chain the signer, and the reason
        ' names the chain of trust.
        Assert.Contains("cadena de confianza", info.Firmantes.Single.Motivo)

        ' File forms.
        Dim dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString)
        Directory.CreateDirectory(dir)
        File.WriteAllBytes(Path.Combine(dir, "a.fir"), fir)
        Dim p As New ProgresoPrueba
        ' The file form writes the extracted content to a.pdf, reports progress to p, and returns
        ' the info.
        Assert.True(LeerFichFirmado(Path.Combine(dir, "a.fir"), dv, Path.Combine(dir, "a.pdf"), p, Nothing, False, True).FirmasValidas)
        Assert.Equal(contenido, File.ReadAllBytes(Path.Combine(dir, "a.pdf")))
        Assert.Equal(p.Maximo, p.Valor)
        ' The content is extracted without any signature check, so no DatosValidacion is needed.
        LeerFichFirmadoSinValidarFirmas(Path.Combine(dir, "a.fir"), Path.Combine(dir, "b.pdf"), Nothing, Nothing, True)
        Assert.Equal(contenido, File.ReadAllBytes(Path.Combine(dir, "b.pdf")))
        Assert.StartsWith("Fichero firmado", LeerInfoFich(Path.Combine(dir, "a.fir"), True).Tipo)
        ' Bytes that are not signed data are rejected with PKI.FICHERO_NO_FIRMADO.
        Assert.Equal("PKI.FICHERO_NO_FIRMADO", Assert.Throws(Of TSException)(Function() LeerFichFirmado(contenido, dv, info, True)).Codigo)
    End Sub
    <Fact>
    Public Sub Autenticador_LlevaTipoHoraYSelloDeLaClave()
        Dim clave = Security.Cryptography.SHA256.Create().ComputeHash(Text.Encoding.UTF8.GetBytes("secreto"))
        Dim hora = New Date(2024, 3, 15, 10, 30, 0, DateTimeKind.Utc)
        Dim a = ComunSolderel.WCFInterno.Autenticador(ComunSolderel.TipoServicio.GestionCertificados, hora, clave)
        ' The layout is 2 fixed bytes, 8 bytes of ticks at offset 2, and bytes 10 to 25; then at
        ' 26 comes the HMAC-SHA256 of the first 26 bytes. That gives 26 + 32 = 58.
        Assert.Equal(58, a.Length)
        Assert.Equal({CByte(1), CByte(3)}, a.Take(2).ToArray)
        Assert.Equal(hora.Ticks, BitConverter.ToInt64(a, 2))
        Assert.Equal(New Security.Cryptography.HMACSHA256(clave).ComputeHash(a, 0, 26), a.Skip(26).ToArray)
        ' Changing the service type changes the authenticator.
        Assert.NotEqual(a, ComunSolderel.WCFInterno.Autenticador(3, hora, clave))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() ComunSolderel.WCFInterno.Autenticador(300, hora, clave))
        ' Without the shared secret in the configuration no authenticator is made (and no time server is asked).
        Assert.Equal("WCF.SIN_CLAVE", Assert.Throws(Of TSException)(Sub() ComunSolderel.WCFInterno.CreaAutenticador(1, "localhost")).Codigo)
    End Sub

    <Fact>
    Public Sub RellenaFactura_LineasImpuestosYPendiente()
        Dim f As New bdCOASVD.facturasemitidas With {.NumeroFactura = "A/15", .FechaEmision = New Date(2024, 3, 1), .RazonSocial = "Cliente", .NIF = "12345678Z",
            .seriesfacturas = New bdCOASVD.seriesfacturas With {.Descripcion = "Serie A"}, .facturasemitidas2 = New bdCOASVD.facturasemitidas With {.NumeroFactura = "A/9"},
            .PorcentajeIVA1 = 21, .BaseImponible1 = 100, .ImporteIVA1 = 21, .PorcentajeIVA2 = 10, .BaseImponible2 = 0, .ImporteIVA2 = 0,
            .TotalFactura = 121, .ImportePagado = 21}
        f.detallesfacturasemitidas.Add(New bdCOASVD.detallesfacturasemitidas With {.idDetalle = 2, .Descripcion = "Visado", .Cantidad = 4, .Importe = 60, .PorcentajeIVA = 21})
        ' The lines are added out of order. The output is ordered by idDetalle, so Tasa (id 1)
        ' comes first.
        f.detallesfacturasemitidas.Add(New bdCOASVD.detallesfacturasemitidas With {.idDetalle = 1, .Descripcion = "Tasa", .Cantidad = 0, .Importe = 40, .PorcentajeIVA = 21})
        Dim d = InformesSOLDEREL.Factura.RellenaFactura({f}).Single
        Assert.Equal({"Tasa", "Visado"}, d.Lineas.Select(Function(x) x.Descripcion).ToArray)
        ' PrecioUnitario is Importe divided by Cantidad: 60 / 4 = 15. A quantity of 0 gives the
        ' whole Importe, 40, with no division.
        Assert.Equal({40D, 15D}, d.Lineas.Select(Function(x) x.PrecioUnitario).ToArray)
        ' The 10% band has a zero base, so only the 21% rate is listed.
        Assert.Equal(21D, d.Impuestos.Single.PorcentajeIVA)
        ' Pending is TotalFactura minus ImportePagado: 121 - 21 = 100.
        Assert.Equal(100D, d.ImportePendiente)
        Assert.Equal(New Date(2024, 3, 1), d.FechaFactura)
        ' The rectified invoice's number comes from facturasemitidas2.
        Assert.Equal("A/9", d.FacturaRectificada)
        Assert.Equal("Serie A", d.Serie)
    End Sub

    <Fact>
    Public Sub FusionaPlantillaConDatos_RellenaLosCamposDeCombinacion()
        ' The template holds a simple field, a complex field whose result is split over two runs,
        ' an unknown field and a PAGE field. That covers every shape the merge must handle.
        Dim documento = "<w:document xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main""><w:body><w:p>" &
            "<w:r><w:t xml:space=""preserve"">Certifico que </w:t></w:r>" &
            "<w:fldSimple w:instr="" MERGEFIELD NombreCompleto \* MERGEFORMAT ""><w:r><w:rPr><w:b/></w:rPr><w:t>«NombreCompleto»</w:t></w:r></w:fldSimple>" &
            "<w:r><w:t xml:space=""preserve"">, alta el </w:t></w:r>" &
            "<w:r><w:fldChar w:fldCharType=""begin""/></w:r><w:r><w:instrText> MERGEFIELD  FechaAlta \@ ""d 'de' MMMM 'de' yyyy"" </w:instrText></w:r>" &
            "<w:r><w:fldChar w:fldCharType=""separate""/></w:r><w:r><w:t>«Fecha</w:t></w:r><w:r><w:t>Alta»</w:t></w:r><w:r><w:fldChar w:fldCharType=""end""/></w:r>" &
            "<w:fldSimple w:instr="" MERGEFIELD NoExiste ""><w:r><w:t>«NoExiste»</w:t></w:r></w:fldSimple>" &
            "<w:r><w:t xml:space=""preserve""> (pág. </w:t></w:r>" &
            "<w:r><w:fldChar w:fldCharType=""begin""/></w:r><w:r><w:instrText> PAGE </w:instrText></w:r><w:r><w:fldChar w:fldCharType=""separate""/></w:r><w:r><w:t>1</w:t></w:r><w:r><w:fldChar w:fldCharType=""end""/></w:r>" &
            "<w:r><w:t>)</w:t></w:r></w:p><w:sectPr/></w:body></w:document>"
        Dim plantilla As New MemoryStream
        ' Leaving the stream open lets ToArray read it after the archive closes. The writer is
        ' disposed before the archive, so its text reaches the entry first.
        Using z As New ZipArchive(plantilla, ZipArchiveMode.Create, True), sw As New StreamWriter(z.CreateEntry("word/document.xml").Open())
            sw.Write(documento)
        End Using
        Dim datos = {New InformesSOLDEREL.CombinacionCorrespondencia.DatosCertificacion With {.NombreCompleto = "Ana Pérez", .FechaAlta = New Date(2001, 5, 2)},
                     New InformesSOLDEREL.CombinacionCorrespondencia.DatosCertificacion With {.NombreCompleto = "Luis Gil", .FechaAlta = New Date(1999, 1, 3)}}
        Dim r = InformesSOLDEREL.CombinacionCorrespondencia.FusionaPlantillaConDatos(plantilla.ToArray, datos)
        Dim doc As Xml.Linq.XDocument
        Using sr As New StreamReader(New ZipArchive(r).GetEntry("word/document.xml").Open())
            doc = Xml.Linq.XDocument.Parse(sr.ReadToEnd)
        End Using
        Dim ns As Xml.Linq.XNamespace = "http://schemas.openxmlformats.org/wordprocessingml/2006/main"
        Dim parrafos = doc.Root.Element(ns + "body").Elements(ns + "p").Select(Function(p) String.Concat(p.Descendants(ns + "t").Select(Function(t) t.Value))).ToArray
        ' Each record gets its own copy of the paragraph, with an empty paragraph between them.
        ' FechaAlta follows the field's \@ picture with Spanish month names, and the unknown field
        ' leaves no text.
        Assert.Equal({"Certifico que Ana Pérez, alta el 2 de mayo de 2001 (pág. 1)", "", "Certifico que Luis Gil, alta el 3 de enero de 1999 (pág. 1)"}, parrafos)
        Assert.Equal(1, doc.Root.Descendants(ns + "br").Count)
        ' The merge fields become plain text, so the only instructions left are one PAGE field per
        ' copy.
        Assert.Equal(2, doc.Root.Descendants(ns + "instrText").Count) ' the PAGE fields stay
        ' The bold run properties of the field's result are kept on the run that carries the
        ' merged name.
        Assert.NotNull(doc.Root.Descendants(ns + "r").First(Function(x) x.Value = "Ana Pérez").Element(ns + "rPr"))
        ' An empty data array is refused with COMBINACION.SIN_DATOS.
        Assert.Equal("COMBINACION.SIN_DATOS", Assert.Throws(Of TSException)(Sub() InformesSOLDEREL.CombinacionCorrespondencia.FusionaPlantillaConDatos(plantilla.ToArray, New Object() {})).Codigo)
    End Sub
End Class
