Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports DevExpress.Xpf.Core

''' <summary>
''' Start window: reads the settings, opens the session of the Windows user after the password
''' check, and shows the menu. Each entry runs Comando with the tags that tsl5.Utilidades.Ttagi
''' reads (CLASE, SUB, PAR; the screens read OPAR and IDAP from the same text).
''' </summary>
Partial Public Class dxwInicio
    Inherits DXWindow

    ''' <summary>
    ''' Entries built on ApL run AbrirApL of FuncionesDinamicas. PAR ends with the namespace, so
    ''' appending a screen's class name completes it: ApL &amp; "ucColegiados" ends in
    ''' "PAR=VelreRex.ucColegiados".
    ''' </summary>
    Private Const ApL As String = "CLASE=VelreRex.FuncionesDinamicas|SUB=AbrirApL|PAR=VelreRex."
    ''' <summary>
    ''' Same text as ApL except that SUB names AbrirAplicacion, so the two prefixes differ only in
    ''' which routine opens the screen.
    ''' </summary>
    Private Const Ap As String = "CLASE=VelreRex.FuncionesDinamicas|SUB=AbrirAplicacion|PAR=VelreRex."

    ''' <summary>
    ''' Each row is a button caption and its command text, in the order the buttons are stacked.
    ''' Extra tags follow the class name after "|". Every entry that adds OPAR also adds its own
    ''' IDAP, so one screen can appear more than once: ucVBaFR appears without options and with
    ''' OPAR=LISTOPARAFIRMA. Rows that use neither prefix write the whole text with another CLASE
    ''' and SUB. "Cambiar contraseña" gives PAR with no SUB.
    ''' </summary>
    Private Shared ReadOnly Menu As String(,) = {
        {"Colegiados", ApL & "ucColegiados"},
        {"Colegiados pendientes de alta", Ap & "ucColegiadosTMP"},
        {"Sociedades", Ap & "ucSociedades"},
        {"Personas", Ap & "ucPersonas"},
        {"Avisos", Ap & "ucAvisos"},
        {"Tipos de avisos", Ap & "ucTiposAvisos"},
        {"Categorías", Ap & "ucCategorias"},
        {"Estados del colegio", Ap & "ucEstadosColegio"},
        {"Estadísticas de colegiados", Ap & "ucEstadisticasColegiados"},
        {"Inscripciones de peritos y forenses", Ap & "ucInscripcionesPeritosYForenses"},
        {"Tipos de modificaciones", Ap & "ucTiposModificaciones"},
        {"Tipos de recursos", Ap & "ucTiposRecursos"},
        {"Visto bueno de facturas", Ap & "ucVBaFR"},
        {"Facturas listas para firma", Ap & "ucVBaFR|OPAR=LISTOPARAFIRMA|IDAP=VBaFRListoParaFirma"},
        {"Asignar usuario de visto bueno", Ap & "ucAsignarUsuarioVBaFR"},
        {"Declaraciones responsables", Ap & "ucDeclaracionesResponsables"},
        {"Registro de entrada", ApL & "ucRegistrosEntrada"},
        {"Registro de salida", ApL & "ucRegistrosSalida"},
        {"Registro de salida pendiente", ApL & "ucRegistrosSalida|OPAR=SOLOPENDIENTES|IDAP=RegistrosSalidaPendientes"},
        {"Tipos de registro de entrada", Ap & "ucTiposRegEnt"},
        {"Tipos de registro de salida", Ap & "ucTiposRegSal"},
        {"Firmantes del registro", ApL & "ucFirmantesRegistro"},
        {"Documentos del registro", Ap & "ucDocumentosRegistro"},
        {"Compulsas", Ap & "ucCompulsas"},
        {"Documentos notificados", Ap & "ucDocumentosNotificadosPC"},
        {"Confirmación de libros de órdenes digitales", Ap & "ucConfirmacionLibrosOrdenesDigitales"},
        {"Cuentas", Ap & "ucCuentas"},
        {"Diarios", Ap & "ucDiarios"},
        {"Apuntes", Ap & "ucApuntes"},
        {"Asientos modelo", Ap & "ucAsientosModelos"},
        {"Conceptos de apuntes", Ap & "ucConceptosApuntes"},
        {"Ejercicios contables", Ap & "ucEjerciciosContables"},
        {"Saldos iniciales", Ap & "ucSaldosIniciales"},
        {"Balance de explotación", Ap & "ucBalanceExplotacion"},
        {"Balance de sumas y saldos (3 dígitos)", Ap & "ucBalanceSumasYSaldos|OPAR=3|IDAP=BalanceSumasYSaldos3"},
        {"Balance de sumas y saldos (10 dígitos)", Ap & "ucBalanceSumasYSaldos|OPAR=10|IDAP=BalanceSumasYSaldos10"},
        {"Informes contables", Ap & "ucInformesContables"},
        {"Conciliaciones bancarias", Ap & "ucConciliacionesBancarias"},
        {"Extractos bancarios", Ap & "ucExtractosBancarios"},
        {"Movimientos de caja", Ap & "ucMovimientosCaja"},
        {"Movimientos de caja pendientes de contabilizar", Ap & "ucMovimientosCaja|OPAR=PC|IDAP=MovimientosCajaPC"},
        {"Claves de caja", Ap & "ucClavesCaja"},
        {"Talones", Ap & "ucTalones"},
        {"Facturas emitidas", Ap & "ucFacturasEmitidas"},
        {"Facturas emitidas pendientes de contabilizar", Ap & "ucFacturasEmitidas|OPAR=PC|IDAP=FacturasEmitidasPC"},
        {"Facturas recibidas", Ap & "ucFacturasRecibidas"},
        {"Facturas recibidas pendientes de contabilizar", Ap & "ucFacturasRecibidas|OPAR=PC|IDAP=FacturasRecibidasPC"},
        {"Series de facturas", Ap & "ucSeriesFacturas"},
        {"Proveedores", Ap & "ucProveedores"},
        {"Liquidaciones", Ap & "ucLiquidaciones"},
        {"Minutas", Ap & "ucMinutas"},
        {"Pagos telemáticos", Ap & "ucPagosTelematicos"},
        {"Peticiones Verifactu", Ap & "ucPeticionesVerifactu"},
        {"Precios de referencia", Ap & "ucPreciosReferencia"},
        {"Documentos de visado", Ap & "ucDocumentos"},
        {"Documentos de planeamiento", Ap & "ucDocumentosPlaneamiento"},
        {"Trámites de consulta de archivo", Ap & "ucTramitesCA"},
        {"Trámites de licencias", Ap & "ucTramitesTL"},
        {"Trabajos", Ap & "ucTrabajos"},
        {"Trabajos de tramitación GUMA", Ap & "ucTrabajosTramitacionGUMA"},
        {"Estados de los procesos", Ap & "ucEstadosProcesos"},
        {"Estados de tramitación de licencias", Ap & "ucestadostramites"},
        {"Grupos de tipos de notas de visado", Ap & "ucGruposTiposNotaVisado"},
        {"Documentos con precio", Ap & "ucLisDocConPre"},
        {"Situaciones de trámites", Ap & "ucSituacionesTramites"},
        {"Tipos de actuaciones de trámites", Ap & "ucTiposActuacionesTramites"},
        {"Tipos de documentos", Ap & "ucTiposDocumentosSOLDEREL"},
        {"Tipos de gestiones de trámites", Ap & "ucTiposGestionesTramites"},
        {"Elecciones", Ap & "ucElecciones"},
        {"Asambleas", Ap & "ucAsambleas"},
        {"Consultas y llamadas", Ap & "ucConsultasLlamadas"},
        {"Consultas web", Ap & "ucConsultasWeb"},
        {"Correos", Ap & "ucCorreos"},
        {"Correos recibidos en la web", Ap & "ucCorreosRecibidosWeb"},
        {"Cuentas de correo", ApL & "ucCuentasCorreo"},
        {"Departamentos", Ap & "ucDepartamentos"},
        {"Mi departamento", "CLASE=VelreRex.ListadosYProcesos|SUB=AbreDepartamento"},
        {"Descriptores", Ap & "ucDescriptores"},
        {"Etiquetas", Ap & "ucEtiquetas"},
        {"Fiestas", Ap & "ucFiestas"},
        {"Publicaciones", Ap & "ucPublicaciones"},
        {"Ámbitos", Ap & "ucAmbitos"},
        {"Usuarios de planeamiento", Ap & "ucUsuariosUA"},
        {"Grupos de usuarios", ApL & "ucGruposUsuarios"},
        {"Permisos", ApL & "ucPermisos"},
        {"Grupos de enumeraciones", ApL & "ucGruposEnumeraciones"},
        {"Tablas", Ap & "ucTablas"},
        {"Procesos de colegiados", Ap & "ucProcesos|OPAR=COLEGIADOS|IDAP=ProcesosColegiados"},
        {"Procesos de informática", Ap & "ucProcesos|OPAR=INFORMATICA|IDAP=ProcesosInformatica"},
        {"Accesos", Ap & "ucLogsAccesos"},
        {"Entidades", ApL & "ucEntidades"},
        {"Municipios", Ap & "ucMunicipios"},
        {"Partidos judiciales", Ap & "ucPartidosJudiciales"},
        {"Inventario TDA", Ap & "ucInventarioTDA"},
        {"Genera MDB del CSCAE", "CLASE=VelreRex.ProcesosYListadosColegiados|SUB=GeneraMDBCSCAE"},
        {"Genera MDB del CSCAE (versión 3)", "CLASE=VelreRex.ProcesosYListadosColegiados|SUB=GeneraMDBCSCAEV3"},
        {"Reclamaciones de documentos en caja", "CLASE=VelreRex.ProcesosYListadosColegiados|SUB=GeneraReclamacionesDocumentosEnCaja"},
        {"Relanzar el servicio Verifactu", "CLASE=VelreRex.ProcesosInformatica|SUB=RelanzaServicioVerifactu"},
        {"Información de fichero PKI", "CLASE=VelreRex.ProcesosInformatica|SUB=MuestraInfoFich"},
        {"Información de fichero firmado", "CLASE=VelreRex.ProcesosInformatica|SUB=MuestraInfoFichFirmado"},
        {"Estadísticas de certificados", "CLASE=VelreRex.ProcesosInformatica|SUB=EstadisticasCertificadosEF"},
        {"Forzar la actualización de las CRL", "CLASE=VelreRex.ProcesosInformatica|SUB=FuerzaActualizacionCRLs"},
        {"Copiar las CRL a SQL Server", "CLASE=VelreRex.ProcesosInformatica|SUB=CopiaCRLSaSQLS"},
        {"Nuevo certificado del registro de entrada digital", "CLASE=VelreRex.ProcesosInformatica|SUB=GeneraNuevoCertificadoREGENTDIG"},
        {"Almacén de contraseñas", "CLASE=VelreRex.ProcesosInformatica|SUB=GeneraAlmacenContrasennas"},
        {"Cambiar contraseña", "CLASE=VelreRex.FuncionesDinamicas|PAR=ucCambioContrasenna"},
        {"Salir", "CLASE=VelreRex.FuncionesDinamicas|SUB=Salir"}}

    ''' <summary>
    ''' The steps run in a fixed order. The window is registered and the settings and connection
    ''' data are loaded, then Remoting is configured, and only then is the menu built.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Comun.dwi = Me
        ' dcfg has to be loaded before any value is read from it, because ServidorTiempo below is
        ' taken from it.
        Comun.dcfg.Carga()
        Comun.dcn.Carga()
        ' Temporary files go under the user's temp folder. Firmador creates its signed PDF under
        ' this path.
        Comun.RutaTemporal = IO.Path.GetTempPath
        Comun.ServidorTiempo = Comun.dcfg.Valor("ServidorTiempo")
        ' Registers the Remoting channels and types declared in the application's own
        ' configuration file, which AppDomain's setup information names.
        Runtime.Remoting.RemotingConfiguration.Configure(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile, False)
        ' One Comando instance serves every button. What a button does comes only from its
        ' CommandParameter, which pairs that row's command text with this window.
        Dim cmd As New Comando
        ' GetUpperBound(0) is the last row index, so each row of Menu gets exactly one button. The
        ' first row, for example, gives a button captioned "Colegiados" carrying ApL &
        ' "ucColegiados".
        For i = 0 To Menu.GetUpperBound(0)
            spMenu.Children.Add(New Button With {.Content = Menu(i, 0), .Command = cmd, .CommandParameter = New ParametroComando(Menu(i, 1), Me), .Margin = New Thickness(2)})
        Next
    End Sub

    ''' <summary>
    ''' Loaded fires after the constructor has built the menu. A failed or cancelled sign-in closes
    ''' the window, so the menu is only left open once a session exists.
    ''' </summary>
    Private Sub dxwInicio_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Not IniciaSesion() Then Close()
    End Sub

    ''' <summary>
    ''' The Windows user must be an active row of usuarios and give its password, which is stored
    ''' as ucPersona stores it.
    ''' </summary>
    Private Function IniciaSesion() As Boolean
        ' Every failure, from the query to a wrong password, ends in the Catch. The Catch shows
        ' the message and returns False, and that closes the window.
        Try
            Dim bd = bdCOASVD.Utilidades.NuevoContextoCOASVD
            Dim nombre = Environment.UserName
            ' The Windows account name is matched against Usuario, and rows with a FechaBaja are
            ' skipped, so a user who has left cannot sign in. If several active rows share the
            ' name, FirstOrDefault takes the first.
            Dim u = bd.usuarios.FirstOrDefault(Function(x) x.Usuario = nombre AndAlso x.FechaBaja Is Nothing)
            If u Is Nothing Then Throw New Exception("El usuario " & nombre & " no está dado de alta.")
            ' Owner keeps the password dialog above this window while it is open.
            Dim dlg As New dxwContrasenna With {.Owner = Me}
            ' Closing the dialog without accepting ends the sign-in here, and no message is shown.
            If Not dlg.ShowDialog Then Return False
            ' The typed text, prefixed with a fixed string, is hashed with tsl5.crypt.SHA1 and
            ' compared with the stored SHA1Passwd. ucCambioContrasenna writes the column with the
            ' same prefix, so a password changed there is accepted here.
            If tsl5.crypt.SHA1("GarsaNor." & CStr(dlg.pbeContrasenna.EditValue)) <> u.SHA1Passwd Then Throw New Exception("Contraseña incorrecta.")
            ' The session data are set only after the password matched. They carry the user's id
            ' and name for code that reads bdCOASVD.Utilidades.dsc.
            bdCOASVD.Utilidades.dsc = New tsl5.Datos.DatosSesionCliente With {.idUsuario = u.idUsuario, .Usuario = u.Usuario}
            Title = "VelreRex - " & u.Nombre
            Return True
        Catch ex As Exception
            ' The exception's message is the only feedback. For example, a wrong password shows
            ' "Contraseña incorrecta." under the caption "Inicio de sesión".
            DXMessageBox.Show(ex.Message, "Inicio de sesión")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The window as a JPEG for error reports: Escala divides its size, Calidad is the JPEG quality.
    ''' </summary>
    Public Function ObtieneImagen(Escala As Integer, Calidad As Integer) As Byte()
        ' Pixel size and DPI are both divided by Escala, so the whole window still fits into fewer
        ' pixels. With Escala 2, a window of 1000×800 gives a bitmap of 500×400 at 48 DPI. 96 /
        ' Escala is a floating-point division, so an Escala of 3 gives 32 DPI.
        Dim rtb As New RenderTargetBitmap(CInt(ActualWidth / Escala), CInt(ActualHeight / Escala), 96 / Escala, 96 / Escala, PixelFormats.Pbgra32)
        ' Draws the window as it looks at the moment of the call.
        rtb.Render(Me)
        ' WPF accepts a QualityLevel from 1 to 100; a value outside that range raises an
        ' ArgumentOutOfRangeException.
        Dim enc As New JpegBitmapEncoder With {.QualityLevel = Calidad}
        enc.Frames.Add(BitmapFrame.Create(rtb))
        ' ToArray copies the encoded bytes before Using disposes the stream, so the returned array
        ' stays valid.
        Using ms As New IO.MemoryStream
            enc.Save(ms)
            Return ms.ToArray
        End Using
    End Function
End Class
