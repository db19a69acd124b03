' Working replacement of bdCOASVD's context functions, written from their callers in VelreRex: the AddToX
' methods, the change history written on save, the municipality look-ups and the HP command call.
Imports System.Data.SqlClient
Imports System.Globalization

Namespace bdCOASVD
    Partial Public Class COASVDEntities

        ' When True every save also writes the history (Logs) of the records saved.
        Public Property RegistrarCambios As Boolean
        ' The screen that owns this context, if any.
        Public Property Propietario As Object
        ' Log names ("|"-separated) of further records whose history this context writes on save.
        Public Property OtrosDatos As String

        ' The IPv4 address of this machine, stored with the changes a user makes.
        Public ReadOnly Property ip As String
            Get
                Try
                    Return Net.Dns.GetHostAddresses(Net.Dns.GetHostName()).FirstOrDefault(Function(a) a.AddressFamily = Net.Sockets.AddressFamily.InterNetwork AndAlso Not Net.IPAddress.IsLoopback(a))?.ToString()
                Catch ex As Net.Sockets.SocketException
                    Return Nothing
                End Try
            End Get
        End Property

        ' Whether a record with that log name gets its history written on save.
        Public Function RegistraHistorial(NombreLog As String) As Boolean
            Return RegistrarCambios OrElse If(OtrosDatos, "").Split("|"c).Any(Function(x) String.Equals(x.Trim(), NombreLog, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Sub AddToficherosconfiguracion(o As ficherosconfiguracion)
            ficherosconfiguracion.AddObject(o)
        End Sub
        Public Sub AddTocuentas(o As cuentas)
            cuentas.AddObject(o)
        End Sub
        Public Sub AddToRegistroSalida(o As RegistroSalida)
            RegistroSalida.AddObject(o)
        End Sub
        Public Sub AddToRegistroEntrada(o As RegistroEntrada)
            RegistroEntrada.AddObject(o)
        End Sub
        Public Sub AddToCodigosPostales(o As CodigosPostales)
            CodigosPostales.AddObject(o)
        End Sub

        ' The records whose history the screens show: the log name of the record, and for each related
        ' list or record saved with it, the property and its log name.
        Public Shared ReadOnly Historiales As New Dictionary(Of Type, KeyValuePair(Of String, String()()))(6) From {
            {GetType(Colegiados), New KeyValuePair(Of String, String()())("COLEGIADOS", {({"expedientescolegiados", "EXPEDIENTESCOLEGIADOS"}), ({"avisoscolegiados", "AVISOSCOLEGIADOS"})})},
            {GetType(Sociedades), New KeyValuePair(Of String, String()())("SOCIEDADES", {})},
            {GetType(RegistroEntrada), New KeyValuePair(Of String, String()())("REGISTROENTRADA", {({"archivosadjuntosre", "ARCHIVOSADJUNTOSRE"}), ({"DestinatariosRegEnt", "DESTINATARIOSRE"})})},
            {GetType(RegistroSalida), New KeyValuePair(Of String, String()())("REGISTROSALIDA", {({"ValidadoresRegistroSalida", "VALIDADORESREGISTROSALIDA"}), ({"Correos", "CORREO"})})},
            {GetType(tramites), New KeyValuePair(Of String, String()())("TRAMITES", {})},
            {GetType(comunicacionesinternas), New KeyValuePair(Of String, String()())("COMUNICACIONESINTERNAS", {})}}

        Public Overrides Function SaveChanges(options As System.Data.Objects.SaveOptions) As Integer
            If Not RegistrarCambios AndAlso String.IsNullOrEmpty(OtrosDatos) Then Return Guarda(options)
            DetectChanges()
            Dim guardados = ObjectStateManager.GetObjectStateEntries(EntityState.Added Or EntityState.Modified).
                Where(Function(x) Not x.IsRelationship AndAlso x.Entity IsNot Nothing AndAlso Historiales.ContainsKey(ObjectContext.GetObjectType(x.Entity.GetType())) AndAlso
                          RegistraHistorial(Historiales(ObjectContext.GetObjectType(x.Entity.GetType())).Key)).
                Select(Function(x) x.Entity).ToList()
            Dim n = Guarda(options)
            If guardados.Count > 0 Then
                For Each r In guardados
                    GeneraHistorial(r)
                Next
                n += Guarda(options)
            End If
            Return n
        End Function

        ' Saves; a log made under a parent log that had no idLog yet is then related to the parent's
        ' new idLog and saved again.
        Private Function Guarda(options As System.Data.Objects.SaveOptions) As Integer
            Dim hijos = ObjectStateManager.GetObjectStateEntries(EntityState.Added).Select(Function(x) TryCast(x.Entity, bdCOASVD.Logs)).
                Where(Function(l) l IsNot Nothing AndAlso l.PadrePendiente IsNot Nothing).ToList()
            Dim n = MyBase.SaveChanges(options)
            If hijos.Count = 0 Then Return n
            For Each l In hijos
                l.idRelacionado = l.PadrePendiente.idLog
                l.PadrePendiente = Nothing
            Next
            DetectChanges()
            Return n + MyBase.SaveChanges(options)
        End Function

        ' Writes the log of a saved record and, related to it, the logs of its lists and records.
        Private Sub GeneraHistorial(Registro As Object)
            Dim tipo = ObjectContext.GetObjectType(Registro.GetType())
            Dim h = Historiales(tipo)
            Dim id = CInt(ObjectStateManager.GetObjectStateEntry(Registro).EntityKey.EntityKeyValues(0).Value)
            Dim principal = bdCOASVD.Logs.GeneraLog(Me, h.Key, id, Nothing, "REGISTRO_COMPLETO", Utilidades.Serializa(Registro), False)
            For Each rel In h.Value
                Dim valor = tipo.GetProperty(rel(0)).GetValue(Registro, Nothing)
                If valor Is Nothing Then Continue For
                Dim idRel As Integer? = id
                If TypeOf valor Is IEnumerable Then
                    valor = DirectCast(valor, IEnumerable).Cast(Of Object)().ToList()
                Else
                    idRel = CInt(ObjectStateManager.GetObjectStateEntry(valor).EntityKey.EntityKeyValues(0).Value)
                End If
                bdCOASVD.Logs.GeneraLog(Me, rel(1), idRel, principal, "REGISTRO_COMPLETO", Utilidades.Serializa(valor), False)
            Next
        End Sub

        ' Runs a command of the HP accounting link (stored procedure EjemacHP) and returns its answer.
        Public Shared Function EjemacHP(Comando As String, Parametros As String) As String
            Using bd = Utilidades.NuevoContextoCOASVD()
                Return bd.ExecuteStoreQuery(Of String)("EXEC EjemacHP @Comando, @Parametros",
                                                       New SqlParameter("@Comando", Comando), New SqlParameter("@Parametros", If(Parametros, ""))).FirstOrDefault()
            End Using
        End Function

        ' Every municipality with its province, by name.
        Public Function ObtieneMunicipios() As List(Of Municipios)
            Return Municipios.Include("Provincias").OrderBy(Function(x) x.Nombre).ToList()
        End Function

        ' Code of the municipality of the postal code's province whose name best matches Nombre.
        Public Function ObtieneCodigoMunicipioMasCoincidente(CodigoPostal As String, Nombre As String) As String
            Dim provincia = CodigoPostal.Substring(0, 2)
            Dim candidatos = Municipios.Where(Function(x) x.CodigoProvincia = provincia).ToList()
            Dim m = MunicipioMasCoincidente(Nombre, candidatos)
            If m Is Nothing Then Throw New Exception("No hay municipios en la provincia " & provincia)
            Return m.CodigoMunicipio
        End Function

        ' The candidate whose normalised name is nearest (edit distance) to the given name.
        Public Shared Function MunicipioMasCoincidente(Nombre As String, Candidatos As IEnumerable(Of Municipios)) As Municipios
            Dim buscado = NormalizaNombre(Nombre)
            Return Candidatos.OrderBy(Function(x) Distancia(buscado, NormalizaNombre(x.Nombre))).FirstOrDefault()
        End Function

        ' Upper case, without accents, punctuation or repeated spaces.
        Public Shared Function NormalizaNombre(s As String) As String
            Dim d = If(s, "").Normalize(Text.NormalizationForm.FormD)
            Dim sb As New Text.StringBuilder
            For Each c In d
                If CharUnicodeInfo.GetUnicodeCategory(c) = UnicodeCategory.NonSpacingMark Then Continue For
                sb.Append(If(Char.IsLetterOrDigit(c), Char.ToUpperInvariant(c), " "c))
            Next
            Return String.Join(" ", sb.ToString().Split({" "c}, StringSplitOptions.RemoveEmptyEntries))
        End Function

        ' Levenshtein distance.
        Public Shared Function Distancia(a As String, b As String) As Integer
            Dim d(a.Length, b.Length) As Integer
            For i = 0 To a.Length : d(i, 0) = i : Next
            For j = 0 To b.Length : d(0, j) = j : Next
            For i = 1 To a.Length
                For j = 1 To b.Length
                    Dim coste = If(a(i - 1) = b(j - 1), 0, 1)
                    d(i, j) = Math.Min(Math.Min(d(i - 1, j) + 1, d(i, j - 1) + 1), d(i - 1, j - 1) + coste)
                Next
            Next
            Return d(a.Length, b.Length)
        End Function
    End Class
End Namespace
