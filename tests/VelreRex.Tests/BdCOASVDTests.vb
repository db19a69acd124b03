Imports bdCOASVD

''' <summary>The rules of the data model that work on entity objects and lists (no EF context).</summary>
Public Class BdCOASVDTests

    ''' <summary>
    ''' Builds a permisos row whose id is the code's length, so "AP.CONTABILIDAD" gets 15 and
    ''' "AP.VISADO" gets 9; ids stay distinct only while the codes used in one test differ in
    ''' length.
    ''' </summary>
    Private Shared Function Permiso(codigo As String) As permisos
        Return New permisos With {.idPermiso = codigo.Length, .CodigoPermiso = codigo}
    End Function

    ''' <summary>
    ''' The user's own authorisation for a code decides the rights on its own; the group's
    ''' authorisations are used only when the user has none for that code.
    ''' </summary>
    <Fact>
    Public Sub ObtienePermisos_ElUsuarioManda_SinoElGrupo()
        ' Two permissions with different codes, so a row for one code can be shown to have no
        ' effect on the other.
        Dim conta = Permiso("AP.CONTABILIDAD"), otro = Permiso("AP.VISADO")
        Dim u As New usuarios With {.idUsuario = 7, .idGrupo = 2}
        ' Group 2 on the accounting code grants read, new and print. Group 3, which is not the
        ' user's group, grants delete. Group 2 on the other code grants modify. The first result
        ' has neither delete nor modify, so rows of other groups and of other codes are left out.
        Dim aug As New List(Of autorizacionesgrupos) From {
            New autorizacionesgrupos With {.idGrupo = 2, .permisos = conta, .PermitirConsultas = True, .PermitirNuevos = True, .PermitirImpresiones = True},
            New autorizacionesgrupos With {.idGrupo = 3, .permisos = conta, .PermitirEliminaciones = True},
            New autorizacionesgrupos With {.idGrupo = 2, .permisos = otro, .PermitirModificaciones = True}}
        ' Kept empty at first so the first lookup can only find the group's rights; the list is
        ' filled later to test the user's override.
        Dim aus As New List(Of autorizacionesusuarios)

        ' Only the group's authorisation of that code counts.
        Dim p = bdCOASVD.permisos.ObtienePermisos(u, aus, aug, "AP.CONTABILIDAD", 7)
        ' Exportar is expected True although no group row set an export flag, so the rights object
        ' derives it from the flags that were set.
        Assert.True(p.Consultar AndAlso p.Nuevos AndAlso p.Impresion AndAlso p.Exportar)
        ' Modify and delete stay False, which proves that group 3's row and the other code's row
        ' were ignored.
        Assert.False(p.Modificar OrElse p.Eliminar OrElse p.Otros)

        ' The user's own authorisation replaces the group's; another user's does not.
        aus.Add(New autorizacionesusuarios With {.idUsuario = 7, .permisos = conta, .PermitirConsultas = True, .OtrosPermisos = True})
        ' User 8's row is on another code and another user, so it must not change user 7's result.
        aus.Add(New autorizacionesusuarios With {.idUsuario = 8, .permisos = otro, .PermitirEliminaciones = True})
        ' User 7's own row grants only consultation and other rights. Nuevos, Impresion and
        ' Exportar drop to False, so the group's flags are replaced rather than merged with it.
        p = bdCOASVD.permisos.ObtienePermisos(u, aus, aug, "AP.CONTABILIDAD", 7)
        Assert.True(p.Consultar AndAlso p.Otros)
        Assert.False(p.Nuevos OrElse p.Impresion OrElse p.Exportar)

        ' Unknown code or user: no rights.
        Assert.False(bdCOASVD.permisos.ObtienePermisos(u, aus, aug, "AP.NADA", 7).Consultar)
        ' A Nothing user gives an object with no rights rather than an exception.
        Assert.False(bdCOASVD.permisos.ObtienePermisos(Nothing, aus, aug, "AP.CONTABILIDAD", 7).Consultar)
    End Sub

    ''' <summary>
    ''' The next invoice number is built as prefix, separator and counter, padded to CantidadCifras.
    ''' The counter is the highest existing number of the same form plus one, but never below
    ''' NumeroInicial.
    ''' </summary>
    <Fact>
    Public Sub SiguienteNumeroFactura_PrefijoSeparadorYContador()
        ' Numbers as the program shows them: "F-15", "A/15".
        Dim s As New seriesfacturas With {.Prefijo = "F", .Separador = "-", .CantidadCifras = 0, .NumeroInicial = 1}
        ' With no invoices and CantidadCifras 0 there is no padding: "F" + "-" + 1 gives "F-1".
        Assert.Equal("F-1", s.SiguienteNumeroFactura({}))
        ' An existing series goes on from its highest number; numbers of another form do not count.
        Assert.Equal("F-16", s.SiguienteNumeroFactura({"F-9", "F-15", "A/400", "F-2x", Nothing}))
        ' With four digits the counter is zero-padded: the highest is 15, so the next is 16 and
        ' the result is "F-0016".
        s.CantidadCifras = 4
        ' In the list before this, only "F-9" and "F-15" match the form. "A/400" is larger but has
        ' another prefix and separator, and "F-2x" and Nothing are skipped without error, so 15 +
        ' 1 gives 16.
        Assert.Equal("F-0016", s.SiguienteNumeroFactura({"F-0015"}))
        ' The series may start further on.
        s.NumeroInicial = 50
        ' The start of 50 is above the existing 15 + 1, so the series jumps to 50, padded to
        ' "F-0050".
        Assert.Equal("F-0050", s.SiguienteNumeroFactura({"F-0015"}))
    End Sub

    ''' <summary>
    ''' BaseImponible and TotalIVA are the sums of the three numbered slots.
    ''' </summary>
    <Fact>
    Public Sub FacturaEmitida_BaseEIVASonLasSumasDeLosTipos()
        ' ucFacturaEmitida.CalculaTotales fills the three VAT slots and then reads the base and the VAT.
        Dim f As New facturasemitidas With {.BaseImponible1 = 100D, .ImporteIVA1 = 21D, .BaseImponible2 = 50D, .ImporteIVA2 = 5D, .BaseImponible3 = 0.5D, .ImporteIVA3 = 0.02D}
        ' 100 + 50 + 0.5 = 150.5.
        Assert.Equal(150.5D, f.BaseImponible)
        ' 21 + 5 + 0.02 = 26.02.
        Assert.Equal(26.02D, f.TotalIVA)
        ' A new invoice with no slots set sums to 0, so unset slots count as zero rather than
        ' failing.
        Assert.Equal(0D, New facturasemitidas().BaseImponible)
    End Sub

    ''' <summary>
    ''' Covers account creation, the level list used by the level screens, prefix groups,
    ''' upper-level lookups within the fiscal year, and the yearly budget total.
    ''' </summary>
    <Fact>
    Public Sub Cuentas_NivelesSuperioresYCreacion()
        Dim ej As New ejercicioscontables With {.idEjercicio = 3}
        ' The two-digit group "47" lives in the same year (id 3) as the account created below, so
        ' it can be found as that account's level-2 parent.
        Dim grupo As New cuentas With {.NumeroCuenta = "47", .idEjercicio = 3, .ejercicioscontables = ej}
        Dim cta = cuentas.NuevaCuenta("4751090000", ej)
        ej.cuentas.Add(grupo)
        ej.cuentas.Add(cta)
        ' A ten-digit number is a final account.
        Assert.True(cta.EsCuentaFinal)
        ' A three-digit number is not a final account.
        Assert.False(cuentas.NuevaCuenta("475", ej).EsCuentaFinal)
        ' The level screens bind NivelCuenta or Key as the value.
        Assert.Equal({1, 2, 3, 4, cuentas.LongitudCuentaFinal}, cuentas.ListadoGruposCuentas().Select(Function(x) x.NivelCuenta))
        ' The list has five levels, 1 to 4 and then LongitudCuentaFinal, and Key carries the same
        ' number as NivelCuenta, so a screen may bind either one.
        Assert.Equal({1, 2, 3, 4, cuentas.LongitudCuentaFinal}, cuentas.ListadoGruposCuentas().Select(Function(x) x.Key))
        ' Grupo3 is the number's first three digits.
        Assert.Equal("475", cta.Grupo3)
        ' The level-2 parent is the very instance with number "47" that was added to the year.
        Assert.Same(grupo, cta.CuentaSuperior2)
        ' There is no level-3 parent because the account "475" built above was never added to the
        ' year's accounts.
        Assert.Null(cta.CuentaSuperior3)
        ' A number with a non-digit is rejected with ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() cuentas.NuevaCuenta("47A1", ej))

        cta.PresupuestoEnero = 10
        cta.PresupuestoDiciembre = 2.5D
        ' The total is only brought up to date when this method is called; months left unset count
        ' as zero: 10 + 2.5 = 12.5.
        cta.ActualizaTotalPresupuestado()
        Assert.Equal(12.5D, cta.TotalPresupuestado)
    End Sub

    ''' <summary>
    ''' The next entry number is the highest existing number plus one. A line's temporary account
    ''' fields are copied from its linked account.
    ''' </summary>
    <Fact>
    Public Sub Asientos_NumeroSiguienteYCuentasDeLasLineas()
        ' With no entries the numbering starts at 1.
        Assert.Equal(1, asientos.SiguienteNumero({}))
        ' The order of the input does not matter: the highest is 7, so the result is 8, and 0 does
        ' not lower it.
        Assert.Equal(8, asientos.SiguienteNumero({3, 7, 0}))
        Dim a As New asientos
        a.apuntes.Add(New apuntes With {.cuentas = New cuentas With {.NumeroCuenta = "5720000001", .Denominacion = "Banco"}})
        a.apuntes.Add(New apuntes)
        ' Fills NumeroCuentaTmp and DescripcionCuentaTmp on every line from its account.
        a.RellenaCuentaTmp()
        Assert.Equal("5720000001", a.apuntes.First.NumeroCuentaTmp)
        Assert.Equal("Banco", a.apuntes.First.DescripcionCuentaTmp)
        ' A line with no account gets an empty string, not Nothing.
        Assert.Equal("", a.apuntes.Last.NumeroCuentaTmp)
    End Sub

    ''' <summary>
    ''' Cost of a visa calculation. Each line is surface times price times factors. A reduction
    ''' percentage applies to the sum, and the amount paid on the referenced earlier document is
    ''' deducted.
    ''' </summary>
    <Fact>
    Public Sub CalculoCostes_LineasUsosReduccionYDeduccion()
        Dim p10 As New preciosreferencia With {.Precio = 10D}, p20 As New preciosreferencia With {.Precio = 20D}
        Dim t As New Trabajos
        ' Document 1 has paid 300. Document 2 points to it through idDocumentoRef1, and both
        ' belong to the same work, so the deduction can be found.
        Dim anterior As New Documentos With {.idDocumento = 1, .ImportePagado = 300D}
        Dim doc As New Documentos With {.idDocumento = 2, .idDocumentoRef1 = 1, .Trabajos = t}
        t.Documentos.Add(anterior)
        t.Documentos.Add(doc)
        Dim cc As New calculoscostesvisado With {.Documentos = doc}

        ' 100 m2 at 10, medium complexity (1.2), new work: 1200.
        Dim d1 = CalculoCostesVisado.AgregaTipoDocumentoUso(cc, 5, Nothing, 100, CalculoCostesVisado.GradoComplejidadEnum.Media, CalculoCostesVisado.GradoReformaEnum.Ninguno)
        ' The price is attached after the line is added and is only read when Calcula runs: 100 m2
        ' × 10 × 1.2 = 1200.
        d1.preciosreferencia = p10
        ' A line split in uses takes the uses' surfaces and prices: (10*10 + 5*20) * 0.6 (medium reform) = 120.
        Dim d2 = CalculoCostesVisado.AgregaTipoDocumentoUso(cc, 5, Nothing, 999, CalculoCostesVisado.GradoComplejidadEnum.Baja, CalculoCostesVisado.GradoReformaEnum.Medio)
        ' This price of 20 and the 999 m2 given above are not used, because the line's uses supply
        ' both the surfaces and the prices.
        d2.preciosreferencia = p20
        d2.usosdesglosedocumentos.Add(New usosdesglosedocumentos With {.Metros = 10D, .preciosreferencia = p10})
        d2.usosdesglosedocumentos.Add(New usosdesglosedocumentos With {.Metros = 5D, .preciosreferencia = p20})
        ' A 10% reduction on the sum of the lines: 1200 + 120 = 1320, and 1320 − 132 = 1188.
        ' Taking it only from the reform line would give 1308 instead.
        cc.DtoReduccionReforma = 10D

        CalculoCostesVisado.Calcula(cc)
        Assert.Equal(1200D, d1.CReal)
        Assert.Equal(120D, d2.CReal)
        Assert.Equal(1188D, cc.CosteBruto)
        ' The deduction is document 1's ImportePagado, reached through idDocumentoRef1.
        Assert.Equal(300D, cc.Deduccion)
        ' 1188 − 300 = 888.
        Assert.Equal(888D, cc.Coste)

        ' A copy carries the uses and the columns the breakdown grid shows, and costs the same.
        Dim otro As New calculoscostesvisado
        ' Set before copying, so the copy can be shown to carry it.
        d2.GradoReformado = 2
        CalculoCostesVisado.CopiaDesglose(d2, otro)
        CalculoCostesVisado.Calcula(otro)
        Assert.Equal(2, otro.desglosedocumentos.First.usosdesglosedocumentos.Count)
        Assert.Equal(2, otro.desglosedocumentos.First.GradoReformado)
        ' The copy has no document and no reduction, so nothing is deducted or reduced: its cost
        ' is only the line's 120.
        Assert.Equal(120D, otro.Coste)
    End Sub

    ''' <summary>
    ''' Builds the merged list of entries and exits with seen and owner flags for a set of
    ''' departments, the list of attached files, and the deduplicated tax ids of the applicants.
    ''' </summary>
    <Fact>
    Public Sub Tramites_RegistrosVistosYFicheros()
        Dim t As New tramites
        Dim re1 As New RegistroEntrada With {.idRegistroEntrada = 1, .NumeroRegistro = "2024-1", .FechaRegistro = #1/2/2024#, .Version = 1}
        ' Department 4 has seen entry 1 and department 5 has not, so the entry counts as seen by
        ' one of its two recipients.
        re1.DestinatariosRegEnt.Add(New DestinatariosRegEnt With {.idDepartamento = 4, .FechaVistoDepartamento = #1/3/2024#})
        re1.DestinatariosRegEnt.Add(New DestinatariosRegEnt With {.idDepartamento = 5})
        Dim re2 As New RegistroEntrada With {.idRegistroEntrada = 2, .NumeroRegistro = "2024-2", .FechaRegistro = #1/5/2024#, .Version = 2}
        re2.archivosadjuntosre.Add(New archivosadjuntosre With {.idArchivo = 20, .NombreArchivo = "a.pdf"})
        re2.archivosadjuntosre.Add(New archivosadjuntosre With {.idArchivo = 21, .NombreArchivo = "b.pdf"})
        t.RegistroEntrada.Add(re1)
        t.RegistroEntrada.Add(re2)
        t.RegistroSalida.Add(New RegistroSalida With {.idRegistroSalida = 9, .NumeroRegistro = "2024-9", .FechaRegistro = #1/4/2024#})

        ' Built for a user whose departments are {5}.
        Dim l = t.ConstruyeRegistrosESC(New List(Of Integer) From {5})
        ' Entries and exits are merged and sorted newest first by FechaRegistro. The date literals
        ' are month/day, so entry 2 (5 Jan), exit 9 (4 Jan) and entry 1 (2 Jan) give {2, 9, 1}.
        Assert.Equal({2, 9, 1}, l.Select(Function(x) x.idRegistro).ToArray())
        Dim r1 = l.Last
        ' One of the two recipients has a FechaVistoDepartamento, which gives "1 de 2".
        Assert.Equal("1 de 2", r1.VistoPor)
        ' Department 5 is among the recipients, so the entry belongs to the user.
        Assert.True(r1.PerteneceAlUsuario)
        ' Department 5's seen date is unset, so the entry is not seen for this user.
        Assert.False(r1.Visualizado)
        r1.Visualizado = True
        ' VisualizadoCambiado compares against the loaded value, so setting the flag back clears
        ' the change.
        Assert.True(r1.VisualizadoCambiado)
        r1.Visualizado = False
        Assert.False(r1.VisualizadoCambiado)
        ' Built for department 4, which has a seen date, the same entry reads as seen.
        Assert.True(t.ConstruyeRegistrosESC(New List(Of Integer) From {4}).Last.Visualizado)

        ' An old entry is one document (its own id); a newer one lists its attachments.
        Dim f = t.ConstruyeArchivosAdjuntosES()
        ' Entry 2 (Version 2) lists one row per attachment, with the file ids as ids.
        Assert.Equal({20, 21}, f.Where(Function(x) x.idRegistro = 2).Select(Function(x) x.id).ToArray())
        ' Entry 1 (Version 1, no attachments) gives a single row whose id is its own entry id.
        Assert.Equal(1, f.Single(Function(x) x.idRegistro = 1).id)
        ' The exit appears with the exit type constant.
        Assert.Equal(tramites.TipoSalida, f.Single(Function(x) x.id = 9).TipoES)

        ' Applicants without a tax id are each counted.
        re1.Entidades = New Entidades With {.CIF = " b123 "}
        re2.Entidades = New Entidades With {.CIF = ""}
        t.RegistroEntrada.Add(New RegistroEntrada With {.Entidades = New Entidades With {.CIF = "B123"}})
        t.RegistroEntrada.Add(New RegistroEntrada With {.Colegiados = New Colegiados With {.NIF = Nothing}})
        Dim cifs = notificaciones.CifsComunicantes(t)
        ' Four entries give three values. The duplicate "B123" collapses, while the empty CIF and
        ' the member's Nothing NIF each give their own "", so blanks are not deduplicated.
        Assert.Equal({"B123", "", ""}, cifs.ToArray())
    End Sub

    ''' <summary>
    ''' A lock may be taken when there is none or it is the user's own, whatever its age. Another
    ''' user's lock blocks until it is old enough; in these cases the limit lies between one hour
    ''' and one day.
    ''' </summary>
    <Fact>
    Public Sub Bloqueos_ElDeOtroUsuarioSoloCaducado()
        Dim ahora = #3/1/2024 10:00:00 AM#
        ' No current lock row allows the lock.
        Assert.True(Sesiones.PuedeBloquear(Nothing, 1, ahora))
        ' The user's own lock, even one just taken, allows it.
        Assert.True(Sesiones.PuedeBloquear(New Sesiones With {.idUsuario = 1, .FechaBloqueo = ahora}, 1, ahora))
        ' Another user's lock taken one hour earlier blocks.
        Assert.False(Sesiones.PuedeBloquear(New Sesiones With {.idUsuario = 2, .FechaBloqueo = ahora.AddHours(-1)}, 1, ahora))
        ' Another user's lock taken one day earlier counts as expired and allows the lock.
        Assert.True(Sesiones.PuedeBloquear(New Sesiones With {.idUsuario = 2, .FechaBloqueo = ahora.AddDays(-1)}, 1, ahora))
    End Sub

    ''' <summary>
    ''' A postal-vote request whose state is changed must be re-read with RefrescaExtensiones before
    ''' the participant's derived properties change.
    ''' </summary>
    <Fact>
    Public Sub SolicitudVoto_ValidacionManualYVotoPorCorreoCorrecto()
        ' ucEleccion: a request given a member by hand waits for manual validation (state 2, forced)...
        Dim s As New solicitudesvotosporcorreo With {.idSolicitud = 4, .Estado = 2}
        ' Forced digital verification with the request in state 2 reads as signed and pending, and
        ' is not yet a correct request.
        Dim p As New participanteselecciones With {.idSolicitudElectronica = 4, .solicitudesvotosporcorreo = s, .VerificacionDigitalForzada = True}
        Assert.Equal(EstadoSolicitudVotoENUM.SolicitudFirmadaPendiente, p.EstadoSolicitudVotoDigital)
        Assert.False(p.SolicitudVotoPorCorreoCorrecta)
        ' ...marked incorrect (10) it gets no postal vote, marked correct (3) it does.
        s.Estado = 10 : p.RefrescaExtensiones()
        ' State 10 after the refresh gives no correct request.
        Assert.False(p.SolicitudVotoPorCorreoCorrecta)
        ' State 3 after the refresh gives a correct request.
        s.Estado = 3 : p.RefrescaExtensiones()
        Assert.True(p.SolicitudVotoPorCorreoCorrecta)
        ' A request to vote in person counts as correct with no postal request at all.
        Assert.True(New participanteselecciones With {.SolicitudVotoPresencial = True}.SolicitudVotoPorCorreoCorrecta)
    End Sub

    ''' <summary>
    ''' The state follows idSolicitudElectronica, matched against the election's requests, even
    ''' while the navigation property is empty or points elsewhere.
    ''' </summary>
    <Fact>
    Public Sub SolicitudVoto_EstablecerCIF_LaSolicitudDeLaEleccionAntesDeGuardar()
        ' ucEleccion's "Establecer CIF" sets only idSolicitudElectronica; until the save the navigation
        ' holds nothing or the member's old request, so the request is read from the election's.
        Dim vieja As New solicitudesvotosporcorreo With {.idSolicitud = 3, .Estado = 10}
        ' The election holds both the old request (id 3, state 10) and the new one (id 4, state
        ' 2).
        Dim s As New solicitudesvotosporcorreo With {.idSolicitud = 4, .Estado = 2}
        Dim el As New elecciones
        el.solicitudesvotosporcorreo.Add(vieja) : el.solicitudesvotosporcorreo.Add(s)
        Dim p As New participanteselecciones With {.elecciones = el}
        ' With no id and no navigation there is no request.
        Assert.Equal(EstadoSolicitudVotoENUM.SinSolicitud, p.EstadoSolicitudVotoDigital)
        ' Setting only the id and refreshing finds request 4 among the election's requests, in
        ' state 2, so the participant is pending.
        p.idSolicitudElectronica = 4 : p.RefrescaExtensiones()
        Assert.Equal(EstadoSolicitudVotoENUM.SolicitudFirmadaPendiente, p.EstadoSolicitudVotoDigital)
        ' The navigation points at request 3 (state 10), but the state still follows id 4, so the
        ' id wins over the navigation.
        p.solicitudesvotosporcorreo = vieja : p.RefrescaExtensiones()
        Assert.Equal(EstadoSolicitudVotoENUM.SolicitudFirmadaPendiente, p.EstadoSolicitudVotoDigital)
        ' Marked correct before the save.
        s.Estado = 3 : p.RefrescaExtensiones()
        ' Changing request 4 to state 3 and refreshing makes the participant correct before
        ' anything is saved.
        Assert.True(p.SolicitudVotoPorCorreoCorrecta)
    End Sub

    ''' <summary>
    ''' CalculaEstado takes in-person, request id and request state. In-person comes first; states 1
    ''' and 3 give a correct request, 2 gives pending, and any other state, such as 10, is only a
    ''' digital request.
    ''' </summary>
    <Fact>
    Public Sub EstadoSolicitudVoto_PresencialSolicitudYValidacion()
        Assert.Equal(EstadoSolicitudVotoENUM.SinSolicitud, participanteselecciones.CalculaEstado(False, Nothing, Nothing))
        ' In-person wins even when a request exists in the validated state 3.
        Assert.Equal(EstadoSolicitudVotoENUM.SolicitadaVotoCorreoPresencial, participanteselecciones.CalculaEstado(True, 4, 3))
        ' 1 signed correctly in time, 3 validated by hand, 2 waiting; a rejected one (10) is no correct request.
        Assert.Equal(EstadoSolicitudVotoENUM.SolicitudFirmadaCorrecta, participanteselecciones.CalculaEstado(False, 4, 1))
        Assert.Equal(EstadoSolicitudVotoENUM.SolicitudFirmadaCorrecta, participanteselecciones.CalculaEstado(False, 4, 3))
        Assert.Equal(EstadoSolicitudVotoENUM.SolicitudFirmadaPendiente, participanteselecciones.CalculaEstado(False, 4, 2))
        ' State 10 still counts as a request, but not as a correct one.
        Assert.Equal(EstadoSolicitudVotoENUM.SolicitadaVotoDigital, participanteselecciones.CalculaEstado(False, 4, 10))
    End Sub

    ''' <summary>
    ''' A new mail takes its account id and sender from the account and stores its state as the
    ''' enum's integer. It needs an account and at least one non-blank recipient among To, CC and
    ''' BCC.
    ''' </summary>
    <Fact>
    Public Sub Correos_RemitenteDeLaCuentaYDestinatarioObligatorio()
        Dim cuenta As New cuentascorreo With {.idCuenta = 3, .CuentaCorreo = "registro@colegio.example"}
        ' The arguments are account, To, subject, body, three more address strings and the state;
        ' the sixth is BCC, as the next check shows.
        Dim c = Correos.Nuevo(cuenta, "a@b.example", "Asunto", "Cuerpo", "", "", "", Correos.EstadoCorreoEnum.Pendiente)
        Assert.Equal(3, c.idcuenta)
        Assert.Equal("registro@colegio.example", c.Remitente)
        Assert.Equal(CInt(Correos.EstadoCorreoEnum.Pendiente), c.Estado)
        ' An empty To is accepted when a BCC address is given.
        Assert.Equal("x@y.example", Correos.Nuevo(cuenta, "", "A", "C", "", "x@y.example", "", Correos.EstadoCorreoEnum.Pendiente).DestinatarioCCO)
        ' A whitespace-only To with Nothing for CC and BCC is rejected with ArgumentException, so
        ' blank addresses do not count as recipients.
        Assert.Throws(Of ArgumentException)(Function() Correos.Nuevo(cuenta, " ", "A", "C", Nothing, Nothing, "", Correos.EstadoCorreoEnum.Pendiente))
        ' A missing account throws ArgumentNullException.
        Assert.Throws(Of ArgumentNullException)(Function() Correos.Nuevo(Nothing, "a@b.example", "A", "C", "", "", "", Correos.EstadoCorreoEnum.Pendiente))
    End Sub

    ''' <summary>
    ''' The public-field flags convert to and from the list of enum numbers. ObtieneDomicilio picks
    ''' the address slot whose type code matches, or else gives Nothing or the main address.
    ''' </summary>
    <Fact>
    Public Sub Colegiados_CamposPublicosYDomicilios()
        Dim c As New Colegiados With {.CamposPublicosTMP = New List(Of Integer) From {CInt(Estados.CamposPublicosEnum.Domicilio), CInt(Estados.CamposPublicosEnum.Email)}}
        ' Sets each flag from the numbers in CamposPublicosTMP; flags whose numbers are absent
        ' stay False.
        c.EstableceCamposPublicos()
        Assert.True(c.Domicilio_Público AndAlso c.Email_Público)
        Assert.False(c.Telefono1_Público OrElse c.TelefonoMovil_Publico)
        c.Email_Público = False
        ' Rebuilds the list from the flags, so clearing Email leaves only Domicilio.
        c.EstableceCamposPublicosTMP()
        Assert.Equal({CInt(Estados.CamposPublicosEnum.Domicilio)}, c.CamposPublicosTMP.ToArray())

        ' A Shared dictionary maps type ids to codes; once set here it stays set for the rest of
        ' the process.
        Colegiados.CodigosEnumeraciones = New Dictionary(Of Integer, String) From {{1, "TDCO.ESTCOR"}, {2, "TDCO.PARTIC"}, {9, "TVIA.CL"}}
        ' Slot 1 has the type "TDCO.PARTIC", so a request for "ESTCOR" must skip it.
        c.idTipoDireccion1 = 2 : c.Domicilio1 = "Casa"
        c.idTipoDireccion3 = 1 : c.Domicilio3 = "Estudio" : c.idTipoDomicilio3 = 9 : c.CodigoPostal3 = "41001"
        c.Domicilio = "Principal"
        ' "ESTCOR" matches the code "TDCO.ESTCOR" of slot 3, so that slot is returned.
        Dim d = c.ObtieneDomicilio("ESTCOR", False)
        Assert.Equal("Estudio", d.Domicilio)
        ' The street type comes from id 9's code "TVIA.CL" as "CL".
        Assert.Equal("CL", d.TipoDomicilio)
        Assert.Equal("41001", d.CodigoPostal)
        ' Without an address of that type: Nothing when asked for (the CSCAE exports test it), else
        ' the main address with the main phone.
        Assert.Null(c.ObtieneDomicilio("OTRO", True))
        c.Telefono1 = "954000000" : c.Telefono11 = "600000000"
        ' With False the fallback is the main address and the main phone.
        Dim p = c.ObtieneDomicilio("OTRO", False)
        Assert.Equal("Principal", p.Domicilio)
        Assert.Equal("954000000", p.Telefono1)
    End Sub

    ''' <summary>
    ''' RellenaCamposTemporales fills NIF_TMP and RazonSocial_TMP from the member when the partner
    ''' has idColegiado, and otherwise from the entity.
    ''' </summary>
    <Fact>
    Public Sub Asociados_NIFDelColegiadoODeLaEntidad()
        ' ucSociedad's check of partners both members and other partners reads these.
        Dim l = {New Asociados With {.idColegiado = 1, .Colegiados = New Colegiados With {.NIF = "12345678Z", .RazonSocial = "Ana Pérez"}},
                 New Asociados With {.Entidades = New Entidades With {.CIF = "B12345674", .RazonSocial = "Obras SL"}}}
        Asociados.RellenaCamposTemporales(l)
        Assert.Equal({"12345678Z", "B12345674"}, l.Select(Function(a) a.NIF_TMP))
        Assert.Equal({"Ana Pérez", "Obras SL"}, l.Select(Function(a) a.RazonSocial_TMP))
    End Sub

    ''' <summary>
    ''' Tuples hold (NIF, name, date, amount, postal code). NIFs are trimmed and upper-cased before
    ''' grouping, and only groups above 3005.06 are declared; amounts are split into quarters by
    ''' date.
    ''' </summary>
    <Fact>
    Public Sub Modelo347_UmbralYTrimestres()
        Dim f = {Tuple.Create("b1", "Uno", #2/1/2024#, 2000D, ""), Tuple.Create("B1 ", "Uno", #8/1/2024#, 1500D, "41001"),
                 Tuple.Create("B2", "Dos", #3/1/2024#, 3005.06D, "41001"), Tuple.Create("", "Sin NIF", #3/1/2024#, 9000D, "41001")}
        ' "b1" and "B1 " merge into "B1" for 2000 + 1500 = 3500. "B2" at exactly 3005.06 is not
        ' declared, and the empty NIF is dropped despite its 9000.
        Dim l = Modelo347.Agrupa("B", f)
        Dim d = Assert.Single(l)
        Assert.Equal("B1", d.NIF)
        Assert.Equal(3500D, d.Importe)
        ' February goes to the first quarter and August to the third.
        Assert.Equal({2000D, 0D, 1500D, 0D}, d.Trimestres)
        ' The province is the postal code's first two digits, taken from the group's non-empty
        ' code because the first tuple's code is empty.
        Assert.Equal("41", d.Provincia)
        ' A Nothing postal code gives "99".
        Assert.Equal("99", Modelo347.Agrupa("A", {Tuple.Create("B3", "Tres", #3/1/2024#, 4000D, CStr(Nothing))}).Single.Provincia)
    End Sub

    ''' <summary>
    ''' Only real sales inside the period are counted: pro-forma series and invoices outside the
    ''' range are left out.
    ''' </summary>
    <Fact>
    Public Sub Modelo347_LasPrefacturasNoSonVentas()
        Dim serie As New seriesfacturas, prefacturas As New seriesfacturas With {.EsPrefactura = True}
        Dim f = {New facturasemitidas With {.NIF = "B1", .RazonSocial = "Uno", .FechaFactura = #2/1/2024#, .TotalFactura = 2000D, .seriesfacturas = serie},
                 New facturasemitidas With {.NIF = "B1", .RazonSocial = "Uno", .FechaFactura = #5/1/2024#, .TotalFactura = 2000D, .seriesfacturas = prefacturas},
                 New facturasemitidas With {.NIF = "B1", .RazonSocial = "Uno", .FechaFactura = #1/1/2025#, .TotalFactura = 2000D, .seriesfacturas = serie}}
        ' The 2025-01-01 invoice equals the end bound and is excluded, so the end is exclusive.
        ' The May invoice is in a pro-forma series and is excluded as well.
        Dim v = Modelo347.VentasDelPeriodo(f.AsQueryable(), #1/1/2024#, #1/1/2025#)
        Assert.Equal({2000D}, v.Select(Function(x) x.Item4))
        ' Over the threshold only with the pro-forma: not declared.
        Assert.Empty(Modelo347.Agrupa("B", v))
    End Sub

    ''' <summary>
    ''' Builds 500-character records: one header for the declarant and one per declared party.
    ''' Amounts are written as a sign character and 15 digits in cents.
    ''' </summary>
    <Fact>
    Public Sub Modelo347_RegistrosDeclaranteYDeclarados()
        Dim d As New Modelo347.Declarado With {.NIF = "1234567L", .Nombre = "Construcciones Peña Gómez, S.L.", .Clave = "A", .Importe = 4000.5D,
                                               .Trimestres = {1000D, 0D, 3000.5D, 0D}, .Provincia = "41"}
        Dim v As New Modelo347.Declarado With {.NIF = "B41000000", .Nombre = "Cliente", .Clave = "B", .Importe = -3500D, .Trimestres = {-3500D, 0D, 0D, 0D}, .Provincia = "28"}
        Dim r = Modelo347.Registros(2024, "Q4100000A", "Colegio Oficial", {d, v})
        ' One header plus the two declared parties gives 3 records.
        Assert.Equal(3, r.Count)
        Assert.All(r, Sub(x) Assert.Equal(500, x.Length))
        ' Positions are 1-based in the layout: Mid(x, from, length).
        Dim t1 = r(0)
        ' Record type "1", model "347", year and the declarant's NIF.
        Assert.Equal("13472024Q4100000A", Mid(t1, 1, 17))
        ' The name is upper-cased and padded to 40.
        Assert.Equal("COLEGIO OFICIAL", Mid(t1, 18, 40).TrimEnd())
        Assert.Equal("T", Mid(t1, 58, 1))
        ' "347" + year + a six-digit sequence.
        Assert.Equal("3472024000001", Mid(t1, 108, 13))
        ' Nine-digit count of declared parties.
        Assert.Equal("000000002", Mid(t1, 136, 9))
        ' The header total adds both parties: 4000.50 − 3500 = 500.50, written as a space sign and
        ' 50050 in 15 digits.
        Assert.Equal(" 000000000050050", Mid(t1, 145, 16))
        Dim t2 = r(1)
        ' Record type "2", then the declared NIF left-padded to nine with zeros, so "1234567L"
        ' becomes "01234567L".
        Assert.Equal("23472024Q4100000A01234567L", Mid(t2, 1, 26))
        ' Accents are removed ("GÓMEZ" becomes "GOMEZ") while Ñ is kept.
        Assert.Equal("CONSTRUCCIONES PEÑA GOMEZ, S.L.", Mid(t2, 36, 40).TrimEnd())
        ' "D" followed by the two-digit province.
        Assert.Equal("D41", Mid(t2, 76, 3))
        Assert.Equal("A", Mid(t2, 82, 1))
        Assert.Equal(" 000000000400050", Mid(t2, 83, 16))
        ' The quarters start at 136, 168 and 200, each 32 characters apart, and carry the same
        ' sign and digit form as the amount: 1000.00, 0 and 3000.50.
        Assert.Equal(" 000000000100000", Mid(t2, 136, 16))
        Assert.Equal(" 000000000000000", Mid(t2, 168, 16))
        Assert.Equal(" 000000000300050", Mid(t2, 200, 16))
        ' Everything from 300 to the end is blank.
        Assert.Equal("", Mid(t2, 300, 201).Trim())
        ' A negative amount carries N in its sign position.
        Assert.Equal("N000000000350000", Mid(r(2), 83, 16))
        Assert.Equal("B", Mid(r(2), 82, 1))
    End Sub

    ''' <summary>
    ''' Ticking a row links it to the reconciliation shown. Unticking unlinks it only when it was
    ''' linked to that one, and without a current reconciliation ticking links nothing.
    ''' </summary>
    <Fact>
    Public Sub ConciliacionBancaria_MarcarLaPoneEnLaConciliacionDelMes()
        ' ucConciliacionBancaria points the rows it shows at the reconciliation and lets the user tick them.
        Dim cb As New conciliacionesbancarias With {.idConciliacion = 5, .Año = 2024, .Mes = 2}
        ' Month 2 of 2024 runs from the 1st to the 29th, since it is a leap year.
        Assert.Equal(#2/1/2024#, cb.FechaInicio)
        Assert.Equal(#2/29/2024#, cb.FechaFin)
        Dim ap As New apuntes With {.ConciliacionActual_TMP = cb}
        Dim mv As New movimientosbancarios With {.ConciliacionActual_TMP = cb}
        ap.Conciliado = True : mv.Conciliado = True
        Assert.Same(cb, ap.conciliacionesbancarias)
        Assert.Same(cb, mv.conciliacionesbancarias)
        ' Unticking clears both the navigation and idConciliacion.
        ap.Conciliado = False
        Assert.Null(ap.conciliacionesbancarias)
        Assert.Null(ap.idConciliacion)
        ' A row of another reconciliation keeps it when unticked here; loaded rows (no current one) are left as they are.
        Dim otra As New conciliacionesbancarias
        Dim ap2 As New apuntes With {.conciliacionesbancarias = otra, .idConciliacion = 3, .ConciliacionActual_TMP = cb}
        ap2.Conciliado = False
        ' Linked to another reconciliation, the row keeps that link when unticked here.
        Assert.Same(otra, ap2.conciliacionesbancarias)
        Dim ap3 As New apuntes With {.Conciliado = True}
        ' With no current reconciliation, ticking leaves the row unlinked.
        Assert.Null(ap3.conciliacionesbancarias)
    End Sub

    ''' <summary>
    ''' Lists documents with an optional pending-only filter, a date range turned on by a flag, and
    ''' state lists that may hold entity rows or DescripcionValor items.
    ''' </summary>
    <Fact>
    Public Sub ListadoDocumentos_PendientesFechasYEstados()
        Dim t As New Trabajos With {.NumeroExpediente = "E-1", .idColegiado = 7}
        Dim ec As New estadoscolegio With {.idEstadoColegio = 4, .Descripcion = "Favorable"}
        ' idEstadoActual is set to each document's id so the state filter below can tell them
        ' apart; all four share the colegio state 4.
        Dim doc = Function(id As Integer, fecha As Date, estado As Integer) New Documentos With {.idDocumento = id, .FechaEntrada = fecha, .idEstado = estado,
                                                                                                   .idEstadoActual = id, .Trabajos = t, .estadoscolegio = ec}
        Dim registrado = CInt(Documentos.eEstados.REGISTRADO), entrada = CInt(Documentos.eEstados.ENTRADA)
        Dim l = {doc(1, #3/1/2024#, entrada), doc(2, #3/2/2024#, registrado), doc(3, #1/1/2020#, entrada), doc(4, #3/5/2024#, entrada)}
        Dim ids = Function(r As List(Of DocumentosExtendidos)) r.Select(Function(x) x.idDocumento).ToArray()
        ' ucDocumentos: "solo pendientes" (Incluirtodos False) keeps those not registered; the dates apply either way.
        Assert.Equal({1}, ids(DocumentosExtendidos.ObtieneDocumentosExtendidos(l.AsQueryable(), Nothing, False, #3/1/2024#, #3/4/2024#, True, Nothing, Nothing, Nothing, Nothing, False)))
        ' Including all brings in 2, listed before 1 because its date is later.
        Assert.Equal({2, 1}, ids(DocumentosExtendidos.ObtieneDocumentosExtendidos(l.AsQueryable(), Nothing, True, #3/1/2024#, #3/4/2024#, True, Nothing, Nothing, Nothing, Nothing, False)))
        ' The state combos without ValueMember hand over their items: estadoscolegio rows, DescripcionValor items.
        Dim porEstados = DocumentosExtendidos.ObtieneDocumentosExtendidos(l.AsQueryable(), Nothing, True, Nothing, Nothing, False, Nothing,
            New List(Of Object) From {New estadoscolegio With {.idEstadoColegio = 3}, New estadoscolegio With {.idEstadoColegio = 4}},
            New List(Of Object) From {New tsl5.DescripcionValor With {.Valor = entrada}}, Nothing, False)
        ' With the range off, only 3 and 4 have an idEstadoActual among 3 and 4 and an idEstado of
        ' ENTRADA.
        Assert.Equal({3, 4}, ids(porEstados))
        ' A plain integer passes through as the state id.
        Assert.Equal(6, DocumentosExtendidos.IdEstadoFiltro(6))
    End Sub

    ''' <summary>
    ''' Works are pending while one of their documents is not registered; with include-all, every
    ''' work is listed, the newer first.
    ''' </summary>
    <Fact>
    Public Sub ListadoTrabajos_SoloPendientesSalvoIncluirTodos()
        Dim col As New Colegiados With {.Apellidos = "Pérez", .Nombre = "Ana"}
        Dim pendiente As New Trabajos With {.idTrabajo = 1, .FechaCreacion = #3/1/2024#, .Colegiados = col}
        pendiente.Documentos.Add(New Documentos With {.idEstado = CInt(Documentos.eEstados.ENTRADA)})
        Dim hecho As New Trabajos With {.idTrabajo = 2, .FechaCreacion = #3/2/2024#, .Colegiados = col}
        hecho.Documentos.Add(New Documentos With {.idEstado = CInt(Documentos.eEstados.REGISTRADO)})
        Dim l = {pendiente, hecho}.AsQueryable()
        ' ucTrabajos passes "include all" fourth.
        Assert.Equal({1}, TrabajosExtendidos.ObtieneTrabajosExtendidos(l, Nothing, Nothing, False, Nothing, Nothing).Select(Function(x) x.idTrabajo))
        Assert.Equal({2, 1}, TrabajosExtendidos.ObtieneTrabajosExtendidos(l, Nothing, Nothing, True, Nothing, Nothing).Select(Function(x) x.idTrabajo))
    End Sub

    <Fact>
    Public Sub TrabajosLOD_TodosSonLosDeCualquierEstado()
        Dim l = {New Trabajos With {.idTrabajo = 1, .NumeroExpediente = "A", .EstadoLOD = 1}, New Trabajos With {.idTrabajo = 2, .NumeroExpediente = "B", .EstadoLOD = 2},
                 New Trabajos With {.idTrabajo = 3, .NumeroExpediente = "C"}}.AsQueryable()
        ' Filtering by state 2 keeps only work 2.
        Assert.Equal({2}, TrabajosLOD.ObtieneTrabajosLOD(l, 2).Select(Function(x) x.idTrabajo))
        ' 99 is the "TODOS" entry of ucConfirmacionLibrosOrdenesDigitales.
        Assert.Equal({1, 2}, TrabajosLOD.ObtieneTrabajosLOD(l, 99).Select(Function(x) x.idTrabajo))
    End Sub

    ''' <summary>
    ''' Setting TramitadoConGUMA stamps the document's date only when it has none.
    ''' </summary>
    <Fact>
    Public Sub TramitacionGUMA_MarcarTramitadoFechaElDocumento()
        ' ucTrabajo and ucTrabajoTramitacionGUMA mark the row when the accreditation is attached; the save stores the document.
        Dim d As New Documentos
        Dim fila As New DocumentoTramitacionGUMA With {.Documento = d}
        Assert.False(fila.TramitadoConGUMA)
        fila.TramitadoConGUMA = True
        ' No date before, so one is set.
        Assert.True(d.FechaTramitacionGUMA.HasValue)
        Dim fecha = #1/2/2024#
        d.FechaTramitacionGUMA = fecha
        fila.TramitadoConGUMA = True
        ' An existing date is kept when the row is marked again.
        Assert.Equal(fecha, d.FechaTramitacionGUMA.Value)
    End Sub

    ''' <summary>
    ''' The bank balance is worked out from the book balance and the unticked rows on each side.
    ''' </summary>
    <Fact>
    Public Sub ConciliacionBancaria_SaldoDelBanco()
        Dim ap = {New apuntes With {.Debe = 1000D, .Conciliado = True}, New apuntes With {.Haber = 200D, .Conciliado = False}}
        Dim mv = {New movimientosbancarios With {.Importe = -15D}, New movimientosbancarios With {.Importe = 50D, .Conciliado = True}}
        Dim inf As New InformeConciliacionBancaria("5720000001", #3/31/2024#, ap, mv)
        ' The book balance counts every line, ticked or not: 1000 − 200 = 800.
        Assert.Equal(800D, inf.SaldoContable)
        ' Only the unticked 200 credit is pending, as −200.
        Assert.Equal(-200D, inf.TotalApuntesPendientes)
        Assert.Equal(-15D, inf.TotalMovimientosPendientes)
        ' 800 − (−200) + (−15) = 985.
        Assert.Equal(985D, inf.SaldoBanco)
        Assert.Single(inf.MovimientosPendientes)
    End Sub

    ''' <summary>
    ''' Names are compared without case, accents, repeated spaces, full stops or hyphens, and the
    ''' best match is returned.
    ''' </summary>
    <Fact>
    Public Sub Municipios_ElDeNombreMasCoincidente()
        Dim m = {New Municipios With {.CodigoMunicipio = "41091", .Nombre = "Sevilla"}, New Municipios With {.CodigoMunicipio = "41038", .Nombre = "Dos Hermanas"},
                 New Municipios With {.CodigoMunicipio = "41004", .Nombre = "Alcalá de Guadaíra"}}
        Assert.Equal("41004", COASVDEntities.MunicipioMasCoincidente("alcala de guadaira", m).CodigoMunicipio)
        Assert.Equal("41038", COASVDEntities.MunicipioMasCoincidente("Dos  Hermanas.", m).CodigoMunicipio)
        Assert.Equal("41004", COASVDEntities.MunicipioMasCoincidente(" Alcalá  de-Guadaíra ", m).CodigoMunicipio)
    End Sub

    ''' <summary>
    ''' Each pair holds a year and the date its prices start. The year in force is the latest whose
    ''' start is on or before the date, or the date's own year when there are none.
    ''' </summary>
    <Fact>
    Public Sub PreciosReferencia_AñoEnVigor()
        Dim años = {New KeyValuePair(Of Integer, Date?)(2023, #1/1/2023#), New KeyValuePair(Of Integer, Date?)(2024, #3/1/2024#)}
        ' 1 February 2024 is before the 2024 start, so 2023 applies.
        Assert.Equal(2023, preciosreferencia.AñoEnVigor(años, #2/1/2024#))
        ' On the start day itself 2024 applies, so the start is inclusive.
        Assert.Equal(2024, preciosreferencia.AñoEnVigor(años, #3/1/2024#))
        ' An empty list gives the date's own year.
        Assert.Equal(2020, preciosreferencia.AñoEnVigor({}, #6/1/2020#))
    End Sub

    ''' <summary>
    ''' Values under the prefix are trimmed, the port is parsed and "si" turns SSL on; with no
    ''' values for the prefix an exception is thrown.
    ''' </summary>
    <Fact>
    Public Sub ServidorFTP_DesdeLosValoresDeConfiguracion()
        Dim s = Utilidades.ServidorFTPDesdeValores("FTP", New Dictionary(Of String, String) From {{"SERVIDOR", " ftp.local "}, {"PUERTO", "2121"}, {"USUARIO", "u"}, {"SSL", "si"}})
        Assert.Equal("ftp.local", s.Servidor)
        Assert.Equal(2121, s.Puerto)
        Assert.True(s.SSL)
        ' xUnit's Assert.Throws matches the exact type, so the thrown exception must be Exception
        ' itself.
        Assert.Throws(Of Exception)(Function() Utilidades.ServidorFTPDesdeValores("FTPREGES", New Dictionary(Of String, String)))
    End Sub

    ''' <summary>
    ''' NumeroExpedienteTmp shows the work's number until something is assigned. After that the
    ''' assigned value, even an empty one, stays in place through RefrescaCamposSoloLectura.
    ''' </summary>
    <Fact>
    Public Sub Aviso_NumeroExpedienteDelTrabajoHastaQueSeEscribeOtro()
        ' A stored notice shows its work's number, so saving it keeps the work.
        Dim a As New avisos With {.Trabajos = New Trabajos With {.NumeroExpediente = "2024/001"}}
        Assert.Equal("2024/001", a.NumeroExpedienteTmp)
        ' A number chosen or cleared stays, refresh included.
        a.NumeroExpedienteTmp = "2024/002"
        a.RefrescaCamposSoloLectura()
        Assert.Equal("2024/002", a.NumeroExpedienteTmp)
        a.NumeroExpedienteTmp = ""
        ' An empty value stays empty instead of falling back to the work's number.
        Assert.Equal("", a.NumeroExpedienteTmp)
    End Sub

    ''' <summary>
    ''' Fixes the enum numbers that the screens compare. Three procedure types share the value 2, so
    ''' a number alone cannot tell them apart.
    ''' </summary>
    <Fact>
    Public Sub Enumerados_LosNumerosQueUsanLasPantallas()
        ' ucColegiado's grids list types 0, 1 and 2; a new sign-up list is of legal aid.
        Assert.Equal({0, 1, 2}, {CInt(inscripcionesperitosyforenses.TipoPeritoEnum.justicia_gratuita),
                     CInt(inscripcionesperitosyforenses.TipoPeritoEnum.peritos_dentro_provincia), CInt(inscripcionesperitosyforenses.TipoPeritoEnum.peritos_fuera_provincia)})
        ' An entry of Tipo 2 opens ucTramiteCA on saving and from its procedure buttons.
        Assert.Equal(2, CInt(tramites.TipoTramiteEnum.RepresentacionMixta))
        ' ConsultaArchivo also has the value 2, the same as RepresentacionMixta.
        Assert.Equal(2, CInt(tramites.TipoTramiteEnum.ConsultaArchivo))
        ' ucTramiteCA's procedures (ConsultaArchivo or the entry's type) reopen there from ucTramites.
        Assert.Equal(2, CInt(tramites.TipoTramiteEnum.Cambio_Accesos))
    End Sub

End Class
