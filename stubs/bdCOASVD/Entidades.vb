' Working replacement of bdCOASVD's entity classes (POCO, mapped by EF 5's DbModelBuilder to the
' tables and views of the same name), written from their uses in VelreRex. Generated layout: one class
' per entity, its key, scalar columns, and navigation properties (Overridable for lazy loading).
Imports System.Collections.ObjectModel
Namespace bdCOASVD

    Partial Public Class acciones
        <Key>
        Public Property idAccion As Integer
        Public Property Accion As String
        Public Property FechaHoraProgramado As Nullable(Of Date)
        Public Property idUsuario As Integer
        Public Property Parametros As String
    End Class

    Partial Public Class actualizacioneshp
        <Key>
        Public Property idActualizacion As Integer
        Public Property Aplicacion As String
        Public Property Codigo As String
        Public Property FechaActualizacion As Date
        Public Property idAplicacion As Integer
        Public Property Parametros As String
        Public Property Procesado As Boolean
        Public Property Tipo As Integer
    End Class

    Partial Public Class Agrupaciones
        <Key>
        Public Property idAgrupacion As Integer
        <NotMapped>
        Public Property Descripcion As String
            Get
                Return Nombre
            End Get
            Set(value As String)
                Nombre = value
            End Set
        End Property
        Public Property FechaAlta As Date
        Public Property FechaBaja As Nullable(Of Date)
        Public Property Nombre As String
    End Class

    Partial Public Class apuntes
        <Key>
        Public Property idApunte As Integer
        <ForeignKey("idAsiento")>
        Public Overridable Property asientos As asientos
        Public Property Concepto As String
        <NotMapped>
        Public Property ConceptoTMP As String
            Get
                Return Concepto
            End Get
            Set(value As String)
                Concepto = value
            End Set
        End Property
        <NotMapped>
        Public Property ConciliacionActual_TMP As conciliacionesbancarias
        <ForeignKey("idConciliacion")>
        Public Overridable Property conciliacionesbancarias As conciliacionesbancarias
        Public Property ConciliadoEn As String
        <ForeignKey("idCuenta")>
        Public Overridable Property cuentas As cuentas
        Public Property Debe As Decimal
        <NotMapped>
        Public Property DebeTmp As Decimal
            Get
                Return Debe
            End Get
            Set(value As Decimal)
                Debe = value
            End Set
        End Property
        <NotMapped>
        Public Property Descripcion As String
            Get
                Return Concepto
            End Get
            Set(value As String)
                Concepto = value
            End Set
        End Property
        <NotMapped>
        Public Property DescripcionCuentaTmp As String
        Public Property Haber As Decimal
        <NotMapped>
        Public Property HaberTmp As Decimal
            Get
                Return Haber
            End Get
            Set(value As Decimal)
                Haber = value
            End Set
        End Property
        Public Property idAsiento As Integer
        Public Property idConciliacion As Nullable(Of Integer)
        Public Property idCuenta As Integer
        <NotMapped>
        Public Property NumeroCuentaTmp As String
        <DatabaseGenerated(DatabaseGeneratedOption.Computed)>
        Public Property Saldo As Decimal
    End Class

    Partial Public Class apuntesmodelo
        <Key>
        Public Property idApunteModelo As Integer
        <ForeignKey("idAsientoModelo")>
        Public Overridable Property asientosmodelos As asientosmodelos
        Public Property Concepto As String
        <NotMapped>
        Public Property Cuenta As String
            Get
                Return NumeroCuenta
            End Get
            Set(value As String)
                NumeroCuenta = value
            End Set
        End Property
        Public Property Debe As Decimal
        Public Property Haber As Decimal
        Public Property idAsientoModelo As Nullable(Of Integer)
        Public Property NumeroCuenta As String
    End Class

    Partial Public Class archivosadjuntosci
        <Key>
        Public Property idArchivo As Integer
        <ForeignKey("idComunicacion")>
        Public Overridable Property comunicacionesinternas As comunicacionesinternas
        Public Property Descripcion As String
        <NotMapped>
        Public Property FicheroOriginal_TMP As Byte()
        Public Property idComunicacion As Nullable(Of Integer)
        Public Property NombreArchivo As String
        <NotMapped>
        Public Property NombreFicheroOriginalAleatorio_TMP As String
        Public Property SHA256 As String
        Public Property Tipo As Integer
        <NotMapped>
        Public ReadOnly Property VerDocumentoOriginal As String
            Get
                Return "Ver"
            End Get
        End Property
    End Class

    Partial Public Class archivosadjuntosre
        <Key>
        Public Property idArchivo As Integer
        Public Property Descripcion As String
        <NotMapped>
        Public ReadOnly Property Extension As String
            Get
                Return System.IO.Path.GetExtension(If(NombreArchivo, ""))
            End Get
        End Property
        <NotMapped>
        Public Property FicheroOriginal_TMP As Byte()
        <NotMapped>
        Public Property FicheroSellado_TMP As Byte()
        Public Property idRegistroEntrada As Integer
        Public Property NombreArchivo As String
        <NotMapped>
        Public Property NombreFicheroOriginalAleatorio_TMP As String
        <NotMapped>
        Public Property NombreFicheroSelladoAleatorio_TMP As String
        <ForeignKey("idRegistroEntrada")>
        Public Overridable Property RegistroEntrada As RegistroEntrada
        Public Property SHA256 As String
        Public Property TAMANIO As Nullable(Of Long)
        ' Marks the file in red in the entry's attachments grid (ucRegistroEnt).
        <NotMapped>
        Public Property Tamecor As Boolean
        Public Property Tipo As Integer
        <NotMapped>
        Public ReadOnly Property VerDocumentoOriginal As String
            Get
                Return "Ver"
            End Get
        End Property
        <NotMapped>
        Public ReadOnly Property VerDocumentoSellado As String
            Get
                Return "Ver"
            End Get
        End Property
    End Class

    Partial Public Class ArqInter
        <Key>
        Public Property idArqInter As Integer
        <ForeignKey("idDocumento")>
        Public Overridable Property Documentos As Documentos
        <ForeignKey("idEntidad")>
        Public Overridable Property Entidades As Entidades
        Public Property idColegiado As Integer
        Public Property idDocumento As Integer
        Public Property idEntidad As Nullable(Of Integer)
        Public Property idSdad As Integer
        Public Property idTipoIntervencion As Integer
        <NotMapped>
        Public Property NIFSdadTmp As String
        Public Property PorcentajeCOOSS As Decimal
        Public Property PorcentajeDIREEJEC As Decimal
        Public Property PorcentajeDIREOBRA As Decimal
        Public Property PorcentajeESSEBSS As Decimal
        Public Property PorcentajeFUNICA As Decimal
        Public Property PorcentajeIntervencion As Decimal
        Public Property PorcentajePBASICO As Decimal
        Public Property PorcentajePEJECUCION As Decimal
        Public Property PorcentajePROYECTO As Decimal
        Public Property TipoIntervencionHP As String
    End Class

    Partial Public Class asambleas
        <Key>
        Public Property idAsamblea As Integer
        <InverseProperty("asambleas")>
        Public Overridable Property delegacionesvotos As ICollection(Of delegacionesvotos) = New ObservableCollection(Of delegacionesvotos)
        Public Property Descripcion As String
        Public Property FechaAsamblea As Date
        Public Property FechaReferencia As Date
        Public Property HashPlantilla As String
        Public Property Tipo As Integer
    End Class

    Partial Public Class asientos
        <Key>
        Public Property idAsiento As Integer
        <InverseProperty("asientos")>
        Public Overridable Property apuntes As ICollection(Of apuntes) = New ObservableCollection(Of apuntes)
        Public Property Codigo As String
        Public Property Concepto As String
        <ForeignKey("idEjercicio")>
        Public Overridable Property ejercicioscontables As ejercicioscontables
        <InverseProperty("asientos")>
        Public Overridable Property facturasemitidas As ICollection(Of facturasemitidas) = New ObservableCollection(Of facturasemitidas)
        <InverseProperty("asientos")>
        Public Overridable Property FacturasRecibidas As ICollection(Of FacturasRecibidas) = New ObservableCollection(Of FacturasRecibidas)
        Public Property Fecha As Date
        Public Property FechaIntroduccion As Nullable(Of Date)
        Public Property idEjercicio As Integer
        Public Property idUsuario As Integer
        Public Property Importe As Decimal
        <InverseProperty("asientos")>
        Public Overridable Property movimientoscaja As ICollection(Of movimientoscaja) = New ObservableCollection(Of movimientoscaja)
        Public Property Nombre As String
        Public Property NombreFichero As String
        Public Property NumeroAsiento As String
        <InverseProperty("asientos")>
        Public Overridable Property talones As ICollection(Of talones) = New ObservableCollection(Of talones)
        Public Property Tipo As Integer
    End Class

    Partial Public Class asientosmodelos
        <Key>
        Public Property idAsientoModelo As Integer
        <InverseProperty("asientosmodelos")>
        Public Overridable Property apuntesmodelo As ICollection(Of apuntesmodelo) = New ObservableCollection(Of apuntesmodelo)
        Public Property Codigo As String
        Public Property Descripcion As String
    End Class

    Partial Public Class Asociados
        <Key>
        Public Property idAsociado As Integer
        <ForeignKey("idColegiado")>
        Public Overridable Property Colegiados As Colegiados
        <ForeignKey("idEntidad")>
        Public Overridable Property Entidades As Entidades
        Public Property idColegiado As Nullable(Of Integer)
        Public Property idEntidad As Nullable(Of Integer)
        Public Property idSociedad As Integer
        Public Property idTipo As Integer
        ' The partner's position and profession as the partners' grids of ucSociedad edit them.
        Public Property tCargo As Nullable(Of Integer)
        Public Property tProfesion As Nullable(Of Integer)
        <NotMapped>
        Public Property tTipoMiembro As Integer
            Get
                Return idTipo
            End Get
            Set(value As Integer)
                idTipo = value
            End Set
        End Property
        Private _Sociedades As Sociedades
        ' A new partner linked to a firm joins the firm's partners (the relationship fix-up of the
        ' generated model), so ucSociedad's rows added in its grids are saved with the firm.
        <ForeignKey("idSociedad")>
        Public Overridable Property Sociedades As Sociedades
            Get
                Return _Sociedades
            End Get
            Set(value As Sociedades)
                _Sociedades = value
                If idAsociado = 0 AndAlso value IsNot Nothing AndAlso Not value.Asociados.Contains(Me) Then value.Asociados.Add(Me)
            End Set
        End Property
    End Class

    Partial Public Class autorizacionesgrupos
        <Key>
        Public Property idAutorizacion As Integer
        <ForeignKey("idGrupo")>
        Public Overridable Property gruposusuarios As gruposusuarios
        Public Property idGrupo As Integer
        Public Property idPermiso As Integer
        Public Property OtrosPermisos As Boolean
        <ForeignKey("idPermiso")>
        Public Overridable Property permisos As permisos
        Public Property PermitirConsultas As Boolean
        Public Property PermitirEliminaciones As Boolean
        Public Property PermitirImpresiones As Boolean
        Public Property PermitirModificaciones As Boolean
        Public Property PermitirNuevos As Boolean
    End Class

    Partial Public Class autorizacionesusuarios
        <Key>
        Public Property idAutorizacion As Integer
        Public Property idPermiso As Integer
        Public Property idUsuario As Integer
        Public Property OtrosPermisos As Boolean
        <ForeignKey("idPermiso")>
        Public Overridable Property permisos As permisos
        Public Property PermitirConsultas As Boolean
        Public Property PermitirEliminaciones As Boolean
        Public Property PermitirImpresiones As Boolean
        Public Property PermitirModificaciones As Boolean
        Public Property PermitirNuevos As Boolean
        <ForeignKey("idUsuario")>
        Public Overridable Property usuarios As usuarios
    End Class

    Partial Public Class avisos
        <Key>
        Public Property idAviso As Integer
        Public Property CodigoMunicipio As String
        <ForeignKey("idColegiado")>
        Public Overridable Property Colegiados As Colegiados
        Public Property Fecha As Date
        Public Property idColegiado As Nullable(Of Integer)
        Public Property idTrabajo As Nullable(Of Integer)
        <ForeignKey("CodigoMunicipio")>
        Public Overridable Property Municipios As Municipios
        Private _NumeroExpedienteTmp As String, _NumeroExpedienteTmpFijado As Boolean
        ' The number typed or chosen on the notice's screen; until then, its work's number.
        <NotMapped>
        Public Property NumeroExpedienteTmp As String
            Get
                If _NumeroExpedienteTmpFijado OrElse Trabajos Is Nothing Then Return _NumeroExpedienteTmp
                Return Trabajos.NumeroExpediente
            End Get
            Set(value As String)
                _NumeroExpedienteTmp = value
                _NumeroExpedienteTmpFijado = True
            End Set
        End Property
        <ForeignKey("idTrabajo")>
        Public Overridable Property Trabajos As Trabajos
    End Class

    Partial Public Class avisoscolegiados
        <Key>
        Public Property idAvisoColegiado As Integer
        Public Property CifPropiedad As String
        Public Property CodigoMunicipio As String
        <ForeignKey("idColegiado")>
        Public Overridable Property Colegiados As Colegiados
        Public Property Fecha As Date
        Public Property idColegiado As Nullable(Of Integer)
    End Class

    Partial Public Class avisossociedades
        <Key>
        Public Property idAvisoSociedad As Integer
        Public Property CifPropiedad As String
        Public Property CodigoMunicipio As String
        Public Property idSociedad As Integer
        <ForeignKey("idSociedad")>
        Public Overridable Property Sociedades As Sociedades
    End Class

    Partial Public Class cajas
        <Key>
        Public Property idCaja As Integer
        <InverseProperty("cajas")>
        Public Overridable Property cajasautorizadas As ICollection(Of cajasautorizadas) = New ObservableCollection(Of cajasautorizadas)
        Public Property CuentaContable As String
        Public Property Descripcion As String
        Public Property IBAN As String
    End Class

    Partial Public Class cajasautorizadas
        <Key>
        Public Property idCajaAutorizada As Integer
        <ForeignKey("idCaja")>
        Public Overridable Property cajas As cajas
        <ForeignKey("idClave")>
        Public Overridable Property clavescaja As clavescaja
        Public Property idCaja As Integer
        Public Property idClave As Integer
    End Class

    Partial Public Class calculoscostesvisado
        <Key>
        Public Property idCalculo As Integer
        Public Property Coste As Decimal
        Public Property CosteBruto As Decimal
        Public Property Deduccion As Decimal
        Public Property Descripcion As String
        <InverseProperty("calculoscostesvisado")>
        Public Overridable Property desglosedocumentos As ICollection(Of desglosedocumentos) = New ObservableCollection(Of desglosedocumentos)
        <ForeignKey("idDocumento")>
        Public Overridable Property Documentos As Documentos
        Public Property DtoReduccionReforma As Decimal
        Public Property GradoComplejidad As Nullable(Of Integer)
        Public Property GradoReforma As Nullable(Of Integer)
        Public Property GradoReformado As Nullable(Of Integer)
        Public Property GradoReformaDSU As Nullable(Of Integer)
        Public Property idDocumento As Integer
        Public Property idTipoDocumentoSOLDEREL As Nullable(Of Integer)
        Public Property TipoVivienda As Nullable(Of Integer)
    End Class

    Partial Public Class categoriaspublicaciones
        <Key>
        Public Property idCategoriaPublicacion As Integer
        <ForeignKey("idCategoria")>
        Public Overridable Property Enumeraciones As Enumeraciones
        Public Property idCategoria As Nullable(Of Integer)
        Public Property idPublicacion As Nullable(Of Integer)
        <ForeignKey("idPublicacion")>
        Public Overridable Property publicaciones As publicaciones
    End Class

    Partial Public Class celdasinformescontables
        <Key>
        Public Property idCelda As Integer
        Public Property Columna As String
        <InverseProperty("celdasinformescontables")>
        Public Overridable Property cuentasceldasinformescontables As ICollection(Of cuentasceldasinformescontables) = New ObservableCollection(Of cuentasceldasinformescontables)
        Public Property Fila As String
        Public Property Hoja As String
        Public Property idInforme As Nullable(Of Integer)
        <ForeignKey("idInforme")>
        Public Overridable Property informescontables As informescontables
        Public Property NombreCampo As String
    End Class

    Partial Public Class CertificadosPublicos
        <Key>
        Public Property CERT_ID As String
        Public Property CIF As String
        Public Property Codigo As String
        Public Property CodigoPersonal As String
        Public Property ContenedorClaves As Byte()
        Public Property FechaCaducidad As Date
        Public Property FechaValidez As Date
        Public Property Tipo As String
        Public Property TipoContenido As Integer
        Public Property Titulo As String
    End Class

    Partial Public Class citasprevias
        <Key>
        Public Property idCita As Integer
        Public Property Asunto As String
        Public Property CanceladoPorSOLDEREL As Boolean
        Public Property CitaTelefonica As Boolean
        <ForeignKey("idColegiado")>
        Public Overridable Property Colegiados As Colegiados
        <ForeignKey("idDepartamento")>
        Public Overridable Property Departamentos As Departamentos
        Public Property FechaCancelacion As Nullable(Of Date)
        Public Property FechaCreacion As Date
        Public Property FechaHoraFin As Date
        Public Property FechaHoraInicio As Date
        <NotMapped>
        Public Property id_TMP As Integer
        Public Property idColegiado As Nullable(Of Integer)
        Public Property idCorreoCancelacion As Nullable(Of Integer)
        Public Property idDepartamento As Nullable(Of Integer)
        Public Property NumeroExpediente As String
        Public Property Persona As String
        Public Property Tipo As Integer
        Public Property Titulo As String
    End Class

    Partial Public Class clavescaja
        <Key>
        Public Property idClave As Integer
        Public Property Codigo As String
        Public Property CuentaContable As String
        Public Property Descripcion As String
        Public Property modificable As Boolean
        Public Property permite As Boolean
    End Class

    Partial Public Class CodigosPostales
        <Key>
        Public Property idCodigoPostal As Integer
        Public Property CodigoMunicipio As String
        Public Property CodigoPostal As String
        Public Property DescripcionAdicional As String
        <ForeignKey("CodigoMunicipio")>
        Public Overridable Property Municipios As Municipios
    End Class

    Partial Public Class Colaboradores
        <Key>
        Public Property idColaborador As Integer
        Public Property DescripcionTrabajo As String
        <ForeignKey("idDocumento")>
        Public Overridable Property Documentos As Documentos
        <ForeignKey("idEntidad")>
        Public Overridable Property Entidades As Entidades
        Public Property idDocumento As Integer
        Public Property idEntidad As Integer
    End Class

    Partial Public Class Colegiados
        <Key>
        Public Property idColegiado As Integer
        Public Property [Alias] As String
        Public Property Apellidos As String
        <InverseProperty("Colegiados")>
        Public Overridable Property avisoscolegiados As ICollection(Of avisoscolegiados) = New ObservableCollection(Of avisoscolegiados)
        Public Property ClaveServidorFTP As String
        Public Property CodigoPaisCSCAE As String
        Public Property CodigoPostal As String
        Public Property CodigoPostal1 As String
        Public Property CodigoPostal2 As String
        Public Property CodigoPostal3 As String
        Public Property CodigoPostal4 As String
        Public Property CodigoProvinciaResidencia As String
        <InverseProperty("Colegiados")>
        Public Overridable Property datosperitos As ICollection(Of datosperitos) = New ObservableCollection(Of datosperitos)
        Public Property DirectorioFTP As String
        <NotMapped>
        Public Property dni As String
            Get
                Return NIF
            End Get
            Set(value As String)
                NIF = value
            End Set
        End Property
        Public Property Domicilio As String
        Public Property Domicilio1 As String
        Public Property Domicilio2 As String
        Public Property Domicilio3 As String
        Public Property Domicilio4 As String
        Public Property Domicilio_Público As Boolean
        Public Property DomicilioCompleto As String
        Public Property Email As String
        Public Property Email1 As String
        Public Property Email2 As String
        Public Property Email3 As String
        Public Property Email4 As String
        Public Property Email_Público As Boolean
        Public Property EmailSinValidar As String
        <ForeignKey("idTipoColegiado")>
        Public Overridable Property Enumeraciones1 As Enumeraciones
        <ForeignKey("idTipoDomicilio")>
        Public Overridable Property Enumeraciones9 As Enumeraciones
        Public Property EsFuncionario As Boolean
        Public Property EstadoColegial As String
        Public Property EstaColegiadoEnAPYFCOAS As Boolean
        <InverseProperty("Colegiados")>
        Public Overridable Property expedientescolegiados As ICollection(Of expedientescolegiados) = New ObservableCollection(Of expedientescolegiados)
        Public Property FechaAltaDefinitiva As Nullable(Of Date)
        Public Property FechaAltaProvisional As Date
        Public Property FechaAltaSeguro As Nullable(Of Date)
        Public Property FechaBaja As Nullable(Of Date)
        Public Property FechaBajaSeguro As Nullable(Of Date)
        Public Property FechaJubilacion As Nullable(Of Date)
        Public Property FechaNacimiento As Nullable(Of Date)
        Public Property FechaSolicitudBaja As Nullable(Of Date)
        Public Property FechaTitulacion As Nullable(Of Date)
        <ForeignKey("idFicheroFirma")>
        Public Overridable Property FicheroFirmaA As Ficheros
        <ForeignKey("idFicheroFirmaC")>
        Public Overridable Property FicheroFirmaC As Ficheros
        <ForeignKey("idFicheroFoto")>
        Public Overridable Property FicheroFoto As Ficheros
        Public Property IBANCobros As String
        Public Property IBANPagos As String
        Public Property idCausaBaja As Nullable(Of Integer)
        Public Property idCiaSeguro As Integer
        Public Property idColegioResidencia As Integer
        Public Property idFicheroFirma As Nullable(Of Integer)
        Public Property idFicheroFirmaC As Nullable(Of Integer)
        Public Property idFicheroFoto As Nullable(Of Integer)
        Public Property idNacionalidadActual As Integer
        Public Property idTipoColegiado As Nullable(Of Integer)
        Public Property idTipoDireccion1 As Nullable(Of Integer)
        Public Property idTipoDireccion2 As Nullable(Of Integer)
        Public Property idTipoDireccion3 As Nullable(Of Integer)
        Public Property idTipoDireccion4 As Nullable(Of Integer)
        Public Property idTipoDomicilio As Nullable(Of Integer)
        Public Property idTipoDomicilio1 As Nullable(Of Integer)
        Public Property idTipoDomicilio2 As Nullable(Of Integer)
        Public Property idTipoDomicilio3 As Nullable(Of Integer)
        Public Property idTipoDomicilio4 As Nullable(Of Integer)
        Public Property LugarNacimiento As String
        Public Property ModalidadSeguro As String
        <NotMapped>
        Public ReadOnly Property muestraNombreApellidosIdentificacion As String
            Get
                Return (If(Nombre, "") & " " & If(Apellidos, "")).Trim & If(String.IsNullOrEmpty(NIF), "", " (" & NIF & ")")
            End Get
        End Property
        Public Property Nacion As String
        Public Property Nacion1 As String
        Public Property Nacion2 As String
        Public Property Nacion3 As String
        Public Property Nacion4 As String
        Public Property NIF As String
        Public Property Nombre As String
        <NotMapped>
        Public ReadOnly Property NombreCompleto As String
            Get
                Return (If(Nombre, "") & " " & If(Apellidos, "")).Trim
            End Get
        End Property
        Public Property NumeroColegiado As String
        Public Property NumeroConsejo As String
        Public Property NumeroInstalacion As String
        Public Property PaginaWeb As String
        Public Property Pasaporte As String
        Public Property PermisosFTP As String
        Public Property Poblacion As String
        Public Property Poblacion1 As String
        Public Property Poblacion2 As String
        Public Property Poblacion3 As String
        Public Property Poblacion4 As String
        Public Property Provincia As String
        Public Property Provincia1 As String
        Public Property Provincia2 As String
        Public Property Provincia3 As String
        Public Property Provincia4 As String
        Public Property ProvinciaResidencia As String
        Public Property QuierePertenecerAPYFCOAS As Boolean
        Public Property RazonSocial As String
        Public Property Sexo As Integer
        Public Property SKEY As String
        <InverseProperty("Colegiados")>
        Public Overridable Property suscripciones As ICollection(Of suscripciones) = New ObservableCollection(Of suscripciones)
        Public Property Telefono1 As String
        Public Property Telefono11 As String
        Public Property Telefono12 As String
        Public Property Telefono13 As String
        Public Property Telefono14 As String
        Public Property Telefono1_Público As Boolean
        Public Property Telefono2 As String
        Public Property Telefono21 As String
        Public Property Telefono22 As String
        Public Property Telefono23 As String
        Public Property Telefono24 As String
        Public Property Telefono2_Público As Boolean
        Public Property TelefonoMovil As String
        Public Property TelefonoMovil_Publico As Boolean
        Public Property TipoPassword As Integer
    End Class

    Partial Public Class compulsas
        <Key>
        Public Property idCompulsa As Integer
        <ForeignKey("idColegiado")>
        Public Overridable Property Colegiados As Colegiados
        Public Property FechaCompulsa As Nullable(Of Date)
        Public Property FechaCreacion As Date
        Public Property FechaError As Nullable(Of Date)
        Public Property idColegiado As Nullable(Of Integer)
        Public Property MotivoError As String
        Public Property Observaciones As String
        Public Property SHA256FicheroFirmado As String
        Public Property SHA256FicheroOriginal As String
        Public Property Tipo As Integer
        <NotMapped>
        Public ReadOnly Property VerDocumentoCompulsado As String
            Get
                Return "Ver"
            End Get
        End Property
        <NotMapped>
        Public ReadOnly Property VerDocumentoOriginal As String
            Get
                Return "Ver"
            End Get
        End Property
    End Class

    Partial Public Class comunicacionesinternas
        <Key>
        Public Property idComunicacion As Integer
        <InverseProperty("comunicacionesinternas")>
        Public Overridable Property archivosadjuntosci As ICollection(Of archivosadjuntosci) = New ObservableCollection(Of archivosadjuntosci)
        Public Property Asunto As String
        <InverseProperty("comunicacionesinternas")>
        Public Overridable Property destinatarioscomunicacioninterna As ICollection(Of destinatarioscomunicacioninterna) = New ObservableCollection(Of destinatarioscomunicacioninterna)
        Public Property Fecha As Date
        Public Property idPersonaOrigen As Integer
        Public Property idTramite As Nullable(Of Integer)
        <ForeignKey("idTramite")>
        Public Overridable Property tramites As tramites
    End Class

    Partial Public Class conceptosapuntes
        <Key>
        Public Property idConcepto As Integer
        Public Property Codigo As String
        Public Property Concepto As String
        Public Property Descripcion As String
    End Class

    Partial Public Class conceptosfacturas
        <Key>
        Public Property idConcepto As Integer
        Public Property Codigo As String
        Public Property CuentaContable As String
        <NotMapped>
        Public Property DescConcepto As String
            Get
                Return Descripcion
            End Get
            Set(value As String)
                Descripcion = value
            End Set
        End Property
        Public Property Descripcion As String
        Public Property FechaBaja As Nullable(Of Date)
        Public Property PorcentajeIva As Decimal
    End Class

    Partial Public Class conciliacionesbancarias
        <Key>
        Public Property idConciliacion As Integer
        Public Property Año As Nullable(Of Integer)
        <ForeignKey("idCaja")>
        Public Overridable Property cajas As cajas
        Public Property FechaConciliacion As Date
        Public Property idCaja As Integer
        Public Property Mes As Nullable(Of Integer)
        Public Property TotalApuntes As Decimal
        Public Property TotalMovimientosBancarios As Decimal
    End Class

    Partial Public Class Consultas
        <Key>
        Public Property idConsulta As Integer
        <ForeignKey("idColegiado")>
        Public Overridable Property colegiados As Colegiados
        <InverseProperty("Consultas")>
        Public Overridable Property documentosconsultas As ICollection(Of documentosconsultas) = New ObservableCollection(Of documentosconsultas)
        Public Property emailNoColegiado As String
        Public Property FechaFin As Nullable(Of Date)
        Public Property FechaInicio As Date
        Public Property idColegiado As Nullable(Of Integer)
        Public Property iddepartamento As Integer
        Public Property idpersonaasignada As Integer
        Public Property idUsuario As Nullable(Of Integer)
        Public Property Motivo As String
        Public Property NombreNoColegiado As String
        <NotMapped>
        Public Property NumeroColegiado As String
            Get
                Return If(colegiados Is Nothing, Nothing, colegiados.NumeroColegiado)
            End Get
            Set(value As String)
                If colegiados IsNot Nothing Then colegiados.NumeroColegiado = value
            End Set
        End Property
        Public Property OrganismoNoColegiado As String
        Public Property solucionado As Boolean
        Public Property Telefono1NoColegiado As String
        Public Property Telefono2NoColegiado As String
        Public Property textoconsulta As String
        Public Property TextoSolucion As String
        Public Property tipoconsulta As Integer
        Public Property urgente As Boolean
        <ForeignKey("idUsuario")>
        Public Overridable Property usuarios As usuarios
    End Class

    Partial Public Class consultasaarchivo
        <Key>
        Public Property idConsultaArchivo As Integer
        Public Property CIFFactura As String
        Public Property CIFRepresentante As String
        Public Property CodigoMunicipio As String
        Public Property CodigoMunicipioFactura As String
        Public Property CodigoPostal As String
        Public Property CodigoPostalFactura As String
        Public Property idRegistroEntrada As Nullable(Of Integer)
        Public Property idTrabajo As Nullable(Of Integer)
        Public Property idTramite As Nullable(Of Integer)
        <ForeignKey("CodigoMunicipio")>
        Public Overridable Property Municipios As Municipios
        <ForeignKey("CodigoMunicipioFactura")>
        Public Overridable Property MunicipiosFactura As Municipios
        <ForeignKey("idRegistroEntrada")>
        Public Overridable Property RegistroEntrada As RegistroEntrada
        <ForeignKey("idTrabajo")>
        Public Overridable Property Trabajos As Trabajos
        <ForeignKey("idTramite")>
        Public Overridable Property tramites As tramites
    End Class

    Partial Public Class consultasweb
        <Key>
        Public Property idConsulta As Integer
        <ForeignKey("idCorreo")>
        Public Overridable Property Correos As Correos
        Public Property Cuerpo As String
        Public Property Email As String
        Public Property Estado As Integer
        Public Property FechaEstado As Date
        <NotMapped>
        Public Property FK_Correo As Nullable(Of Integer)
            Get
                Return idCorreo
            End Get
            Set(value As Nullable(Of Integer))
                idCorreo = value
            End Set
        End Property
        Public Property idColegiado As Nullable(Of Integer)
        Public Property idCorreo As Nullable(Of Integer)
        Public Property idDepartamento As Nullable(Of Integer)
        Public Property idPersonaAsignada As Nullable(Of Integer)
        Public Property RazonSocial As String
    End Class

    Partial Public Class contactosmunicipios
        <Key>
        Public Property idContacto As Integer
        Public Property CodigoMunicipio As String
        Public Property Descripcion As String
        Public Property DocumentoIdentidad As String
        Public Property Email As String
        <ForeignKey("CodigoMunicipio")>
        Public Overridable Property Municipios As Municipios
        Public Property Telefono As String
    End Class

    Partial Public Class Correos
        <Key>
        Public Property idCorreo As Integer
        <NotMapped>
        Public Property Adjuntos As String
            Get
                Return If(Ficheros Is Nothing, Nothing, Ficheros.NombreFichero)
            End Get
            Set(value As String)
                If Ficheros IsNot Nothing Then Ficheros.NombreFichero = value
            End Set
        End Property
        Public Property Asunto As String
        Public Property Cuerpo As String
        <NotMapped>
        Public Property De As String
            Get
                Return Remitente
            End Get
            Set(value As String)
                Remitente = value
            End Set
        End Property
        Public Property Destinatario As String
        Public Property DestinatarioCC As String
        Public Property DestinatarioCCO As String
        <NotMapped>
        Public Property Dia As Nullable(Of Date)
            Get
                Return FechaCreacion
            End Get
            Set(value As Nullable(Of Date))
                FechaCreacion = value
            End Set
        End Property
        <NotMapped>
        Public Property DireccionesCopia As String
            Get
                Return DestinatarioCC
            End Get
            Set(value As String)
                DestinatarioCC = value
            End Set
        End Property
        <NotMapped>
        Public Property DireccionesDestino As String
            Get
                Return Destinatario
            End Get
            Set(value As String)
                Destinatario = value
            End Set
        End Property
        Public Property DireccionRespuesta As String
        <NotMapped>
        Public Property DirecEmail As String
            Get
                Return Destinatario
            End Get
            Set(value As String)
                Destinatario = value
            End Set
        End Property
        Public Property Estado As Integer
        Public Property FechaCreacion As Nullable(Of Date)
        Public Property FechaEnvio As Nullable(Of Date)
        Public Property FechaEstado As Nullable(Of Date)
        <NotMapped>
        Public Property FechaHora As Nullable(Of Date)
            Get
                Return FechaCreacion
            End Get
            Set(value As Nullable(Of Date))
                FechaCreacion = value
            End Set
        End Property
        Public Property FechaProgramada As Nullable(Of Date)
        <ForeignKey("idFichero")>
        Public Overridable Property Ficheros As Ficheros
        Public Property idAplicacion As Nullable(Of Integer)
        Public Property idColegiado As Nullable(Of Integer)
        Public Property idcuenta As Nullable(Of Integer)
        Public Property idFichero As Nullable(Of Integer)
        Public Property Prioridad As Nullable(Of Integer)
        Public Property Remitente As String
        Public Property Tipo As String
    End Class

    Partial Public Class CRL
        <Key, Column(Order:=0)>
        Public Property CERT_ID As String
        <Key, Column(Order:=1)>
        Public Property Numero_CRL As Long
        Public Property Codigo As String
        Public Property Contenedor_CRL As Byte()
        Public Property Fecha_Creacion As Date
        Public Property Fecha_Proxima_Actualizacion As Date
        Public Property Tipo_Contenido As Integer
        Public Property Titulo As String
    End Class

    Partial Public Class cuentas
        <Key>
        Public Property idCuenta As Integer
        <InverseProperty("cuentas")>
        Public Overridable Property apuntes As ICollection(Of apuntes) = New ObservableCollection(Of apuntes)
        Public Property DebeAbril As Decimal
        Public Property DebeAgosto As Decimal
        Public Property DebeDiciembre As Decimal
        Public Property DebeEnero As Decimal
        Public Property DebeFebrero As Decimal
        Public Property DebeJulio As Decimal
        Public Property DebeJunio As Decimal
        Public Property DebeMarzo As Decimal
        Public Property DebeMayo As Decimal
        Public Property DebeNoviembre As Decimal
        Public Property DebeOctubre As Decimal
        Public Property DebeRef As Decimal
        Public Property DebeSeptiembre As Decimal
        Public Property Denominacion As String
        Public Property Descripcion As String
        <ForeignKey("idEjercicio")>
        Public Overridable Property ejercicioscontables As ejercicioscontables
        Public Property EsCuentaFinal As Boolean
        Public Property HaberAbril As Decimal
        Public Property HaberAgosto As Decimal
        Public Property HaberDiciembre As Decimal
        Public Property HaberEnero As Decimal
        Public Property HaberFebrero As Decimal
        Public Property HaberJulio As Decimal
        Public Property HaberJunio As Decimal
        Public Property HaberMarzo As Decimal
        Public Property HaberMayo As Decimal
        Public Property HaberNoviembre As Decimal
        Public Property HaberOctubre As Decimal
        Public Property HaberRef As Decimal
        Public Property HaberSeptiembre As Decimal
        Public Property idEjercicio As Integer
        Public Property Mote As String
        Public Property NumeroCuenta As String
        Public Property Observaciones As String
        Public Property PresupuestoAbril As Decimal
        Public Property PresupuestoAgosto As Decimal
        Public Property PresupuestoDiciembre As Decimal
        Public Property PresupuestoEnero As Decimal
        Public Property PresupuestoFebrero As Decimal
        Public Property PresupuestoJulio As Decimal
        Public Property PresupuestoJunio As Decimal
        Public Property PresupuestoMarzo As Decimal
        Public Property PresupuestoMayo As Decimal
        Public Property PresupuestoNoviembre As Decimal
        Public Property PresupuestoOctubre As Decimal
        Public Property PresupuestoSeptiembre As Decimal
        Public Property TotalDebe As Decimal
        Public Property TotalHaber As Decimal
        Public Property TotalPresupuestado As Decimal
        <DatabaseGenerated(DatabaseGeneratedOption.Computed)>
        Public Property TotalSaldo As Decimal
        <DatabaseGenerated(DatabaseGeneratedOption.Computed)>
        Public Property TotalSaldoAntesCierre As Decimal
        Public Property TotalSaldoRef As Decimal
    End Class

    Partial Public Class cuentasceldasinformescontables
        <Key>
        Public Property idCuentaCelda As Integer
        <ForeignKey("idCelda")>
        Public Overridable Property celdasinformescontables As celdasinformescontables
        Public Property Eliminacion As Boolean
        Public Property Factor As Decimal
        Public Property idCelda As Nullable(Of Integer)
        <NotMapped>
        Public Property idCuentasCeldas As Integer
            Get
                Return idCuentaCelda
            End Get
            Set(value As Integer)
                idCuentaCelda = value
            End Set
        End Property
        Public Property NumeroCuenta As String
        Public Property SoloSiNegativo As Boolean
        Public Property SoloSiPositivo As Boolean
    End Class

    Partial Public Class cuentascorreo
        <Key>
        Public Property idCuenta As Integer
        Public Property Codigo As String
        Public Property CuentaCorreo As String
        Public Property Remitente As String
    End Class

    Partial Public Class datospartidosjudiciales
        <Key>
        Public Property idDatoPartidoJudicial As Integer
        <ForeignKey("idDatoPerito")>
        Public Overridable Property datosperitos As datosperitos
        Public Property idDatoPerito As Nullable(Of Integer)
        Public Property idPartidoJudicial As Integer
        <ForeignKey("idPartidoJudicial")>
        Public Overridable Property partidosjudiciales As partidosjudiciales
    End Class

    Partial Public Class datosperitos
        <Key>
        Public Property idDatoPerito As Integer
        Public Property CesionDatos As Boolean
        <ForeignKey("idColegiado")>
        Public Overridable Property Colegiados As Colegiados
        <InverseProperty("datosperitos")>
        Public Overridable Property datospartidosjudiciales As ICollection(Of datospartidosjudiciales) = New ObservableCollection(Of datospartidosjudiciales)
        <NotMapped>
        Public Property FechaAlta As Date
            Get
                Return FechaInscripcion
            End Get
            Set(value As Date)
                FechaInscripcion = value
            End Set
        End Property
        Public Property FechaBaja As Nullable(Of Date)
        Public Property FechaInscripcion As Date
        Public Property idColegiado As Integer
        Public Property idInscripcion As Integer
        <ForeignKey("idInscripcion")>
        Public Overridable Property inscripcionesperitosyforenses As inscripcionesperitosyforenses
        Public Property JusticiaGratuita As Boolean
        Public Property PerteneceAPYFCOAS As Boolean
        Public Property QuierePertenecerAPYFCOAS As Boolean
    End Class

    Partial Public Class delegacionesvotos
        <Key>
        Public Property idDelegacion As Integer
        <ForeignKey("idAsamblea")>
        Public Overridable Property asambleas As asambleas
        Public Property CIFColegiadoRepresentado As String
        Public Property CIFFirmantePDF As String
        Public Property CorrectoGeneral As Boolean
        Public Property FechaHoraComprobacion As Date
        <ForeignKey("idFicheroOCSP")>
        Public Overridable Property Ficheros As Ficheros
        <ForeignKey("idFicheroPDF")>
        Public Overridable Property Ficheros1 As Ficheros
        Public Property FirmaCorrecta As Boolean
        Public Property idAsamblea As Nullable(Of Integer)
        Public Property idFicheroOCSP As Nullable(Of Integer)
        Public Property idFicheroPDF As Nullable(Of Integer)
        Public Property Mensajes As String
        Public Property NombreColegiadoRepresentadoPDF As String
        Public Property NombreColegiadoRepresentadoSOLDEREL As String
        Public Property NombreColegiadoRepresentantePDF As String
        Public Property NombreColegiadoRepresentanteSOLDEREL As String
        Public Property NombreFichero As String
        Public Property NumeroColegiadoRepresentadoPDF As String
        Public Property NumeroColegiadoRepresentadoSOLDEREL As String
        Public Property NumeroColegiadoRepresentantePDF As String
        Public Property NumeroColegiadoRepresentanteSOLDEREL As String
        Public Property RegistroManual As Boolean
        Public Property SHA256FicheroPDF As String
        Public Property TextoOCSP As String
    End Class

    Partial Public Class Departamentos
        <Key>
        Public Property idDepartamento As Integer
        <InverseProperty("Departamentos")>
        Public Overridable Property citasprevias As ICollection(Of citasprevias) = New ObservableCollection(Of citasprevias)
        Public Property Codigo As String
        <NotMapped>
        Public Property Descripcion As String
            Get
                Return Nombre
            End Get
            Set(value As String)
                Nombre = value
            End Set
        End Property
        Public Property email As String
        <InverseProperty("Departamentos")>
        Public Overridable Property excepcioneshorariosdepartamentos As ICollection(Of excepcioneshorariosdepartamentos) = New ObservableCollection(Of excepcioneshorariosdepartamentos)
        Public Property HoraFinCitas As Nullable(Of Date)
        Public Property HoraInicioCitas As Nullable(Of Date)
        Public Property idDepartamentoPadre As Nullable(Of Integer)
        Public Property Nombre As String
        Public Property VisibleEnCitas As Boolean
        Public Property VisibleEnConsultasLlamadas As Boolean
    End Class

    Partial Public Class desglosedocumentos
        <Key>
        Public Property idDesglose As Integer
        <ForeignKey("idCalculo")>
        Public Overridable Property calculoscostesvisado As calculoscostesvisado
        Public Property CReal As Decimal
        Public Property Descripcion As String
        Public Property GradoComplejidad As Nullable(Of Integer)
        Public Property GradoReforma As Nullable(Of Integer)
        Public Property GradoReformado As Nullable(Of Integer)
        Public Property GradoReformaDSU As Nullable(Of Integer)
        Public Property idCalculo As Nullable(Of Integer)
        Public Property idPrecioReferencia As Nullable(Of Integer)
        Public Property idTipoDocumento As Nullable(Of Integer)
        Public Property idTipoDocumentoSOLDEREL As Nullable(Of Integer)
        Public Property Metros As Decimal
        <ForeignKey("idPrecioReferencia")>
        Public Overridable Property preciosreferencia As preciosreferencia
        <ForeignKey("idTipoDocumento")>
        Public Overridable Property TiposDocumentos As TiposDocumentos
        <InverseProperty("desglosedocumentos")>
        Public Overridable Property usosdesglosedocumentos As ICollection(Of usosdesglosedocumentos) = New ObservableCollection(Of usosdesglosedocumentos)
    End Class

    Partial Public Class desglosetiposdocumentoscoas
        <Key>
        Public Property idDesglose As Integer
        Public Property Descripcion As String
        ' 100 when the line is matched to no document type of the association, else 0 (the
        ' breakdown grid of ucTipoDocumentoSOLDEREL marks the lines at 100).
        <NotMapped>
        Public ReadOnly Property Discrepancia As Integer
            Get
                Return If(idTipoDocumento.HasValue, 0, 100)
            End Get
        End Property
        Public Property Fichero As String
        Public Property idTipoDocumento As Nullable(Of Integer)
        Public Property idTipoDocumentosSOLDEREL As Integer
        <ForeignKey("idTipoDocumento")>
        Public Overridable Property TiposDocumento As TiposDocumentos
        <ForeignKey("idTipoDocumentosSOLDEREL")>
        Public Overridable Property tiposdocumentosSOLDEREL As tiposdocumentosSOLDEREL
    End Class

    Partial Public Class destinatarioscomunicacioninterna
        <Key>
        Public Property idDestinatario As Integer
        <ForeignKey("idComunicacion")>
        Public Overridable Property comunicacionesinternas As comunicacionesinternas
        <ForeignKey("idDepartamento")>
        Public Overridable Property Departamentos As Departamentos
        Public Property FechaVistoDepartamento As Nullable(Of Date)
        Public Property idComunicacion As Nullable(Of Integer)
        Public Property idDepartamento As Nullable(Of Integer)
        Public Property idPersona As Nullable(Of Integer)
        <ForeignKey("idPersona")>
        Public Overridable Property Personas As Personas
    End Class

    Partial Public Class DestinatariosRegEnt
        <Key>
        Public Property idDestinatario As Integer
        Public Property CorreoElectronico As String
        <ForeignKey("idCorreo")>
        Public Overridable Property Correos As Correos
        <ForeignKey("idDepartamento")>
        Public Overridable Property Departamentos As Departamentos
        Public Property EnviarACorreoDirecto As Boolean
        Public Property FechaVistoDepartamento As Nullable(Of Date)
        Public Property idCorreo As Nullable(Of Integer)
        Public Property idDepartamento As Nullable(Of Integer)
        Public Property idPersona As Nullable(Of Integer)
        Public Property idRegistroEntrada As Nullable(Of Integer)
        <ForeignKey("idPersona")>
        Public Overridable Property Personas As Personas
        <ForeignKey("idRegistroEntrada")>
        Public Overridable Property RegistroEntrada As RegistroEntrada
    End Class

    Partial Public Class DestinatariosTipoRegEnt
        <Key>
        Public Property idDestinatario As Integer
        <ForeignKey("idDepartamento")>
        Public Overridable Property Departamentos As Departamentos
        Public Property EnviarACorreoDirecto As Boolean
        ' The recipient person, as the entry register reads it (0 on a department's row).
        <NotMapped>
        Public Property idComunicante As Integer
            Get
                Return idPersona.GetValueOrDefault
            End Get
            Set(value As Integer)
                idPersona = value
            End Set
        End Property
        Public Property idDepartamento As Nullable(Of Integer)
        Public Property idPersona As Nullable(Of Integer)
        Public Property idTipoRegistroEntrada As Nullable(Of Integer)
        <ForeignKey("idPersona")>
        Public Overridable Property Personas As Personas
        <ForeignKey("idTipoRegistroEntrada")>
        Public Overridable Property TiposRegistroEntrada As TiposRegistroEntrada
    End Class

    Partial Public Class detalleminutas
        <Key>
        Public Property idDetalle As Integer
        Public Property idMinuta As Integer
        <ForeignKey("idMinuta")>
        Public Overridable Property minutas As minutas
    End Class

    Partial Public Class detallesfacturasemitidas
        <Key>
        Public Property idDetalle As Integer
        Public Property Cantidad As Decimal
        <ForeignKey("idConcepto")>
        Public Overridable Property conceptosfacturas As conceptosfacturas
        Public Property Descripcion As String
        <ForeignKey("idFactura")>
        Public Overridable Property facturasemitidas As facturasemitidas
        Public Property idConcepto As Nullable(Of Integer)
        Public Property idFactura As Nullable(Of Integer)
        Public Property Importe As Decimal
        Public Property PorcentajeIVA As Decimal
    End Class

    Partial Public Class DetallesFacturasRecibidas
        <Key>
        Public Property idDetalle As Integer
        Public Property CuentaGastos As String
        <ForeignKey("idFactura")>
        Public Overridable Property FacturasRecibidas As FacturasRecibidas
        Public Property idConcepto As Integer
        Public Property idFactura As Nullable(Of Integer)
        Public Property Importe As Decimal
        Public Property PorcentajeIVA As Decimal
        Public Property PorcentajeRE As Decimal
    End Class

    Partial Public Class detallesliquidaciones
        <Key>
        Public Property idDetalle As Integer
        Public Property idLiquidacion As Integer
        <ForeignKey("idLiquidacion")>
        Public Overridable Property liquidaciones As liquidaciones
    End Class

    Partial Public Class detallesmovimientoscaja
        <Key>
        Public Property idDetalle As Integer
        <ForeignKey("idClave")>
        Public Overridable Property clavescaja As clavescaja
        <ForeignKey("idFacturaEmitida")>
        Public Overridable Property facturasemitidas As facturasemitidas
        <ForeignKey("idFacturaRecibida")>
        Public Overridable Property FacturasRecibidas As FacturasRecibidas
        Public Property idClave As Nullable(Of Integer)
        Public Property Identificacion As String
        Public Property idFacturaEmitida As Nullable(Of Integer)
        Public Property idFacturaRecibida As Nullable(Of Integer)
        Public Property idMovimiento As Integer
        Public Property ImporteEntrada As Decimal
        Public Property ImporteSalida As Decimal
        <ForeignKey("idMovimiento")>
        Public Overridable Property movimientoscaja As movimientoscaja
    End Class

    Partial Public Class Documentos
        <Key>
        Public Property idDocumento As Integer
        <InverseProperty("Documentos")>
        Public Overridable Property ArqInter As ICollection(Of ArqInter) = New ObservableCollection(Of ArqInter)
        <InverseProperty("Documentos")>
        Public Overridable Property calculoscostesvisado As ICollection(Of calculoscostesvisado) = New ObservableCollection(Of calculoscostesvisado)
        <InverseProperty("Documentos")>
        Public Overridable Property Colaboradores As ICollection(Of Colaboradores) = New ObservableCollection(Of Colaboradores)
        Public Property Documento As String
        <ForeignKey("idEstadoActual")>
        Public Overridable Property estadoscolegio As estadoscolegio
        <InverseProperty("Documentos")>
        Public Overridable Property facturasemitidas As ICollection(Of facturasemitidas) = New ObservableCollection(Of facturasemitidas)
        Public Property FechaCreacion As Date
        Public Property FechaEntrada As Nullable(Of Date)
        Public Property FechaTramitacionGUMA As Nullable(Of Date)
        <InverseProperty("Documentos")>
        Public Overridable Property FicherosColegiados As ICollection(Of FicherosColegiados) = New ObservableCollection(Of FicherosColegiados)
        <InverseProperty("Documentos")>
        Public Overridable Property FicherosColegio As ICollection(Of FicherosColegio) = New ObservableCollection(Of FicherosColegio)
        <InverseProperty("Documentos")>
        Public Overridable Property gestionesdocumentos As ICollection(Of gestionesdocumentos) = New ObservableCollection(Of gestionesdocumentos)
        <InverseProperty("Documentos")>
        Public Overridable Property historicosestados As ICollection(Of historicosestados) = New ObservableCollection(Of historicosestados)
        Public Property idDocumentoRef1 As Nullable(Of Integer)
        Public Property idDocumentoRef2 As Nullable(Of Integer)
        Public Property idEstado As Integer
        Public Property idEstadoActual As Nullable(Of Integer)
        Public Property idTipoDocumento As Nullable(Of Integer)
        Public Property idTipoDocumentoSOLDEREL As Nullable(Of Integer)
        Public Property idTrabajo As Integer
        Public Property ImportePagado As Nullable(Of Decimal)
        <InverseProperty("Documentos")>
        Public Overridable Property minutas As ICollection(Of minutas) = New ObservableCollection(Of minutas)
        <InverseProperty("Documentos")>
        Public Overridable Property notasvisado As ICollection(Of notasvisado) = New ObservableCollection(Of notasvisado)
        Public Property NRL As String
        Public Property NumeroExpedienteDocumento As String
        <InverseProperty("Documentos")>
        Public Overridable Property Propiedades As ICollection(Of Propiedades) = New ObservableCollection(Of Propiedades)
        <InverseProperty("Documentos")>
        Public Overridable Property registroencadenado As ICollection(Of registroencadenado) = New ObservableCollection(Of registroencadenado)
        <ForeignKey("idTipoDocumento")>
        Public Overridable Property TiposDocumentos As TiposDocumentos
        <ForeignKey("idTrabajo")>
        Public Overridable Property Trabajos As Trabajos
        Public Property UltimoEnvio As String
    End Class

    Partial Public Class documentosconsultas
        <Key>
        Public Property idDocumentoConsulta As Integer
        <ForeignKey("idConsulta")>
        Public Overridable Property Consultas As Consultas
        <ForeignKey("idDocumento")>
        Public Overridable Property Documentos As Documentos
        Public Property idConsulta As Nullable(Of Integer)
        Public Property idDocumento As Integer
    End Class

    Partial Public Class ejercicioscontables
        <Key>
        Public Property idEjercicio As Integer
        <ForeignKey("idAsientoApertura")>
        Public Overridable Property AsientoApertura As asientos
        <ForeignKey("idAsientoRegularizacion")>
        Public Overridable Property AsientoRegularizacion As asientos
        <InverseProperty("ejercicioscontables")>
        Public Overridable Property asientos As ICollection(Of asientos) = New ObservableCollection(Of asientos)
        <InverseProperty("ejercicioscontables")>
        Public Overridable Property cuentas As ICollection(Of cuentas) = New ObservableCollection(Of cuentas)
        Public Property Descripcion As String
        Public Property FechaApertura As Date
        Public Property FechaCierre As Nullable(Of Date)
        Public Property FechaFin As Date
        Public Property FechaInicio As Date
        Public Property idAsientoApertura As Nullable(Of Integer)
        Public Property idAsientoRegularizacion As Nullable(Of Integer)
        <NotMapped>
        Public Property NumeroEjercicio As String
            Get
                Return Descripcion
            End Get
            Set(value As String)
                Descripcion = value
            End Set
        End Property
    End Class

    Partial Public Class elecciones
        <Key>
        Public Property idEleccion As Integer
        Public Property CorreoCopiaOculta As String
        Public Property Descripcion As String
        Public Property FechaEleccion As Date
        Public Property FechaFinalizacionSolicitudVotoPorCorreo As Date
        Public Property FechaFinPruebas As Date
        Public Property FechaFinSolicitudesVotoEnvioADomicilio As Nullable(Of Date)
        Public Property NIFAutenticidadSOLDEREL As String
        Public Property NombreCampoEnvioPresencial As String
        Public Property NombreCampoNumeroColegiado As String
        <InverseProperty("elecciones")>
        Public Overridable Property participanteselecciones As ICollection(Of participanteselecciones) = New ObservableCollection(Of participanteselecciones)
        Public Property SHA256FicheroPlantilla As String
        <InverseProperty("elecciones")>
        Public Overridable Property solicitudesvotosporcorreo As ICollection(Of solicitudesvotosporcorreo) = New ObservableCollection(Of solicitudesvotosporcorreo)
        Public Property ValorCampoEnvioPresencial As String
    End Class

    Partial Public Class Entidades
        <Key>
        Public Property idEntidad As Integer
        <InverseProperty("Entidades")>
        Public Overridable Property ArqInter As ICollection(Of ArqInter) = New ObservableCollection(Of ArqInter)
        Public Property CIF As String
        Public Property CIFRepresentante As String
        Public Property CodigoPostal As String
        <InverseProperty("Entidades")>
        Public Overridable Property Colaboradores As ICollection(Of Colaboradores) = New ObservableCollection(Of Colaboradores)
        Public Property Domicilio As String
        Public Property Email As String
        Public Property EsAsociado As Nullable(Of Boolean)
        Public Property EsComunicante As Boolean
        Public Property idColegiadoAlta As Nullable(Of Integer)
        Public Property idTipoDomicilio As Integer
        Public Property Poblacion As String
        <InverseProperty("Entidades")>
        Public Overridable Property Propiedades As ICollection(Of Propiedades) = New ObservableCollection(Of Propiedades)
        Public Property Provincia As String
        Public Property RazonSocial As String
        <InverseProperty("Entidades")>
        Public Overridable Property RegistroEntrada As ICollection(Of RegistroEntrada) = New ObservableCollection(Of RegistroEntrada)
        <InverseProperty("Entidades")>
        Public Overridable Property RegistroSalida As ICollection(Of RegistroSalida) = New ObservableCollection(Of RegistroSalida)
        Public Property Telefono1 As String
    End Class

    Partial Public Class Enumeraciones
        <Key>
        Public Property idEnumeracion As Integer
        Public Property Codigo As String
        <NotMapped>
        Public Property Denominacion As String
            Get
                Return Descripcion
            End Get
            Set(value As String)
                Descripcion = value
            End Set
        End Property
        Public Property Descripcion As String
        <NotMapped>
        Public Property DESCVAL As String
            Get
                Return Descripcion
            End Get
            Set(value As String)
                Descripcion = value
            End Set
        End Property
        Public Property EnumVF As String
        Public Property EsAgenda As Boolean
        Public Property EsNoticia As Boolean
        Public Property Fecha1 As Nullable(Of Date)
        Public Property Fecha2 As Nullable(Of Date)
        <ForeignKey("idGrupoEnumeracion")>
        Public Overridable Property GruposEnumeraciones As GruposEnumeraciones
        <NotMapped>
        Public Property ID As Integer
            Get
                Return idEnumeracion
            End Get
            Set(value As Integer)
                idEnumeracion = value
            End Set
        End Property
        Public Property idGrupoEnumeracion As Nullable(Of Integer)
        <NotMapped>
        Public Property idMiembro As Integer
            Get
                Return idEnumeracion
            End Get
            Set(value As Integer)
                idEnumeracion = value
            End Set
        End Property
        <NotMapped>
        Public Property idValor As Integer
            Get
                Return idEnumeracion
            End Get
            Set(value As Integer)
                idEnumeracion = value
            End Set
        End Property
        <NotMapped>
        Public Property KeyEnumeraciones As Integer
            Get
                Return idEnumeracion
            End Get
            Set(value As Integer)
                idEnumeracion = value
            End Set
        End Property
        Public Property SubCodigo As String
        Public Property ValorAlfabetico1 As String
        Public Property ValorAlfabetico2 As String
        Public Property ValorAlfabetico3 As String
        Public Property ValorAlfabeticoLargo As String
        Public Property ValorNumerico1 As Nullable(Of Double)
        Public Property ValorNumerico3 As Nullable(Of Double)
    End Class

    Partial Public Class estadosap
        <Key>
        Public Property idEstadoAP As Integer
        Public Property Codigo As String
        Public Property Descripcion As String
        <ForeignKey("idEstadoColegio")>
        Public Overridable Property estadoscolegio As estadoscolegio
        Public Property idEstadoColegio As Integer
    End Class

    Partial Public Class estadoscolegio
        <Key>
        Public Property idEstadoColegio As Integer
        Public Property Codigo As String
        Public Property Descripcion As String
        <InverseProperty("estadoscolegio")>
        Public Overridable Property estadosap As ICollection(Of estadosap) = New ObservableCollection(Of estadosap)
    End Class

    Partial Public Class estadostramites
        <Key>
        Public Property idEstado As Integer
        Public Property Codigo As String
        Public Property CodigoDescripcion As String
        Public Property Descripcion As String
        <InverseProperty("estadostramites")>
        Public Overridable Property estadostramitessiguientes1 As ICollection(Of estadostramitessiguientes) = New ObservableCollection(Of estadostramitessiguientes)
        <InverseProperty("estadostramites")>
        Public Overridable Property tiposactuacionestramites As ICollection(Of tiposactuacionestramites) = New ObservableCollection(Of tiposactuacionestramites)
    End Class

    ' The states that may follow a state (idEstadoSiguiente) in the licence procedures.
    Partial Public Class estadostramitessiguientes
        <Key, Column(Order:=0)>
        Public Property idEstado As Integer
        <Key, Column(Order:=1)>
        Public Property idEstadoSiguiente As Integer
        <ForeignKey("idEstado")>
        Public Overridable Property estadostramites As estadostramites
    End Class

    Partial Public Class excepcioneshorariosdepartamentos
        <Key>
        Public Property idExcepcionHorario As Integer
        <ForeignKey("idDepartamento")>
        Public Overridable Property Departamentos As Departamentos
        Public Property FechaFin As Date
        Public Property FechaInicio As Date
        Public Property HoraFin As Nullable(Of Date)
        Public Property HoraInicio As Nullable(Of Date)
        Public Property idDepartamento As Nullable(Of Integer)
        <NotMapped>
        Public Property idTMP As Integer
    End Class

    Partial Public Class expedientescolegiados
        <Key>
        Public Property idExpediente As Integer
        <ForeignKey("idColegiado")>
        Public Overridable Property Colegiados As Colegiados
        Public Property Descripcion As String
        <ForeignKey("idSubtipo")>
        Public Overridable Property Enumeraciones1 As Enumeraciones
        Public Property Fecha As Nullable(Of Date)
        Public Property FechaFin As Nullable(Of Date)
        Public Property idColegiado As Integer
        Public Property idSubtipo As Nullable(Of Integer)
        Public Property idTipo As Integer
    End Class

    Partial Public Class extractosbancarios
        <Key>
        Public Property idExtracto As Integer
        <ForeignKey("idCaja")>
        Public Overridable Property cajas As cajas
        Public Property idCaja As Integer
        <InverseProperty("extractosbancarios")>
        Public Overridable Property movimientosbancarios As ICollection(Of movimientosbancarios) = New ObservableCollection(Of movimientosbancarios)
    End Class

    Partial Public Class facturasemitidas
        <Key>
        Public Property idFactura As Integer
        <ForeignKey("idAsiento")>
        Public Overridable Property asientos As asientos
        Public Property BaseImponible1 As Decimal
        Public Property BaseImponible2 As Decimal
        Public Property BaseImponible3 As Decimal
        Public Property CodigoMinuta As String
        Public Property CodigoMunicipio As String
        Public Property CodigoPostal As String
        Public Property CuotaIRPF As Decimal
        <InverseProperty("facturasemitidas")>
        Public Overridable Property detallesfacturasemitidas As ICollection(Of detallesfacturasemitidas) = New ObservableCollection(Of detallesfacturasemitidas)
        <InverseProperty("facturasemitidas")>
        Public Overridable Property detallesmovimientoscaja As ICollection(Of detallesmovimientoscaja) = New ObservableCollection(Of detallesmovimientoscaja)
        <ForeignKey("idDocumento")>
        Public Overridable Property Documentos As Documentos
        Public Property Domicilio As String
        Public Property EstadoVerifactu As Integer
        <InverseProperty("facturasemitidas2")>
        Public Overridable Property facturasemitidas1 As ICollection(Of facturasemitidas) = New ObservableCollection(Of facturasemitidas)
        <ForeignKey("idFacturaRectificativa")>
        Public Overridable Property facturasemitidas2 As facturasemitidas
        Public Property FechaContabilizacion As Nullable(Of Date)
        Public Property FechaEmision As Date
        Public Property FechaFactura As Nullable(Of Date)
        Public Property FechaPago As Nullable(Of Date)
        Public Property idAsiento As Nullable(Of Integer)
        Public Property idDocumento As Nullable(Of Integer)
        Public Property idFacturaRectificativa As Nullable(Of Integer)
        Public Property idPago As Nullable(Of Integer)
        Public Property idPais As Nullable(Of Integer)
        Public Property idSerieFactura As Integer
        Public Property idTipo As Nullable(Of Integer)
        Public Property idTipoDomicilio As Nullable(Of Integer)
        Public Property ImporteIVA1 As Decimal
        Public Property ImporteIVA2 As Decimal
        Public Property ImporteIVA3 As Decimal
        Public Property ImportePagado As Decimal
        Public Property Nacion As String
        Public Property NIF As String
        Public Property NumeroFactura As String
        Public Property Observaciones As String
        <ForeignKey("idPago")>
        Public Overridable Property pagostelematicos As pagostelematicos
        Public Property Poblacion As String
        Public Property PorcentajeIRPF As Decimal
        Public Property PorcentajeIVA1 As Nullable(Of Decimal)
        Public Property PorcentajeIVA2 As Decimal
        Public Property PorcentajeIVA3 As Decimal
        Public Property Provincia As String
        Public Property RazonSocial As String
        <InverseProperty("facturasemitidas")>
        Public Overridable Property registrosverifactu As ICollection(Of registrosverifactu) = New ObservableCollection(Of registrosverifactu)
        <ForeignKey("idSerieFactura")>
        Public Overridable Property seriesfacturas As seriesfacturas
        Public Property TotalFactura As Decimal
    End Class

    Partial Public Class FacturasRecibidas
        <Key>
        Public Property idFactura As Integer
        <NotMapped>
        Public Property idFacturaRecibida As Integer
            Get
                Return idFactura
            End Get
            Set(value As Integer)
                idFactura = value
            End Set
        End Property
        <ForeignKey("idAsiento")>
        Public Overridable Property asientos As asientos
        Public Property Codigo As String
        Public Property CodigoMunicipio As String
        Public Property CodigoPostal As String
        Public Property CuentaContable As String
        <InverseProperty("FacturasRecibidas")>
        Public Overridable Property DetallesFacturasRecibidas As ICollection(Of DetallesFacturasRecibidas) = New ObservableCollection(Of DetallesFacturasRecibidas)
        <InverseProperty("FacturasRecibidas")>
        Public Overridable Property detallesmovimientoscaja As ICollection(Of detallesmovimientoscaja) = New ObservableCollection(Of detallesmovimientoscaja)
        Public Property Domicilio As String
        <ForeignKey("idTipo")>
        Public Overridable Property Enumeraciones As Enumeraciones
        Public Property EstadoPago As Nullable(Of Integer)
        Public Property EstadoVisado As Nullable(Of Integer)
        Public Property FechaContabilizacion As Nullable(Of Date)
        Public Property FechaFactura As Date
        Public Property FechaFirmaDigital As Nullable(Of Date)
        Public Property FechaListoParaFirma As Nullable(Of Date)
        Public Property FechaRegistro As Date
        Public Property FechaVBAdministrativo As Nullable(Of Date)
        Public Property FormaPago As Nullable(Of Integer)
        Public Property idAsiento As Nullable(Of Integer)
        Public Property idProveedor As Nullable(Of Integer)
        Public Property idTipo As Nullable(Of Integer)
        Public Property IdTipoDomicilio As Integer
        Public Property idUsuarioListoParaFirma As Nullable(Of Integer)
        <NotMapped>
        Public Property idUsuarioSupConta As Nullable(Of Integer)
            Get
                Return idUsuarioVBAdministrativo
            End Get
            Set(value As Nullable(Of Integer))
                idUsuarioVBAdministrativo = value
            End Set
        End Property
        Public Property idUsuarioVBAdministrativo As Nullable(Of Integer)
        <NotMapped>
        Public Property ImporteIVA As Decimal
            Get
                Return TotalIVA
            End Get
            Set(value As Decimal)
                TotalIVA = value
            End Set
        End Property
        <NotMapped>
        Public Property ImporteNeto As Decimal
            Get
                Return TotalBaseImponible
            End Get
            Set(value As Decimal)
                TotalBaseImponible = value
            End Set
        End Property
        Public Property IRPF As Decimal
        Public Property NumeroFactura As String
        Public Property Poblacion As String
        Public Property PorcentajeIRPF As Decimal
        <ForeignKey("idProveedor")>
        Public Overridable Property proveedores As proveedores
        Public Property Provincia As String
        Public Property RazonSocial As String
        <InverseProperty("FacturasRecibidas")>
        Public Overridable Property talones As ICollection(Of talones) = New ObservableCollection(Of talones)
        <NotMapped>
        Public Property Tipo As Nullable(Of Integer)
            Get
                Return idTipo
            End Get
            Set(value As Nullable(Of Integer))
                idTipo = value
            End Set
        End Property
        Public Property tipoasiento As Nullable(Of Integer)
        Public Property TotalBaseImponible As Decimal
        Public Property TotalFactura As Decimal
        Public Property TotalIVA As Decimal
        <ForeignKey("idUsuarioVBAdministrativo")>
        Public Overridable Property usuarios As usuarios
    End Class

    Partial Public Class Fases
        <Key>
        Public Property idFase As Integer
        Public Property DescripcionFase As String
    End Class

    Partial Public Class fasescostesvisado
        <Key>
        Public Property idFase As Integer
    End Class

    Partial Public Class Ficheros
        <Key>
        Public Property idFichero As Integer
        Public Property Descripcion As String
        Public Property FechaCreacion As Nullable(Of Date)
        Public Property Fichero As Byte()
        <NotMapped>
        Public Property Fichero_String As String
            Get
                Return If(Fichero Is Nothing, Nothing, System.Text.Encoding.UTF8.GetString(Fichero))
            End Get
            Set(value As String)
                Fichero = If(value Is Nothing, Nothing, System.Text.Encoding.UTF8.GetBytes(value))
            End Set
        End Property
        Public Property idTipo As Integer
        Public Property NombreFichero As String
        Public Property Tipo As Integer
        ''' <summary>Values of Tipo.</summary>
        Public Enum TipoFichero
            OficinaConcursosHTML = 1
        End Enum
    End Class

    ' A file of a document as its attachments grid lists it, whichever of the two kinds it is.
    Public Interface IArchivoAdjunto
        Property NombreFichero As String
    End Interface

    Partial Public Class FicherosColegiados
        Implements IArchivoAdjunto
        <Key>
        Public Property idFicheroColegiado As Integer
        <ForeignKey("idDocumento")>
        Public Overridable Property Documentos As Documentos
        Public Property FechaEnvio As Nullable(Of Date)
        Public Property FechaRechazo As Nullable(Of Date)
        Public Property idDocumento As Nullable(Of Integer)
        Public Property NombreFichero As String Implements IArchivoAdjunto.NombreFichero
        Public Property NombreFicheroDA As String
        Public Property NumeroFichero As Integer
        Public Property RutaFtp As String
        Public Property RutaFtpDA As String
        <NotMapped>
        Public ReadOnly Property VerAcuseDeRecibo As String
            Get
                Return "Ver"
            End Get
        End Property
        <NotMapped>
        Public ReadOnly Property VerDocumentacionAdjunta As String
            Get
                Return "Ver"
            End Get
        End Property
        <NotMapped>
        Public ReadOnly Property VerDocumento As String
            Get
                Return "Ver"
            End Get
        End Property
    End Class

    Partial Public Class FicherosColegio
        Implements IArchivoAdjunto
        <Key>
        Public Property idFicheroColegio As Integer
        <ForeignKey("idDocumento")>
        Public Overridable Property Documentos As Documentos
        <ForeignKey("idTipo")>
        Public Overridable Property Enumeraciones As Enumeraciones
        Public Property idDocumento As Integer
        Public Property idFicheroAcuseRecibo As Nullable(Of Integer)
        Public Property idTipo As Nullable(Of Integer)
        Public Property NombreFichero As String Implements IArchivoAdjunto.NombreFichero
        <NotMapped>
        Public ReadOnly Property VerAcuse As String
            Get
                Return "Ver"
            End Get
        End Property
        <NotMapped>
        Public ReadOnly Property VerDocumento As String
            Get
                Return "Ver"
            End Get
        End Property
    End Class

    Partial Public Class ficherosconfiguracion
        <Key>
        Public Property idFicheroConfiguracion As Integer
        Public Property Codigo As String
        Public Property Configuracion As Byte()
        Public Property Descripcion As String
        Public Property idUsuario As Nullable(Of Integer)
        Public Property Tipo As String
    End Class

    Partial Public Class Fiestas
        <Key>
        Public Property idFiesta As Integer
        Public Property Descripcion As String
        Public Property Fecha As Date
    End Class

    Partial Public Class FirmantesRegistro
        <Key>
        Public Property idFirmante As Integer
        <DatabaseGenerated(DatabaseGeneratedOption.Computed)>
        Public Property ApellidosNombre As String
        Public Property Cargo As String
        <ForeignKey("idCuenta")>
        Public Overridable Property cuentascorreo As cuentascorreo
        Public Property FechaBaja As Nullable(Of Date)
        <NotMapped>
        Public Property FechaValidacionTMP As Nullable(Of Date)
        Public Property idCuenta As Nullable(Of Integer)
        Public Property idPersona As Integer
        Public Property Orden As Integer
        <ForeignKey("idPersona")>
        Public Overridable Property Personas As Personas
        <NotMapped>
        Public Property SeleccionadoTMP As Boolean
    End Class

    Partial Public Class gestionesdocumentos
        <Key>
        Public Property idGestion As Integer
        <ForeignKey("idDocumento")>
        Public Overridable Property Documentos As Documentos
        Public Property FechaConfirmacion As Nullable(Of Date)
        <ForeignKey("idFichero1")>
        Public Overridable Property Ficheros As Ficheros
        <ForeignKey("idFichero2")>
        Public Overridable Property Ficheros1 As Ficheros
        Public Property idDocumento As Integer
        Public Property idFichero1 As Nullable(Of Integer)
        Public Property idFichero2 As Nullable(Of Integer)
        Public Property idUsuario As Nullable(Of Integer)
        <ForeignKey("idUsuario")>
        Public Overridable Property usuarios As usuarios
    End Class

    Partial Public Class gestionestramites
        <Key>
        Public Property idGestion As Integer
        <NotMapped>
        Public ReadOnly Property Editar As String
            Get
                Return "Editar"
            End Get
        End Property
        <NotMapped>
        Public ReadOnly Property Enlace As String
            Get
                Return "Ver"
            End Get
        End Property
        Public Property Fecha As Date
        Public Property FechaFinalizacion As Nullable(Of Date)
        <ForeignKey("idFichero")>
        Public Overridable Property Ficheros As Ficheros
        <NotMapped>
        Public Property FicheroTMP As IO.MemoryStream
        Public Property idAplicacion As Nullable(Of Integer)
        Public Property idFichero As Nullable(Of Integer)
        Public Property idTipoActuacion As Nullable(Of Integer)
        Public Property idTramite As Nullable(Of Integer)
        <ForeignKey("idTipoActuacion")>
        Public Overridable Property tiposactuacionestramites As tiposactuacionestramites
        <ForeignKey("idTramite")>
        Public Overridable Property tramites As tramites
    End Class

    Partial Public Class GruposEnumeraciones
        <Key>
        Public Property idGrupoEnumeracion As Integer
        <InverseProperty("GruposEnumeraciones")>
        Public Overridable Property Enumeraciones As ICollection(Of Enumeraciones) = New ObservableCollection(Of Enumeraciones)
        Public Property Grupo As String
        Public Property idPermiso As Nullable(Of Integer)
        Public Property Oculto As Nullable(Of Boolean)
    End Class

    Partial Public Class gruposmenus
        <Key>
        Public Property idGrupoMenu As Integer
    End Class

    Partial Public Class gruposnotasvisado
        <Key>
        Public Property idGrupoNota As Integer
        Public Property Codigo As String
        Public Property Descripcion As String
        Public Property Grupo As String
        Public Property idTipoGrupoNota As Nullable(Of Integer)
        <InverseProperty("gruposnotasvisado")>
        Public Overridable Property tiposnotasvisado As ICollection(Of tiposnotasvisado) = New ObservableCollection(Of tiposnotasvisado)
    End Class

    Partial Public Class GruposTrabajo
        <Key>
        Public Property idGrupoTrabajo As Integer
        Public Property Codigo As String
        Public Property Descripcion As String
        Public Property idTipoActuacion As Nullable(Of Integer)
    End Class

    Partial Public Class gruposusuarios
        <Key>
        Public Property idGrupo As Integer
        Public Property Descripcion As String
        <InverseProperty("gruposusuarios")>
        Public Overridable Property usuarios As ICollection(Of usuarios) = New ObservableCollection(Of usuarios)
    End Class

    Partial Public Class historicosestados
        <Key>
        Public Property idHistorico As Integer
        <ForeignKey("idDocumento")>
        Public Overridable Property Documentos As Documentos
        <ForeignKey("idEstadoColegio")>
        Public Overridable Property estadoscolegio As estadoscolegio
        Public Property FechaEjAccion As Nullable(Of Date)
        Public Property FechaHora As Date
        Public Property FechaSigAccion As Date
        Public Property idAccionSiguiente As Nullable(Of Integer)
        Public Property idDocumento As Nullable(Of Integer)
        Public Property idEstadoColegio As Nullable(Of Integer)
    End Class

    Partial Public Class informescontables
        <Key>
        Public Property idInforme As Integer
        <InverseProperty("informescontables")>
        Public Overridable Property celdasinformescontables As ICollection(Of celdasinformescontables) = New ObservableCollection(Of celdasinformescontables)
        Public Property Codigo As String
        Public Property Descripcion As String
        <ForeignKey("idFichero")>
        Public Overridable Property Ficheros As Ficheros
        Public Property idFichero As Nullable(Of Integer)
    End Class

    Partial Public Class inscripcionesperitosyforenses
        <Key>
        Public Property idInscripcion As Integer
        <InverseProperty("inscripcionesperitosyforenses")>
        Public Overridable Property datosperitos As ICollection(Of datosperitos) = New ObservableCollection(Of datosperitos)
        Public Property DescripcionTipo As String
        Public Property FechaCreacion As Date
        <NotMapped>
        Public Property FechaFinPlazoSolicitudes As Date
            Get
                Return FinPlazoInscripcion
            End Get
            Set(value As Date)
                FinPlazoInscripcion = value
            End Set
        End Property
        <NotMapped>
        Public Property FechaInicioPlazoSolicitudes As Date
            Get
                Return InicioPlazoInscripcion
            End Get
            Set(value As Date)
                InicioPlazoInscripcion = value
            End Set
        End Property
        Public Property FinPlazoInscripcion As Date
        Public Property InicioPlazoInscripcion As Date
        Public Property Tipo As Integer
    End Class

    Partial Public Class InventarioArchivo
        <Key, DatabaseGenerated(DatabaseGeneratedOption.None)>
        Public Property idArcus As Integer
        Public Property ApellidosArquitecto1 As String
        Public Property ApellidosArquitecto2 As String
        Public Property ApellidosArquitecto3 As String
        Public Property ApellidosArquitecto4 As String
        Public Property ApellidosArquitecto5 As String
        Public Property ApellidosArquitecto6 As String
        Public Property FechaSalidaDeDocumentos As Nullable(Of Date)
        Public Property FechaVisado As Nullable(Of Date)
        Public Property NCLI As String
        Public Property NombreArquitecto1 As String
        Public Property NombreArquitecto2 As String
        Public Property NombreArquitecto3 As String
        Public Property NombreArquitecto4 As String
        Public Property NombreArquitecto5 As String
        Public Property NombreArquitecto6 As String
        Public Property NombreCalle As String
        Public Property NombreProyecto As String
        Public Property NumeroCalle As String
        Public Property NumeroExpediente As String
        Public Property Poblacion As String
        Public Property TipoCalle As String
    End Class

    Partial Public Class liquidaciones
        <Key>
        Public Property idLiquidacion As Integer
        <InverseProperty("liquidaciones")>
        Public Overridable Property detallesliquidaciones As ICollection(Of detallesliquidaciones) = New ObservableCollection(Of detallesliquidaciones)
        Public Property FechaContabilizacion As Nullable(Of Date)
        Public Property FechaLiquidacion As Date
        Public Property idAsiento As Nullable(Of Integer)
        Public Property NumeroLiquidacion As Integer
    End Class

    Partial Public Class Logs
        <Key>
        Public Property idLog As Integer
        Public Property Accion As String
        Public Property Aplicacion As String
        <NotMapped>
        Public Property Detalle As String
            Get
                Return LogXML
            End Get
            Set(value As String)
                LogXML = value
            End Set
        End Property
        Public Property Fecha As Date
        <NotMapped>
        Public Property FechaEvento As Date
            Get
                Return Fecha
            End Get
            Set(value As Date)
                Fecha = value
            End Set
        End Property
        Public Property id As Nullable(Of Integer)
        <NotMapped>
        Public Property idEvento As Integer
            Get
                Return idLog
            End Get
            Set(value As Integer)
                idLog = value
            End Set
        End Property
        Public Property idRelacionado As Nullable(Of Integer)
        Public Property idUsuario As Nullable(Of Integer)
        Public Property LogXML As String
        <NotMapped>
        Public Property Referencia As Nullable(Of Integer)
            Get
                Return id
            End Get
            Set(value As Nullable(Of Integer))
                id = value
            End Set
        End Property
        <NotMapped>
        Public Property Texto As String
            Get
                Return LogXML
            End Get
            Set(value As String)
                LogXML = value
            End Set
        End Property
    End Class

    Partial Public Class logsaccesos
        <Key>
        Public Property idLogAcceso As Integer
        Public Property HoraUtc As Date
        Public Property IP As String
        Public Property NombreUsuario As String
        Public Property Usuario As String
    End Class

    Partial Public Class minutas
        <Key>
        Public Property idMinuta As Integer
        Public Property Codigo As String
        Public Property ConceptoMinutacion As String
        <InverseProperty("minutas")>
        Public Overridable Property detalleminutas As ICollection(Of detalleminutas) = New ObservableCollection(Of detalleminutas)
        <ForeignKey("idDocumento")>
        Public Overridable Property Documentos As Documentos
        Public Property idDocumento As Nullable(Of Integer)
    End Class

    Partial Public Class movimientosbancarios
        <Key>
        Public Property idMovimiento As Integer
        Public Property Concepto As String
        <NotMapped>
        Public Property ConciliacionActual_TMP As conciliacionesbancarias
        <ForeignKey("idConciliacion")>
        Public Overridable Property conciliacionesbancarias As conciliacionesbancarias
        Public Property ConciliadoEn As String
        <ForeignKey("idExtracto")>
        Public Overridable Property extractosbancarios As extractosbancarios
        Public Property FechaOperacion As Date
        Public Property FechaValor As Date
        Public Property idConciliacion As Nullable(Of Integer)
        Public Property idExtracto As Nullable(Of Integer)
        Public Property Importe As Decimal
    End Class

    Partial Public Class movimientoscaja
        <Key>
        Public Property idMovimiento As Integer
        <ForeignKey("idAsiento")>
        Public Overridable Property asientos As asientos
        <ForeignKey("idCaja")>
        Public Overridable Property cajas As cajas
        Public Property Codigo As String
        <InverseProperty("movimientoscaja")>
        Public Overridable Property detallesmovimientoscaja As ICollection(Of detallesmovimientoscaja) = New ObservableCollection(Of detallesmovimientoscaja)
        Public Property Fecha As Date
        Public Property FechaContabilizacion As Nullable(Of Date)
        Public Property idAsiento As Nullable(Of Integer)
        Public Property idCaja As Nullable(Of Integer)
        Public Property idPago As Nullable(Of Integer)
        Public Property Importe As Decimal
        <ForeignKey("idPago")>
        Public Overridable Property pagostelematicos As pagostelematicos
    End Class

    Partial Public Class Municipios
        <Key>
        Public Property CodigoMunicipio As String
        Public Property CodigoProvincia As String
        <NotMapped>
        Public Property CODPOS As String
            Get
                Return CodigoMunicipio
            End Get
            Set(value As String)
                CodigoMunicipio = value
            End Set
        End Property
        <NotMapped>
        Public Property contactos As ICollection(Of contactosmunicipios)
            Get
                Return contactosmunicipios
            End Get
            Set(value As ICollection(Of contactosmunicipios))
                contactosmunicipios = value
            End Set
        End Property
        <InverseProperty("Municipios")>
        Public Overridable Property contactosmunicipios As ICollection(Of contactosmunicipios) = New ObservableCollection(Of contactosmunicipios)
        Public Property Nombre As String
        <NotMapped>
        Public Property NOMPUE As String
            Get
                Return Nombre
            End Get
            Set(value As String)
                Nombre = value
            End Set
        End Property
        <ForeignKey("CodigoProvincia")>
        Public Overridable Property Provincias As Provincias
    End Class

    Partial Public Class notasvisado
        <Key>
        Public Property idNota As Integer
        Public Property Descripcion As String
        <ForeignKey("idDocumento")>
        Public Overridable Property Documentos As Documentos
        <NotMapped>
        Public ReadOnly Property EditarNota As String
            Get
                Return "Editar"
            End Get
        End Property
        Public Property EsNotaVisadoHP As Boolean
        Public Property Fecha As Date
        <NotMapped>
        Public Property FicheroTMP As IO.MemoryStream
        Public Property idCorreoComunicacion As Nullable(Of Integer)
        Public Property idDocumento As Nullable(Of Integer)
        Public Property idUsuario As Integer
        Public Property NumeroNota As Integer
        Public Property Tipo As Integer
        <NotMapped>
        Public ReadOnly Property VerNota As String
            Get
                Return "Ver"
            End Get
        End Property
    End Class

    Partial Public Class notificaciones
        <Key>
        Public Property idNotificacion As Integer
        Public Property CIF As String
        Public Property Estado As Integer
        Public Property Fecha As Date
        Public Property idTramite As Integer
        Public Property idUsuario As Integer
    End Class

    Partial Public Class pagostelematicos
        <Key>
        Public Property idPago As Integer
        <ForeignKey("idCorreo")>
        Public Overridable Property Correos As Correos
        Public Property DNI As String
        Public Property Estado As Integer
        <InverseProperty("pagostelematicos")>
        Public Overridable Property FacturasEmitidas As ICollection(Of facturasemitidas) = New ObservableCollection(Of facturasemitidas)
        Public Property FechaCreacion As Date
        Public Property idCorreo As Nullable(Of Integer)
        <InverseProperty("pagostelematicos")>
        Public Overridable Property MovimientosCaja As ICollection(Of movimientoscaja) = New ObservableCollection(Of movimientoscaja)
        <NotMapped>
        Public ReadOnly Property NumeroFacturasEmitidas As Integer
            Get
                Return FacturasEmitidas.Count
            End Get
        End Property
        <NotMapped>
        Public ReadOnly Property NumeroMovimientosCaja As Integer
            Get
                Return MovimientosCaja.Count
            End Get
        End Property
        Public Property numExpedienteOrigen As String
        Public Property OrigenPago As Integer
        Public Property RazonSocial As String
        Public Property TipoAplicacion As Integer
        Public Property TipoDomicilio As String
        Public Property TipoPago As Integer
        Public Property TipoTramite As Integer
    End Class

    Partial Public Class participanteselecciones
        <Key>
        Public Property idParticipante As Integer
        Public Property CodigoVotoPorCorreo As String
        <ForeignKey("idColegiado")>
        Public Overridable Property Colegiados As Colegiados
        <ForeignKey("idEleccion")>
        Public Overridable Property elecciones As elecciones
        Public Property FechaHoraRecepcionSobre As Nullable(Of Date)
        Public Property FechaSolicitudVotoPorCorreo As Nullable(Of Date)
        <ForeignKey("idFichero")>
        Public Overridable Property Ficheros As Ficheros
        Public Property idColegiado As Integer
        Public Property idEleccion As Integer
        Public Property idFichero As Nullable(Of Integer)
        Public Property idSolicitudElectronica As Nullable(Of Integer)
        Public Property PersonaQueEntregaVoto As String
        Public Property SolicitaRecogidaDocumentacionPresencial As Boolean
        <ForeignKey("idSolicitudElectronica")>
        Public Overridable Property solicitudesvotosporcorreo As solicitudesvotosporcorreo
        Public Property SolicitudVotoPresencial As Boolean
        Public Property VerificacionDigitalForzada As Boolean
        <NotMapped>
        Public Property VerResguardoVotoPorCorreoRecibido As String
            Get
                Return If(Ficheros Is Nothing, Nothing, Ficheros.NombreFichero)
            End Get
            Set(value As String)
                If Ficheros IsNot Nothing Then Ficheros.NombreFichero = value
            End Set
        End Property
    End Class

    Partial Public Class partidosjudiciales
        <Key>
        Public Property idPartidoJudicial As Integer
        Public Property Nombre As String
    End Class

    Partial Public Class permisos
        <Key>
        Public Property idPermiso As Integer
        <InverseProperty("permisos")>
        Public Overridable Property autorizacionesgrupos As ICollection(Of autorizacionesgrupos) = New ObservableCollection(Of autorizacionesgrupos)
        <InverseProperty("permisos")>
        Public Overridable Property autorizacionesusuarios As ICollection(Of autorizacionesusuarios) = New ObservableCollection(Of autorizacionesusuarios)
        Public Property CodigoPermiso As String
        Public Property Descripcion As String
        Public Property idTipo As Nullable(Of Integer)
        <NotMapped>
        Public Property NombrePermiso As String
            Get
                Return CodigoPermiso
            End Get
            Set(value As String)
                CodigoPermiso = value
            End Set
        End Property
    End Class

    Partial Public Class Personas
        <Key>
        Public Property idPersona As Integer
        Public Property Apellidos As String
        <DatabaseGenerated(DatabaseGeneratedOption.Computed)>
        Public Property ApellidosNombre As String
        Public Property CodigoCertificado As String
        Public Property CorreoElectronico As String
        Public Property CorreoElectronicoDirecto As String
        <NotMapped>
        Public Property Descripcion As String
            Get
                Return ApellidosNombre
            End Get
            Set(value As String)
                ApellidosNombre = value
            End Set
        End Property
        Public Property DocumentoIdentidad As String
        Public Property FechaAlta As Date
        Public Property FechaBaja As Nullable(Of Date)
        <NotMapped>
        Public Property FechaBajaUsuarioTMP As Nullable(Of Date)
        Public Property Habitual As Boolean
        <NotMapped>
        Public Property idGrupoTMP As Nullable(Of Integer)
        Public Property idUsuario As Nullable(Of Integer)
        Public Property Nombre As String
        <NotMapped>
        Public Property NOMBRECOMPLETO As String
            Get
                Return ApellidosNombre
            End Get
            Set(value As String)
                ApellidosNombre = value
            End Set
        End Property
        <InverseProperty("Personas")>
        Public Overridable Property PersonasDepartamento As ICollection(Of PersonasDepartamento) = New ObservableCollection(Of PersonasDepartamento)
        Public Property ReceptorHabitualRegistroEntrada As Boolean
        Public Property ReceptorRegistro As Boolean
        Public Property ReceptorRegistroEntrada As Boolean
        <ForeignKey("idUsuario")>
        Public Overridable Property usuarios As usuarios
        <NotMapped>
        Public Property UsuarioTMP As String
        <NotMapped>
        Public Property Valor As String
            Get
                Return ApellidosNombre
            End Get
            Set(value As String)
                ApellidosNombre = value
            End Set
        End Property
    End Class

    Partial Public Class PersonasDepartamento
        <Key>
        Public Property idPersonaDepartamento As Integer
        Public Property idDepartamento As Nullable(Of Integer)
        Public Property idPersona As Integer
        <ForeignKey("idPersona")>
        Public Overridable Property Personas As Personas
    End Class

    Partial Public Class peticionesverifactu
        <Key>
        Public Property idPeticion As Integer
        Public Property FechaHoraPeticion As Date
        Public Property FechaHoraRespuesta As Nullable(Of Date)
        Public Property Peticion As Byte()
        Public Property Respuesta As Byte()
    End Class

    Partial Public Class plantillas
        <Key>
        Public Property idPlantilla As Integer
        Public Property Codigo As String
        Public Property Descripcion As String
        <ForeignKey("idGrupo")>
        Public Overridable Property Enumeraciones As Enumeraciones
        <ForeignKey("idFichero")>
        Public Overridable Property Ficheros As Ficheros
        Public Property idFichero As Nullable(Of Integer)
        Public Property idGrupo As Nullable(Of Integer)
        Public Property idPermiso As Nullable(Of Integer)
        <ForeignKey("idPermiso")>
        Public Overridable Property permisos As permisos
        Public Property TipoListado As String
    End Class

    Partial Public Class plantillastiposactuacionestramites
        <Key>
        Public Property idPlantillasTipoActuacionesTramites As Integer
        Public Property Descripcion As String
        Public Property Fichero As Byte()
        Public Property idTipoActuacion As Nullable(Of Integer)
        <ForeignKey("idTipoActuacion")>
        Public Overridable Property tiposactuacionestramites As tiposactuacionestramites
    End Class

    Partial Public Class preciosreferencia
        <Key>
        Public Property idPrecio As Integer
        Public Property Anno As Integer
        Public Property AnnoPrecio As Integer
        Public Property Codigo As String
        Public Property CodigoDescripcion As String
        Public Property Descripcion As String
        Public Property EsGrupo As Boolean
        Public Property FechaFin As Nullable(Of Date)
        Public Property FechaInicio As Nullable(Of Date)
        Public Property idPadre As Nullable(Of Integer)
        Public Property Precio As Decimal
        <InverseProperty("preciosreferencia2")>
        Public Overridable Property preciosreferencia1 As ICollection(Of preciosreferencia) = New ObservableCollection(Of preciosreferencia)
        <ForeignKey("idPadre")>
        Public Overridable Property preciosreferencia2 As preciosreferencia
    End Class

    Partial Public Class procesos
        <Key>
        Public Property idProceso As Integer
        Public Property Accion As String
        Public Property descripcion As String
        <ForeignKey("idFichero")>
        Public Overridable Property Ficheros As Ficheros
        Public Property idFichero As Nullable(Of Integer)
        Public Property idPermiso As Nullable(Of Integer)
        Public Property idTipo As Integer
        <ForeignKey("idPermiso")>
        Public Overridable Property permisos As permisos
    End Class

    Partial Public Class Propiedades
        <Key>
        Public Property idPropiedad As Integer
        <ForeignKey("idDocumento")>
        Public Overridable Property Documentos As Documentos
        <ForeignKey("idEntidad")>
        Public Overridable Property Entidades As Entidades
        Public Property idDocumento As Integer
        Public Property idEntidad As Integer
        Public Property Participacion As Decimal
    End Class

    Partial Public Class proveedores
        <Key>
        Public Property idProveedor As Integer
        Public Property CIF As String
        Public Property CuentaContable As String
        Public Property Domicilio As String
        Public Property idTipoDomicilio As Integer
        Public Property Poblacion As String
        Public Property Provincia As String
        Public Property RazonSocial As String
    End Class

    Partial Public Class Provincias
        <Key>
        Public Property CodigoProvincia As String
        <NotMapped>
        Public Property CODPRO As String
            Get
                Return CodigoProvincia
            End Get
            Set(value As String)
                CodigoProvincia = value
            End Set
        End Property
        Public Property Nombre As String
        <NotMapped>
        Public Property NOMPRO As String
            Get
                Return Nombre
            End Get
            Set(value As String)
                Nombre = value
            End Set
        End Property
    End Class

    Partial Public Class publicaciones
        <Key>
        Public Property idPublicacion As Integer
        Public Property Altura As Integer
        <InverseProperty("publicaciones")>
        Public Overridable Property categoriaspublicaciones As ICollection(Of categoriaspublicaciones) = New ObservableCollection(Of categoriaspublicaciones)
        Public Property Codigo As String
        Public Property ContieneHijos As Boolean
        Public Property Descripcion As String
        Public Property EsPrivada As Boolean
        Public Property Fecha As Date
        Public Property FechaCreacion As Date
        Public Property FechaFin As Nullable(Of Date)
        Public Property FechaInicio As Date
        Public Property FechaPublicacion As Nullable(Of Date)
        <ForeignKey("idFicheroMultimedia")>
        Public Overridable Property FicheroImagen As Ficheros
        <ForeignKey("idFicheroHTML")>
        Public Overridable Property Ficheros As Ficheros
        Public Property FormaOrdenacion As Integer
        Public Property idFicheroHTML As Nullable(Of Integer)
        Public Property idFicheroMultimedia As Nullable(Of Integer)
        Public Property idPublicacionPadre As Nullable(Of Integer)
        Public Property idUsuario As Integer
        Public Property NombreFichero As String
        Public Property Orden As Integer
        Public Property PosicionTitulo As Integer
        Public Property Prioridad As Integer
        <InverseProperty("publicaciones2")>
        Public Overridable Property publicaciones1 As ICollection(Of publicaciones) = New ObservableCollection(Of publicaciones)
        <ForeignKey("idPublicacionPadre")>
        Public Overridable Property publicaciones2 As publicaciones
        <NotMapped>
        Public Property RutaCompletaFicheroExternoTMP As String
        Public Property Tamano As Integer
        Public Property Tipo As Integer
        Public Property Titulo As String
        Public Property urlExterna As String
        <ForeignKey("idUsuario")>
        Public Overridable Property usuarios As usuarios
    End Class

    Partial Public Class registroencadenado
        <Key>
        Public Property idRegistro As Integer
        <ForeignKey("idDocumento")>
        Public Overridable Property Documentos As Documentos
        Public Property idDocumento As Integer
    End Class

    Partial Public Class RegistroEntrada
        <Key>
        Public Property idRegistroEntrada As Integer
        <InverseProperty("RegistroEntrada")>
        Public Overridable Property archivosadjuntosre As ICollection(Of archivosadjuntosre) = New ObservableCollection(Of archivosadjuntosre)
        <NotMapped>
        Public Property Asunto As String
            Get
                Return Contenido
            End Get
            Set(value As String)
                Contenido = value
            End Set
        End Property
        <ForeignKey("idColegiado")>
        Public Overridable Property Colegiados As Colegiados
        Public Property Confidencial As Boolean
        <InverseProperty("RegistroEntrada")>
        Public Overridable Property consultasaarchivo As ICollection(Of consultasaarchivo) = New ObservableCollection(Of consultasaarchivo)
        Public Property Contenido As String
        <InverseProperty("RegistroEntrada")>
        Public Overridable Property DestinatariosRegEnt As ICollection(Of DestinatariosRegEnt) = New ObservableCollection(Of DestinatariosRegEnt)
        Public Property EmailAcuseRecibo As String
        <ForeignKey("idComunicante")>
        Public Overridable Property Entidades As Entidades
        Public Property ErrorEnRegistro As String
        Public Property Expone As String
        Public Property FechaAnulacion As Nullable(Of Date)
        Public Property FechaDocumento As Date
        Public Property FechaEntrada As Date
        Public Property FechaError As Nullable(Of Date)
        Public Property FechaPreparacion As Nullable(Of Date)
        Public Property FechaRegistro As Nullable(Of Date)
        Public Property FechaUltimaModificacion As Date
        Public Property idColegiado As Nullable(Of Integer)
        Public Property idComunicante As Nullable(Of Integer)
        Public Property idRegistroAlQueAnula As Nullable(Of Integer)
        Public Property idRegistroCorregido As Nullable(Of Integer)
        Public Property idTipoRegistroEntrada As Nullable(Of Integer)
        Public Property idTramite As Nullable(Of Integer)
        Public Property idUsuarioModificador As Nullable(Of Integer)
        Public Property idUsuarioRegistro As Nullable(Of Integer)
        Public Property ipUsuarioModificador As String
        Public Property NumeroRegistro As String
        Public Property Observaciones As String
        Public Property PosicionSello As Integer
        Public Property RecibidoPorVentanillaUnica As Boolean
        Public Property SHA256FicheroPendienteFirma As String
        Public Property SHA256RegistroAnterior As String
        Public Property Solicita As String
        Public Property SolicitaCopiaRegistrada As Boolean
        Public Property Telefono As String
        Public Property Tipo As Nullable(Of Integer)
        <ForeignKey("idTramite")>
        Public Overridable Property tramites As tramites
        Public Property Ubicacion As String
        <ForeignKey("idUsuarioRegistro")>
        Public Overridable Property usuarios As usuarios
        <NotMapped>
        Public ReadOnly Property VerDocumento As String
            Get
                Return "Ver"
            End Get
        End Property
        Public Property Version As Nullable(Of Integer)
    End Class

    Partial Public Class RegistroSalida
        <Key>
        Public Property idRegistroSalida As Integer
        <ForeignKey("idColegiado")>
        Public Overridable Property Colegiados As Colegiados
        Public Property Confidencial As Boolean
        Public Property Contenido As String
        <ForeignKey("idCorreo")>
        Public Overridable Property Correos As Correos
        <ForeignKey("idEntidad")>
        Public Overridable Property Entidades As Entidades
        Public Property ErrorEnRegistro As String
        Public Property FechaAnulacion As Nullable(Of Date)
        Public Property FechaCreacion As Date
        Public Property FechaDocumento As Date
        Public Property FechaError As Nullable(Of Date)
        Public Property FechaPreparacion As Nullable(Of Date)
        Public Property FechaRegistro As Nullable(Of Date)
        Public Property FechaUltimaModificacion As Nullable(Of Date)
        Public Property FechaValidacion As Nullable(Of Date)
        Public Property idAgrupacion As Nullable(Of Integer)
        Public Property idColegiado As Nullable(Of Integer)
        Public Property idCorreo As Nullable(Of Integer)
        Public Property idDepartamento As Integer
        Public Property idDepartamento_Nulable As Nullable(Of Integer)
        Public Property idEntidad As Nullable(Of Integer)
        Public Property idPersona As Nullable(Of Integer)
        <NotMapped>
        Public Property idRegistro As Integer
            Get
                Return idRegistroSalida
            End Get
            Set(value As Integer)
                idRegistroSalida = value
            End Set
        End Property
        Public Property idRegistroAlQueAnula As Nullable(Of Integer)
        Public Property idRegistroCorregido As Nullable(Of Integer)
        Public Property idTipoRegistroSalida As Nullable(Of Integer)
        Public Property idTramite As Nullable(Of Integer)
        Public Property idUsuario As Nullable(Of Integer)
        Public Property idUsuarioModificador As Nullable(Of Integer)
        Public Property ipUsuarioModificador As String
        Public Property NumeroRegistro As String
        Public Property Presentado As Nullable(Of Date)
        <ForeignKey("idRegistroAlQueAnula")>
        Public Overridable Property RegistroAlQueAnula As RegistroSalida
        Public Property SHA256FicheroPendienteFirma As String
        Public Property SHA256RegistroAnterior As String
        <ForeignKey("idTramite")>
        Public Overridable Property tramites As tramites
        Public Property Ubicacion As String
        <ForeignKey("idUsuario")>
        Public Overridable Property usuarios As usuarios
        <InverseProperty("RegistroSalida")>
        Public Overridable Property ValidadoresRegistroSalida As ICollection(Of ValidadoresRegistroSalida) = New ObservableCollection(Of ValidadoresRegistroSalida)
        <NotMapped>
        Public ReadOnly Property VerDocumento As String
            Get
                Return "Ver"
            End Get
        End Property
    End Class

    Partial Public Class registrosestadisticoscolegiados
        <Key>
        Public Property idRegistro As Integer
        Public Property Colegiados As Nullable(Of Integer)
        Public Property ColegiadosEjerciente As Nullable(Of Integer)
        Public Property Fecha As Date
        Public Property MiembrosColegiados As Nullable(Of Integer)
        Public Property NumeroFuncionarios As Nullable(Of Integer)
        Public Property NumeroHabilitadosTemporales As Nullable(Of Integer)
        Public Property NumeroJubilados As Nullable(Of Integer)
        Public Property NumeroNoResidentes As Nullable(Of Integer)
        Public Property NumeroResidentes As Nullable(Of Integer)
    End Class

    Partial Public Class registrosverifactu
        <Key>
        Public Property idRegistro As Integer
        Public Property Estado As Integer
        <ForeignKey("idFactura")>
        Public Overridable Property facturasemitidas As facturasemitidas
        Public Property FechaGeneracion As Date
        Public Property idBloque As Nullable(Of Integer)
        Public Property idFactura As Integer
        Public Property idPeticionVerifactu As Nullable(Of Integer)
        Public Property idRegistroCorreccion As Nullable(Of Integer)
        Public Property idRespuestaVerifactu As Nullable(Of Integer)
        Public Property Operacion As Integer
        <ForeignKey("idPeticionVerifactu")>
        Public Overridable Property peticionesverifactu As peticionesverifactu
        <NotMapped>
        Public ReadOnly Property verpeticion As String
            Get
                Return "Ver"
            End Get
        End Property
        <NotMapped>
        Public ReadOnly Property verrespuesta As String
            Get
                Return "Ver"
            End Get
        End Property
    End Class

    Partial Public Class seriesfacturas
        <Key>
        Public Property idSerie As Integer
        Public Property CantidadCifras As Integer
        Public Property ClaveOperacion As String
        Public Property Codigo As String
        Public Property Descripcion As String
        Public Property EsPrefactura As Boolean
        Public Property ExportarAHP As Boolean
        Public Property FechaBaja As Nullable(Of Date)
        Public Property Grupo As String
        <NotMapped>
        Public Property idSerieRectificar As Nullable(Of Integer)
            Get
                Return idSerieRectificativa
            End Get
            Set(value As Nullable(Of Integer))
                idSerieRectificativa = value
            End Set
        End Property
        Public Property idSerieRectificativa As Nullable(Of Integer)
        Public Property NumeroCuentaContable As String
        Public Property NumeroInicial As Integer
        Public Property Prefijo As String
        Public Property Separador As String
        <InverseProperty("seriesfacturas2")>
        Public Overridable Property seriesfacturas1 As ICollection(Of seriesfacturas) = New ObservableCollection(Of seriesfacturas)
        <ForeignKey("idSerieRectificativa")>
        Public Overridable Property seriesfacturas2 As seriesfacturas
        Public Property Tipo As Integer
    End Class

    Partial Public Class servicioscoas
        <Key>
        Public Property idServicio As Integer
        Public Property FechaPago As Nullable(Of Date)
        Public Property FechaSolicitud As Date
        Public Property idTramite As Integer
        Public Property idUsuario As Integer
        Public Property TipoPago As Integer
    End Class

    Partial Public Class Sesiones
        <Key>
        Public Property idSesion As Integer
        Public Property DescripcionRegistro As String
        Public Property Equipo As String
        Public Property FechaBloqueo As Date
        Public Property idRegistro As String
        Public Property idUsuario As Integer
        Public Property Tabla As String
        Public Property Version As Integer
    End Class

    Partial Public Class situacionestramites
        <Key>
        Public Property idSituacion As Integer
        Public Property Codigo As String
        Public Property Descripcion As String
    End Class

    Partial Public Class Sociedades
        <Key>
        Public Property idSociedad As Integer
        Public Property AltaDefinitiva As Nullable(Of Date)
        Public Property AltaProvisional As Nullable(Of Date)
        <InverseProperty("Sociedades")>
        Public Overridable Property Asociados As ICollection(Of Asociados) = New ObservableCollection(Of Asociados)
        <InverseProperty("Sociedades")>
        Public Overridable Property avisossociedades As ICollection(Of avisossociedades) = New ObservableCollection(Of avisossociedades)
        Public Property Baja As Nullable(Of Boolean)
        Public Property CausaBaja As String
        Public Property CiaRC As String
        Public Property CodigoPostal As String
        Public Property CodigoPostal1 As String
        Public Property CodigoPostal2 As String
        Public Property CodigoPostal3 As String
        Public Property CodigoPostal4 As String
        Public Property Domicilio As String
        Public Property Domicilio1 As String
        Public Property Domicilio2 As String
        Public Property Domicilio3 As String
        Public Property Domicilio4 As String
        Public Property Email As String
        Public Property Email1 As String
        Public Property Email2 As String
        Public Property Email3 As String
        Public Property Email4 As String
        Public Property FechaBaja As Nullable(Of Date)
        Public Property FechaFinVigencia As Nullable(Of Date)
        Public Property FechaInicioVigencia As Nullable(Of Date)
        Public Property IBANCuota As String
        Public Property IBANOtro As String
        Public Property idCiaSeguro As Nullable(Of Integer)
        Public Property idColegioResidencia As Nullable(Of Integer)
        Public Property idTipoDireccion1 As Nullable(Of Integer)
        Public Property idTipoDireccion2 As Nullable(Of Integer)
        Public Property idTipoDireccion3 As Nullable(Of Integer)
        Public Property idTipoDireccion4 As Nullable(Of Integer)
        Public Property idTipoDomicilio As Nullable(Of Integer)
        Public Property idTipoDomicilio1 As Nullable(Of Integer)
        Public Property idTipoDomicilio2 As Nullable(Of Integer)
        Public Property idTipoDomicilio3 As Nullable(Of Integer)
        Public Property idTipoDomicilio4 As Nullable(Of Integer)
        Public Property Nacion1 As String
        Public Property Nacion2 As String
        Public Property Nacion3 As String
        Public Property Nacion4 As String
        Public Property NIF As String
        Public Property NumeroRegistro As String
        <NotMapped>
        Public Property NumeroRegistroRio As String
            Get
                Return NumeroRegistro
            End Get
            Set(value As String)
                NumeroRegistro = value
            End Set
        End Property
        Public Property PendienteValidacion As Boolean
        Public Property Poblacion As String
        Public Property Poblacion1 As String
        Public Property Poblacion2 As String
        Public Property Poblacion3 As String
        Public Property Poblacion4 As String
        Public Property Provincia As String
        Public Property Provincia1 As String
        Public Property Provincia2 As String
        Public Property Provincia3 As String
        Public Property Provincia4 As String
        Public Property RazonSocial As String
        Public Property Representante As String
        Public Property Telefono1 As String
        Public Property Telefono11 As String
        Public Property Telefono12 As String
        Public Property Telefono13 As String
        Public Property Telefono14 As String
        Public Property Telefono2 As String
        Public Property Telefono21 As String
        Public Property Telefono22 As String
        Public Property Telefono23 As String
        Public Property Telefono24 As String
    End Class

    Partial Public Class solicitudesvotosporcorreo
        <Key>
        Public Property idSolicitud As Integer
        Public Property CIFFirmantePDF As String
        <ForeignKey("idEleccion")>
        Public Overridable Property elecciones As elecciones
        Public Property Estado As Integer
        Public Property FechaHoraComprobacion As Date
        <ForeignKey("idFicheroOCSP")>
        Public Overridable Property Ficheros As Ficheros
        <ForeignKey("idFicheroPDF")>
        Public Overridable Property Ficheros1 As Ficheros
        Public Property FirmaCorrecta As Boolean
        Public Property idEleccion As Integer
        Public Property idFicheroOCSP As Nullable(Of Integer)
        Public Property idFicheroPDF As Nullable(Of Integer)
        Public Property idUsuario As Integer
        Public Property Mensajes As String
        Public Property NombreFichero As String
        Public Property SHA256FicheroPDF As String
        Public Property SolicitaRecogidaDocumentacionPresencial As Boolean
        <NotMapped>
        Public Property SolicitudCorrecta As Boolean
            Get
                Return FirmaCorrecta
            End Get
            Set(value As Boolean)
                FirmaCorrecta = value
            End Set
        End Property
        Public Property TextoOCSP As String
    End Class

    Partial Public Class suscripciones
        <Key>
        Public Property idSuscripcion As Integer
        <ForeignKey("idColegiado")>
        Public Overridable Property Colegiados As Colegiados
        Public Property idColegiado As Nullable(Of Integer)
        Public Property idTipoCategoria As Integer
        <ForeignKey("idTipoCategoria")>
        Public Overridable Property TiposCategoriasPublicacionesWeb As TiposCategoriasPublicacionesWeb
    End Class

    Partial Public Class tablas
        <Key>
        Public Property idTabla As Integer
        Public Property Codigo As String
        Public Property Descripcion As String
        <InverseProperty("tablas")>
        Public Overridable Property valorestablas As ICollection(Of valorestablas) = New ObservableCollection(Of valorestablas)
    End Class

    Partial Public Class talones
        <Key>
        Public Property idTalon As Integer
        <ForeignKey("idAsiento")>
        Public Overridable Property asientos As asientos
        <NotMapped>
        Public Property asientosContables As asientos
            Get
                Return asientos
            End Get
            Set(value As asientos)
                asientos = value
            End Set
        End Property
        <NotMapped>
        Public Property caja As Nullable(Of Integer)
            Get
                Return idCaja
            End Get
            Set(value As Nullable(Of Integer))
                idCaja = value
            End Set
        End Property
        <ForeignKey("idCaja")>
        Public Overridable Property cajas As cajas
        Public Property CodigoHP As Nullable(Of Integer)
        Public Property Concepto As String
        Public Property Contrapartida As String
        <ForeignKey("idFacturaRecibida")>
        Public Overridable Property FacturasRecibidas As FacturasRecibidas
        Public Property Fecha As Date
        Public Property FechaContabilizacion As Nullable(Of Date)
        Public Property FechaIntroduccion As Nullable(Of Date)
        Public Property idAsiento As Nullable(Of Integer)
        Public Property idCaja As Nullable(Of Integer)
        Public Property idFacturaRecibida As Nullable(Of Integer)
        Public Property idProveedor As Nullable(Of Integer)
        Public Property idRegistroSalida As Nullable(Of Integer)
        Public Property Importe As Decimal
        Public Property NIF As String
        Public Property NumeroTalon As String
        <ForeignKey("idProveedor")>
        Public Overridable Property proveedores As proveedores
        Public Property RazonSocial As String
        <ForeignKey("idRegistroSalida")>
        Public Overridable Property registrosSalida As RegistroSalida
        Public Property tipo As Nullable(Of Integer)
    End Class

    Partial Public Class tiposactuacionestramites
        <Key>
        Public Property idTipoActuacion As Integer
        Public Property Aplicacion As Integer
        Public Property Codigo As String
        Public Property CodigoDescripcion As String
        Public Property Descripcion As String
        <NotMapped>
        Public Property estado As Integer
            Get
                Return EstadoTramite
            End Get
            Set(value As Integer)
                EstadoTramite = value
            End Set
        End Property
        <ForeignKey("idEstado")>
        Public Overridable Property estadostramites As estadostramites
        Public Property EstadoTramite As Integer
        Public Property idEstado As Nullable(Of Integer)
        Public Property idSituacion As Nullable(Of Integer)
        <InverseProperty("tiposactuacionestramites")>
        Public Overridable Property plantillastiposactuacionestramites As ICollection(Of plantillastiposactuacionestramites) = New ObservableCollection(Of plantillastiposactuacionestramites)
        Public Property SoloAutomatica As Boolean
        <InverseProperty("tiposactuacionestramites")>
        Public Overridable Property tiposactuacionestramitessiguientes As ICollection(Of tiposactuacionestramitessiguientes) = New ObservableCollection(Of tiposactuacionestramitessiguientes)
    End Class

    Partial Public Class tiposactuacionestramitessiguientes
        <Key, Column(Order:=0)>
        Public Property idTipoActuacion As Integer
        <Key, Column(Order:=1)>
        Public Property idTipoActuacionHijo As Integer
        <NotMapped>
        Public Property idTipoActuacionSiguiente As Integer
            Get
                Return idTipoActuacionHijo
            End Get
            Set(value As Integer)
                idTipoActuacionHijo = value
            End Set
        End Property
        <ForeignKey("idTipoActuacion")>
        Public Overridable Property tiposactuacionestramites As tiposactuacionestramites
    End Class

    Partial Public Class TiposCategoriasPublicacionesWeb
        <Key>
        Public Property idTipoCategoria As Integer
        Public Property Descripcion As String
        Public Property visibleWeb As Boolean
    End Class

    Partial Public Class TiposDocumentos
        <Key>
        Public Property idTipoDocumento As Integer
        Public Property Codigo As String
        Public Property Descripcion As String
        Public Property FormulaCalculo As String
        <ForeignKey("idGrupoTrabajo")>
        Public Overridable Property GruposTrabajo As GruposTrabajo
        Public Property idGrupoTrabajo As Integer
        Public Property Orden As Nullable(Of Integer)
        Public Property RequiereGestionGUMA As Boolean
    End Class

    Partial Public Class tiposdocumentosSOLDEREL
        <Key>
        Public Property idTipoDocumentosSOLDEREL As Integer
        Public Property Anulado As Boolean
        Public Property ClaseDocumento As Integer
        Public Property ClaseDocumentoSegunFase As Integer
        Public Property Descripcion As String
        <InverseProperty("tiposdocumentosSOLDEREL")>
        Public Overridable Property desglosetiposdocumentoscoas As ICollection(Of desglosetiposdocumentoscoas) = New ObservableCollection(Of desglosetiposdocumentoscoas)
        Public Property idFase As Nullable(Of Integer)
        Public Property Obsoleto As Boolean
        Public Property TipoSellado As Integer
    End Class

    Partial Public Class tiposgestionestramites
        <Key>
        Public Property idTipoGestion As Integer
        Public Property AccionAlFinalizar As Integer
        Public Property Aplicacion As Integer
        Public Property Descripcion As String
        Public Property EstadoFinal As Nullable(Of Integer)
        Public Property EstadoInicial As Nullable(Of Integer)
        Public Property GestionAutomatica As Boolean
    End Class

    Partial Public Class tiposnotasvisado
        <Key>
        Public Property idTipoNota As Integer
        Public Property Codigo As String
        ' The type as its group's type combo lists it (Tipos_Tipos): keyed by the code its Tipo
        ' column shows (tipos.Codigo), described by code and description.
        <NotMapped>
        Public ReadOnly Property Codigo_Descripcion As String
            Get
                Return Codigo & " - " & Descripcion
            End Get
        End Property
        Public Property Descripcion As String
        <ForeignKey("idFichero")>
        Public Overridable Property Ficheros As Ficheros
        <ForeignKey("idGrupoNota")>
        Public Overridable Property gruposnotasvisado As gruposnotasvisado
        <NotMapped>
        Public ReadOnly Property id As String
            Get
                Return Codigo
            End Get
        End Property
        Public Property idFichero As Nullable(Of Integer)
        Public Property idGrupoNota As Nullable(Of Integer)
        ' The note type itself, as its group's grid reads it (tipos.Codigo, tipos.Descripcion).
        <NotMapped>
        Public ReadOnly Property tipos As tiposnotasvisado
            Get
                Return Me
            End Get
        End Property
    End Class

    Partial Public Class TiposRegistroEntrada
        <Key>
        Public Property idTipoRegistroEntrada As Integer
        <ForeignKey("idColegiado")>
        Public Overridable Property Colegiados As Colegiados
        Public Property Contenido As String
        Public Property Descripcion As String
        <NotMapped>
        Public ReadOnly Property DescripcionMayusculas As String
            Get
                Return Descripcion?.ToUpper
            End Get
        End Property
        <InverseProperty("TiposRegistroEntrada")>
        Public Overridable Property DestinatariosTipoRegEnt As ICollection(Of DestinatariosTipoRegEnt) = New ObservableCollection(Of DestinatariosTipoRegEnt)
        Public Property Email As String
        <ForeignKey("idComunicante")>
        Public Overridable Property Entidades As Entidades
        Public Property Expone As String
        Public Property FechaAlta As Date
        Public Property FechaBaja As Nullable(Of Date)
        Public Property idColegiado As Nullable(Of Integer)
        Public Property idComunicante As Nullable(Of Integer)
        Public Property Solicita As String
        Public Property Telefono As String
        Public Property Tipo As Integer
        Public Property Ubicacion As String
    End Class

    Partial Public Class TiposRegistroSalida
        <Key>
        Public Property idTipoRegistroSalida As Integer
        Public Property Asunto As String
        <ForeignKey("idColegiado")>
        Public Overridable Property Colegiados As Colegiados
        Public Property Contenido As String
        Public Property Cuerpo As String
        Public Property Descripcion As String
        <ForeignKey("idEntidad")>
        Public Overridable Property Entidades As Entidades
        Public Property FechaAlta As Date
        Public Property FechaBaja As Nullable(Of Date)
        Public Property idAgrupacion As Nullable(Of Integer)
        Public Property idColegiado As Nullable(Of Integer)
        Public Property idDepartamento As Nullable(Of Integer)
        Public Property idEntidad As Nullable(Of Integer)
        Public Property idPersona As Nullable(Of Integer)
        Public Property Ubicacion As String
        <InverseProperty("TiposRegistroSalida")>
        Public Overridable Property ValidadoresTiposRegistroSalida As ICollection(Of ValidadoresTiposRegistroSalida) = New ObservableCollection(Of ValidadoresTiposRegistroSalida)
    End Class

    Partial Public Class Trabajos
        <Key>
        Public Property idTrabajo As Integer
        <ForeignKey("idColegiado")>
        Public Overridable Property Colegiados As Colegiados
        Public Property Descripcion As String
        <InverseProperty("Trabajos")>
        Public Overridable Property Documentos As ICollection(Of Documentos) = New ObservableCollection(Of Documentos)
        <ForeignKey("idEnumeracion")>
        Public Overridable Property Enumeraciones As Enumeraciones
        Public Property EstadoLOD As Nullable(Of Integer)
        Public Property FechaArchivo As Nullable(Of Date)
        Public Property FechaComunicadoCSCAE As Nullable(Of Date)
        Public Property FechaConfirmadoCSCAE As Nullable(Of Date)
        Public Property FechaCreacion As Nullable(Of Date)
        Public Property idColegiado As Nullable(Of Integer)
        Public Property idEnumeracion As Nullable(Of Integer)
        Public Property idGestionLOD As Nullable(Of Integer)
        Public Property idPersonaAsignada As Nullable(Of Integer)
        Public Property idTipoActuacion As Integer
        Public Property Localizacion As String
        Public Property NTL As String
        Public Property NumeroExpediente As String
    End Class

    Partial Public Class tramitacioneslicencias
        <Key>
        Public Property idTramitacion As Integer
        Public Property DocumentoIdentidadSolicitante As String
        Public Property Domicilio As String
        Public Property idFactura As Nullable(Of Integer)
        Public Property idTipoUltimaGestion As Integer
        Public Property idTrabajo As Nullable(Of Integer)
        Public Property idTramite As Integer
        Public Property ImporteTasas As Decimal
        Public Property ObjetoSolicitud As String
        Public Property RazonSocialSolicitante As String
        Public Property ReferenciaCatastral As String
        Public Property RequiereSupervisionVisado As Boolean
        <ForeignKey("idTipoUltimaGestion")>
        Public Overridable Property tiposactuacionestramites As tiposactuacionestramites
        <ForeignKey("idTrabajo")>
        Public Overridable Property Trabajos As Trabajos
        <ForeignKey("idTramite")>
        Public Overridable Property tramites As tramites
    End Class

    Partial Public Class tramites
        <Key>
        Public Property idTramite As Integer
        <InverseProperty("tramites")>
        Public Overridable Property comunicacionesinternas As ICollection(Of comunicacionesinternas) = New ObservableCollection(Of comunicacionesinternas)
        <InverseProperty("tramites")>
        Public Overridable Property consultasaarchivo As ICollection(Of consultasaarchivo) = New ObservableCollection(Of consultasaarchivo)
        Public Property CORREO As String
        Public Property Descripcion As String
        Public Property Ejercicio As Nullable(Of Integer)
        Public Property Estado As Integer
        Public Property Expediente As String
        Public Property ExpedientePrincipal As String
        Public Property FechaApertura As Date
        Public Property FechaCambio As Nullable(Of Date)
        Public Property FechaCierre As Nullable(Of Date)
        Public Property FechaRegistro As Nullable(Of Date)
        <InverseProperty("tramites")>
        Public Overridable Property gestionestramites As ICollection(Of gestionestramites) = New ObservableCollection(Of gestionestramites)
        Public Property idPersona As Nullable(Of Integer)
        Public Property Nombre As String
        Public Property numerotramite As Nullable(Of Integer)
        Public Property preferente As Boolean
        <InverseProperty("tramites")>
        Public Overridable Property RegistroEntrada As ICollection(Of RegistroEntrada) = New ObservableCollection(Of RegistroEntrada)
        <InverseProperty("tramites")>
        Public Overridable Property RegistroSalida As ICollection(Of RegistroSalida) = New ObservableCollection(Of RegistroSalida)
        Public Property RespRegistroDescripcion As String
        Public Property Telefono As String
        Public Property Tipo As Integer
        <InverseProperty("tramites")>
        Public Overridable Property tramitacioneslicencias As ICollection(Of tramitacioneslicencias) = New ObservableCollection(Of tramitacioneslicencias)
        Public Property URLVisadoDigital As String
        Public Property Visto As Boolean
    End Class

    Partial Public Class usosdesglosedocumentos
        <Key>
        Public Property idUso As Integer
        Public Property Coste As Decimal
        <ForeignKey("idDesglose")>
        Public Overridable Property desglosedocumentos As desglosedocumentos
        Public Property GradoReforma As Nullable(Of Integer)
        Public Property idDesglose As Integer
        Public Property idPrecioReferencia As Nullable(Of Integer)
        Public Property Metros As Decimal
        <ForeignKey("idPrecioReferencia")>
        Public Overridable Property preciosreferencia As preciosreferencia
        Public Property TipoVivienda As Nullable(Of Integer)
    End Class

    Partial Public Class usuarios
        <Key>
        Public Property idUsuario As Integer
        Public Property FechaBaja As Nullable(Of Date)
        <ForeignKey("idGrupo")>
        Public Overridable Property gruposusuarios As gruposusuarios
        Public Property idGrupo As Nullable(Of Integer)
        Public Property Nombre As String
        <NotMapped>
        Public Property nombreusuario As String
            Get
                Return Nombre
            End Get
            Set(value As String)
                Nombre = value
            End Set
        End Property
        <InverseProperty("usuarios")>
        Public Overridable Property Personas As ICollection(Of Personas) = New ObservableCollection(Of Personas)
        Public Property SHA1Passwd As String
        Public Property Usuario As String
    End Class

    Partial Public Class V_Colegiados_DP
        <Key>
        Public Property idColegiado As Integer
        Public Property ApellidosNombreNumeroColegiado As String
        Public Property idCausaBaja As Nullable(Of Integer)
    End Class

    Partial Public Class v_CorreosReducidos
        <Key>
        Public Property idCorreo As Integer
        Public Property Asunto As String
        Public Property Destinatario As String
        Public Property FechaCreacion As Nullable(Of Date)
    End Class

    Partial Public Class v_documentos_completos
        <Key>
        Public Property idDocumento As Integer
        Public Property Documento As String
        Public Property FechaEntrada As Nullable(Of Date)
        Public Property idColegiado As Nullable(Of Integer)
        Public Property idEstado As Integer
        Public Property idEstadoActual As Nullable(Of Integer)
        Public Property idGrupoTrabajo As Nullable(Of Integer)
        Public Property idTrabajo As Integer
        Public Property NRL As String
        Public Property NumeroExpediente As String
        Public Property NumeroExpedienteDocumento As String
        Public Property Paralizado As Boolean
    End Class

    Partial Public Class v_ficherosreducidos
        <Key>
        Public Property idFichero As Integer
        Public Property Descripcion As String
        Public Property FechaCreacion As Date
        Public Property idTipo As Integer
    End Class

    Partial Public Class v_sociedadesextendidas
        <Key>
        Public Property idSociedad As Integer
        Public Property Colegiados As String
        Public Property Email As String
        Public Property NIF As String
        Public Property NumeroRegistro As String
        Public Property OtrosAsociados As String
        Public Property RazonSocial As String
        Public Property Telefono1 As String
        Public Property Telefono2 As String
    End Class

    Partial Public Class ValidadoresRegistroSalida
        <Key>
        Public Property idValidador As Integer
        Public Property FechaValidacion As Nullable(Of Date)
        <ForeignKey("idFirmante")>
        Public Overridable Property FirmantesRegistro As FirmantesRegistro
        Public Property idFirmante As Integer
        Public Property idRegistroSalida As Nullable(Of Integer)
        Public Property ip As String
        <ForeignKey("idRegistroSalida")>
        Public Overridable Property RegistroSalida As RegistroSalida
    End Class

    Partial Public Class ValidadoresTiposRegistroSalida
        <Key>
        Public Property idValidador As Integer
        Public Property idFirmante As Integer
        Public Property idTipoRegistroSalida As Nullable(Of Integer)
        <ForeignKey("idTipoRegistroSalida")>
        Public Overridable Property TiposRegistroSalida As TiposRegistroSalida
    End Class

    Partial Public Class valorestablas
        <Key>
        Public Property idValorTabla As Integer
        Public Property Fin As String
        Public Property idTabla As Integer
        Public Property Iniciar As String
        <ForeignKey("idTabla")>
        Public Overridable Property tablas As tablas
        Public Property Valor As String
        Public Property ValorInternacional As String
        Public Property ValorInterno As String
    End Class

    Partial Public Class vf_peticionesverifactureducidas
        <Key>
        Public Property idPeticion As Integer
        Public Property estado As String
        Public Property estadoregistro As String
        Public Property FechaHoraPeticion As Date
        Public Property respuesta As String
        <NotMapped>
        Public ReadOnly Property verpeticion As String
            Get
                Return "Ver"
            End Get
        End Property
        <NotMapped>
        Public ReadOnly Property verrespuesta As String
            Get
                Return "Ver"
            End Get
        End Property
    End Class

    ' View whose columns are the mail-merge fields of the licence procedures' documents.
    Partial Public Class v_tramitacioneslicencias_cc
        <Key>
        Public Property idTramite As Integer
    End Class

End Namespace
