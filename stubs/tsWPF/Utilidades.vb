' Working replacement of tsWPF's Utilidades.Varias, written from its callers in VelreRex: the search
' expression (System.Linq.Dynamic) every list screen builds from the typed text, and the export of a
' list to an Excel workbook.
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Security

Namespace tsWPF.Utilidades

    ''' <summary>A module, so that screens importing tsWPF.Utilidades call its functions unqualified.</summary>
    Public Module Varias

        ''' <summary>
        ''' Builds a System.Linq.Dynamic condition from the typed text, with the values written into
        ''' the expression. Each word must match one of the fields: a numeric field equals the word
        ''' when it is a number, a text field (CamposAlfabeticos) contains it, a field in
        ''' CamposAlfabeticosPorIgualdad equals it and a field in CamposComienzaPor starts with it.
        ''' The conditions of the words are joined by Operador ("and" or "or"). A text without words,
        ''' or whose words fit no field, gives "". Blank field names are left out: with none left the
        ''' text filters nothing ("true").
        ''' </summary>
        Public Function GeneraExpresionBusqueda(TextoBusqueda As String,
                                                       Optional CamposNumericos() As String = Nothing,
                                                       Optional CamposAlfabeticos() As String = Nothing,
                                                       Optional CamposAlfabeticosPorIgualdad() As String = Nothing,
                                                       Optional CamposComienzaPor() As String = Nothing,
                                                       Optional Operador As String = "and") As String
            Return Genera(TextoBusqueda, CamposNumericos, CamposAlfabeticos, CamposAlfabeticosPorIgualdad, CamposComienzaPor, Operador, Nothing, Nothing)
        End Function

        ''' <summary>
        ''' The same condition with the words as parameters (@0, @1, ...) instead of literals: the
        ''' values come back in Parametros, to be passed with the expression to Where. Here the
        ''' fields that contain the word are CamposTexto and those that equal it CamposPorIgualdad.
        ''' Numbers are read with Cultura (the current culture when Nothing).
        ''' </summary>
        Public Function GeneraExpresionBusqueda(TextoBusqueda As String,
                                                       Optional CamposNumericos As IEnumerable(Of String) = Nothing,
                                                       Optional CamposPorIgualdad As IEnumerable(Of String) = Nothing,
                                                       Optional CamposTexto As IEnumerable(Of String) = Nothing,
                                                       Optional CamposComienzaPor As IEnumerable(Of String) = Nothing,
                                                       Optional ByRef Parametros() As Object = Nothing,
                                                       Optional Cultura As CultureInfo = Nothing,
                                                       Optional Operador As String = "and") As String
            Dim Valores As New List(Of Object)
            Dim Expresion = Genera(TextoBusqueda, CamposNumericos, CamposTexto, CamposPorIgualdad, CamposComienzaPor, Operador, Valores, Cultura)
            Parametros = Valores.ToArray
            Return Expresion
        End Function

        Private Function Genera(Texto As String, Numericos As IEnumerable(Of String), Contiene As IEnumerable(Of String), Igualdad As IEnumerable(Of String), ComienzaPor As IEnumerable(Of String),
                                       Operador As String, Valores As List(Of Object), Cultura As CultureInfo) As String
            If String.IsNullOrWhiteSpace(Texto) Then Return ""
            Dim Union = If(String.IsNullOrWhiteSpace(Operador), "and", Operador.Trim.ToLowerInvariant)
            If Union <> "and" AndAlso Union <> "or" Then Throw New ArgumentException("Operador de búsqueda no válido: " & Operador)
            If Cultura Is Nothing Then Cultura = CultureInfo.CurrentCulture
            ' A blank field name (ucLiquidaciones passes some) takes no part in the search.
            Dim ConNombre = Function(Campos As IEnumerable(Of String)) Campos?.Where(Function(c) Not String.IsNullOrWhiteSpace(c))
            Numericos = ConNombre(Numericos) : Contiene = ConNombre(Contiene) : Igualdad = ConNombre(Igualdad) : ComienzaPor = ConNombre(ComienzaPor)
            ' With no field left the text filters nothing; the screens hand the expression to Where as it comes.
            If Not {Numericos, Contiene, Igualdad, ComienzaPor}.Any(Function(l) l IsNot Nothing AndAlso l.Any) Then Return "true"

            ' A word becomes a literal, or a parameter when Valores collects them.
            Dim Valor = Function(Palabra As String) As String
                            If Valores Is Nothing Then Return """" & Palabra.Replace("""", """""") & """"
                            Valores.Add(Palabra)
                            Return "@" & (Valores.Count - 1).ToString(CultureInfo.InvariantCulture)
                        End Function

            Dim PorPalabra As New List(Of String)
            For Each Palabra In Texto.Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                Dim Condiciones As New List(Of String)
                Dim Numero As Decimal
                If Numericos IsNot Nothing AndAlso Decimal.TryParse(Palabra, NumberStyles.Number, Cultura, Numero) Then
                    For Each Campo In Numericos
                        Condiciones.Add(Campo & " = " & Numero.ToString(CultureInfo.InvariantCulture))
                    Next
                End If
                If Contiene IsNot Nothing Then
                    For Each Campo In Contiene
                        Condiciones.Add(Campo & ".Contains(" & Valor(Palabra) & ")")
                    Next
                End If
                If Igualdad IsNot Nothing Then
                    For Each Campo In Igualdad
                        Condiciones.Add(Campo & " = " & Valor(Palabra))
                    Next
                End If
                If ComienzaPor IsNot Nothing Then
                    For Each Campo In ComienzaPor
                        Condiciones.Add(Campo & ".StartsWith(" & Valor(Palabra) & ")")
                    Next
                End If
                If Condiciones.Count > 0 Then PorPalabra.Add("(" & String.Join(" or ", Condiciones) & ")")
            Next
            Return String.Join(" " & Union & " ", PorPalabra)
        End Function

        ''' <summary>
        ''' An Excel workbook (xlsx) with one sheet: a header row with the public properties of the
        ''' items' type and one row per item. Numbers are written as numbers, the rest (dates too) as
        ''' text; Nothing leaves the cell empty.
        ''' </summary>
        Public Function IEnumerableAExcel(Lista As IEnumerable) As Byte()
            Dim Elementos = Lista.Cast(Of Object).ToList
            Dim Tipo As Type = Nothing
            Dim TipoLista = Lista.GetType.GetInterfaces.Concat({Lista.GetType}).FirstOrDefault(Function(t) t.IsGenericType AndAlso t.GetGenericTypeDefinition Is GetType(IEnumerable(Of )))
            If TipoLista IsNot Nothing Then Tipo = TipoLista.GetGenericArguments(0)
            If (Tipo Is Nothing OrElse Tipo Is GetType(Object)) AndAlso Elementos.Count > 0 Then Tipo = Elementos(0).GetType
            Dim Propiedades = If(Tipo Is Nothing, New PropertyInfo() {}, Tipo.GetProperties(BindingFlags.Public Or BindingFlags.Instance).Where(Function(p) p.CanRead AndAlso p.GetIndexParameters.Length = 0).ToArray)

            Dim Hoja As New Text.StringBuilder("<?xml version=""1.0"" encoding=""UTF-8""?><worksheet xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main""><sheetData>")
            Dim Fila = Sub(Celdas As IEnumerable(Of Object))
                           Hoja.Append("<row>")
                           For Each v In Celdas
                               Hoja.Append(CeldaXlsx(v))
                           Next
                           Hoja.Append("</row>")
                       End Sub
            Fila(Propiedades.Select(Function(p) CObj(p.Name)))
            For Each e In Elementos
                Dim Item = e
                Fila(Propiedades.Select(Function(p) p.GetValue(Item, Nothing)))
            Next
            Hoja.Append("</sheetData></worksheet>")

            Using ms As New MemoryStream
                Using zip As New ZipArchive(ms, ZipArchiveMode.Create, True)
                    Dim Parte = Sub(Nombre As String, Contenido As String)
                                    Using w As New StreamWriter(zip.CreateEntry(Nombre).Open, New Text.UTF8Encoding(False))
                                        w.Write(Contenido)
                                    End Using
                                End Sub
                    Parte("[Content_Types].xml", "<?xml version=""1.0"" encoding=""UTF-8""?><Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/xl/workbook.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml""/><Override PartName=""/xl/worksheets/sheet1.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml""/></Types>")
                    Parte("_rels/.rels", "<?xml version=""1.0"" encoding=""UTF-8""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"" Target=""xl/workbook.xml""/></Relationships>")
                    Parte("xl/workbook.xml", "<?xml version=""1.0"" encoding=""UTF-8""?><workbook xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships""><sheets><sheet name=""Hoja1"" sheetId=""1"" r:id=""rId1""/></sheets></workbook>")
                    Parte("xl/_rels/workbook.xml.rels", "<?xml version=""1.0"" encoding=""UTF-8""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/worksheet"" Target=""worksheets/sheet1.xml""/></Relationships>")
                    Parte("xl/worksheets/sheet1.xml", Hoja.ToString)
                End Using
                Return ms.ToArray
            End Using
        End Function

        Private Function CeldaXlsx(v As Object) As String
            If v Is Nothing Then Return "<c/>"
            Select Case Type.GetTypeCode(v.GetType)
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32,
                     TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    Return "<c><v>" & Convert.ToString(v, CultureInfo.InvariantCulture) & "</v></c>"
            End Select
            Return "<c t=""inlineStr""><is><t>" & SecurityElement.Escape(Convert.ToString(v, CultureInfo.CurrentCulture)) & "</t></is></c>"
        End Function

    End Module

End Namespace
