' Working replacement of bdCOASVD's context: one ObjectSet per entity set used in VelreRex (generated list).
Namespace bdCOASVD
    Partial Public Class COASVDEntities
        Public ReadOnly Property acciones As ObjectSet(Of acciones)
            Get
                Return Conjunto(Of acciones)()
            End Get
        End Property
        Public ReadOnly Property actualizacioneshp As ObjectSet(Of actualizacioneshp)
            Get
                Return Conjunto(Of actualizacioneshp)()
            End Get
        End Property
        Public ReadOnly Property Agrupaciones As ObjectSet(Of Agrupaciones)
            Get
                Return Conjunto(Of Agrupaciones)()
            End Get
        End Property
        Public ReadOnly Property apuntes As ObjectSet(Of apuntes)
            Get
                Return Conjunto(Of apuntes)()
            End Get
        End Property
        Public ReadOnly Property apuntesmodelo As ObjectSet(Of apuntesmodelo)
            Get
                Return Conjunto(Of apuntesmodelo)()
            End Get
        End Property
        Public ReadOnly Property archivosadjuntosci As ObjectSet(Of archivosadjuntosci)
            Get
                Return Conjunto(Of archivosadjuntosci)()
            End Get
        End Property
        Public ReadOnly Property archivosadjuntosre As ObjectSet(Of archivosadjuntosre)
            Get
                Return Conjunto(Of archivosadjuntosre)()
            End Get
        End Property
        Public ReadOnly Property ArqInter As ObjectSet(Of ArqInter)
            Get
                Return Conjunto(Of ArqInter)()
            End Get
        End Property
        Public ReadOnly Property asambleas As ObjectSet(Of asambleas)
            Get
                Return Conjunto(Of asambleas)()
            End Get
        End Property
        Public ReadOnly Property asientos As ObjectSet(Of asientos)
            Get
                Return Conjunto(Of asientos)()
            End Get
        End Property
        Public ReadOnly Property asientosmodelos As ObjectSet(Of asientosmodelos)
            Get
                Return Conjunto(Of asientosmodelos)()
            End Get
        End Property
        Public ReadOnly Property autorizacionesgrupos As ObjectSet(Of autorizacionesgrupos)
            Get
                Return Conjunto(Of autorizacionesgrupos)()
            End Get
        End Property
        Public ReadOnly Property autorizacionesusuarios As ObjectSet(Of autorizacionesusuarios)
            Get
                Return Conjunto(Of autorizacionesusuarios)()
            End Get
        End Property
        Public ReadOnly Property avisos As ObjectSet(Of avisos)
            Get
                Return Conjunto(Of avisos)()
            End Get
        End Property
        Public ReadOnly Property cajas As ObjectSet(Of cajas)
            Get
                Return Conjunto(Of cajas)()
            End Get
        End Property
        Public ReadOnly Property CertificadosPublicos As ObjectSet(Of CertificadosPublicos)
            Get
                Return Conjunto(Of CertificadosPublicos)()
            End Get
        End Property
        Public ReadOnly Property citasprevias As ObjectSet(Of citasprevias)
            Get
                Return Conjunto(Of citasprevias)()
            End Get
        End Property
        Public ReadOnly Property clavescaja As ObjectSet(Of clavescaja)
            Get
                Return Conjunto(Of clavescaja)()
            End Get
        End Property
        Public ReadOnly Property CodigosPostales As ObjectSet(Of CodigosPostales)
            Get
                Return Conjunto(Of CodigosPostales)()
            End Get
        End Property
        Public ReadOnly Property Colegiados As ObjectSet(Of Colegiados)
            Get
                Return Conjunto(Of Colegiados)()
            End Get
        End Property
        Public ReadOnly Property compulsas As ObjectSet(Of compulsas)
            Get
                Return Conjunto(Of compulsas)()
            End Get
        End Property
        Public ReadOnly Property comunicacionesinternas As ObjectSet(Of comunicacionesinternas)
            Get
                Return Conjunto(Of comunicacionesinternas)()
            End Get
        End Property
        Public ReadOnly Property conceptosapuntes As ObjectSet(Of conceptosapuntes)
            Get
                Return Conjunto(Of conceptosapuntes)()
            End Get
        End Property
        Public ReadOnly Property conceptosfacturas As ObjectSet(Of conceptosfacturas)
            Get
                Return Conjunto(Of conceptosfacturas)()
            End Get
        End Property
        Public ReadOnly Property conciliacionesbancarias As ObjectSet(Of conciliacionesbancarias)
            Get
                Return Conjunto(Of conciliacionesbancarias)()
            End Get
        End Property
        Public ReadOnly Property Consultas As ObjectSet(Of Consultas)
            Get
                Return Conjunto(Of Consultas)()
            End Get
        End Property
        Public ReadOnly Property consultasaarchivo As ObjectSet(Of consultasaarchivo)
            Get
                Return Conjunto(Of consultasaarchivo)()
            End Get
        End Property
        Public ReadOnly Property consultasweb As ObjectSet(Of consultasweb)
            Get
                Return Conjunto(Of consultasweb)()
            End Get
        End Property
        Public ReadOnly Property Correos As ObjectSet(Of Correos)
            Get
                Return Conjunto(Of Correos)()
            End Get
        End Property
        Public ReadOnly Property CRL As ObjectSet(Of CRL)
            Get
                Return Conjunto(Of CRL)()
            End Get
        End Property
        Public ReadOnly Property cuentas As ObjectSet(Of cuentas)
            Get
                Return Conjunto(Of cuentas)()
            End Get
        End Property
        Public ReadOnly Property cuentascorreo As ObjectSet(Of cuentascorreo)
            Get
                Return Conjunto(Of cuentascorreo)()
            End Get
        End Property
        Public ReadOnly Property datospartidosjudiciales As ObjectSet(Of datospartidosjudiciales)
            Get
                Return Conjunto(Of datospartidosjudiciales)()
            End Get
        End Property
        Public ReadOnly Property datosperitos As ObjectSet(Of datosperitos)
            Get
                Return Conjunto(Of datosperitos)()
            End Get
        End Property
        Public ReadOnly Property delegacionesvotos As ObjectSet(Of delegacionesvotos)
            Get
                Return Conjunto(Of delegacionesvotos)()
            End Get
        End Property
        Public ReadOnly Property Departamentos As ObjectSet(Of Departamentos)
            Get
                Return Conjunto(Of Departamentos)()
            End Get
        End Property
        Public ReadOnly Property desglosedocumentos As ObjectSet(Of desglosedocumentos)
            Get
                Return Conjunto(Of desglosedocumentos)()
            End Get
        End Property
        Public ReadOnly Property destinatarioscomunicacioninterna As ObjectSet(Of destinatarioscomunicacioninterna)
            Get
                Return Conjunto(Of destinatarioscomunicacioninterna)()
            End Get
        End Property
        Public ReadOnly Property DestinatariosRegEnt As ObjectSet(Of DestinatariosRegEnt)
            Get
                Return Conjunto(Of DestinatariosRegEnt)()
            End Get
        End Property
        Public ReadOnly Property Documentos As ObjectSet(Of Documentos)
            Get
                Return Conjunto(Of Documentos)()
            End Get
        End Property
        Public ReadOnly Property documentosconsultas As ObjectSet(Of documentosconsultas)
            Get
                Return Conjunto(Of documentosconsultas)()
            End Get
        End Property
        Public ReadOnly Property ejercicioscontables As ObjectSet(Of ejercicioscontables)
            Get
                Return Conjunto(Of ejercicioscontables)()
            End Get
        End Property
        Public ReadOnly Property elecciones As ObjectSet(Of elecciones)
            Get
                Return Conjunto(Of elecciones)()
            End Get
        End Property
        Public ReadOnly Property Entidades As ObjectSet(Of Entidades)
            Get
                Return Conjunto(Of Entidades)()
            End Get
        End Property
        Public ReadOnly Property Enumeraciones As ObjectSet(Of Enumeraciones)
            Get
                Return Conjunto(Of Enumeraciones)()
            End Get
        End Property
        Public ReadOnly Property estadoscolegio As ObjectSet(Of estadoscolegio)
            Get
                Return Conjunto(Of estadoscolegio)()
            End Get
        End Property
        Public ReadOnly Property estadostramites As ObjectSet(Of estadostramites)
            Get
                Return Conjunto(Of estadostramites)()
            End Get
        End Property
        Public ReadOnly Property excepcioneshorariosdepartamentos As ObjectSet(Of excepcioneshorariosdepartamentos)
            Get
                Return Conjunto(Of excepcioneshorariosdepartamentos)()
            End Get
        End Property
        Public ReadOnly Property expedientescolegiados As ObjectSet(Of expedientescolegiados)
            Get
                Return Conjunto(Of expedientescolegiados)()
            End Get
        End Property
        Public ReadOnly Property extractosbancarios As ObjectSet(Of extractosbancarios)
            Get
                Return Conjunto(Of extractosbancarios)()
            End Get
        End Property
        Public ReadOnly Property facturasemitidas As ObjectSet(Of facturasemitidas)
            Get
                Return Conjunto(Of facturasemitidas)()
            End Get
        End Property
        Public ReadOnly Property FacturasRecibidas As ObjectSet(Of FacturasRecibidas)
            Get
                Return Conjunto(Of FacturasRecibidas)()
            End Get
        End Property
        Public ReadOnly Property Fases As ObjectSet(Of Fases)
            Get
                Return Conjunto(Of Fases)()
            End Get
        End Property
        Public ReadOnly Property fasescostesvisado As ObjectSet(Of fasescostesvisado)
            Get
                Return Conjunto(Of fasescostesvisado)()
            End Get
        End Property
        Public ReadOnly Property Ficheros As ObjectSet(Of Ficheros)
            Get
                Return Conjunto(Of Ficheros)()
            End Get
        End Property
        Public ReadOnly Property ficherosconfiguracion As ObjectSet(Of ficherosconfiguracion)
            Get
                Return Conjunto(Of ficherosconfiguracion)()
            End Get
        End Property
        Public ReadOnly Property Fiestas As ObjectSet(Of Fiestas)
            Get
                Return Conjunto(Of Fiestas)()
            End Get
        End Property
        Public ReadOnly Property FirmantesRegistro As ObjectSet(Of FirmantesRegistro)
            Get
                Return Conjunto(Of FirmantesRegistro)()
            End Get
        End Property
        Public ReadOnly Property gestionesdocumentos As ObjectSet(Of gestionesdocumentos)
            Get
                Return Conjunto(Of gestionesdocumentos)()
            End Get
        End Property
        Public ReadOnly Property GruposEnumeraciones As ObjectSet(Of GruposEnumeraciones)
            Get
                Return Conjunto(Of GruposEnumeraciones)()
            End Get
        End Property
        Public ReadOnly Property gruposmenus As ObjectSet(Of gruposmenus)
            Get
                Return Conjunto(Of gruposmenus)()
            End Get
        End Property
        Public ReadOnly Property gruposnotasvisado As ObjectSet(Of gruposnotasvisado)
            Get
                Return Conjunto(Of gruposnotasvisado)()
            End Get
        End Property
        Public ReadOnly Property GruposTrabajo As ObjectSet(Of GruposTrabajo)
            Get
                Return Conjunto(Of GruposTrabajo)()
            End Get
        End Property
        Public ReadOnly Property gruposusuarios As ObjectSet(Of gruposusuarios)
            Get
                Return Conjunto(Of gruposusuarios)()
            End Get
        End Property
        Public ReadOnly Property informescontables As ObjectSet(Of informescontables)
            Get
                Return Conjunto(Of informescontables)()
            End Get
        End Property
        Public ReadOnly Property inscripcionesperitosyforenses As ObjectSet(Of inscripcionesperitosyforenses)
            Get
                Return Conjunto(Of inscripcionesperitosyforenses)()
            End Get
        End Property
        Public ReadOnly Property InventarioArchivo As ObjectSet(Of InventarioArchivo)
            Get
                Return Conjunto(Of InventarioArchivo)()
            End Get
        End Property
        Public ReadOnly Property liquidaciones As ObjectSet(Of liquidaciones)
            Get
                Return Conjunto(Of liquidaciones)()
            End Get
        End Property
        Public ReadOnly Property Logs As ObjectSet(Of Logs)
            Get
                Return Conjunto(Of Logs)()
            End Get
        End Property
        Public ReadOnly Property logsaccesos As ObjectSet(Of logsaccesos)
            Get
                Return Conjunto(Of logsaccesos)()
            End Get
        End Property
        Public ReadOnly Property minutas As ObjectSet(Of minutas)
            Get
                Return Conjunto(Of minutas)()
            End Get
        End Property
        Public ReadOnly Property movimientosbancarios As ObjectSet(Of movimientosbancarios)
            Get
                Return Conjunto(Of movimientosbancarios)()
            End Get
        End Property
        Public ReadOnly Property movimientoscaja As ObjectSet(Of movimientoscaja)
            Get
                Return Conjunto(Of movimientoscaja)()
            End Get
        End Property
        Public ReadOnly Property Municipios As ObjectSet(Of Municipios)
            Get
                Return Conjunto(Of Municipios)()
            End Get
        End Property
        Public ReadOnly Property notificaciones As ObjectSet(Of notificaciones)
            Get
                Return Conjunto(Of notificaciones)()
            End Get
        End Property
        Public ReadOnly Property pagostelematicos As ObjectSet(Of pagostelematicos)
            Get
                Return Conjunto(Of pagostelematicos)()
            End Get
        End Property
        Public ReadOnly Property participanteselecciones As ObjectSet(Of participanteselecciones)
            Get
                Return Conjunto(Of participanteselecciones)()
            End Get
        End Property
        Public ReadOnly Property partidosjudiciales As ObjectSet(Of partidosjudiciales)
            Get
                Return Conjunto(Of partidosjudiciales)()
            End Get
        End Property
        Public ReadOnly Property permisos As ObjectSet(Of permisos)
            Get
                Return Conjunto(Of permisos)()
            End Get
        End Property
        Public ReadOnly Property Personas As ObjectSet(Of Personas)
            Get
                Return Conjunto(Of Personas)()
            End Get
        End Property
        Public ReadOnly Property PersonasDepartamento As ObjectSet(Of PersonasDepartamento)
            Get
                Return Conjunto(Of PersonasDepartamento)()
            End Get
        End Property
        Public ReadOnly Property peticionesverifactu As ObjectSet(Of peticionesverifactu)
            Get
                Return Conjunto(Of peticionesverifactu)()
            End Get
        End Property
        Public ReadOnly Property plantillas As ObjectSet(Of plantillas)
            Get
                Return Conjunto(Of plantillas)()
            End Get
        End Property
        Public ReadOnly Property plantillastiposactuacionestramites As ObjectSet(Of plantillastiposactuacionestramites)
            Get
                Return Conjunto(Of plantillastiposactuacionestramites)()
            End Get
        End Property
        Public ReadOnly Property preciosreferencia As ObjectSet(Of preciosreferencia)
            Get
                Return Conjunto(Of preciosreferencia)()
            End Get
        End Property
        Public ReadOnly Property procesos As ObjectSet(Of procesos)
            Get
                Return Conjunto(Of procesos)()
            End Get
        End Property
        Public ReadOnly Property proveedores As ObjectSet(Of proveedores)
            Get
                Return Conjunto(Of proveedores)()
            End Get
        End Property
        Public ReadOnly Property Provincias As ObjectSet(Of Provincias)
            Get
                Return Conjunto(Of Provincias)()
            End Get
        End Property
        Public ReadOnly Property publicaciones As ObjectSet(Of publicaciones)
            Get
                Return Conjunto(Of publicaciones)()
            End Get
        End Property
        Public ReadOnly Property RegistroEntrada As ObjectSet(Of RegistroEntrada)
            Get
                Return Conjunto(Of RegistroEntrada)()
            End Get
        End Property
        Public ReadOnly Property RegistroSalida As ObjectSet(Of RegistroSalida)
            Get
                Return Conjunto(Of RegistroSalida)()
            End Get
        End Property
        Public ReadOnly Property registrosestadisticoscolegiados As ObjectSet(Of registrosestadisticoscolegiados)
            Get
                Return Conjunto(Of registrosestadisticoscolegiados)()
            End Get
        End Property
        Public ReadOnly Property registrosverifactu As ObjectSet(Of registrosverifactu)
            Get
                Return Conjunto(Of registrosverifactu)()
            End Get
        End Property
        Public ReadOnly Property seriesfacturas As ObjectSet(Of seriesfacturas)
            Get
                Return Conjunto(Of seriesfacturas)()
            End Get
        End Property
        Public ReadOnly Property servicioscoas As ObjectSet(Of servicioscoas)
            Get
                Return Conjunto(Of servicioscoas)()
            End Get
        End Property
        Public ReadOnly Property situacionestramites As ObjectSet(Of situacionestramites)
            Get
                Return Conjunto(Of situacionestramites)()
            End Get
        End Property
        Public ReadOnly Property Sociedades As ObjectSet(Of Sociedades)
            Get
                Return Conjunto(Of Sociedades)()
            End Get
        End Property
        Public ReadOnly Property solicitudesvotosporcorreo As ObjectSet(Of solicitudesvotosporcorreo)
            Get
                Return Conjunto(Of solicitudesvotosporcorreo)()
            End Get
        End Property
        Public ReadOnly Property suscripciones As ObjectSet(Of suscripciones)
            Get
                Return Conjunto(Of suscripciones)()
            End Get
        End Property
        Public ReadOnly Property tablas As ObjectSet(Of tablas)
            Get
                Return Conjunto(Of tablas)()
            End Get
        End Property
        Public ReadOnly Property talones As ObjectSet(Of talones)
            Get
                Return Conjunto(Of talones)()
            End Get
        End Property
        Public ReadOnly Property tiposactuacionestramites As ObjectSet(Of tiposactuacionestramites)
            Get
                Return Conjunto(Of tiposactuacionestramites)()
            End Get
        End Property
        Public ReadOnly Property TiposCategoriasPublicacionesWeb As ObjectSet(Of TiposCategoriasPublicacionesWeb)
            Get
                Return Conjunto(Of TiposCategoriasPublicacionesWeb)()
            End Get
        End Property
        Public ReadOnly Property TiposDocumentos As ObjectSet(Of TiposDocumentos)
            Get
                Return Conjunto(Of TiposDocumentos)()
            End Get
        End Property
        Public ReadOnly Property tiposdocumentosSOLDEREL As ObjectSet(Of tiposdocumentosSOLDEREL)
            Get
                Return Conjunto(Of tiposdocumentosSOLDEREL)()
            End Get
        End Property
        Public ReadOnly Property tiposgestionestramites As ObjectSet(Of tiposgestionestramites)
            Get
                Return Conjunto(Of tiposgestionestramites)()
            End Get
        End Property
        Public ReadOnly Property tiposnotasvisado As ObjectSet(Of tiposnotasvisado)
            Get
                Return Conjunto(Of tiposnotasvisado)()
            End Get
        End Property
        Public ReadOnly Property TiposRegistroEntrada As ObjectSet(Of TiposRegistroEntrada)
            Get
                Return Conjunto(Of TiposRegistroEntrada)()
            End Get
        End Property
        Public ReadOnly Property TiposRegistroSalida As ObjectSet(Of TiposRegistroSalida)
            Get
                Return Conjunto(Of TiposRegistroSalida)()
            End Get
        End Property
        Public ReadOnly Property Trabajos As ObjectSet(Of Trabajos)
            Get
                Return Conjunto(Of Trabajos)()
            End Get
        End Property
        Public ReadOnly Property tramitacioneslicencias As ObjectSet(Of tramitacioneslicencias)
            Get
                Return Conjunto(Of tramitacioneslicencias)()
            End Get
        End Property
        Public ReadOnly Property tramites As ObjectSet(Of tramites)
            Get
                Return Conjunto(Of tramites)()
            End Get
        End Property
        Public ReadOnly Property usuarios As ObjectSet(Of usuarios)
            Get
                Return Conjunto(Of usuarios)()
            End Get
        End Property
        Public ReadOnly Property V_Colegiados_DP As ObjectSet(Of V_Colegiados_DP)
            Get
                Return Conjunto(Of V_Colegiados_DP)()
            End Get
        End Property
        Public ReadOnly Property v_CorreosReducidos As ObjectSet(Of v_CorreosReducidos)
            Get
                Return Conjunto(Of v_CorreosReducidos)()
            End Get
        End Property
        Public ReadOnly Property v_documentos_completos As ObjectSet(Of v_documentos_completos)
            Get
                Return Conjunto(Of v_documentos_completos)()
            End Get
        End Property
        Public ReadOnly Property v_ficherosreducidos As ObjectSet(Of v_ficherosreducidos)
            Get
                Return Conjunto(Of v_ficherosreducidos)()
            End Get
        End Property
        Public ReadOnly Property v_sociedadesextendidas As ObjectSet(Of v_sociedadesextendidas)
            Get
                Return Conjunto(Of v_sociedadesextendidas)()
            End Get
        End Property
        Public ReadOnly Property ValidadoresRegistroSalida As ObjectSet(Of ValidadoresRegistroSalida)
            Get
                Return Conjunto(Of ValidadoresRegistroSalida)()
            End Get
        End Property
        Public ReadOnly Property ValidadoresTiposRegistroSalida As ObjectSet(Of ValidadoresTiposRegistroSalida)
            Get
                Return Conjunto(Of ValidadoresTiposRegistroSalida)()
            End Get
        End Property
        Public ReadOnly Property vf_peticionesverifactureducidas As ObjectSet(Of vf_peticionesverifactureducidas)
            Get
                Return Conjunto(Of vf_peticionesverifactureducidas)()
            End Get
        End Property
    End Class
End Namespace
