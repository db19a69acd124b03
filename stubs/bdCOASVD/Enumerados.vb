' Working replacement of bdCOASVD's enumerations (the codes stored in the entities' integer columns),
' written from their uses in VelreRex: each enum holds the values the program names; where the program
' only lists an enum in a combo box, its values follow the column and screen that show it.
Namespace bdCOASVD

    ' Electronic vote request state of a participant (participanteselecciones.EstadoSolicitudVotoDigital).
    ' The import of requests (ucEleccion) returns the request's Estado as this enum and counts 1 as
    ' correct and 2 as waiting for manual validation.
    Public Enum EstadoSolicitudVotoENUM
        SinSolicitud = 0
        SolicitudFirmadaCorrecta = 1
        SolicitudFirmadaPendiente = 2
        SolicitadaVotoDigital = 3
        SolicitadaVotoCorreoPresencial = 4
    End Enum

    Partial Public Class tramites
        ' Open states are below 100; with a closing date a procedure is in 5 or in 100 and above
        ' (100 archived).
        Public Enum EstadoTramiteEnum
            Abierto = 0
            Incoado = 1
            Registrado = 2
            EnTramitación = 3
            REPOSICION = 5
            Archivado = 100
            Cerrado = 101
            REGISTROESPERA = 102
            Timeout = 103
        End Enum
        ' Licence procedures (ucTramiteTL) are created with Tipo 0. Entries of Tipo 2 open ucTramiteCA
        ' (ucRegistroEnt), which the entry's procedure buttons reach as RepresentacionMixta; its
        ' procedures are of Tipo 2 (ConsultaArchivo or the entry's), which the list (ucTramites)
        ' opens in ucTramiteCA as Cambio_Accesos.
        Public Enum TipoTramiteEnum
            Telemático = 0
            Ordinario = 1
            ConsultaArchivo = 2
            TarjetaProfesional = 3
            Cambio_Accesos = 2
            RepresentacionMixta = 2
            DENUNCIA = 6
            ESTUDIOPREVIO = 7
            REPOSICION = 8
        End Enum
    End Class

    Partial Public Class inscripcionesperitosyforenses
        ' ucColegiado lists types 0, 1 and 2 in its grids Judiciales, Tasadores and Terceros.
        Public Enum TipoPeritoEnum
            peritos_dentro_provincia = 1
            peritos_fuera_provincia = 2
            justicia_gratuita = 0
            Forense = 3
        End Enum
    End Class

    Partial Public Class asientos
        ' How an opening entry was made, or a normal entry: the closing of a year writes the next
        ' year's opening as 0; normal entries are diary 3 ("03.2400001_24").
        Public Enum TipoAsiento
            ApertDefecto = 0
            Indeterminado = 1
            ApertLeido = 2
            AsientoNormal = 3
            ApertManual = 4
            Asignacion = 5
        End Enum
        ' The origin stored in asientos.Tipo (the same values as bdCOASVD.TiposAsientos, which the
        ' screens also name without the class).
        Public Enum TiposAsientos
            Asiento = bdCOASVD.TiposAsientos.Asiento
            Apertura = bdCOASVD.TiposAsientos.Apertura
            Talones = bdCOASVD.TiposAsientos.Talones
            Facturas = bdCOASVD.TiposAsientos.Facturas
        End Enum
    End Class

    ' The origin of an entry (asientos.Tipo); opening entries are 0.
    Public Enum TiposAsientos
        Apertura = 0
        Asiento = 1
        Talones = 2
        Facturas = 3
    End Enum

    Partial Public Class RegistroEntrada
        Public Enum TipoRegistroEntradaEnum
            Normal = 0
            NoNormativo = 1
            ConsultaAArchivo = 2
            MixtoInterno = 3
            Entrada = 4
            Salida = 5
        End Enum
    End Class

    ' Codes shared by several screens.
    Public Class Estados
        ' The agenda's labels: 1 an appointment booked by a member, 2 time booked by the department's
        ' staff, 3 a holiday.
        Public Enum TipoAgenda
            Cita_Colegiado = 1
            Persona = 2
            Dia_Festivo = 3
        End Enum
        ' ucCompulsa: 1 is collated against the original, any other value an exact copy of the archive.
        Public Enum TipoCompulsa
            CopiaExacta = 0
            Cotejada = 1
        End Enum
        Public Enum TipoEstadoSOLDEREL
            Informativo = 0
            Favorable = 1
            Desfavorable = 2
            Paralizado = 3
        End Enum
        ' Documentos.idEstado, as Documentos.eEstados (2 registered).
        Public Enum EstadosDocumento
            Entrada = 1
            Registrado = 2
            Visado = 3
            Rechazado = 4
            Anulado = 5
        End Enum
        Public Enum TipoAccionSiguienteEstadoSOLDEREL
            Ninguna = 0
            Notificar = 1
            Reclamar = 2
            Archivar = 3
        End Enum
        Public Enum Esquinas
            TopLeft = 0
            TopRight = 1
            BottomLeft = 2
            INFERIORDERECHA = 3
        End Enum
        ' The member data shown in the public guide (the flags X_Público of Colegiados).
        Public Enum CamposPublicosEnum
            Domicilio = 1
            Telefono = 2
            Fax = 3
            TelefonoMovil = 4
            Email = 5
        End Enum
        Public Enum TipoPublicacionesEnum
            Fichero = 0
            HTML = 1
            URL = 2
        End Enum
        Public Enum PosicionTituloEnum
            Arriba = 0
            Abajo = 1
            Oculto = 2
        End Enum
        Public Enum TamañoPublicacionesEnum
            Pequeño = 0
            Mediano = 1
            Grande = 2
        End Enum
        Public Enum AlturaPublicacionesEnum
            Pequeña = 0
            Mediana = 1
            Grande = 2
        End Enum
        Public Enum FormaOrdenacionEnum
            Orden = 0
            FechaDescendente = 1
            FechaAscendente = 2
            Titulo = 3
        End Enum
    End Class

    Partial Public Class usosdesglosedocumentos
        Public Enum TipoViviendaEnum
            NoVivienda = 0
            Libre = 1
            Protegida = 2
        End Enum
    End Class

    Partial Public Class tiposdocumentosSOLDEREL
        Public Enum TipoSelladoEnum
            SinSello = 0
            Visado = 1
            Registro = 2
        End Enum
        Public Enum ClasesDocumentoSegunFaseEnum
            Ninguna = 0
            Proyecto = 1
            Ejecucion = 2
            FinalObra = 3
        End Enum
        Public Enum ClasesDocumentoEnum
            Otro = 0
            Memoria = 1
            Planos = 2
            Presupuesto = 3
            Certificado = 4
        End Enum
    End Class

    Partial Public Class pagostelematicos
        Public Enum TipoPagoEnum
            Tarjeta = 0
            Transferencia = 1
            Bizum = 2
        End Enum
        Public Enum TipoAplicacionEnum
            Tramite = 0
            Factura = 1
            Cuota = 2
        End Enum
        Public Enum OrigenPagoEnum
            Web = 0
            Oficina = 1
        End Enum
    End Class

    Partial Public Class consultasaarchivo
        Public Enum TipoSolicitanteEnum
            Propietario = 0
            Arquitecto = 1
            Representante = 2
            Administracion = 3
        End Enum
    End Class

    Partial Public Class asambleas
        ' 1 ordinary (AGO), 2 extraordinary (AGE).
        Public Enum TipoAsambleaEnum
            Ordinaria = 1
            Extraordinaria = 2
        End Enum
    End Class

    Partial Public Class Correos
        Public Enum EstadoCorreoEnum
            Ningunas = 0
            Pendiente = 1
            Enviado = 2
            ErrorEnvio = 3
        End Enum
    End Class

    Partial Public Class Colegiados
        Public Enum SexoENUM
            Hombre = 0
            Mujer = 1
        End Enum
    End Class

    Partial Public Class Clientes
        Public Enum TipoClienteENUM
            Colegiado = 0
            Sociedad = 1
            Entidad = 2
        End Enum
    End Class

    ' Degrees used to compute the visado cost of a document (desglosedocumentos / calculoscostesvisado).
    Partial Public Class CalculoCostesVisado
        Public Enum GradoReformadoEnum
            SinReforma = 0
            Parcial = 1
            Integral = 2
        End Enum
        Public Enum GradoReformaEnum
            Ninguno = 0
            Bajo = 1
            Medio = 2
            Alto = 3
        End Enum
        Public Enum GradoReformaDSUEnum
            Ninguno = 0
            Bajo = 1
            Medio = 2
            Alto = 3
        End Enum
        ' 0 is no degree chosen (dxwAgregarTdoUso asks for one when the formula needs it); 4 "otros"
        ' needs no metres (dxwAgregarTdoUso).
        Public Enum GradoComplejidadEnum
            Ninguna = 0
            Baja = 1
            Media = 2
            Alta = 3
            Otros = 4
        End Enum
    End Class

    Partial Public Class FacturasRecibidas
        Public Enum FormaPagoEnum
            Transferencia = 0
            Domiciliacion = 1
            Talon = 2
            Efectivo = 3
            Tarjeta = 4
        End Enum
        Public Enum EstadosVisadoEnum
            Pendiente = 0
            VistoBueno = 1
            Firmada = 2
        End Enum
        Public Enum EstadosPagoEnum
            Pendiente = 0
            Pagada = 1
        End Enum
    End Class

    Partial Public Class movimientoscaja
        Public Enum TipoMovimientoEnum
            Entrada = 0
            Salida = 1
        End Enum
    End Class

    Partial Public Class publicaciones
        Public Enum TipoPublicacionEnum
            Fichero = 0
            HTML = 1
            URL = 2
        End Enum
    End Class

    Partial Public Class seriesfacturas
        Public Enum TipoFacturaEnum
            Ordinaria = 0
            Rectificativa = 1
            Prefactura = 2
        End Enum
    End Class

    Partial Public Class tiposgestionestramites
        ' The record a management of a procedure acts on.
        Public Enum AplicacionGestionesTramitesEnum
            Tramite = 0
            RegistroEntrada = 1
            RegistroSalida = 2
            Documento = 3
        End Enum
        ' What finishing the management does.
        Public Enum AccionAlFinalizarEnum
            Ninguna = 0
            CerrarTramite = 1
            GenerarNotificacion = 2
            GenerarRegistroSalida = 3
        End Enum
    End Class

    Partial Public Class tiposactuacionestramites
        Public Enum AplicacionesEnum
            SINAPLICACION = 0
            REGISTROENTRADA = 1
            REGISTROSALIDA = 2
            COMUNICACIONINTERNA = 3
            DOCUMENTO = 4
            FACTURAEMITIDA = 5
        End Enum
    End Class

    Partial Public Class consultasweb
        ' 1, 2 and 3 are the pending, in progress and finished boxes of ucConsultasWeb.
        Public Enum EstadoConsultaEnum
            Pendiente = 1
            Asignada = 2
            Resuelta = 3
        End Enum
    End Class

    Partial Public Class Consultas
        Public Enum TipoConsultaEnum
            Presencial = 0
            Telefonica = 1
            Email = 2
        End Enum
    End Class

    Partial Public Class gruposnotasvisado
        Public Enum TipoGrupoNotasVisado
            Documentacion = 0
            Normativa = 1
            Administrativa = 2
        End Enum
    End Class

    Partial Public Class Documentos
        Public Enum eEstados
            ENTRADA = 1
            REGISTRADO = 2
        End Enum
        Public Enum eAcciones
            ESTADOS = 1
            INFORMATIVA = 2
            NOTAPARALIZACION = 3
            NUEVOCALCULO = 4
            REGDOCOTRAFECHA = 5
            RESOLVERNOTAS = 6
            SELLAR = 7
            USARDESDE = 8
            VERREGISTRO = 9
        End Enum
    End Class

    Partial Public Class registrosverifactu
        Public Enum EstadoEnum
            Pendiente = 0
            Correcto = 1
            AceptadoConErrores = 2
            Incorrecto = 3
            IncorrectoDesestimado = 4
        End Enum
        Public Enum OperacionEnum
            Alta = 0
            Subsanacion = 1
            AltaPorRechazoPrevio = 2
            Anulacion = 3
        End Enum
    End Class

    Partial Public Class facturasemitidas
        ' Verifactu state of an invoice (its last record's state).
        Public Enum EstadoVerifactuEnum
            Pendiente = 0
            Correcta = 1
            AceptadaConErrores = 2
            Incorrecta = 3
            IncorrectoDesestimado = 4
        End Enum
    End Class

    Partial Public Class actualizacioneshp
        Public Enum TipoActualizacionEnum
            Nuevo = 0
            Modificado = 1
            Eliminado = 2
        End Enum
    End Class

    Partial Public Class archivosadjuntosre
        Public Enum Tipos
            Registro = 0
            Anexo = 1
        End Enum
    End Class

End Namespace
