' Working replacement of InformesSOLDEREL's CombinacionCorrespondencia (mail merge of Word templates), written from
' its callers in VelreRex. FusionaPlantillaConDatos fills the MERGEFIELD fields of a DOCX (simple and complex
' fields, in the body, headers and footers) with the properties of each record of the same name; with several
' records the body is repeated, one page per record.
Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports PKICOAS

Namespace InformesSOLDEREL
    Public Class CombinacionCorrespondencia
        Private Shared ReadOnly W As XNamespace = "http://schemas.openxmlformats.org/wordprocessingml/2006/main"

        ''' <summary>The DOCX template merged with Datos (records whose properties name the fields).</summary>
        Public Shared Function FusionaPlantillaConDatos(Plantilla As Byte(), Datos As IEnumerable) As MemoryStream
            Dim registros = If(Datos, New Object() {}).Cast(Of Object).ToList
            If registros.Count = 0 Then Throw New TSException("No hay datos que combinar con la plantilla", "COMBINACION.SIN_DATOS")
            Dim ms As New MemoryStream
            ms.Write(Plantilla, 0, Plantilla.Length)
            Using zip As New ZipArchive(ms, ZipArchiveMode.Update, True)
                For Each e In zip.Entries.Where(Function(x) Regex.IsMatch(x.FullName, "^word/(document|header\d*|footer\d*)\.xml$")).ToList
                    Dim xml As XDocument
                    Using s = e.Open()
                        xml = XDocument.Load(s)
                    End Using
                    Dim cuerpo = xml.Root.Element(W + "body")
                    If cuerpo Is Nothing Then
                        Combina(xml.Root, registros(0))
                    Else
                        Dim seccion = cuerpo.Elements(W + "sectPr").LastOrDefault
                        Dim contenido = cuerpo.Elements.Where(Function(x) x IsNot seccion).ToList
                        Dim nuevo As New List(Of XElement)
                        For i = 0 To registros.Count - 1
                            If i > 0 Then nuevo.Add(New XElement(W + "p", New XElement(W + "r", New XElement(W + "br", New XAttribute(W + "type", "page")))))
                            Dim copia = New XElement("copia", contenido.Select(Function(x) New XElement(x)))
                            Combina(copia, registros(i))
                            nuevo.AddRange(copia.Elements)
                        Next
                        cuerpo.ReplaceNodes(nuevo, seccion)
                    End If
                    Dim nombre = e.FullName
                    e.Delete()
                    Using s = zip.CreateEntry(nombre).Open()
                        xml.Save(s)
                    End Using
                Next
            End Using
            ms.Position = 0
            Return ms
        End Function

        ''' <summary>Replaces every merge field under Raiz by its value in Registro.</summary>
        Private Shared Sub Combina(Raiz As XElement, Registro As Object)
            For Each f In Raiz.Descendants(W + "fldSimple").ToList
                Dim runs = f.Elements(W + "r").ToList
                If runs.Count = 0 Then runs.Add(New XElement(W + "r", New XElement(W + "t")))
                PonTexto(runs, Valor(CStr(f.Attribute(W + "instr")), Registro))
                f.ReplaceWith(runs)
            Next
            ' Complex fields: begin, instruction, separate, result runs, end.
            Dim instr As String = Nothing, quitar As New List(Of XElement), resultado As New List(Of XElement), enResultado = False
            For Each r In Raiz.Descendants(W + "r").ToList
                Dim fc = r.Element(W + "fldChar")
                Dim tipo = If(fc Is Nothing, Nothing, CStr(fc.Attribute(W + "fldCharType")))
                If tipo = "begin" Then
                    instr = "" : quitar.Clear() : resultado.Clear() : enResultado = False
                    quitar.Add(r)
                ElseIf instr Is Nothing Then
                    Continue For
                ElseIf tipo = "separate" Then
                    enResultado = True : quitar.Add(r)
                ElseIf tipo = "end" Then
                    quitar.Add(r)
                    If EsCampoCombinacion(instr) Then
                        If resultado.Count = 0 Then
                            Dim nuevo = New XElement(W + "r", New XElement(W + "t"))
                            r.AddBeforeSelf(nuevo)
                            resultado.Add(nuevo)
                        End If
                        PonTexto(resultado, Valor(instr, Registro))
                        quitar.ForEach(Sub(x) x.Remove())
                    End If
                    instr = Nothing
                ElseIf enResultado Then
                    resultado.Add(r)
                Else
                    instr &= String.Concat(r.Elements(W + "instrText").Select(Function(x) x.Value))
                    quitar.Add(r)
                End If
            Next
        End Sub

        Private Shared Function EsCampoCombinacion(Instr As String) As Boolean
            Return Regex.IsMatch(If(Instr, ""), "^\s*MERGEFIELD\s", RegexOptions.IgnoreCase)
        End Function

        ''' <summary>The first run gets the text (its formatting kept); the other runs of the result are removed.</summary>
        Private Shared Sub PonTexto(Runs As List(Of XElement), Texto As String)
            Dim primero = Runs(0)
            primero.Elements.Where(Function(x) x.Name <> W + "rPr").Remove()
            primero.Add(New XElement(W + "t", New XAttribute(XNamespace.Xml + "space", "preserve"), Texto))
            For Each r In Runs.Skip(1)
                r.Remove()
            Next
        End Sub

        ''' <summary>The text of the field of a MERGEFIELD instruction in Registro ("" when it has no such property).</summary>
        Friend Shared Function Valor(Instr As String, Registro As Object) As String
            Dim m = Regex.Match(If(Instr, ""), "MERGEFIELD\s+(""[^""]+""|\S+)(?:.*?\\@\s*""([^""]*)"")?", RegexOptions.IgnoreCase)
            If Not m.Success Then Return ""
            Dim p = Registro.GetType.GetProperty(m.Groups(1).Value.Trim(""""c), BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
            Dim v = If(p Is Nothing, Nothing, p.GetValue(Registro, Nothing))
            Dim formato = If(m.Groups(2).Success, m.Groups(2).Value, Nothing)
            Dim es = Globalization.CultureInfo.GetCultureInfo("es-ES")
            If v Is Nothing Then Return ""
            If TypeOf v Is Date Then Return DirectCast(v, Date).ToString(If(formato, "dd/MM/yyyy"), es)
            If TypeOf v Is Decimal OrElse TypeOf v Is Double OrElse TypeOf v Is Single Then Return Convert.ToDecimal(v).ToString("N2", es)
            If TypeOf v Is Boolean Then Return If(CBool(v), "Sí", "No")
            Return v.ToString
        End Function

        ''' <summary>The data of a visado document for the templates of its notes.</summary>
        Public Class CombinacionCorrespondenciaDocumento
            Public Property NRL As String
            Public Property NumeroExpedienteDocumento As String
            Public Property NumeroExpediente As String
            Public Property DescripcionTrabajo As String
            Public Property Localizacion As String
            Public Property TipoDocumento As String
            Public Property FechaEntrada As Date?
            Public Property NumeroColegiado As String
            Public Property NombreColegiado As String
            Public Property NIFColegiado As String
            Public Property EmailColegiado As String
            Public Property Fecha As Date
            Public Property FechaEnLetra As String

            ''' <summary>One record for Documento, addressed to the member who owns its work.</summary>
            Public Shared Function ObtieneCCDocumento(bd As bdCOASVD.COASVDEntities, Documento As bdCOASVD.Documentos) As List(Of CombinacionCorrespondenciaDocumento)
                Dim t = Documento.Trabajos
                Dim c = If(t Is Nothing, Nothing, t.Colegiados)
                Dim hoy = bdCOASVD.Utilidades.AhoraSqlServer(bd).Date
                Return New List(Of CombinacionCorrespondenciaDocumento) From {New CombinacionCorrespondenciaDocumento With {
                    .NRL = Documento.NRL, .NumeroExpedienteDocumento = Documento.NumeroExpedienteDocumento, .FechaEntrada = Documento.FechaEntrada,
                    .TipoDocumento = If(Documento.TiposDocumentos Is Nothing, "", Documento.TiposDocumentos.Codigo),
                    .NumeroExpediente = If(t Is Nothing, "", t.NumeroExpediente), .DescripcionTrabajo = If(t Is Nothing, "", t.Descripcion),
                    .Localizacion = If(t Is Nothing, "", t.Localizacion),
                    .NumeroColegiado = If(c Is Nothing, "", c.NumeroColegiado), .NombreColegiado = If(c Is Nothing, "", (c.Nombre & " " & c.Apellidos).Trim),
                    .NIFColegiado = If(c Is Nothing, "", c.NIF), .EmailColegiado = If(c Is Nothing, "", c.Email),
                    .Fecha = hoy, .FechaEnLetra = tsl5.Utilidades.FechaEnCastellano(hoy)}}
            End Function
        End Class

        ''' <summary>The data of a certificate (certificación) about a member, signed by the holder of a post.</summary>
        Public Class DatosCertificacion
            Public Property NumeroColegiado As String
            Public Property Nombre As String
            Public Property Apellidos As String
            Public Property NombreCompleto As String
            Public Property NIF As String
            Public Property FechaAlta As Date
            Public Property FechaBaja As Date?
            Public Property Domicilio As String
            Public Property Firmante As String
            Public Property Cargo As String
            Public Property Fecha As Date
            Public Property FechaEnLetra As String
            Public Property Observaciones As String
            Public Property Duplicado As String

            ''' <summary>
            ''' The certificate of Evento (the template in plantillas with that code) about Colegiado, signed by the
            ''' current holder of Cargo (FirmantesRegistro), as a DOCX.
            ''' </summary>
            Public Shared Function GeneraCertificadoColegiado(bd As bdCOASVD.COASVDEntities, Observaciones As String, Colegiado As bdCOASVD.Colegiados,
                                                              Evento As String, Cargo As String, Duplicado As Boolean) As Byte()
                Dim plantilla = bd.plantillas.FirstOrDefault(Function(x) x.Codigo = Evento)
                If plantilla Is Nothing OrElse plantilla.Ficheros Is Nothing Then Throw New TSException("No existe la plantilla del certificado " & Evento, "COMBINACION.SIN_PLANTILLA")
                Dim firmante = bd.FirmantesRegistro.Where(Function(x) x.Cargo = Cargo AndAlso x.FechaBaja Is Nothing).OrderBy(Function(x) x.Orden).FirstOrDefault
                Dim hoy = bdCOASVD.Utilidades.AhoraSqlServer(bd).Date
                Dim d As New DatosCertificacion With {
                    .NumeroColegiado = Colegiado.NumeroColegiado, .Nombre = Colegiado.Nombre, .Apellidos = Colegiado.Apellidos,
                    .NombreCompleto = (Colegiado.Nombre & " " & Colegiado.Apellidos).Trim, .NIF = Colegiado.NIF,
                    .FechaAlta = If(Colegiado.FechaAltaDefinitiva, Colegiado.FechaAltaProvisional), .FechaBaja = Colegiado.FechaBaja,
                    .Domicilio = Colegiado.DomicilioCompleto, .Firmante = If(firmante Is Nothing, "", firmante.ApellidosNombre), .Cargo = Cargo,
                    .Fecha = hoy, .FechaEnLetra = tsl5.Utilidades.FechaEnCastellano(hoy), .Observaciones = Observaciones,
                    .Duplicado = If(Duplicado, "DUPLICADO", "")}
                Return FusionaPlantillaConDatos(plantilla.Ficheros.Fichero, {d}).ToArray
            End Function
        End Class
    End Class
End Namespace
