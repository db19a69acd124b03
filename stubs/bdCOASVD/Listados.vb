' Working replacement of bdCOASVD's listing classes, written from their callers in VelreRex: reduced rows
' of members and entities for pickers, extended rows of documents and works for the list screens, the
' works grouped with their documents, the clients of an invoice and the GUMA and LOD work lists.
Imports System.Linq.Expressions

Namespace bdCOASVD

    Public Class EntidadReducida
        Public Property idEntidad As Integer
        Public Property RazonSocial As String
        Public Property CIF As String
        ' The name as the entity combo of ucRegistroEnt shows it.
        Public ReadOnly Property Descripcion As String
            Get
                Return RazonSocial
            End Get
        End Property
        Public ReadOnly Property DescripcionMayusculas As String
            Get
                Return RazonSocial?.ToUpper
            End Get
        End Property
        Private Shared ReadOnly Proyeccion As Expression(Of Func(Of Entidades, EntidadReducida)) =
            Function(x) New EntidadReducida With {.idEntidad = x.idEntidad, .RazonSocial = x.RazonSocial, .CIF = x.CIF}
        ' The rows of the entities given, in their order (run by the database when it is a query).
        Public Shared Function ListadoEntidadesReducidas(q As IQueryable(Of Entidades)) As List(Of EntidadReducida)
            Return q.Select(Proyeccion).ToList()
        End Function
        Public Shared Function ListadoEntidadesReducidas(l As IEnumerable(Of Entidades)) As List(Of EntidadReducida)
            Return l.Select(Proyeccion.Compile()).ToList()
        End Function
    End Class

    Public Class ColegiadoReducido
        Public Property idColegiado As Integer
        Public Property NumeroColegiado As String
        Public Property NIF As String
        Public Property ApellidosNombre As String
        Public Property FechaBaja As Date?
        ' The name as the member combos of ucConsultaLlamada (NombreCompleto) and dxwDocumentos (Nombre) show it.
        Public ReadOnly Property NombreCompleto As String
            Get
                Return ApellidosNombre
            End Get
        End Property
        Public ReadOnly Property Nombre As String
            Get
                Return ApellidosNombre
            End Get
        End Property
        ' The name and the id as the member combo of ucRegistroEnt shows and takes them.
        Public ReadOnly Property DescripcionMayusculas As String
            Get
                Return ApellidosNombre?.ToUpper
            End Get
        End Property
        Public ReadOnly Property idPersona As Integer
            Get
                Return idColegiado
            End Get
        End Property
        Private Shared ReadOnly Proyeccion As Expression(Of Func(Of Colegiados, ColegiadoReducido)) =
            Function(x) New ColegiadoReducido With {.idColegiado = x.idColegiado, .NumeroColegiado = x.NumeroColegiado, .NIF = x.NIF,
                                                    .ApellidosNombre = x.Apellidos & ", " & x.Nombre, .FechaBaja = x.FechaBaja}
        Public Shared Function ListadoColegiadoReducido(q As IQueryable(Of Colegiados)) As List(Of ColegiadoReducido)
            Return q.Select(Proyeccion).ToList()
        End Function
        Public Shared Function ListadoColegiadoReducido(l As IEnumerable(Of Colegiados)) As List(Of ColegiadoReducido)
            Return l.Select(Proyeccion.Compile()).ToList()
        End Function
    End Class

    ' A document with the data of its work, member and states, as the document lists show it.
    Public Class DocumentosExtendidos
        Public Property idDocumento As Integer
        Public Property idTrabajo As Integer
        Public Property NRL As String
        Public Property NumeroExpedienteDocumento As String
        Public Property Documento As String
        Public Property NumeroExpediente As String
        Public Property FechaEntrada As Date?
        Public Property idEstado As Integer
        Public Property idEstadoActual As Integer?
        Public Property EstadoSOLDEREL As String
        Public Property idColegiado As Integer?
        Public Property ImportePagado As Decimal?
        ' The link column that opens the document's stamped PDF.
        Public ReadOnly Property Visualizar As String
            Get
                Return "Ver"
            End Get
        End Property

        Private Shared ReadOnly Proyeccion As Expression(Of Func(Of Documentos, DocumentosExtendidos)) =
            Function(x) New DocumentosExtendidos With {.idDocumento = x.idDocumento, .idTrabajo = x.idTrabajo, .NRL = x.NRL, .NumeroExpedienteDocumento = x.NumeroExpedienteDocumento,
                .Documento = x.Documento, .NumeroExpediente = x.Trabajos.NumeroExpediente, .FechaEntrada = x.FechaEntrada, .idEstado = x.idEstado, .idEstadoActual = x.idEstadoActual,
                .EstadoSOLDEREL = x.estadoscolegio.Descripcion, .idColegiado = x.Trabajos.idColegiado, .ImportePagado = x.ImportePagado}

        Public Shared Function Extiende(q As IQueryable(Of Documentos)) As List(Of DocumentosExtendidos)
            Return q.Select(Proyeccion).ToList()
        End Function

        ' Documents of the works group idGrupoTrabajo (all when Nothing) that entered between the
        ' dates; unless Incluirtodos, only those not registered yet; of the member, in the states given
        ' (of the association and of the member), containing TextoBusqueda in NRL, number or name;
        ' SoloConUsos keeps those with a cost breakdown. Newest first when Descendente.
        Public Shared Function ObtieneDocumentosExtendidos(bd As COASVDEntities, Optional idGrupoTrabajo As Integer? = Nothing, Optional Incluirtodos As Boolean = False,
                                                           Optional FechaInicio As Date? = Nothing, Optional FechaFin As Date? = Nothing, Optional Descendente As Boolean = True,
                                                           Optional idColegiado As Integer? = Nothing, Optional EstadosSOLDEREL As List(Of Object) = Nothing,
                                                           Optional EstadosColegiado As List(Of Object) = Nothing, Optional TextoBusqueda As String = Nothing,
                                                           Optional SoloConUsos As Boolean = False) As List(Of DocumentosExtendidos)
            Return ObtieneDocumentosExtendidos(bd.Documentos, idGrupoTrabajo, Incluirtodos, FechaInicio, FechaFin, Descendente, idColegiado, EstadosSOLDEREL, EstadosColegiado, TextoBusqueda, SoloConUsos)
        End Function
        Public Shared Function ObtieneDocumentosExtendidos(q As IQueryable(Of Documentos), idGrupoTrabajo As Integer?, Incluirtodos As Boolean, FechaInicio As Date?, FechaFin As Date?,
                                                           Descendente As Boolean, idColegiado As Integer?, EstadosSOLDEREL As List(Of Object), EstadosColegiado As List(Of Object),
                                                           TextoBusqueda As String, SoloConUsos As Boolean) As List(Of DocumentosExtendidos)
            If idGrupoTrabajo.HasValue Then
                Dim g = idGrupoTrabajo.Value
                q = q.Where(Function(x) x.TiposDocumentos.idGrupoTrabajo = g)
            End If
            q = EntreFechas(q, FechaInicio, FechaFin)
            If Not Incluirtodos Then
                Dim registrado = CInt(Documentos.eEstados.REGISTRADO)
                q = q.Where(Function(x) x.idEstado <> registrado)
            End If
            If idColegiado.HasValue Then
                Dim c = idColegiado.Value
                q = q.Where(Function(x) x.Trabajos.idColegiado = c)
            End If
            If EstadosSOLDEREL IsNot Nothing AndAlso EstadosSOLDEREL.Count > 0 Then
                Dim es = EstadosSOLDEREL.Select(AddressOf IdEstadoFiltro).ToList()
                q = q.Where(Function(x) x.idEstadoActual.HasValue AndAlso es.Contains(x.idEstadoActual.Value))
            End If
            If EstadosColegiado IsNot Nothing AndAlso EstadosColegiado.Count > 0 Then
                Dim ec = EstadosColegiado.Select(AddressOf IdEstadoFiltro).ToList()
                q = q.Where(Function(x) ec.Contains(x.idEstado))
            End If
            If Not String.IsNullOrWhiteSpace(TextoBusqueda) Then
                Dim t = TextoBusqueda.Trim()
                q = q.Where(Function(x) x.NRL.Contains(t) OrElse x.NumeroExpedienteDocumento.Contains(t) OrElse x.Documento.Contains(t) OrElse x.Trabajos.NumeroExpediente.Contains(t))
            End If
            If SoloConUsos Then q = q.Where(Function(x) x.calculoscostesvisado.Any(Function(c) c.desglosedocumentos.Any()))
            q = If(Descendente, q.OrderByDescending(Function(x) x.FechaEntrada), q.OrderBy(Function(x) x.FechaEntrada))
            Return Extiende(q)
        End Function

        ' The documents that entered between the dates (both days included; either may be missing).
        Private Shared Function EntreFechas(q As IQueryable(Of Documentos), FechaInicio As Date?, FechaFin As Date?) As IQueryable(Of Documentos)
            If FechaInicio.HasValue Then
                Dim fi = FechaInicio.Value.Date
                q = q.Where(Function(x) x.FechaEntrada >= fi)
            End If
            If FechaFin.HasValue Then
                Dim ff = FechaFin.Value.Date.AddDays(1)
                q = q.Where(Function(x) x.FechaEntrada < ff)
            End If
            Return q
        End Function

        ' The item of a state filter as its id: the combos without ValueMember hand over the
        ' estadoscolegio rows or the DescripcionValor items themselves.
        Public Shared Function IdEstadoFiltro(Elemento As Object) As Integer
            If TypeOf Elemento Is estadoscolegio Then Return DirectCast(Elemento, estadoscolegio).idEstadoColegio
            If TypeOf Elemento Is tsl5.DescripcionValor Then Return DirectCast(Elemento, tsl5.DescripcionValor).Valor
            Return CInt(Elemento)
        End Function

        ' Documents of the works of the kind idTipoActuacion (1 visado, 3 registro; all when Nothing)
        ' that entered between the dates.
        Public Shared Function ObtieneDocumentosPlaneamientoExtendidos(bd As COASVDEntities, idTipoActuacion As Integer?, FechaInicio As Date?, FechaFin As Date?) As List(Of DocumentosExtendidos)
            Dim q = bd.Documentos.AsQueryable()
            If idTipoActuacion.HasValue Then
                Dim t = idTipoActuacion.Value
                q = q.Where(Function(x) x.Trabajos.idTipoActuacion = t)
            End If
            q = EntreFechas(q, FechaInicio, FechaFin)
            Return Extiende(q.OrderByDescending(Function(x) x.FechaEntrada))
        End Function

        ' Documents that entered between the dates, were invoiced and are not fully paid yet.
        Public Shared Function ObtieneDocumentosExtendidosEnviadosEnListadoPendienteAbono(bd As COASVDEntities, FechaInicio As Date?, FechaFin As Date?) As List(Of DocumentosExtendidos)
            Dim fi = If(FechaInicio, Date.MinValue).Date, ff = If(FechaFin, Date.MaxValue.AddDays(-1)).Date.AddDays(1)
            Dim q = bd.Documentos.Where(Function(x) x.FechaEntrada >= fi AndAlso x.FechaEntrada < ff AndAlso
                                            x.facturasemitidas.Any(Function(f) f.FechaPago Is Nothing))
            Return Extiende(q.OrderBy(Function(x) x.FechaEntrada))
        End Function
    End Class

    ' A work with its member and counts, as the works list shows it.
    Public Class TrabajosExtendidos
        Public Property idTrabajo As Integer
        Public Property NumeroExpediente As String
        Public Property Descripcion As String
        Public Property Localizacion As String
        Public Property FechaCreacion As Date?
        Public Property idColegiado As Integer?
        Public Property Colegiado As String
        Public Property NumeroDocumentos As Integer
        Public Property DocumentosPendientes As Integer

        ' Works created between the dates, of the member, containing the text; unless Incluirtodos,
        ' only those with a document not yet registered.
        Public Shared Function ObtieneTrabajosExtendidos(bd As COASVDEntities, FechaInicio As Date?, FechaFin As Date?, Incluirtodos As Boolean, idColegiado As Integer?, TextoBusqueda As String) As List(Of TrabajosExtendidos)
            Return ObtieneTrabajosExtendidos(bd.Trabajos, FechaInicio, FechaFin, Incluirtodos, idColegiado, TextoBusqueda)
        End Function
        Public Shared Function ObtieneTrabajosExtendidos(q As IQueryable(Of Trabajos), FechaInicio As Date?, FechaFin As Date?, Incluirtodos As Boolean, idColegiado As Integer?, TextoBusqueda As String) As List(Of TrabajosExtendidos)
            Dim registrado = CInt(Documentos.eEstados.REGISTRADO)
            If FechaInicio.HasValue Then
                Dim fi = FechaInicio.Value.Date
                q = q.Where(Function(x) x.FechaCreacion >= fi)
            End If
            If FechaFin.HasValue Then
                Dim ff = FechaFin.Value.Date.AddDays(1)
                q = q.Where(Function(x) x.FechaCreacion < ff)
            End If
            If idColegiado.HasValue Then
                Dim c = idColegiado.Value
                q = q.Where(Function(x) x.idColegiado = c)
            End If
            If Not String.IsNullOrWhiteSpace(TextoBusqueda) Then
                Dim t = TextoBusqueda.Trim()
                q = q.Where(Function(x) x.NumeroExpediente.Contains(t) OrElse x.Descripcion.Contains(t) OrElse x.Localizacion.Contains(t))
            End If
            If Not Incluirtodos Then q = q.Where(Function(x) x.Documentos.Any(Function(d) d.idEstado <> registrado))
            Return q.OrderByDescending(Function(x) x.FechaCreacion).Select(Function(x) New TrabajosExtendidos With {
                .idTrabajo = x.idTrabajo, .NumeroExpediente = x.NumeroExpediente, .Descripcion = x.Descripcion, .Localizacion = x.Localizacion,
                .FechaCreacion = x.FechaCreacion, .idColegiado = x.idColegiado, .Colegiado = x.Colegiados.Apellidos & ", " & x.Colegiados.Nombre,
                .NumeroDocumentos = x.Documentos.Count(), .DocumentosPendientes = x.Documentos.Where(Function(d) d.idEstado <> registrado).Count()}).ToList()
        End Function
    End Class

    ' A work to be processed with the municipal GUMA service.
    Public Class TrabajosGUMA
        Public Property idTrabajo As Integer
        Public Property NumeroExpediente As String
        Public Property Trabajo As String
        Public Property Localizacion As String
        Public Property FechaCreacion As Date?
        Public Property Tramitado As Boolean
        ' Searched by ucTrabajosTramitacionGUMA: the work's NTL, its architect and its first promoter.
        Public Property NTL As String
        Public Property Arquitectos As String
        Public Property Promotores As String
        ' Shown in the list's location column; the work records neither apart from its Localizacion.
        Public Property Barrio As String
        Public Property Poblacion As String

        ' Works with a document needing GUMA processing; already processed ones only when asked.
        Public Shared Function ObtieneTrabajosGUMA(bd As COASVDEntities, IncluirYaTramitados As Boolean) As List(Of TrabajosGUMA)
            Dim q = bd.Trabajos.Where(Function(x) x.Documentos.Any(Function(d) d.TiposDocumentos.RequiereGestionGUMA))
            If Not IncluirYaTramitados Then q = q.Where(Function(x) x.Documentos.Any(Function(d) d.TiposDocumentos.RequiereGestionGUMA AndAlso d.FechaTramitacionGUMA Is Nothing))
            Return q.OrderBy(Function(x) x.FechaCreacion).Select(Function(x) New TrabajosGUMA With {
                .idTrabajo = x.idTrabajo, .NumeroExpediente = If(x.NumeroExpediente, ""), .Trabajo = x.Descripcion, .Localizacion = If(x.Localizacion, ""), .FechaCreacion = x.FechaCreacion,
                .NTL = If(x.NTL, ""), .Arquitectos = If(x.Colegiados Is Nothing, "", x.Colegiados.Apellidos & ", " & x.Colegiados.Nombre),
                .Promotores = If(x.Documentos.SelectMany(Function(d) d.Propiedades).Where(Function(p) p.Entidades IsNot Nothing).Select(Function(p) p.Entidades.RazonSocial).FirstOrDefault(), ""),
                .Tramitado = Not x.Documentos.Any(Function(d) d.TiposDocumentos.RequiereGestionGUMA AndAlso d.FechaTramitacionGUMA Is Nothing)}).ToList()
        End Function
    End Class

    ' A work with its digital order book (LOD) state.
    Public Class TrabajosLOD
        Public Enum EstadoLODEnum
            Pendiente = 0
            Confirmado = 1
            Rechazado = 2
            Archivado = 3
        End Enum
        Public Property idTrabajo As Integer
        Public Property NumeroExpediente As String
        Public Property DescripcionTrabajo As String
        Public Property FechaArchivo As Date?
        Public Property EstadoLOD As Integer
        Public Property FechaComunicadoCSCAE As Date?
        Public Property FechaConfirmadoCSCAE As Date?
        ' The management of the order book (gestionesdocumentos) the work is in.
        Public Property idGestion As Integer?
        ' Searched by ucConfirmacionLibrosOrdenesDigitales: the work's NTL, place and class (TIPTRA),
        ' its architect and its first promoter.
        Public Property NTL As String
        Public Property Localizacion As String
        Public Property ClaseTrabajo As String
        Public Property Arquitectos As String
        Public Property Promotores As String

        ' The works whose order book is in the state given, or in any state for 99 (TODOS) (a query,
        ' so the caller can filter it further).
        Public Shared Function ObtieneTrabajosLOD(bd As COASVDEntities, Estado As Integer) As IQueryable(Of TrabajosLOD)
            Return ObtieneTrabajosLOD(bd.Trabajos, Estado)
        End Function
        Public Shared Function ObtieneTrabajosLOD(Trabajos As IQueryable(Of Trabajos), Estado As Integer) As IQueryable(Of TrabajosLOD)
            Dim q = If(Estado = 99, Trabajos.Where(Function(x) x.EstadoLOD.HasValue), Trabajos.Where(Function(x) x.EstadoLOD.HasValue AndAlso x.EstadoLOD.Value = Estado))
            Return q.OrderBy(Function(x) x.NumeroExpediente).Select(Function(x) New TrabajosLOD With {
                .idTrabajo = x.idTrabajo, .NumeroExpediente = x.NumeroExpediente, .DescripcionTrabajo = x.Descripcion, .FechaArchivo = x.FechaArchivo, .EstadoLOD = x.EstadoLOD.Value,
                .FechaComunicadoCSCAE = x.FechaComunicadoCSCAE, .FechaConfirmadoCSCAE = x.FechaConfirmadoCSCAE, .idGestion = x.idGestionLOD,
                .NTL = x.NTL, .Localizacion = x.Localizacion, .ClaseTrabajo = If(x.Enumeraciones Is Nothing, Nothing, x.Enumeraciones.Descripcion), .Arquitectos = If(x.Colegiados Is Nothing, Nothing, x.Colegiados.Apellidos & ", " & x.Colegiados.Nombre),
                .Promotores = x.Documentos.SelectMany(Function(d) d.Propiedades).Where(Function(p) p.Entidades IsNot Nothing).Select(Function(p) p.Entidades.RazonSocial).FirstOrDefault()})
        End Function
    End Class

    ' A document of a work as needed for the GUMA processing, with the management done on it.
    Public Class DocumentoTramitacionGUMA
        Public Property idEstructura As Integer?
        Public Property Apartado As String
        Public Property NRL As String
        Public Property DescripcionDocumento As String
        Public Property RequiereGestionGUMA As Boolean
        ' Processed with GUMA: the document has its FechaTramitacionGUMA (marking it stamps the date).
        Public Property TramitadoConGUMA As Boolean
            Get
                Return Documento IsNot Nothing AndAlso Documento.FechaTramitacionGUMA.HasValue
            End Get
            Set(value As Boolean)
                If Not value Then
                    Documento.FechaTramitacionGUMA = Nothing
                ElseIf Not Documento.FechaTramitacionGUMA.HasValue Then
                    Documento.FechaTramitacionGUMA = Now
                End If
            End Set
        End Property
        Public Property GestionDocumento As gestionesdocumentos
        ' File names of the accreditation and the receipt of the management.
        Public Property FicheroAcredito As String
        Public Property FicheroJustificante As String
        Public Property Documento As Documentos
    End Class

    Partial Public Class Trabajos
        ' The work's documents for GUMA, by section: the last management of each document gives
        ' its accreditation and receipt files.
        <NotMapped> Public ReadOnly Property DocumentosTramitacionGUMA As List(Of DocumentoTramitacionGUMA)
            Get
                Return Documentos.OrderBy(Function(d) If(d.TiposDocumentos?.Orden, 0)).Select(Function(d)
                    Dim g = d.gestionesdocumentos.OrderByDescending(Function(x) x.idGestion).FirstOrDefault()
                    Return New DocumentoTramitacionGUMA With {.idEstructura = d.idTipoDocumento, .Apartado = d.TiposDocumentos?.Codigo, .NRL = d.NRL,
                        .DescripcionDocumento = d.Documento, .RequiereGestionGUMA = If(d.TiposDocumentos?.RequiereGestionGUMA, False),
                        .GestionDocumento = g, .FicheroAcredito = g?.Ficheros1?.NombreFichero, .FicheroJustificante = g?.Ficheros?.NombreFichero, .Documento = d}
                End Function).ToList()
            End Get
        End Property
    End Class

    Partial Public Class v_documentos_completos
        ' Rows of the view as the ucDocumentosRegistro search asks for them (same filters as
        ' DocumentosExtendidos; its only caller passes its "Sólo pendientes" box third).
        Public Shared Function ObtieneDocumentos(bd As COASVDEntities, idGrupoTrabajo As Integer?, SoloPendientes As Boolean, FechaInicio As Date?, FechaFin As Date?,
                                                 Descendente As Boolean, idColegiado As Integer?, EstadosSOLDEREL As List(Of Object), EstadosColegiado As List(Of Object),
                                                 TextoBusqueda As String) As List(Of v_documentos_completos)
            Dim q = bd.v_documentos_completos.AsQueryable()
            If idGrupoTrabajo.HasValue Then
                Dim g = idGrupoTrabajo.Value
                q = q.Where(Function(x) x.idGrupoTrabajo = g)
            End If
            If FechaInicio.HasValue Then
                Dim fi = FechaInicio.Value.Date
                q = q.Where(Function(x) x.FechaEntrada >= fi)
            End If
            If FechaFin.HasValue Then
                Dim ff = FechaFin.Value.Date.AddDays(1)
                q = q.Where(Function(x) x.FechaEntrada < ff)
            End If
            If SoloPendientes Then
                Dim registrado = CInt(Documentos.eEstados.REGISTRADO)
                q = q.Where(Function(x) x.idEstado <> registrado)
            End If
            If idColegiado.HasValue Then
                Dim c = idColegiado.Value
                q = q.Where(Function(x) x.idColegiado = c)
            End If
            If EstadosSOLDEREL IsNot Nothing AndAlso EstadosSOLDEREL.Count > 0 Then
                Dim es = EstadosSOLDEREL.Select(AddressOf DocumentosExtendidos.IdEstadoFiltro).ToList()
                q = q.Where(Function(x) x.idEstadoActual.HasValue AndAlso es.Contains(x.idEstadoActual.Value))
            End If
            If EstadosColegiado IsNot Nothing AndAlso EstadosColegiado.Count > 0 Then
                Dim ec = EstadosColegiado.Select(AddressOf DocumentosExtendidos.IdEstadoFiltro).ToList()
                q = q.Where(Function(x) ec.Contains(x.idEstado))
            End If
            If Not String.IsNullOrWhiteSpace(TextoBusqueda) Then
                Dim t = TextoBusqueda.Trim()
                q = q.Where(Function(x) x.NRL.Contains(t) OrElse x.NumeroExpedienteDocumento.Contains(t) OrElse x.NumeroExpediente.Contains(t))
            End If
            Return If(Descendente, q.OrderByDescending(Function(x) x.FechaEntrada), q.OrderBy(Function(x) x.FechaEntrada)).ToList()
        End Function

        ' A work with its documents from the view.
        Public Class AgrupacionDocumentosCompletos
            Public Property idTrabajo As Integer
            Public Property NumeroExpediente As String
            Public Property FechaEntrada As Date?
            Public Property ContieneDocumentosParalizados As Boolean
            Public Property Documentos As List(Of v_documentos_completos)

            ' One entry per work: its earliest entry date and whether any document is halted.
            Public Shared Function GeneraListaTrabajos(Documentos As IEnumerable(Of v_documentos_completos)) As List(Of AgrupacionDocumentosCompletos)
                Return Documentos.GroupBy(Function(x) x.idTrabajo).Select(Function(g) New AgrupacionDocumentosCompletos With {
                    .idTrabajo = g.Key, .NumeroExpediente = g.First().NumeroExpediente, .FechaEntrada = g.Min(Function(x) x.FechaEntrada),
                    .ContieneDocumentosParalizados = g.Any(Function(x) x.Paralizado), .Documentos = g.ToList()}).ToList()
            End Function
        End Class
    End Class

    ' Who an invoice can be made out to: members, firms and entities.
    Partial Public Class Clientes
        Public Property id As Integer
        Public Property Tipo As TipoClienteENUM
        Public Property CIF As String
        Public Property RazonSocial As String
        Public Property Domicilio As String
        Public Property CodigoPostal As String
        Public Property Poblacion As String
        Public Property Provincia As String

        ' Members not left, firms not left and entities, by name.
        Public Shared Function ObtieneClientes(bd As COASVDEntities) As List(Of Clientes)
            Dim l As New List(Of Clientes)
            l.AddRange(bd.Colegiados.Where(Function(x) x.FechaBaja Is Nothing).Select(Function(x) New With {x.idColegiado, x.NIF, x.RazonSocial, x.Domicilio, x.CodigoPostal, x.Poblacion, x.Provincia}).ToList().
                       Select(Function(x) New Clientes With {.id = x.idColegiado, .Tipo = TipoClienteENUM.Colegiado, .CIF = x.NIF, .RazonSocial = x.RazonSocial, .Domicilio = x.Domicilio, .CodigoPostal = x.CodigoPostal, .Poblacion = x.Poblacion, .Provincia = x.Provincia}))
            l.AddRange(bd.Sociedades.Where(Function(x) Not x.Baja.HasValue OrElse Not x.Baja.Value).Select(Function(x) New With {x.idSociedad, x.NIF, x.RazonSocial, x.Domicilio, x.CodigoPostal, x.Poblacion, x.Provincia}).ToList().
                       Select(Function(x) New Clientes With {.id = x.idSociedad, .Tipo = TipoClienteENUM.Sociedad, .CIF = x.NIF, .RazonSocial = x.RazonSocial, .Domicilio = x.Domicilio, .CodigoPostal = x.CodigoPostal, .Poblacion = x.Poblacion, .Provincia = x.Provincia}))
            l.AddRange(bd.Entidades.Select(Function(x) New With {x.idEntidad, x.CIF, x.RazonSocial, x.Domicilio, x.CodigoPostal, x.Poblacion, x.Provincia}).ToList().
                       Select(Function(x) New Clientes With {.id = x.idEntidad, .Tipo = TipoClienteENUM.Entidad, .CIF = x.CIF, .RazonSocial = x.RazonSocial, .Domicilio = x.Domicilio, .CodigoPostal = x.CodigoPostal, .Poblacion = x.Poblacion, .Provincia = x.Provincia}))
            Return l.OrderBy(Function(x) x.RazonSocial).ToList()
        End Function
    End Class

End Namespace

Namespace bdCOASVD
    Public Module ExtensionesColecciones
        ' Loads a navigation collection now (the lazy-loading proxy reads it on first use).
        <Runtime.CompilerServices.Extension>
        Public Sub Load(Of T)(Coleccion As ICollection(Of T))
            Dim n = Coleccion.Count
        End Sub
    End Module

    Partial Public Class Enumeraciones
        Private Shared _idPaisEspaña As Integer?
        ' The enumeration of Spain among the countries (code PAIS.ES), read once.
        Public Shared ReadOnly Property idPaisEspaña As Integer
            Get
                If Not _idPaisEspaña.HasValue Then
                    Using bd = Utilidades.NuevoContextoCOASVD()
                        _idPaisEspaña = bd.Enumeraciones.First(Function(x) x.Codigo = "PAIS.ES").idEnumeracion
                    End Using
                End If
                Return _idPaisEspaña.Value
            End Get
        End Property
    End Class
End Namespace
