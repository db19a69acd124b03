' Working replacement of tsl5's Utilidades (tags, types, NIF letters, temporary files,
' serialisation, dates), written from its callers in VelreRex.
' tsl5.Utilidades is a namespace holding a module, so that files importing both tsl5 and another
' library with its own Utilidades namespace can write Utilidades.X for either.
Imports System.IO
Imports System.Xml.Serialization

Namespace tsl5

    Public Enum FormatoFechasEnum
        ''' <summary>15 de marzo de 2024</summary>
        FechaLarga
        ''' <summary>15/03/2024 10:30</summary>
        FECHA_CORTA_Y_HORA
    End Enum

End Namespace

Namespace tsl5.Utilidades

    ''' <summary>A month for month combos: ValueMember idmes, DisplayMember Descripcion.</summary>
    Public Class Mes
        Public Property idmes As Integer
        Public Property Descripcion As String
    End Class

    Public Module modUtilidades

        Friend ReadOnly NombresMeses As String() = {"enero", "febrero", "marzo", "abril", "mayo", "junio", "julio", "agosto", "septiembre", "octubre", "noviembre", "diciembre"}

        ''' <summary>
        ''' Reads the value of a tag from a text of the form "TAG1=valor1|TAG2=valor2". The tag name is
        ''' matched whole and without regard to case (PAR does not match OPAR); the value runs up to
        ''' the next separator and is trimmed. A missing tag gives "".
        ''' </summary>
        Public Function Ttagi(Texto As String, Tag As String, Optional Separador As String = "|") As String
            If String.IsNullOrEmpty(Texto) OrElse String.IsNullOrEmpty(Tag) Then Return ""
            If String.IsNullOrEmpty(Separador) Then Separador = "|"
            For Each Parte In Texto.Split({Separador}, StringSplitOptions.None)
                Dim i = Parte.IndexOf("="c)
                If i > 0 AndAlso String.Equals(Parte.Substring(0, i).Trim, Tag.Trim, StringComparison.OrdinalIgnoreCase) Then
                    Return Parte.Substring(i + 1).Trim
                End If
            Next
            Return ""
        End Function

        ''' <summary>
        ''' Finds a type among the loaded assemblies by its full name (any case), or else by its
        ''' simple name. Nothing when no loaded assembly has it.
        ''' </summary>
        Public Function FindType(Nombre As String) As Type
            If String.IsNullOrWhiteSpace(Nombre) Then Return Nothing
            Nombre = Nombre.Trim
            Dim t = Type.GetType(Nombre, False, True)
            If t IsNot Nothing Then Return t
            Dim Ensamblados = AppDomain.CurrentDomain.GetAssemblies
            For Each a In Ensamblados
                t = a.GetType(Nombre, False, True)
                If t IsNot Nothing Then Return t
            Next
            For Each a In Ensamblados
                Dim Tipos As Type()
                Try
                    Tipos = a.GetTypes
                Catch ex As Reflection.ReflectionTypeLoadException
                    Tipos = ex.Types.Where(Function(x) x IsNot Nothing).ToArray
                End Try
                t = Tipos.FirstOrDefault(Function(x) String.Equals(x.Name, Nombre, StringComparison.OrdinalIgnoreCase))
                If t IsNot Nothing Then Return t
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Gives a NIF, NIE or CIF in capitals, without separators and with its right control
        ''' character, added when missing and corrected when wrong. A DNI of fewer than 8 digits is
        ''' padded with zeros. Text of no Spanish form comes back only cleaned.
        ''' </summary>
        Public Function CalculoLetraCif(Documento As String) As String
            Dim d = ValidarDocumentoIdentidad.Normaliza(Documento)
            If d = "" Then Return ""
            If d.All(AddressOf Char.IsDigit) AndAlso d.Length <= 8 Then
                d = d.PadLeft(8, "0"c)
                Return d & ValidarDocumentoIdentidad.LetraDni(d)
            End If
            If d.Length = 9 AndAlso d.Substring(0, 8).All(AddressOf Char.IsDigit) AndAlso Char.IsLetter(d(8)) Then
                Return d.Substring(0, 8) & ValidarDocumentoIdentidad.LetraDni(d.Substring(0, 8))
            End If
            Dim Primera = d(0)
            Dim Cuerpo As String = Nothing
            If d.Length >= 8 AndAlso d.Length <= 9 AndAlso d.Substring(1, 7).All(AddressOf Char.IsDigit) Then Cuerpo = d.Substring(0, 8)
            If Cuerpo Is Nothing Then Return d
            Dim Actual As String = If(d.Length = 9, d.Substring(8, 1), "")
            If "XYZ".Contains(Primera) Then
                Return Cuerpo & ValidarDocumentoIdentidad.LetraDni(("XYZ".IndexOf(Primera)).ToString & Cuerpo.Substring(1))
            ElseIf "KLM".Contains(Primera) Then
                Return Cuerpo & ValidarDocumentoIdentidad.LetraDni(Cuerpo.Substring(1))
            ElseIf ValidarDocumentoIdentidad.LetrasCif.Contains(Primera) Then
                Dim Digito = ValidarDocumentoIdentidad.DigitoCif(Cuerpo.Substring(1))
                Dim Letra = "JABCDEFGHI"(Digito)
                If "PQRSNW".Contains(Primera) Then Return Cuerpo & Letra
                If "ABEH".Contains(Primera) Then Return Cuerpo & Digito.ToString
                If Actual = Letra.ToString Then Return Cuerpo & Letra
                Return Cuerpo & Digito.ToString
            End If
            Return d
        End Function

        ''' <summary>A new file name with the extension in Ruta (created when missing).</summary>
        Public Function ObtieneFicheroAleatorio(Ruta As String, Extension As String) As String
            CreaEstructuraDirectorio(Ruta)
            Return Path.Combine(Ruta, Guid.NewGuid.ToString("N") & "." & Extension.TrimStart("."c))
        End Function

        ''' <summary>A new file name with the extension in the user's temporary folder.</summary>
        Public Function ObtieneFicheroAleatorio(Extension As String) As String
            Return ObtieneFicheroAleatorio(Path.GetTempPath, Extension)
        End Function

        ''' <summary>Creates and returns a new empty folder under the temporary folder (and Prefijo).</summary>
        Public Function ObtieneDirectorioAleatorio(Optional Prefijo As String = "") As String
            Return ObtieneDirectorioAleatorioInicial(Path.Combine(Path.GetTempPath, If(Prefijo, "")))
        End Function

        ''' <summary>Creates and returns a new empty folder under RutaInicial.</summary>
        Public Function ObtieneDirectorioAleatorioInicial(RutaInicial As String) As String
            Dim d = Path.Combine(RutaInicial, Guid.NewGuid.ToString("N"))
            Directory.CreateDirectory(d)
            Return d
        End Function

        ''' <summary>
        ''' Ruta\Nombre.Extension, or when it exists the first free Ruta\Nombre (n).Extension.
        ''' </summary>
        Public Function ObtieneFicheroNoExistente(Ruta As String, Nombre As String, Extension As String) As String
            CreaEstructuraDirectorio(Ruta)
            Extension = "." & Extension.TrimStart("."c)
            Dim f = Path.Combine(Ruta, Nombre & Extension)
            Dim n = 1
            While File.Exists(f)
                f = Path.Combine(Ruta, Nombre & " (" & n.ToString & ")" & Extension)
                n += 1
            End While
            Return f
        End Function

        ''' <summary>Creates the folder with every missing folder above it.</summary>
        Public Sub CreaEstructuraDirectorio(Ruta As String)
            If Not String.IsNullOrEmpty(Ruta) Then Directory.CreateDirectory(Ruta)
        End Sub

        ''' <summary>Writes the bytes to Fichero; an existing file is replaced only with Sobrescribir.</summary>
        Public Sub ByteArrayAFichero(Datos As Byte(), Fichero As String, Optional Sobrescribir As Boolean = False)
            If File.Exists(Fichero) AndAlso Not Sobrescribir Then Throw New IOException("El fichero " & Fichero & " ya existe")
            Dim dir = Path.GetDirectoryName(Path.GetFullPath(Fichero))
            CreaEstructuraDirectorio(dir)
            File.WriteAllBytes(Fichero, If(Datos, New Byte() {}))
        End Sub

        ''' <summary>Month list for month combos (idmes 1 to 12).</summary>
        Public ReadOnly Property Meses As List(Of Mes)
            Get
                Return NombresMeses.Select(Function(n, i) New Mes With {.idmes = i + 1, .Descripcion = Char.ToUpper(n(0)) & n.Substring(1)}).ToList
            End Get
        End Property

        ''' <summary>The date written out in Spanish.</summary>
        Public Function FechaEnCastellano(Fecha As Date?, Optional Formato As FormatoFechasEnum = FormatoFechasEnum.FechaLarga) As String
            If Not Fecha.HasValue Then Return ""
            Dim f = Fecha.Value
            Select Case Formato
                Case FormatoFechasEnum.FECHA_CORTA_Y_HORA
                    Return f.ToString("dd/MM/yyyy HH:mm", Globalization.CultureInfo.InvariantCulture)
                Case Else
                    Return f.Day.ToString & " de " & NombresMeses(f.Month - 1) & " de " & f.Year.ToString
            End Select
        End Function

        ''' <summary>
        ''' True when the two periods share some time. A missing start or end leaves that side open.
        ''' With ExtremosIncluidos, periods that only touch at one end also coincide.
        ''' </summary>
        Public Function IntervalosFechasCoincidentes(Inicio1 As Date?, Fin1 As Date?, Inicio2 As Date?, Fin2 As Date?, ExtremosIncluidos As Boolean) As Boolean
            Dim i1 = If(Inicio1, Date.MinValue), f1 = If(Fin1, Date.MaxValue)
            Dim i2 = If(Inicio2, Date.MinValue), f2 = If(Fin2, Date.MaxValue)
            If ExtremosIncluidos Then Return i1 <= f2 AndAlso i2 <= f1
            Return i1 < f2 AndAlso i2 < f1
        End Function

        ''' <summary>
        ''' XML of an object or a list of objects. Only properties of simple types (numbers, text,
        ''' dates, enums, byte arrays and their nullables) are written: navigation properties of
        ''' entities are left out, so a record is stored without the rows it points to. Entity
        ''' proxies (and list items of a derived type) are written as their declared entity type;
        ''' an array is written as a list.
        ''' </summary>
        Public Function Serializar(Objeto As Object) As String
            If Objeto Is Nothing Then Return Nothing
            Dim Tipo = Objeto.GetType
            Dim Elemento = TipoElemento(Tipo)
            If Elemento IsNot Nothing Then
                Elemento = SinProxy(Elemento)
                Dim l = CType(Activator.CreateInstance(GetType(List(Of )).MakeGenericType(Elemento)), IList)
                For Each x In CType(Objeto, IEnumerable)
                    l.Add(Normaliza(x, Elemento))
                Next
                Objeto = l
                Tipo = l.GetType
            Else
                Tipo = SinProxy(Tipo)
                Objeto = Normaliza(Objeto, Tipo)
            End If
            Using sw As New StringWriter
                Serializador(Tipo).Serialize(sw, Objeto)
                Return sw.ToString
            End Using
        End Function

        ''' <summary>Reads back what Serializar wrote, as an object of Tipo.</summary>
        Public Function deserializar(Xml As String, Tipo As Type) As Object
            If String.IsNullOrEmpty(Xml) Then Return Nothing
            Using sr As New StringReader(Xml)
                Return Serializador(Tipo).Deserialize(sr)
            End Using
        End Function

        Private ReadOnly Serializadores As New Dictionary(Of Type, XmlSerializer)

        Private Function Serializador(Tipo As Type) As XmlSerializer
            SyncLock Serializadores
                Dim s As XmlSerializer = Nothing
                If Not Serializadores.TryGetValue(Tipo, s) Then
                    Dim ov As New XmlAttributeOverrides
                    Dim Elemento = If(TipoElemento(Tipo), Tipo)
                    Dim t = Elemento
                    While t IsNot Nothing AndAlso t IsNot GetType(Object)
                        For Each p In t.GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.DeclaredOnly)
                            If Not EsSimple(p.PropertyType) Then ov.Add(t, p.Name, New XmlAttributes With {.XmlIgnore = True})
                        Next
                        t = t.BaseType
                    End While
                    s = New XmlSerializer(Tipo, ov)
                    Serializadores(Tipo) = s
                End If
                Return s
            End SyncLock
        End Function

        ''' <summary>The object as an instance of exactly Tipo (a proxy or subclass is copied field by field).</summary>
        Private Function Normaliza(x As Object, Tipo As Type) As Object
            If x Is Nothing OrElse x.GetType Is Tipo Then Return x
            Dim n = Activator.CreateInstance(Tipo)
            For Each p In Tipo.GetProperties.Where(Function(q) q.CanRead AndAlso q.CanWrite AndAlso q.GetIndexParameters.Length = 0 AndAlso EsSimple(q.PropertyType))
                p.SetValue(n, p.GetValue(x))
            Next
            Return n
        End Function

        Private Function SinProxy(t As Type) As Type
            If t.Namespace = "System.Data.Entity.DynamicProxies" AndAlso t.BaseType IsNot Nothing Then Return t.BaseType
            Return t
        End Function

        Private Function TipoElemento(t As Type) As Type
            If t.IsArray Then Return t.GetElementType
            If t.IsGenericType AndAlso t.GetGenericTypeDefinition Is GetType(List(Of )) Then Return t.GetGenericArguments(0)
            Return Nothing
        End Function

        Private Function EsSimple(t As Type) As Boolean
            t = If(Nullable.GetUnderlyingType(t), t)
            Return t.IsPrimitive OrElse t.IsEnum OrElse t Is GetType(String) OrElse t Is GetType(Decimal) OrElse t Is GetType(Date) OrElse
                t Is GetType(Guid) OrElse t Is GetType(Byte())
        End Function

    End Module

End Namespace
