' Working replacement of the entity logic of bdCOASVD (the partial classes beside the generated entities),
' written from the callers in VelreRex: values worked out from a record and its related rows, and the
' temporary (not stored) fields the screens fill before showing a record.
Namespace bdCOASVD

    Partial Public Class Colegiados
        ' Public fields chosen on the member's screen (values of Estados.CamposPublicosEnum).
        <NotMapped> Public Property CamposPublicosTMP As List(Of Integer)

        <NotMapped> Public ReadOnly Property TipoColegiado As Enumeraciones
            Get
                Return Enumeraciones1
            End Get
        End Property

        ' Surnames, name and member number, as listed.
        <NotMapped> Public ReadOnly Property ApellidosNombreNumeroColegiado As String
            Get
                Return (If(Apellidos, "") & ", " & If(Nombre, "")).Trim(" "c, ","c) & " (" & If(NumeroColegiado, "") & ")"
            End Get
        End Property

        Private Shared ReadOnly CamposPublicos As New Dictionary(Of Estados.CamposPublicosEnum, String) From {
            {Estados.CamposPublicosEnum.Domicilio, "Domicilio_Público"}, {Estados.CamposPublicosEnum.Telefono, "Telefono1_Público"},
            {Estados.CamposPublicosEnum.Fax, "Telefono2_Público"}, {Estados.CamposPublicosEnum.TelefonoMovil, "TelefonoMovil_Publico"},
            {Estados.CamposPublicosEnum.Email, "Email_Público"}}

        ' Stores the choice of CamposPublicosTMP in the member's public-field flags.
        Public Sub EstableceCamposPublicos()
            Dim elegidos = If(CamposPublicosTMP, New List(Of Integer))
            For Each c In CamposPublicos
                GetType(Colegiados).GetProperty(c.Value).SetValue(Me, elegidos.Contains(CInt(c.Key)), Nothing)
            Next
        End Sub

        ' Fills CamposPublicosTMP from the member's public-field flags.
        Public Sub EstableceCamposPublicosTMP()
            CamposPublicosTMP = CamposPublicos.Where(Function(c) CBool(GetType(Colegiados).GetProperty(c.Value).GetValue(Me, Nothing))).Select(Function(c) CInt(c.Key)).ToList()
        End Sub

        Private Shared _codigosEnumeraciones As Dictionary(Of Integer, String)
        ' Codes of the enumerations (read once), for the address types.
        Public Shared Property CodigosEnumeraciones As Dictionary(Of Integer, String)
            Get
                If _codigosEnumeraciones Is Nothing Then
                    Using bd = Utilidades.NuevoContextoCOASVD()
                        _codigosEnumeraciones = bd.Enumeraciones.Select(Function(x) New With {x.idEnumeracion, x.Codigo}).ToList().ToDictionary(Function(x) x.idEnumeracion, Function(x) x.Codigo)
                    End Using
                End If
                Return _codigosEnumeraciones
            End Get
            Set(value As Dictionary(Of Integer, String))
                _codigosEnumeraciones = value
            End Set
        End Property

        Private Shared Function Sufijo(id As Integer?) As String
            Dim c As String = Nothing
            If id.HasValue AndAlso CodigosEnumeraciones.TryGetValue(id.Value, c) AndAlso c IsNot Nothing Then
                Dim i = c.IndexOf("."c)
                Return If(i >= 0, c.Substring(i + 1), c)
            End If
            Return ""
        End Function

        Private Function Valor(Nombre As String) As Object
            Return GetType(Colegiados).GetProperty(Nombre).GetValue(Me, Nothing)
        End Function

        ' The address (1 to 4) whose type code ends in Tipo ("ESTCOR" for TDCO.ESTCOR); when none has
        ' it, Nothing if NothingSiNoTiene, else the main address.
        Public Function ObtieneDomicilio(Tipo As String, NothingSiNoTiene As Boolean) As DatosDomicilio
            For i = 1 To 4
                If String.Equals(Sufijo(CType(Valor("idTipoDireccion" & i), Integer?)), Tipo, StringComparison.OrdinalIgnoreCase) Then
                    Return New DatosDomicilio With {.TipoDomicilio = Sufijo(CType(Valor("idTipoDomicilio" & i), Integer?)), .Domicilio = Valor("Domicilio" & i),
                        .CodigoPostal = Valor("CodigoPostal" & i), .Poblacion = Valor("Poblacion" & i), .Provincia = Valor("Provincia" & i), .Nacion = Valor("Nacion" & i),
                        .Telefono1 = Valor("Telefono1" & i), .Telefono2 = Valor("Telefono2" & i), .Email = Valor("Email" & i)}
                End If
            Next
            If NothingSiNoTiene Then Return Nothing
            Return New DatosDomicilio With {.TipoDomicilio = Sufijo(idTipoDomicilio), .Domicilio = Domicilio, .CodigoPostal = CodigoPostal, .Poblacion = Poblacion,
                                            .Provincia = Provincia, .Nacion = Nacion, .Telefono1 = Telefono1, .Telefono2 = Telefono2, .Email = Email}
        End Function
    End Class

    ' One address of a member.
    Public Class DatosDomicilio
        Public Property TipoDomicilio As String
        Public Property Domicilio As String
        Public Property CodigoPostal As String
        Public Property Poblacion As String
        Public Property Provincia As String
        Public Property Nacion As String
        Public Property Telefono1 As String
        Public Property Telefono2 As String
        Public Property Email As String
    End Class

    Partial Public Class Personas
        ' Copies the linked user's data to the fields the person's screen edits.
        Public Sub RellenaDatosTMP()
            If usuarios IsNot Nothing Then
                UsuarioTMP = usuarios.Usuario
                idGrupoTMP = usuarios.idGrupo
                FechaBajaUsuarioTMP = usuarios.FechaBaja
            Else
                UsuarioTMP = Nothing
                idGrupoTMP = Nothing
                FechaBajaUsuarioTMP = Nothing
            End If
        End Sub
    End Class

    Partial Public Class avisos
        Implements System.ComponentModel.INotifyPropertyChanged
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        ' Tells the notice's screen to show the work number just set (the work is linked on saving).
        Public Sub RefrescaCamposSoloLectura()
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(NumeroExpedienteTmp)))
        End Sub
    End Class

    Partial Public Class comunicacionesinternas
        ' Sender and recipients, as shown read-only on the communication's screen.
        <NotMapped> Public Property OrigenTMP As String
        <NotMapped> Public Property DestinatariosTMP As String
        Public Sub RefrescaCamposSoloLectura()
            DestinatariosTMP = String.Join(", ", destinatarioscomunicacioninterna.Select(Function(x) If(x.Personas IsNot Nothing, x.Personas.ApellidosNombre, If(x.Departamentos IsNot Nothing, x.Departamentos.Nombre, Nothing))).
                                                 Where(Function(x) Not String.IsNullOrEmpty(x)))
        End Sub
    End Class

    Partial Public Class Consultas
        <NotMapped> Public Property NombreColegiadoTMP As String
        Public Sub RefrescaCamposSoloLectura()
            NombreColegiadoTMP = If(Colegiados IsNot Nothing, Colegiados.ApellidosNombreNumeroColegiado, NombreNoColegiado)
        End Sub
    End Class

    Partial Public Class participanteselecciones
        Private _estadoSolicitud As EstadoSolicitudVotoENUM?
        ' State of the participant's electronic vote request, from its last request.
        <NotMapped> Public ReadOnly Property EstadoSolicitudVotoDigital As EstadoSolicitudVotoENUM
            Get
                If Not _estadoSolicitud.HasValue Then RefrescaExtensiones()
                Return _estadoSolicitud.Value
            End Get
        End Property

        ' A postal vote may be sent: asked for in person, or an electronic request found correct.
        <NotMapped> Public ReadOnly Property SolicitudVotoPorCorreoCorrecta As Boolean
            Get
                Return SolicitudVotoPresencial OrElse EstadoSolicitudVotoDigital = EstadoSolicitudVotoENUM.SolicitudFirmadaCorrecta
            End Get
        End Property

        ' Works the request state out again (after the request or its checks changed). Request states:
        ' 1 signed correctly in time, 2 waiting for manual validation, 3 validated by hand. Until the
        ' next save the navigation may not hold the request idSolicitudElectronica names (ucEleccion
        ' sets only the id): it is then taken from the election's requests.
        Public Sub RefrescaExtensiones()
            Dim s = solicitudesvotosporcorreo
            If idSolicitudElectronica.HasValue AndAlso (s Is Nothing OrElse s.idSolicitud <> idSolicitudElectronica.Value) AndAlso elecciones IsNot Nothing Then
                s = elecciones.solicitudesvotosporcorreo.FirstOrDefault(Function(x) x.idSolicitud = idSolicitudElectronica.Value)
            End If
            _estadoSolicitud = CalculaEstado(SolicitudVotoPresencial, idSolicitudElectronica, If(s Is Nothing, CType(Nothing, Integer?), s.Estado))
        End Sub

        Public Shared Function CalculaEstado(Presencial As Boolean, idSolicitud As Integer?, EstadoSolicitud As Integer?) As EstadoSolicitudVotoENUM
            If Presencial Then Return EstadoSolicitudVotoENUM.SolicitadaVotoCorreoPresencial
            If Not idSolicitud.HasValue Then Return EstadoSolicitudVotoENUM.SinSolicitud
            If EstadoSolicitud = 1 OrElse EstadoSolicitud = 3 Then Return EstadoSolicitudVotoENUM.SolicitudFirmadaCorrecta
            If EstadoSolicitud = 2 Then Return EstadoSolicitudVotoENUM.SolicitudFirmadaPendiente
            Return EstadoSolicitudVotoENUM.SolicitadaVotoDigital
        End Function
    End Class

    Partial Public Class facturasemitidas
        ' Taxable base and VAT of the invoice: the sums of its three VAT slots.
        <NotMapped> Public ReadOnly Property BaseImponible As Decimal
            Get
                Return BaseImponible1 + BaseImponible2 + BaseImponible3
            End Get
        End Property
        <NotMapped> Public ReadOnly Property TotalIVA As Decimal
            Get
                Return ImporteIVA1 + ImporteIVA2 + ImporteIVA3
            End Get
        End Property

        Private _ultimoRegistro As registrosverifactu
        ' The last Verifactu record of the invoice (Nothing when it has none).
        <NotMapped> Public ReadOnly Property UltimoRegistroVerifactu As registrosverifactu
            Get
                If _ultimoRegistro Is Nothing Then RefrescaExtensiones()
                Return _ultimoRegistro
            End Get
        End Property
        Public Sub RefrescaExtensiones()
            _ultimoRegistro = registrosverifactu.OrderByDescending(Function(x) x.FechaGeneracion).ThenByDescending(Function(x) x.idRegistro).FirstOrDefault()
        End Sub
    End Class

    ' A judicial district with the experts of one registration, as printed.
    Public Class PartidoJudicialInscripcion
        Public Property idPartidoJudicial As Integer
        Public Property Nombre As String
        Public Property DescripcionInscripcion As String
        Public Property Peritos As List(Of Colegiados)
    End Class

    Partial Public Class partidosjudiciales
        ' The district with the members registered in Inscripcion as experts for it.
        Public Function RellenaPartidoJudicialInscripcion(Inscripcion As inscripcionesperitosyforenses) As PartidoJudicialInscripcion
            Dim id = idPartidoJudicial
            Dim peritos = Inscripcion.datosperitos.Where(Function(d) d.datospartidosjudiciales.Any(Function(p) p.idPartidoJudicial = id) AndAlso d.Colegiados IsNot Nothing).
                Select(Function(d) d.Colegiados).OrderBy(Function(c) c.Apellidos).ThenBy(Function(c) c.Nombre).ToList()
            Return New PartidoJudicialInscripcion With {.idPartidoJudicial = id, .Nombre = Nombre, .DescripcionInscripcion = Inscripcion.DescripcionTipo, .Peritos = peritos}
        End Function
    End Class

    Partial Public Class Asociados
        ' The partner's tax id, as the partners' grids show and check it.
        <NotMapped> Public Property NIF_TMP As String
        <NotMapped> Public Property RazonSocial_TMP As String
        Public Shared Sub RellenaCamposTemporales(Lista As IEnumerable(Of Asociados))
            For Each a In Lista
                If a.Colegiados IsNot Nothing Then
                    a.NIF_TMP = a.Colegiados.NIF
                    a.RazonSocial_TMP = a.Colegiados.RazonSocial
                ElseIf a.Entidades IsNot Nothing Then
                    a.NIF_TMP = a.Entidades.CIF
                    a.RazonSocial_TMP = a.Entidades.RazonSocial
                End If
            Next
        End Sub
    End Class

    Partial Public Class consultasaarchivo
        Implements System.ComponentModel.INotifyPropertyChanged
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        <NotMapped> Public Property PoblacionTMP As String
        <NotMapped> Public Property ProvinciaTMP As String
        <NotMapped> Public Property PoblacionFacturaTMP As String
        <NotMapped> Public Property ProvinciaFacturaTMP As String
        ' Town and province names of the two addresses, from their municipality codes.
        Public Sub RellenaDatosTmp()
            PoblacionTMP = Municipios?.Nombre
            ProvinciaTMP = Municipios?.Provincias?.Nombre
            PoblacionFacturaTMP = MunicipiosFactura?.Nombre
            ProvinciaFacturaTMP = MunicipiosFactura?.Provincias?.Nombre
            RefrescaDatosTmp()
        End Sub
        ' Tells the screens showing the record that the town and province names were set.
        Public Sub RefrescaDatosTmp()
            For Each p In {NameOf(PoblacionTMP), NameOf(ProvinciaTMP), NameOf(PoblacionFacturaTMP), NameOf(ProvinciaFacturaTMP)}
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(p))
            Next
        End Sub
    End Class

    Partial Public Class Documentos
        ' The link to the stamped document that ucTramiteCA's documents grid opens.
        <NotMapped> Public ReadOnly Property VerDocumento As String
            Get
                Return "Ver"
            End Get
        End Property
        ' The other documents of the same work.
        <NotMapped> Public ReadOnly Property DocumentosDelTrabajo As List(Of Documentos)
            Get
                If Trabajos Is Nothing Then Return New List(Of Documentos)
                Return Trabajos.Documentos.Where(Function(x) x IsNot Me).OrderBy(Function(x) x.FechaCreacion).ToList()
            End Get
        End Property
        ' The documents of the work that refer to this one (they annul or replace it).
        <NotMapped> Public ReadOnly Property DocumentosQueAnula As List(Of Documentos)
            Get
                If Trabajos Is Nothing Then Return New List(Of Documentos)
                Dim id = idDocumento
                Return Trabajos.Documentos.Where(Function(x) x IsNot Me AndAlso (x.idDocumentoRef1.Equals(id) OrElse x.idDocumentoRef2.Equals(id))).ToList()
            End Get
        End Property
        ' The files the member sent and those of the association, as one list.
        <NotMapped> Public ReadOnly Property archivosadjuntos As List(Of IArchivoAdjunto)
            Get
                Return FicherosColegiados.Cast(Of IArchivoAdjunto)().Concat(FicherosColegio.Cast(Of IArchivoAdjunto)()).ToList()
            End Get
        End Property
    End Class

    Partial Public Class gruposnotasvisado
        ' The group's note types, for the type combo of its grid.
        <NotMapped> Public ReadOnly Property Tipos_Tipos As List(Of tiposnotasvisado)
            Get
                Return tiposnotasvisado.OrderBy(Function(x) x.Codigo).ToList()
            End Get
        End Property
    End Class

    Partial Public Class Correos
        ' Who the web enquiries list shows as having made the mail (CreadoPor.Descripcion): the
        ' mail records no author, so its sender.
        Public Class Creador
            Public Property Descripcion As String
        End Class
        <NotMapped> Public ReadOnly Property CreadoPor As Creador
            Get
                Return New Creador With {.Descripcion = Remitente}
            End Get
        End Property
    End Class

    Partial Public Class consultasweb
        ' The dates the web enquiries list was last searched by. Its date filters bind to the rows a
        ' search gives (the list is its DataContext), so every row keeps them for the next search.
        Private Shared _UltimaBusquedaDesde, _UltimaBusquedaHasta As Date?
        <NotMapped> Public Property UltimaBusquedaDesde As Date?
            Get
                Return _UltimaBusquedaDesde
            End Get
            Set(value As Date?)
                _UltimaBusquedaDesde = value
            End Set
        End Property
        <NotMapped> Public Property UltimaBusquedaHasta As Date?
            Get
                Return _UltimaBusquedaHasta
            End Get
            Set(value As Date?)
                _UltimaBusquedaHasta = value
            End Set
        End Property
    End Class

    Partial Public Class publicaciones
        ' A publication as offered for choosing a parent: its description with those of its parents.
        Public Class PublicacionReducida
            Public Property idPublicacion As Integer
            Public Property Codigo As String
            Public Property DescripcionDetallada As String
        End Class
        <NotMapped> Public ReadOnly Property APublicacionesReducidas As PublicacionReducida
            Get
                Dim nombres As New List(Of String)
                Dim p = Me
                Dim vistos As New HashSet(Of publicaciones)
                While p IsNot Nothing AndAlso vistos.Add(p)
                    nombres.Insert(0, If(p.Titulo, p.Codigo))
                    p = p.publicaciones2
                End While
                Return New PublicacionReducida With {.idPublicacion = idPublicacion, .Codigo = Codigo, .DescripcionDetallada = String.Join(" / ", nombres)}
            End Get
        End Property
        ' The priorities a publication can be given (a new one has 0), for its priority combo.
        <NotMapped> Public ReadOnly Property GruposPrioridadesEnum As List(Of tsl5.DescripcionValor)
            Get
                Return Enumerable.Range(0, 10).Select(Function(i) New tsl5.DescripcionValor With {.Valor = i, .Descripcion = i.ToString()}).ToList()
            End Get
        End Property
    End Class

End Namespace

Namespace bdCOASVD
    Partial Public Class Documentos
        ' The document type's code with the document's name, as the document lists show it.
        <NotMapped> Public ReadOnly Property DescripcionTipoDocumentoExtendida As String
            Get
                Return If(TiposDocumentos Is Nothing, "", TiposDocumentos.Codigo & " - ") & If(Documento, "")
            End Get
        End Property
    End Class
    Partial Public Class Consultas
        ' The documents linked to the enquiry, as the document lists show them.
        <NotMapped> Public ReadOnly Property ListaDocumentosExtendidos As List(Of DocumentosExtendidos)
            Get
                Return documentosconsultas.Select(Function(d) d.Documentos).Select(Function(x) New DocumentosExtendidos With {
                    .idDocumento = x.idDocumento, .idTrabajo = x.idTrabajo, .NRL = x.NRL, .NumeroExpedienteDocumento = x.NumeroExpedienteDocumento,
                    .Documento = x.Documento, .NumeroExpediente = x.Trabajos?.NumeroExpediente, .FechaEntrada = x.FechaEntrada, .idEstado = x.idEstado,
                    .idEstadoActual = x.idEstadoActual, .EstadoSOLDEREL = x.estadoscolegio?.Descripcion, .idColegiado = x.Trabajos?.idColegiado,
                    .ImportePagado = x.ImportePagado}).ToList()
            End Get
        End Property
    End Class

End Namespace
