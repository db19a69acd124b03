' Working replacement of bdCOASVD's procedure (tramites) logic, written from its callers in VelreRex: the
' entries, exits and internal communications of a procedure shown as one list (RegistroES) with their
' files (ArchivoAdjuntoES), the seen marks of the user's departments, the applicants, the search and
' the notifications of a change of state.
Namespace bdCOASVD
    Partial Public Class tramites

        Public Const TipoEntrada As String = "ENTRADA"
        Public Const TipoSalida As String = "SALIDA"
        Public Const TipoComunicacionInterna As String = "COMUNICACIÓN INTERNA"

        ' A register of the procedure as listed on its screen.
        Public Class RegistroES
            Public Property idRegistro As Integer
            Public Property Tipo As String
            Public Property NumeroRegistro As String
            Public Property FechaRegistro As Date?
            Public Property Contenido As String
            ' "n de m": departments of the user's that saw it, of those it was sent to.
            Public Property VistoPor As String
            Public Property PerteneceAlUsuario As Boolean
            Public Property VisualizadoCambiado As Boolean
            Private _visualizado As Boolean
            Public Property Visualizado As Boolean
                Get
                    Return _visualizado
                End Get
                Set(value As Boolean)
                    If value <> _visualizado Then VisualizadoCambiado = Not VisualizadoCambiado
                    _visualizado = value
                End Set
            End Property
            ' Sets the seen mark as read from the database (not a change).
            Public Sub IniciaVisualizado(Valor As Boolean)
                _visualizado = Valor
                VisualizadoCambiado = False
            End Sub
        End Class

        ' A file of the procedure: id is the register's own id for a register stored as one document
        ' (Version < 2) and for exits, else the attachment's id.
        Public Class ArchivoAdjuntoES
            Public Property id As Integer
            Public Property idRegistro As Integer
            Public Property TipoES As String
            Public Property Version As Integer
            Public Property NumeroRegistro As String
            Public Property NombreArchivo As String
            Public Property Descripcion As String
            Public Property FechaRegistro As Date?
            ' The link columns of the procedure's files grid.
            Public ReadOnly Property VerDocumentoOriginal As String
                Get
                    Return "Ver"
                End Get
            End Property
            Public ReadOnly Property VerDocumentoSellado As String
                Get
                    Return "Ver"
                End Get
            End Property
        End Class

        Private _registrosESC As List(Of RegistroES)
        Private _archivosAdjuntosESC As List(Of ArchivoAdjuntoES)

        <NotMapped> Public Property Comunicantes As String
        <NotMapped> Public Property DestinatariosSOLDEREL As String

        ' The consultation (archive request) of the procedure, if any.
        <NotMapped> Public ReadOnly Property ConsultaAArchivo As consultasaarchivo
            Get
                Return consultasaarchivo.FirstOrDefault()
            End Get
        End Property
        <NotMapped> Public ReadOnly Property DatosConsultaArchivo As consultasaarchivo
            Get
                Return ConsultaAArchivo
            End Get
        End Property
        <NotMapped> Public ReadOnly Property RegistroEntradaConsultaArchivo As RegistroEntrada
            Get
                Return ConsultaAArchivo?.RegistroEntrada
            End Get
        End Property
        ' The work of the procedure: the consultation's, else the licence processing's.
        <NotMapped> Public ReadOnly Property Trabajo As Trabajos
            Get
                If ConsultaAArchivo?.Trabajos IsNot Nothing Then Return ConsultaAArchivo.Trabajos
                Return tramitacioneslicencias.Select(Function(x) x.Trabajos).FirstOrDefault(Function(x) x IsNot Nothing)
            End Get
        End Property

        <NotMapped> Public ReadOnly Property RegistrosESC As List(Of RegistroES)
            Get
                If _registrosESC Is Nothing Then _registrosESC = ConstruyeRegistrosESC(Utilidades.idDepartamentos)
                Return _registrosESC
            End Get
        End Property

        <NotMapped> Public ReadOnly Property ArchivosAdjuntosESC As List(Of ArchivoAdjuntoES)
            Get
                If _archivosAdjuntosESC Is Nothing Then _archivosAdjuntosESC = ConstruyeArchivosAdjuntosES()
                Return _archivosAdjuntosESC
            End Get
        End Property

        Public Sub ReiniciaRegistrosESC()
            _registrosESC = Nothing
        End Sub
        Public Sub ReiniciaArchivosAdjuntosES()
            _archivosAdjuntosESC = Nothing
        End Sub

        ' Entries, exits and internal communications, newest first, with the seen marks of Departamentos.
        Public Function ConstruyeRegistrosESC(Departamentos As IList(Of Integer)) As List(Of RegistroES)
            Dim l As New List(Of RegistroES)
            For Each re In RegistroEntrada
                Dim dest = re.DestinatariosRegEnt.Where(Function(x) x.idDepartamento.HasValue).ToList()
                l.Add(NuevoRegistro(re.idRegistroEntrada, TipoEntrada, re.NumeroRegistro, re.FechaRegistro, re.Contenido,
                                    dest.Select(Function(x) New KeyValuePair(Of Integer, Date?)(x.idDepartamento.Value, x.FechaVistoDepartamento)), Departamentos))
            Next
            For Each rs In RegistroSalida
                l.Add(NuevoRegistro(rs.idRegistroSalida, TipoSalida, rs.NumeroRegistro, rs.FechaRegistro, rs.Contenido, {}, Departamentos))
            Next
            For Each ci In comunicacionesinternas
                Dim dest = ci.destinatarioscomunicacioninterna.Where(Function(x) x.idDepartamento.HasValue).ToList()
                l.Add(NuevoRegistro(ci.idComunicacion, TipoComunicacionInterna, ci.idComunicacion.ToString(), ci.Fecha, ci.Asunto,
                                    dest.Select(Function(x) New KeyValuePair(Of Integer, Date?)(x.idDepartamento.Value, x.FechaVistoDepartamento)), Departamentos))
            Next
            Return l.OrderByDescending(Function(x) x.FechaRegistro).ToList()
        End Function

        ' A listed register; Destinos are its departments with the date each saw it.
        Public Shared Function NuevoRegistro(id As Integer, Tipo As String, Numero As String, Fecha As Date?, Contenido As String,
                                             Destinos As IEnumerable(Of KeyValuePair(Of Integer, Date?)), Departamentos As IList(Of Integer)) As RegistroES
            Dim d = Destinos.ToList()
            Dim vistos = d.Where(Function(x) x.Value.HasValue).Count()
            Dim delUsuario = d.Where(Function(x) Departamentos.Contains(x.Key)).ToList()
            Dim r As New RegistroES With {.idRegistro = id, .Tipo = Tipo, .NumeroRegistro = Numero, .FechaRegistro = Fecha, .Contenido = Contenido,
                                          .VistoPor = vistos.ToString() & " de " & d.Count.ToString(), .PerteneceAlUsuario = delUsuario.Count > 0}
            r.IniciaVisualizado(delUsuario.Any(Function(x) x.Value.HasValue))
            Return r
        End Function

        Public Function ConstruyeArchivosAdjuntosES() As List(Of ArchivoAdjuntoES)
            Dim l As New List(Of ArchivoAdjuntoES)
            For Each re In RegistroEntrada
                Dim version = If(re.Version, 1)
                If version < 2 Then
                    l.Add(New ArchivoAdjuntoES With {.id = re.idRegistroEntrada, .idRegistro = re.idRegistroEntrada, .TipoES = TipoEntrada, .Version = version,
                                                     .NumeroRegistro = re.NumeroRegistro, .NombreArchivo = re.NumeroRegistro & ".pdf", .Descripcion = re.Contenido, .FechaRegistro = re.FechaRegistro})
                Else
                    For Each a In re.archivosadjuntosre
                        l.Add(New ArchivoAdjuntoES With {.id = a.idArchivo, .idRegistro = re.idRegistroEntrada, .TipoES = TipoEntrada, .Version = version,
                                                         .NumeroRegistro = re.NumeroRegistro, .NombreArchivo = a.NombreArchivo, .Descripcion = a.Descripcion, .FechaRegistro = re.FechaRegistro})
                    Next
                End If
            Next
            For Each rs In RegistroSalida
                l.Add(New ArchivoAdjuntoES With {.id = rs.idRegistroSalida, .idRegistro = rs.idRegistroSalida, .TipoES = TipoSalida, .Version = 1,
                                                 .NumeroRegistro = rs.NumeroRegistro, .NombreArchivo = rs.NumeroRegistro & "_REGISTRADO.pdf", .Descripcion = rs.Contenido, .FechaRegistro = rs.FechaRegistro})
            Next
            For Each ci In comunicacionesinternas
                For Each a In ci.archivosadjuntosci
                    l.Add(New ArchivoAdjuntoES With {.id = a.idArchivo, .idRegistro = ci.idComunicacion, .TipoES = TipoComunicacionInterna, .Version = 2,
                                                     .NombreArchivo = a.NombreArchivo, .Descripcion = a.Descripcion, .FechaRegistro = ci.Fecha})
                Next
            Next
            Return l.OrderByDescending(Function(x) x.FechaRegistro).ToList()
        End Function

        ' The applicants of the procedure's entries (entities and members), without repeats.
        Public Sub RellenaComunicantes(bd As COASVDEntities)
            Dim nombres = RegistroEntrada.Select(Function(x) If(x.Entidades IsNot Nothing, x.Entidades.RazonSocial, If(x.Colegiados IsNot Nothing, x.Colegiados.RazonSocial, Nothing))).
                Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Distinct().ToList()
            Comunicantes = String.Join(", ", nombres)
        End Sub

        ' The departments of the association the procedure's entries were sent to, without repeats.
        Public Sub RellenaDestinatariosSOLDEREL(bd As COASVDEntities)
            Dim nombres = RegistroEntrada.SelectMany(Function(x) x.DestinatariosRegEnt).Where(Function(x) x.Departamentos IsNot Nothing).
                Select(Function(x) x.Departamentos.Nombre).Distinct().ToList()
            DestinatariosSOLDEREL = String.Join(", ", nombres)
        End Sub

        ' Descriptions of the related records follow the procedure's current data.
        Public Sub RefrescaCamposSoloLectura()
            ReiniciaRegistrosESC()
            ReiniciaArchivosAdjuntosES()
        End Sub

        ' Procedures opened from FechaInicio's day to before FechaFin (either may be missing; the callers
        ' hand the day after the chosen end day) in the states given
        ' (all when none), of the types given (all when none), whose description or id contains Filtro;
        ' NoVisualizados keeps those with an entry sent to the person's departments not seen yet.
        Public Shared Function ObtieneTramites(idPersona As Integer?, bd As COASVDEntities, Background As Boolean, FechaInicio As Date?, FechaFin As Date?,
                                               Estados As List(Of Integer), NoVisualizados As Boolean, Filtro As String, Optional Tipos As List(Of Integer) = Nothing) As List(Of tramites)
            Dim q = bd.tramites.AsQueryable()
            If FechaInicio.HasValue Then
                Dim fi = FechaInicio.Value.Date
                q = q.Where(Function(x) x.FechaApertura >= fi)
            End If
            If FechaFin.HasValue Then
                Dim ff = FechaFin.Value
                q = q.Where(Function(x) x.FechaApertura < ff)
            End If
            If Estados IsNot Nothing AndAlso Estados.Count > 0 Then q = q.Where(Function(x) Estados.Contains(x.Estado))
            If Tipos IsNot Nothing AndAlso Tipos.Count > 0 Then q = q.Where(Function(x) Tipos.Contains(x.Tipo))
            If Not String.IsNullOrWhiteSpace(Filtro) Then
                Dim f = Filtro.Trim()
                Dim n As Integer
                If Integer.TryParse(f, n) Then
                    q = q.Where(Function(x) x.idTramite = n OrElse x.Descripcion.Contains(f))
                Else
                    q = q.Where(Function(x) x.Descripcion.Contains(f))
                End If
            End If
            If NoVisualizados Then
                Dim deps = DepartamentosDePersona(bd, idPersona)
                q = q.Where(Function(x) x.RegistroEntrada.Any(Function(r) r.DestinatariosRegEnt.Any(Function(d) d.idDepartamento.HasValue AndAlso deps.Contains(d.idDepartamento.Value) AndAlso d.FechaVistoDepartamento Is Nothing)))
            End If
            Return q.OrderByDescending(Function(x) x.FechaApertura).ToList()
        End Function

        Private Shared Function DepartamentosDePersona(bd As COASVDEntities, idPersona As Integer?) As List(Of Integer)
            If Not idPersona.HasValue Then Return New List(Of Integer)
            Dim id = idPersona.Value
            Return bd.PersonasDepartamento.Where(Function(x) x.idPersona = id AndAlso x.idDepartamento.HasValue).Select(Function(x) x.idDepartamento.Value).ToList()
        End Function
    End Class

    Partial Public Class notificaciones
        ' Notifies the procedure's new state to each applicant with a tax id; returns how many applicants
        ' have none and so got no notification.
        Public Shared Function GeneraNotificacionTramite(idTramite As Integer, Estado As Integer) As Integer
            Using bd = Utilidades.NuevoContextoCOASVD()
                Dim t = bd.tramites.First(Function(x) x.idTramite = idTramite)
                Dim ahora = Utilidades.AhoraSqlServer(bd)
                Dim sinCif = 0
                For Each nif As String In CifsComunicantes(t)
                    If String.IsNullOrWhiteSpace(nif) Then
                        sinCif += 1
                    Else
                        bd.notificaciones.AddObject(New notificaciones With {.idTramite = idTramite, .Estado = Estado, .Fecha = ahora, .CIF = nif, .idUsuario = Utilidades.idUsuario})
                    End If
                Next
                bd.SaveChanges()
                Return sinCif
            End Using
        End Function

        ' The tax id of each applicant of the procedure's entries (entity or member), one per applicant.
        Public Shared Function CifsComunicantes(t As tramites) As List(Of String)
            Dim l As New List(Of String)
            For Each re In t.RegistroEntrada
                If re.Entidades IsNot Nothing Then
                    l.Add(re.Entidades.CIF)
                ElseIf re.Colegiados IsNot Nothing Then
                    l.Add(re.Colegiados.NIF)
                End If
            Next
            Dim limpios = l.Select(Function(x) If(x, "").Trim().ToUpperInvariant()).ToList()
            Return limpios.Where(Function(x) x <> "").Distinct().Concat(limpios.Where(Function(x) x = "")).ToList()
        End Function
    End Class
End Namespace
