Imports System.IO
Imports System.Text
Imports tsl5
Imports tsl5.Extensiones
Imports tsPDFUtilsCore
Imports Org.BouncyCastle.Cms
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.X509

''' <summary>The rules of tsl5 and of the PDF helpers that the program's jobs rest on.</summary>
Public Class Tsl5Tests

    <Fact>
    Public Sub Ttagi_LeeLaEtiquetaEnteraSinMayusculas()
        ' Ttagi reads KEY=value pairs split by "|" (or the separator given), matches the key
        ' whatever its case, and returns "" when the key is absent or the text is Nothing. In the
        ' last case the key " Y " is found despite its spaces and the value comes back trimmed as
        ' "a=b", so only the first "=" of a pair splits key from value.
        Dim cmd = "CLASE=VelreRex.FuncionesDinamicas|SUB=AbrirApL|OPAR=PC|PAR=VelreRex.ucColegiados|IDAP=LOG-7"
        Assert.Equal("VelreRex.ucColegiados", tsl5.Utilidades.Ttagi(cmd, "PAR"))
        Assert.Equal("PC", tsl5.Utilidades.Ttagi(cmd, "opar"))
        Assert.Equal("LOG-7", tsl5.Utilidades.Ttagi("idap=LOG-7", "IDAP"))
        Assert.Equal("", tsl5.Utilidades.Ttagi(cmd, "ENS"))
        Assert.Equal("", tsl5.Utilidades.Ttagi(Nothing, "SUB"))
        Assert.Equal("a=b", tsl5.Utilidades.Ttagi("X=1; Y = a=b ", "Y", ";"))
    End Sub

    <Fact>
    Public Sub FindType_PorNombreCompletoOCorto()
        ' FindType takes either a full type name in any case or the bare class name and yields the
        ' same Type object; an unknown name gives Nothing, not an exception.
        Assert.Same(GetType(Tsl5Tests), tsl5.Utilidades.FindType("velrerex.tests.tsl5tests"))
        Assert.Same(GetType(Tsl5Tests), tsl5.Utilidades.FindType("Tsl5Tests"))
        Assert.Null(tsl5.Utilidades.FindType("NoExisteEsteTipo"))
    End Sub

    <Fact>
    Public Sub CalculoLetraCif_AñadeOCorrigeElControl()
        ' CalculoLetraCif uppercases the text, drops dots, dashes and spaces, and then appends or
        ' replaces the control character. Seven digits are padded to eight ("1234567" becomes
        ' "01234567L"). A NIE keeps its X or Y. A CIF gets a digit (B...4) or a letter: in
        ' "Q28260000" the last 0 is taken as the control and replaced by H. Text that fits no
        ' pattern is only uppercased and stripped, and Nothing gives "".
        Assert.Equal("12345678Z", tsl5.Utilidades.CalculoLetraCif("12345678"))
        Assert.Equal("12345678Z", tsl5.Utilidades.CalculoLetraCif("12.345.678-a"))
        Assert.Equal("01234567L", tsl5.Utilidades.CalculoLetraCif("1234567"))
        Assert.Equal("X1234567L", tsl5.Utilidades.CalculoLetraCif("x1234567"))
        Assert.Equal("Y1234567X", tsl5.Utilidades.CalculoLetraCif("Y1234567A"))
        Assert.Equal("B12345674", tsl5.Utilidades.CalculoLetraCif("b-1234567"))
        Assert.Equal("Q2826000H", tsl5.Utilidades.CalculoLetraCif("Q28260000"))
        Assert.Equal("AB12", tsl5.Utilidades.CalculoLetraCif("ab 12"))
        Assert.Equal("", tsl5.Utilidades.CalculoLetraCif(Nothing))
    End Sub

    <Fact>
    Public Sub ValidarDocumentoIdentidad_TipoYCorreccion()
        ' CompruebaNif and the constructor both classify the document and check its control. A
        ' wrong control keeps the type (NIF) but fails EsCorrecto. A CIF with a wrong control
        ' digit fails, and so does a CIF with none. Two leading letters fall to Pasaporte, which
        ' is not reported correct, and empty text is Desconocido.
        Dim v = ValidarDocumentoIdentidad.CompruebaNif("12345678Z")
        Assert.True(v.EsCorrecto)
        Assert.Equal(ValidarDocumentoIdentidad.TiposDocumentosEnum.NIF, v.TipoDocumento)
        v = New ValidarDocumentoIdentidad("12345678A")
        Assert.False(v.EsCorrecto)
        Assert.Equal(ValidarDocumentoIdentidad.TiposDocumentosEnum.NIF, v.TipoDocumento)
        v = New ValidarDocumentoIdentidad("X1234567L")
        Assert.True(v.EsCorrecto)
        Assert.Equal(ValidarDocumentoIdentidad.TiposDocumentosEnum.NIE, v.TipoDocumento)
        v = ValidarDocumentoIdentidad.CompruebaNif("b12345674")
        Assert.True(v.EsCorrecto)
        Assert.Equal(ValidarDocumentoIdentidad.TiposDocumentosEnum.eCif, v.TipoDocumento)
        Assert.False(New ValidarDocumentoIdentidad("B12345675").EsCorrecto)
        Assert.False(New ValidarDocumentoIdentidad("P1234567").EsCorrecto)
        v = New ValidarDocumentoIdentidad("AB1234567")
        Assert.False(v.EsCorrecto)
        Assert.Equal(ValidarDocumentoIdentidad.TiposDocumentosEnum.Pasaporte, v.TipoDocumento)
        Assert.Equal(ValidarDocumentoIdentidad.TiposDocumentosEnum.Desconocido, New ValidarDocumentoIdentidad("").TipoDocumento)
    End Sub

    <Fact>
    Public Sub Bancos_DigitosDeControlEIban()
        ' The bank check digits take entity, branch and account as numbers, so leading zeros are
        ' implied; the result is always two characters ("05"). CalcularIBAN prefixes country and
        ' computed check digits to the 20-digit account. IBANCorrecto ignores case and spaces and
        ' accepts foreign IBANs. It rejects a changed last digit, a missing digit and Nothing.
        Assert.Equal("45", tsl5.Bancos.Genericas.CalcularDigitoControlBancario(2100, 418, 200051332))
        Assert.Equal("05", tsl5.Bancos.Genericas.CalcularDigitoControlBancario(49, 1500, 1234567892))
        Assert.Equal("ES9121000418450200051332", tsl5.Bancos.Genericas.CalcularIBAN("ES", "2100", "0418", "45", "0200051332"))
        Assert.True(tsl5.Bancos.Genericas.IBANCorrecto("es91 2100 0418 4502 0005 1332"))
        Assert.True(tsl5.Bancos.Genericas.IBANCorrecto("DE89370400440532013000"))
        Assert.False(tsl5.Bancos.Genericas.IBANCorrecto("ES9121000418450200051333"))
        Assert.False(tsl5.Bancos.Genericas.IBANCorrecto("ES912100041845020005133"))
        Assert.False(tsl5.Bancos.Genericas.IBANCorrecto(Nothing))
    End Sub

    ''' <summary>
    ''' An entity-like record with scalar fields, a nullable date, a byte array, and Overridable
    ''' navigation properties: a parent reference and a child collection.
    ''' </summary>
    Public Class Registro
        Public Property id As Integer
        Public Property Nombre As String
        Public Property Fecha As Date?
        Public Property Importe As Decimal
        Public Property Fichero As Byte()
        Public Overridable Property Padre As Registro
        Public Overridable Property Hijos As ICollection(Of Registro) = New List(Of Registro)
    End Class

    ''' <summary>Stands for the lazy-loading proxy that EF makes of an entity.</summary>
    Public Class RegistroProxy
        Inherits Registro
    End Class

    <Fact>
    Public Sub Serializar_IdaYVueltaSoloDeLosCamposSimples()
        ' Padre = r makes a self-cycle and the child is a proxy subclass. The round trip still
        ' succeeds and keeps the special characters, the date with its time and the bytes. Padre
        ' comes back Nothing and Hijos empty, so navigation properties are not carried.
        Dim r As New Registro With {.id = 7, .Nombre = "Año ñ <x>", .Fecha = #3/15/2024 10:30:00 AM#, .Importe = 12.5D, .Fichero = {1, 2, 3}}
        r.Padre = r
        r.Hijos.Add(New RegistroProxy With {.id = 8, .Padre = r})
        Dim x = tsl5.Utilidades.deserializar(tsl5.Utilidades.Serializar(r), GetType(Registro))
        Assert.Equal(7, x.id)
        Assert.Equal("Año ñ <x>", x.Nombre)
        Assert.Equal(#3/15/2024 10:30:00 AM#, x.Fecha)
        Assert.Equal(12.5D, x.Importe)
        Assert.Equal(New Byte() {1, 2, 3}, x.Fichero)
        Assert.Null(x.Padre)
        Assert.Empty(x.Hijos)
        ' A list of proxy instances is read back as List(Of Registro); empty text deserialises to
        ' Nothing.
        Dim l = CType(tsl5.Utilidades.deserializar(tsl5.Utilidades.Serializar(r.Hijos.ToList), GetType(List(Of Registro))), List(Of Registro))
        Assert.Equal(8, l.Single.id)
        Assert.Null(tsl5.Utilidades.deserializar("", GetType(Registro)))
    End Sub

    <Fact>
    Public Sub Extensiones_DeTextoQueUsanLasPantallas()
        ' Nothing and DBNull become "", and other values become their text. Acortar cuts to at
        ' most n characters and leaves shorter text alone. ConvierteAAlfanumerico maps each
        ' character of the first set to the one at the same position in the second, then drops
        ' characters outside the allowed set. So spaces and the hyphen vanish, é becomes e, and ñ
        ' and the comma stay.
        Dim s As String = Nothing
        Assert.Equal("", s.NothingAVacio)
        Assert.Equal("", ObjetExtensions.ObjetoNothingAVacio(DBNull.Value))
        Assert.Equal("12", ObjetExtensions.ObjetoNothingAVacio(12))
        Assert.Equal("abc", "abcdef".Acortar(3))
        Assert.Equal("ab", "ab".Acortar(3))
        Assert.Equal("JoseNuñezPerez,", "José Núñez-Pérez,".ConvierteAAlfanumerico("ÁÉÍÓÚÜáéíóúü", "AEIOUUaeiouu", "ABCDEFGHIJKLMNÑOPQRSTUVWXYZabcdefghijklmnñopqrstuvwxyz0123456789,."))
        ' Only the first letter of the whole text stays upper case, not the first of each word.
        Assert.Equal("Secretaría técnica", "SECRETARÍA TÉCNICA".PrimeraLetraMayusculas)
        ' An email needs a dotted domain and no spaces; a list is split on ";" and fails if any
        ' address fails.
        Assert.True("ana.perez@colegio.example".EsEmailValido)
        Assert.False("ana.perez@colegio".EsEmailValido)
        Assert.False("ana perez@colegio.example".EsEmailValido)
        Assert.True("a@b.example; c@d.example".EsListaEmailsValida)
        Assert.False("a@b.example; c@d".EsListaEmailsValida)
        ' A Spanish phone number may carry +34 and spaces; a number starting with 5 is rejected.
        Assert.True("+34 600 11 22 33".EsNumeroTelefonoEspañolValido)
        Assert.False("500112233".EsNumeroTelefonoEspañolValido)
        ' True reads dd/MM/yyyy and the default reads yyyyMMdd. An impossible day gives Nothing,
        ' while text that is no date under True throws FormatException.
        Assert.Equal(#3/5/2024#, "05/03/2024".FechaStringADate(True).Value)
        Assert.Equal(#3/5/2024#, "20240305".FechaStringADate.Value)
        Assert.Null("31/02/2024".FechaStringADate)
        Assert.Throws(Of FormatException)(Function() "xx".FechaStringADate(True))
    End Sub

    ''' <summary>
    ''' EnTramite and Abierto share value 1, values are declared out of order, and only EnTramite
    ''' has a Description.
    ''' </summary>
    Public Enum EstadoPrueba
        <ComponentModel.Description("En trámite")> EnTramite = 1
        Archivado = 100
        Nuevo = 0
        Abierto = 1
    End Enum

    <Fact>
    Public Sub DescripcionValor_DeUnEnumConFiltro()
        ' Pairs come out in ascending value order, not declaration order, and a Description
        ' attribute replaces the member name. The filter keeps only the listed values, and the
        ' extended form prefixes the value, as in "100 - Archivado".
        Dim l = DescripcionValor.EnumADescripcionValor(GetType(EstadoPrueba))
        Assert.Equal({0, 1, 100}, l.Select(Function(x) x.Valor))
        ' Two members of one value make one pair, under the first member.
        Assert.Equal("En trámite", l(1).Descripcion)
        Assert.Equal({0, 1}, DescripcionValor.EnumADescripcionValor(GetType(EstadoPrueba), {0, 1}).Select(Function(x) x.Valor))
        Assert.Equal("100 - Archivado", DescripcionValor.EnumADescripcionValorAmpliado(GetType(EstadoPrueba)).Last.Descripcion)
    End Sub

    <Fact>
    Public Sub Fechas_EnCastellanoYSolapes()
        ' The default format spells the month in Spanish, and FECHA_CORTA_Y_HORA pads day, month,
        ' hour and minute to two digits. The last flag of IntervalosFechasCoincidentes decides
        ' whether ranges that only share an end day count as overlapping. A Nothing end leaves the
        ' first range open, so it meets a range in 2030.
        Assert.Equal("15 de marzo de 2024", tsl5.Utilidades.FechaEnCastellano(#3/15/2024#))
        Assert.Equal("15/03/2024 09:05", tsl5.Utilidades.FechaEnCastellano(#3/15/2024 9:05:00 AM#, FormatoFechasEnum.FECHA_CORTA_Y_HORA))
        Assert.Equal("", tsl5.Utilidades.FechaEnCastellano(Nothing))
        Assert.False(tsl5.Utilidades.IntervalosFechasCoincidentes(#1/1/2024#, #1/10/2024#, #1/10/2024#, #1/20/2024#, False))
        Assert.True(tsl5.Utilidades.IntervalosFechasCoincidentes(#1/1/2024#, #1/10/2024#, #1/10/2024#, #1/20/2024#, True))
        Assert.True(tsl5.Utilidades.IntervalosFechasCoincidentes(#1/1/2024#, Nothing, #6/1/2030#, #6/2/2030#, False))
        Assert.Equal(12, tsl5.Utilidades.Meses.Count)
        Assert.Equal("Enero", tsl5.Utilidades.Meses.First(Function(m) m.idmes = 1).Descripcion)
    End Sub

    <Fact>
    Public Sub Claves_SHA1YServU()
        ' crypt.SHA1 returns lower-case hex. GeneraMD5 returns two lower-case letters followed by
        ' the upper-case hex MD5 of those letters plus the password in UTF-8, which the block
        ' below recomputes.
        Assert.Equal("a9993e364706816aba3e25717850c26c9cd0d89d", crypt.SHA1("abc"))
        Dim m = serv_u.GeneraMD5("secreto")
        Assert.Matches("^[a-z]{2}[0-9A-F]{32}$", m)
        Using md5 = Security.Cryptography.MD5.Create
            Dim h = String.Concat(md5.ComputeHash(Encoding.UTF8.GetBytes(m.Substring(0, 2) & "secreto")).Select(Function(b) b.ToString("X2")))
            Assert.Equal(h, m.Substring(2))
        End Using
    End Sub

    <Fact>
    Public Sub FicherosTemporales_NoPisanNiFaltanCarpetas()
        ' ObtieneDirectorioAleatorio creates the folder it returns. The "sub" folder does not
        ' exist beforehand, yet the write succeeds. Once doc.pdf exists the next free name is "doc
        ' (1).pdf". ByteArrayAFichero throws IOException on an existing file unless its third
        ' argument is True.
        Dim dir = tsl5.Utilidades.ObtieneDirectorioAleatorio("Tsl5Tests")
        Assert.True(Directory.Exists(dir))
        Dim f = tsl5.Utilidades.ObtieneFicheroNoExistente(Path.Combine(dir, "sub"), "doc", "pdf")
        Assert.Equal(Path.Combine(dir, "sub", "doc.pdf"), f)
        tsl5.Utilidades.ByteArrayAFichero({1}, f)
        Assert.Equal(Path.Combine(dir, "sub", "doc (1).pdf"), tsl5.Utilidades.ObtieneFicheroNoExistente(Path.Combine(dir, "sub"), "doc", "pdf"))
        Assert.Throws(Of IOException)(Sub() tsl5.Utilidades.ByteArrayAFichero({2}, f))
        tsl5.Utilidades.ByteArrayAFichero({2}, f, True)
        Assert.Equal(New Byte() {2}, File.ReadAllBytes(f))
        Assert.EndsWith(".xlsx", tsl5.Utilidades.ObtieneFicheroAleatorio("xlsx"))
        Directory.Delete(dir, True)
    End Sub

    ' --- PDF ---

    Private Shared Function PdfDePaginas(n As Integer) As String
        ' Writes a blank PDF of n pages to a new temporary file and returns its path.
        Dim doc As New PdfSharp.Pdf.PdfDocument
        For i = 1 To n
            doc.AddPage()
        Next
        Dim f = tsl5.Utilidades.ObtieneFicheroAleatorio("pdf")
        doc.Save(f)
        Return f
    End Function

    ''' <summary>
    ''' A small PNG with one coloured pixel, used as the stamp image.
    ''' </summary>
    Private Shared Function Png() As Byte()
        Using b As New Drawing.Bitmap(20, 10), ms As New MemoryStream
            b.SetPixel(1, 1, Drawing.Color.Red)
            b.Save(ms, Drawing.Imaging.ImageFormat.Png)
            Return ms.ToArray
        End Using
    End Function

    ''' <summary>
    ''' Counts the entries of one resource class (/Font or /XObject) on a zero-based page. It gives
    ''' 0 when the page has no /Resources or no such class, so an untouched page reads 0.
    ''' </summary>
    Private Shared Function Recursos(f As String, pagina As Integer, clase As String) As Integer
        Using d = PdfSharp.Pdf.IO.PdfReader.Open(f, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
            Dim r = d.Pages(pagina).Elements.GetDictionary("/Resources")
            Dim c = If(r Is Nothing, Nothing, r.Elements.GetDictionary(clase))
            Return If(c Is Nothing, 0, c.Elements.Count)
        End Using
    End Function

    <Fact>
    Public Sub Sellado_PonTextosEImagenesSoloEnSusPaginas()
        Dim origen = PdfDePaginas(3), destino = tsl5.Utilidades.ObtieneFicheroAleatorio("pdf")
        ' The text runs from page 2 with PaginaFin 0. The asserts below show pages 2 and 3 get a
        ' font and page 1 none, so 0 reaches the last page. The image is limited to page 1.
        Dim textos = {New TextoEnPdf With {.Texto = "Nº registro 1", .EsquinaReferencia = EsquinaEnum.BajoDerecha, .CoordenadaX = 40, .CoordenadaY = 300,
                        .AnguloRotacion = 90, .Transparencia = 0.25, .Color = Drawing.Color.Red, .Fuente = FuenteEnum.HelveticaOblicua, .PaginaInicio = 2, .PaginaFin = 0}}
        Dim imagenes = {New ImagenEnPdf With {.Imagen = Png(), .EscalaHorizontal = 100, .EscalaVertical = 100, .Transparencia = 0.5, .PaginaInicio = 1, .PaginaFin = 1}}
        Dim avance As New List(Of Sellado.Progreso)
        Assert.True(Sellado.SellaPDFAsync(origen, destino, textos.ToList, imagenes.ToList, Sub(p) avance.Add(p), Nothing, True, False).Result)
        Assert.Equal({False, True, True}, {0, 1, 2}.Select(Function(p) Recursos(destino, p, "/Font") > 0))
        Assert.Equal(1, Recursos(destino, 0, "/XObject"))
        Assert.Equal(0, Recursos(destino, 1, "/XObject"))
        Assert.Equal(3, avance.Last.NumeroPaginaActual)
        ' Sealing onto the now-existing destination with the last flag False throws IOException.
        Assert.Throws(Of IOException)(Sub() Sellado.SellaPDF(origen, destino, textos, Nothing, Nothing, Nothing, False))
        Dim cancelado As New Threading.CancellationTokenSource
        cancelado.Cancel()
        Dim otro = tsl5.Utilidades.ObtieneFicheroAleatorio("pdf")
        ' With an already-cancelled token SellaPDF returns False and leaves no output file behind.
        Assert.False(Sellado.SellaPDF(origen, otro, textos, Nothing, Nothing, cancelado))
        Assert.False(File.Exists(otro))
    End Sub

    <Fact>
    Public Sub SellaCompulsa_SellaTodasLasPaginas()
        Dim origen = PdfDePaginas(2), destino = tsl5.Utilidades.ObtieneFicheroAleatorio("pdf")
        SelladoPdf.clSellado.SellaCompulsa(origen, destino, Png(), #3/15/2024#, 12, SelladoPdf.clSellado.Esquinas.INFERIORDERECHA, "Ana", "", "Luis Gil", "SECRETARIO", "AB12")
        ' Page index 1 is the second page, so the check proves the stamp reaches past the first
        ' page.
        Assert.True(Recursos(destino, 1, "/XObject") = 1 AndAlso Recursos(destino, 1, "/Font") > 0)
    End Sub

    Private Shared Function Pfx(clave As Org.BouncyCastle.Crypto.AsymmetricCipherKeyPair) As Byte()
        ' Self-signed: subject, issuer and both key pairs are the same. The entry alias "firma"
        ' and the store password "clave" are what FirmaPDF receives below.
        Dim cert = New X509CertificateParser().ReadCertificate(Certificados.Emite("CN=Secretario", clave, "CN=Secretario", clave, #1/1/2020#, #1/1/2040#))
        Dim almacen = New Pkcs12StoreBuilder().Build()
        almacen.SetKeyEntry("firma", New AsymmetricKeyEntry(clave.Private), {New X509CertificateEntry(cert)})
        Using ms As New MemoryStream
            almacen.Save(ms, "clave".ToCharArray, New Org.BouncyCastle.Security.SecureRandom)
            Return ms.ToArray
        End Using
    End Function

    <Fact>
    Public Sub FirmaPDF_FirmaLoQueDiceElByteRange()
        Dim clave = Certificados.Claves()
        Dim salida As New MemoryStream
        TSpdfUtils.Firmas.FirmaPDF(Pfx(clave), "clave", "", File.ReadAllBytes(PdfDePaginas(1)), salida, "Declaración", "a@b.example", "Villanueva", False, True, "Firma1", False, False)
        Dim pdf = salida.ToArray
        ' This single-byte encoding maps each byte to one character, so string indexes equal byte
        ' offsets in the PDF.
        Dim texto = Encoding.GetEncoding(28591).GetString(pdf)
        ' The ByteRange [0 a b c] covers bytes 0 to a-1 and b to b+c-1. b+c must equal the file
        ' length, so everything except the gap a..b-1 is signed.
        Dim m = Text.RegularExpressions.Regex.Match(texto, "/ByteRange ?\[0 (\d+) (\d+) (\d+) *\]")
        Assert.True(m.Success)
        Dim a = CInt(m.Groups(1).Value), b = CInt(m.Groups(2).Value), c = CInt(m.Groups(3).Value)
        Assert.Equal(pdf.Length, b + c)
        Dim firmados = pdf.Take(a).Concat(pdf.Skip(b)).ToArray
        ' The gap holds "<hex>". If a=100 and b=200, "<" sits at 100 and ">" at 199, so the hex
        ' starts at 101 and runs 98 characters.
        Dim der = New Org.BouncyCastle.Asn1.Asn1InputStream(Org.BouncyCastle.Utilities.Encoders.Hex.Decode(texto.Substring(a + 1, b - a - 2))).ReadObject
        Dim cms As New CmsSignedData(New CmsProcessableByteArray(firmados), Org.BouncyCastle.Asn1.Cms.ContentInfo.GetInstance(der))
        Dim firmante = cms.GetSignerInfos.GetSigners.Cast(Of SignerInformation).Single
        Assert.True(firmante.Verify(cms.GetCertificates("Collection").GetMatches(firmante.SignerID).Cast(Of X509Certificate).Single))
        Assert.Contains("Firma1", texto)
        ' Flipping one bit of the signed bytes must break verification, which this library reports
        ' by throwing CmsException rather than returning False.
        firmados(10) = firmados(10) Xor CByte(1)
        cms = New CmsSignedData(New CmsProcessableByteArray(firmados), cms.GetEncoded)
        Assert.Throws(Of CmsException)(Function() cms.GetSignerInfos.GetSigners.Cast(Of SignerInformation).Single.Verify(
            cms.GetCertificates("Collection").GetMatches(Nothing).Cast(Of X509Certificate).Single))
    End Sub

End Class
