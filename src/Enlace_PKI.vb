Imports System.Security.Cryptography.X509Certificates
Imports TSpdfUtils
Imports ComunSolderel
Public Class Enlace_PKI
  Friend Shared drRaiz As PKICOAS.PKI_SOLDEREL.DatosCRL
  Friend Shared drColegio As PKICOAS.PKI_SOLDEREL.DatosCRL
  Friend Shared drColegiados As PKICOAS.PKI_SOLDEREL.DatosCRL
  Friend Shared drExternos As PKICOAS.PKI_SOLDEREL.DatosCRL
  Friend Shared drRaizG2 As PKICOAS.PKI_SOLDEREL.DatosCRL
  Friend Shared drColegioG2 As PKICOAS.PKI_SOLDEREL.DatosCRL
  Friend Shared drColegiadosG2 As PKICOAS.PKI_SOLDEREL.DatosCRL
  Friend Shared drExternosG2 As PKICOAS.PKI_SOLDEREL.DatosCRL
  Friend Shared raices() As PKICOAS.PKI_SOLDEREL.DatosCertificado
  Friend Shared crls() As PKICOAS.PKI_SOLDEREL.DatosCRL
  Friend Shared FechaUltActCert As Date? = Nothing

#Region "Métodos Estáticos de Utilidad"
  Public Shared Function HashCodigoSecreto(CodigoSecreto As String) As String
    Return PKICOAS.PKI_SOLDEREL.HashCodigoSecreto(CodigoSecreto)
  End Function
  Public Shared Function GeneraCodigoSecreto(DocIdentidad As String, Numpersonal As String) As String
    Return PKICOAS.PKI_SOLDEREL.GenerarCodigoSecreto(DocIdentidad, Numpersonal)
  End Function
  Friend Shared Sub GuardaCertificadoFNMT(bd As bdCOASVD.COASVDEntities, ra As bdCOASVD.Personas, ip As String)
    Try
      Dim wci = WCFInterno.ObtieneBrineTor()

      Dim HoraServidor = wci.ObtieneHora

      Dim ofd As New Microsoft.Win32.OpenFileDialog
      ofd.CheckPathExists = True
      ofd.Filter = "Certificados |*.pfx;*.p12"

      Dim CertBin As Byte()
      ' ShowDialog returns a nullable Boolean; a Nothing or False result is treated as cancel, and
      ' the method ends without error.
      If ofd.ShowDialog Then
        CertBin = IO.File.ReadAllBytes(ofd.FileName)
        Dim win As New dxwContrasenna
        If win.ShowDialog Then
          Dim sContrasennaCertP12 As String = If(win.pbeContrasenna.EditValue Is Nothing, "", win.pbeContrasenna.EditValue.ToString)
          Dim CertUsu As New X509Certificate2(CertBin, sContrasennaCertP12, X509KeyStorageFlags.Exportable)

          If CertUsu.NotAfter < Now Then Throw New Exception("El certificado está caducado")
          ' The certificate's subject must contain "CN=" followed by the person's identity
          ' document, except when that document is exactly "Q4175003E", which skips the subject
          ' check. The expiry check on the line above uses the local clock, not HoraServidor.
          If Not CertUsu.Subject.Contains("CN=" & ra.DocumentoIdentidad) AndAlso Not ra.DocumentoIdentidad = "Q4175003E" Then Throw New Exception("El certificado no pertenece a la persona actual")

          Dim Aleatorio(31) As Byte
          ' The PFX is re-exported under a new password: the SHA-256 hash of 32 fresh random
          ' bytes. That password (cp) is sent to GuardaPFX together with the re-exported bytes, so
          ' the user's own password never goes to the service.
          Using rng As New Security.Cryptography.RNGCryptoServiceProvider : rng.GetBytes(Aleatorio) : End Using
          Dim cp = PKICOAS.PKI_SOLDEREL.CalcularHashSHA256(Aleatorio)
          Dim CerBin = CertUsu.Export(X509ContentType.Pfx, cp)

          Dim Autenticador = WCFInterno.ObtieneAutenticador(wci, 3)

          Try
            wci.GuardaPFX(Autenticador, cp, ra.DocumentoIdentidad, ra.Nombre, ra.Apellidos, CerBin, ip, bdCOASVD.Utilidades.Usuario.Usuario)
          Catch ex As Exception
            ' Only service exceptions that match the "PROCESO_CANCELADO.*" pattern are swallowed;
            ' any other error is rethrown and reaches the outer handler, which shows it in a
            ' message box instead of propagating.
            If Not PKICOAS.TSException.Es(ex, "PROCESO_CANCELADO.*", Nothing) Then Throw New Exception(ex.Message, ex)
          End Try

        End If
      End If
    Catch ex As Exception
      DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error Generando Nuevo Certificado")
    End Try
  End Sub
  ''' <summary>
  ''' Returns the certificate bytes held by the service for the given Cargo. The ByRef p is cleared
  ''' and then passed to ObtieneCCargo; the Cargo overload of FirmaPDFPFX follows the same pattern
  ''' and uses this value as the PFX password.
  ''' </summary>
  Public Shared Function ObtienePfx(Cargo As String, ByRef p As String) As Byte()
    Try
      Dim wci = WCFInterno.ObtieneBrineTor()
      Dim Autenticador = WCFInterno.ObtieneAutenticador(wci, 3)

      p = ""
      Dim cer = wci.ObtieneCCargo(Autenticador, Cargo, p)

      Return cer
    Catch ex As Exception
      Throw New Exception(ex.Message, ex)
    End Try
  End Function
  ''' <summary>
  ''' Signs Pdf with a caller-supplied PFX and writes the result to FicheroPdfDef. Unlike the Cargo
  ''' overload, it does not check the certificate's expiry before signing.
  ''' </summary>
  Public Shared Sub FirmaPDFPFX(Certificado As Byte(), ContraseñaPFX As String, Pdf As Byte(), Razon As String, Contacto As String, Localizacion As String,
                                FicheroPdfDef As String, RutaTmp As String, EliminaFirmasAnteriores As Boolean, Optional ObviarSeguridad As Boolean = True)
    Try
      Dim msPdfDef As New IO.MemoryStream

      ' The signed PDF is built entirely in memory, so the target file is only touched after
      ' signing succeeds.
      TSpdfUtils.Firmas.FirmaPDF(Certificado, ContraseñaPFX, "", Pdf, msPdfDef, Razon, Contacto, Localizacion, EliminaFirmasAnteriores, True, ObviarSeguridad, False, False)

      ' Any existing file at FicheroPdfDef is deleted first, so the write that follows replaces it
      ' rather than keeping an older copy.
      If IO.File.Exists(FicheroPdfDef) Then IO.File.Delete(FicheroPdfDef)
      PKICOAS.UtilsBArray.Array2Fichero(msPdfDef.ToArray, "", FicheroPdfDef, False)
    Catch ex As Exception
      Throw New Exception(ex.Message, ex)
    End Try
  End Sub
  ''' <summary>
  ''' Fetches the certificate for Cargo from the internal service and rejects it if already expired
  ''' by the local clock. It then signs and writes exactly as the other overload does.
  ''' </summary>
  Public Shared Sub FirmaPDFPFX(Cargo As String, Pdf As Byte(), Razon As String, Contacto As String, Localizacion As String,
                                FicheroPdfDef As String, RutaTmp As String, EliminaFirmasAnteriores As Boolean, Optional ObviarSeguridad As Boolean = True)
    Try
      Dim wci = WCFInterno.ObtieneBrineTor()
      Dim Autenticador = WCFInterno.ObtieneAutenticador(wci, 3)

      Dim contpfx As String
      contpfx = ""
      Dim cer = wci.ObtieneCCargo(Autenticador, Cargo, contpfx)

      Dim CertUsu = New X509Certificate2(cer, contpfx, X509KeyStorageFlags.Exportable)
      If CertUsu.NotAfter < Now Then Throw New Exception("El certificado está caducado")

      Dim msPdfDef As New IO.MemoryStream
      TSpdfUtils.Firmas.FirmaPDF(cer, contpfx, "", Pdf, msPdfDef, Razon, Contacto, Localizacion, EliminaFirmasAnteriores, True, ObviarSeguridad, False, False)

      If IO.File.Exists(FicheroPdfDef) Then IO.File.Delete(FicheroPdfDef)
      PKICOAS.UtilsBArray.Array2Fichero(msPdfDef.ToArray, "", FicheroPdfDef, False)

    Catch ex As Exception
      Throw New Exception(ex.Message, ex)
    End Try
  End Sub

  ''' <summary>
  ''' Builds validation data from the G2 hierarchy only: one root certificate taken from the
  ''' service, plus the latest RAIZ-G2 and CA-COLEGIO-G2 CRLs. None of the shared fields are
  ''' touched. The CRLs are chosen by creation date, whereas the other overload orders by
  ''' next-update date.
  ''' </summary>
  Friend Shared Function dv(ByVal bd As bdCOASVD.COASVDEntities, Optional FechaReferencia As Date? = Nothing) As PKICOAS.PKI_SOLDEREL.DatosValidacion
    If Not FechaReferencia.HasValue Then FechaReferencia = bdCOASVD.Utilidades.AhoraSqlServer(Nothing)

    Dim wci = WCFInterno.ObtieneBrineTor()
    ' This local Now shadows Date.Now with the service's clock; CRL selection below uses it, while
    ' FechaReferencia is only the validation date passed to DatosValidacion.
    Dim Now = wci.ObtieneHora
    Dim Autenticador = WCFInterno.ObtieneAutenticador(wci, 3)

    Dim dcr2 = PKICOAS.PKI_SOLDEREL.ContenedorClavesBinAdatosCertificado(wci.ObtieneDC(Autenticador, "RAIZ-G2", Now))

    ' First throws if no CRL with that code was created on or before the service time, so both G2
    ' CRLs are mandatory here.
    Dim crr2 = (From rg2 In bd.CRL Where rg2.Codigo = "RAIZ-G2" And rg2.Fecha_Creacion <= Now Order By rg2.Fecha_Creacion Descending).First
    Dim crcg2 = (From ra In bd.CRL Where ra.Codigo = "CA-COLEGIO-G2" And ra.Fecha_Creacion <= Now Order By ra.Fecha_Creacion Descending).First

    Dim drr2 = PKICOAS.PKI_SOLDEREL.ContenedorCRLbinAdatosCRL(crr2.Contenedor_CRL)
    Dim drcr2 = PKICOAS.PKI_SOLDEREL.ContenedorCRLbinAdatosCRL(crcg2.Contenedor_CRL)

    Dim dv0 As New PKICOAS.PKI_SOLDEREL.DatosValidacion(FechaReferencia.Value, {dcr2}, {drr2, drcr2}, Nothing, Nothing, Nothing)
    Return dv0
  End Function
  'PUNTO FIN 13
  Friend Shared Function dv(ByVal Politica As PKICOAS.PKI_SOLDEREL.PoliticasCertEnum, ByVal FechaReferencia As Date, Optional ByVal bd As bdCOASVD.COASVDEntities = Nothing, Optional ByVal ForzarCRL As Boolean = True) As PKICOAS.PKI_SOLDEREL.DatosValidacion
    ' Shadows Date.Now, so every "current time" filter below is relative to the reference date,
    ' not the real clock.
    Dim Now As Date = FechaReferencia
    Dim Pto As Integer
    ' Records whether this method owns bd; only a context it created itself is disposed in
    ' Finally, so a caller's context stays open.
    Dim bdCreado As Boolean = bd Is Nothing
    Dim bdn As bdCOASVD.COASVDEntities = Nothing
    Try

      If bd Is Nothing Then
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
      End If

      ' CRLs are read through a second, always-new context, bdn, while root certificates come from
      ' bd.
      bdn = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)

      'PUNTO 0
      'Obtenemos los certificados de la RAIZ y de la RAIZ-G2. Si alguno no es válido no habremos encontrado ninguno
      'o las CRL de estos que se encuentran en bd no serán válidas. En ese caso Hay que parar la cosa
      Dim scr As bdCOASVD.CertificadosPublicos = (From ra In bd.CertificadosPublicos Where ra.Codigo = "RAIZ" Order By ra.FechaValidez Descending).First
      ' First throws if no RAIZ certificate exists; the exception is wrapped below with the
      ' current Pto value (0 here, since Pto is not yet set).
      Dim dcr = ObtieneDC(scr)
      Pto = 1
      scr = (From ra In bd.CertificadosPublicos Where ra.Codigo = "RAIZ-G2" Order By ra.FechaValidez Descending).First
      Dim dcr2 = ObtieneDC(scr)

      ' The G2 root is included only once its validity has started. For example, ValidoDesde on
      ' day 10 with a reference date of day 5 gives raices = {dcr} alone.
      If Not dcr2.ValidoDesde > Now Then
        raices = {dcr, dcr2}
      Else
        raices = {dcr}
      End If

      'PUNTO 3
      'Obtenemos el Contenedor CRL Vigente para las Raices RAIZ y RAIZ-G2
      Pto = 3
      ' The legacy root CRL is mandatory and gets an explicit message naming the date. The other
      ' mandatory CRLs below rely on First throwing instead.
      Dim crr = (From ra In bdn.CRL Where ra.Codigo = "RAIZ" And ra.Fecha_Creacion <= Now Order By ra.Fecha_Proxima_Actualizacion Descending).FirstOrDefault
      If crr IsNot Nothing Then
        drRaiz = ObtieneDatosCRL(crr)
      Else
        Throw New Exception("No se encuentra CRL RAIZ para la fecha de referencia " & Now.ToLongDateString)
      End If

      Pto = 4
      ' The G2 fields are shared and would otherwise keep values from an earlier call with a later
      ' reference date, so they are reset before the optional lookups.
      drRaizG2 = Nothing : drColegioG2 = Nothing : drColegiadosG2 = Nothing : drExternosG2 = Nothing
      ' G2 CRLs are optional: if none existed at the reference date, the field stays Nothing. Any
      ' followed by First runs the filter twice but never throws.
      If (From cr In bdn.CRL Where cr.Codigo = "RAIZ-G2" And cr.Fecha_Creacion <= Now).Any Then
        Dim crrg2 = (From ra In bdn.CRL Where ra.Codigo = "RAIZ-G2" And ra.Fecha_Creacion <= Now Order By ra.Fecha_Proxima_Actualizacion Descending).First
        drRaizG2 = ObtieneDatosCRL(crrg2)
      End If


      'PUNTO 5
      Pto = 5
      ' CA-COLEGIO, CA-COLEGIADOS and CA-EXTERNOS are mandatory; a missing one makes First throw,
      ' and the error reports points 5, 7 or 9.
      Dim drc = (From ra In bdn.CRL Where ra.Codigo = "CA-COLEGIO" And ra.Fecha_Creacion <= Now Order By ra.Fecha_Proxima_Actualizacion Descending).First
      drColegio = ObtieneDatosCRL(drc)

      'PUNTO 6
      Pto = 6
      If (From cr In bdn.CRL Where cr.Codigo = "CA-COLEGIO-G2" And cr.Fecha_Creacion <= Now).Any Then

        Dim drcg2 = (From ra In bdn.CRL Where ra.Codigo = "CA-COLEGIO-G2" And ra.Fecha_Creacion <= Now Order By ra.Fecha_Proxima_Actualizacion Descending).First

        drColegioG2 = ObtieneDatosCRL(drcg2)
      End If

      'PUNTO 7
      Pto = 7
      Dim drcd = (From ra In bdn.CRL Where ra.Codigo = "CA-COLEGIADOS" And ra.Fecha_Creacion <= Now Order By ra.Fecha_Proxima_Actualizacion Descending).First
      drColegiados = ObtieneDatosCRL(drcd)

      'PUNTO 8
      Pto = 8
      If (From cr In bdn.CRL Where cr.Codigo = "CA-COLEGIADOS-G2" And cr.Fecha_Creacion <= Now).Any Then
        Dim drcdg2 = (From ra In bdn.CRL Where ra.Codigo = "CA-COLEGIADOS-G2" And ra.Fecha_Creacion <= Now Order By ra.Fecha_Proxima_Actualizacion Descending).First
        drColegiadosG2 = ObtieneDatosCRL(drcdg2)
      End If


      'PUNTO 9
      Pto = 9
      Dim dre = (From ra In bdn.CRL Where ra.Codigo = "CA-EXTERNOS" And ra.Fecha_Creacion <= Now Order By ra.Fecha_Proxima_Actualizacion Descending).First
      drExternos = ObtieneDatosCRL(dre)

      ' Pto is still 9, so a failure in either the CA-EXTERNOS or the CA-EXTERNOS-G2 step reports
      ' point 9.
      Pto = 9
      If (From cr In bdn.CRL Where cr.Codigo = "CA-EXTERNOS-G2" And cr.Fecha_Creacion <= Now).Any Then
        Dim drcdg2 = (From ra In bdn.CRL Where ra.Codigo = "CA-EXTERNOS-G2" And ra.Fecha_Creacion <= Now Order By ra.Fecha_Proxima_Actualizacion Descending).First
        drExternosG2 = ObtieneDatosCRL(drcdg2)
      End If

      Pto = 10
      ' Always eight entries in fixed order; the last four are Nothing whenever the matching G2
      ' CRL was absent.
      crls = {drRaiz, drColegio, drColegiados, drExternos, drRaizG2, drColegioG2, drColegiadosG2, drExternosG2}

      Pto = 11
      ' Stamps when the shared certificate data was last loaded, using the database server's clock
      ' rather than the reference date.
      FechaUltActCert = bdCOASVD.Utilidades.AhoraSqlServer(bd)

      Dim dvr As New PKICOAS.PKI_SOLDEREL.DatosValidacion(Now, raices, crls, Nothing, Nothing, Nothing)



      Pto = 12
      dvr.FlagsPoliticasCertPermitidas = Politica

      Pto = 13
      ' ForzarCRL defaults to True, which keeps DatosValidacion's default mode. False switches to
      ' the mode named CVOn_CRLDisponible.
      If Not ForzarCRL Then
        dvr.ModoValidacion = PKICOAS.PKI_SOLDEREL.ModoValidacionEnum.CVOn_CRLDisponible
      End If

      Return dvr
    Catch ex As Exception

      ' Wraps any failure with the last Pto reached and the stack trace, so the message shows
      ' which CRL or certificate lookup failed.
      Throw New Exception("Error en dv1" & ex.Message & " punto " & Pto.ToString & vbCrLf & ex.StackTrace, ex)
    Finally
      If bdn IsNot Nothing Then bdn.Dispose()
      If bdCreado AndAlso bd IsNot Nothing Then bd.Dispose()
    End Try


  End Function
  ''' <summary>
  ''' Copies a CRL row field by field into DatosCRL without validation. A Nothing Registro raises an
  ''' exception that is rewrapped with the same message.
  ''' </summary>
  Public Shared Function ObtieneDatosCRL(ByVal Registro As bdCOASVD.CRL) As PKICOAS.PKI_SOLDEREL.DatosCRL
    Try
      Dim dc As New PKICOAS.PKI_SOLDEREL.DatosCRL
      dc.CertIDemisorHex = Registro.CERT_ID
      dc.ContenedorCRLbin = Registro.Contenedor_CRL
      dc.FechaCreacion = Registro.Fecha_Creacion
      dc.NumeroCRL = Registro.Numero_CRL
      dc.ProximaActualizacion = Registro.Fecha_Proxima_Actualizacion
      dc.TipoContenidoEmisor = Registro.Tipo_Contenido
      dc.TituloEmisor = Registro.Titulo
      Return dc
    Catch ex As Exception
      Throw New Exception(ex.Message, ex)
    End Try
  End Function

  ''' <summary>
  ''' Maps a CertificadosPublicos row to DatosCertificado. FechaValidez and FechaCaducidad become
  ''' the validity window that dv compares against the reference date.
  ''' </summary>
  Friend Shared Function ObtieneDC(ByVal Registro As bdCOASVD.CertificadosPublicos) As PKICOAS.PKI_SOLDEREL.DatosCertificado
    Try
      Dim dc As New PKICOAS.PKI_SOLDEREL.DatosCertificado
      dc.CertIDhex = Registro.CERT_ID
      dc.ContenedorClavesBin = Registro.ContenedorClaves
      dc.DocIdentidad = Registro.CIF
      dc.NumPersonal = Registro.CodigoPersonal
      dc.TipoContenido = Registro.TipoContenido
      dc.Titulo = Registro.Titulo
      dc.ValidoDesde = Registro.FechaValidez
      dc.ValidoHasta = Registro.FechaCaducidad


      Return dc
    Catch ex As Exception
      Throw New Exception(ex.Message, ex)
    End Try
  End Function
  'Protege el código con un punto de registro, se usa en BRECHASAGA
  Friend Shared Sub aPKI(Optional sa As Boolean = False)

    Dim b() As Byte = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}

    ' sa chooses the localisation passed to A: Servidor when True, Gestion by default.
    If sa Then
      PKICOAS.PKI_SOLDEREL.A(b, PKICOAS.PKI_SOLDEREL.LocalizacionEnum.Servidor, Nothing)
    Else
      PKICOAS.PKI_SOLDEREL.A(b, PKICOAS.PKI_SOLDEREL.LocalizacionEnum.Gestion, Nothing)
    End If

    Return
  End Sub

  ''' <summary>
  ''' Reads a signed file under the Profesional policy at the database server's current time,
  ''' forcing CRL checks. It returns what LeerFichFirmado returns for the file.
  ''' </summary>
  Friend Shared Function ExtraeContenidoDeFicheroAr(FicheroFirmado() As Byte, bd As bdCOASVD.COASVDEntities) As Byte()
    Dim res As Byte() = FicheroFirmado

    Dim dv As PKICOAS.PKI_SOLDEREL.DatosValidacion = Enlace_PKI.dv(PKICOAS.PKI_SOLDEREL.PoliticasCertEnum.Profesional, bdCOASVD.Utilidades.AhoraSqlServer(Nothing), bd, True)

    Dim ib As PKICOAS.PKI_SOLDEREL.InfoFichFirmado = Nothing

    Return PKICOAS.PKI_SOLDEREL.LeerFichFirmado(res, dv, ib, True)
  End Function
  ''' <summary>
  ''' Same mapping as ObtieneDC, but from the server database's certificados row, whose columns use
  ''' different names.
  ''' </summary>
  Friend Shared Function RegistroADatosCertificado(ByVal RegCertificado As BBDDServidor.certificados) As PKICOAS.PKI_SOLDEREL.DatosCertificado
    Try

      Dim dc As New PKICOAS.PKI_SOLDEREL.DatosCertificado
      dc.CertIDhex = RegCertificado.CERT_ID
      dc.ContenedorClavesBin = RegCertificado.Contenedor_Claves
      dc.DocIdentidad = RegCertificado.DNI
      dc.NumPersonal = RegCertificado.Numero_Personal
      dc.TipoContenido = RegCertificado.Tipo_Contenido
      dc.Titulo = RegCertificado.Titulo
      dc.ValidoDesde = RegCertificado.Fecha_Validez
      dc.ValidoHasta = RegCertificado.Fecha_Caducidad
      Return dc
    Catch ex As Exception
      Throw New Exception(ex.Message, ex)
    End Try
  End Function

  ''' <summary>
  ''' Issues a visado certificate signed by CA-COLEGIO-G2 from the local server database. It
  ''' validates against the G2-only data from the first dv overload and stores the result in that
  ''' same database.
  ''' </summary>
  Friend Shared Sub CrearCertificadoPersonalSOLDEREL(ByVal Persona As bdCOASVD.Personas, ByVal SHA256 As Boolean)
    Try
      Dim bd As bdCOASVD.COASVDEntities = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
      Dim bdSrv As BBDDServidor.servidorveEntities = BBDDServidor.Utilidades.NuevaConexion(BBDDServidor.Utilidades.ObtieneCBD(False, "localhost"), "localhost")

      'Cambiamos PKI a partir de G2
      Dim RegCert = (From x In bdSrv.certificados Where x.Codigo = "CA-COLEGIO-G2").First
      Dim dcca = RegistroADatosCertificado(RegCert)

      Dim drv = Enlace_PKI.dv(bd, Nothing)

      Dim Tipo As String
      ' Only "AV" (architect) and "RV" (administrative) prefixes are accepted; any other code
      ' throws before anything is created.
      If Persona.CodigoCertificado.StartsWith("AV") Then
        Tipo = "ARQVIS"
      ElseIf Persona.CodigoCertificado.StartsWith("RV") Then
        Tipo = "ADMONVIS"
      Else
        Throw New Exception("El codigo de certificado debe comenzar por 'AV' O 'RV',")
      End If

      Dim Titulo As String


      Dim Tipocert As PKICOAS.PKI_SOLDEREL.TipoCertificadoEnum

      Dim Codigo As String = ""

      Dim c As New BBDDServidor.certificados

      With c
        If Tipo = "ADMONVIS" Then
          .Codigo = Persona.CodigoCertificado
          ' With SHA256 the stored Tipo gains a "-G2" suffix, e.g. "ARQVIS-G2"; Codigo keeps the
          ' person's code unchanged.
          If SHA256 Then Tipo += "-G2"
          ' The title uses the text after the first hyphen. For example, "RV-12" gives
          ' "Administrativo de Visado 12"; a code with no hyphen makes index 1 fail and throw.
          Titulo = "Administrativo de Visado " & Persona.CodigoCertificado.Split("-")(1)
          Tipocert = PKICOAS.PKI_SOLDEREL.TipoCertificadoEnum.AdministrativoVisado
        ElseIf Tipo = "ARQVIS" Then
          .Codigo = Persona.CodigoCertificado
          If SHA256 Then Tipo += "-G2"
          Titulo = "Arquitecto de Visado " & Persona.CodigoCertificado.Split("-")(1)
          Tipocert = PKICOAS.PKI_SOLDEREL.TipoCertificadoEnum.ArquitectoVisado
        Else
          Throw New Exception("El codigo de certificado debe comenzar por 'AV' O 'RV', o, 'DECANO','TESORERO' o 'SECRETARIO'")
        End If
        ' The new certificate's identity, title, validity and keys are all taken from Rc2 rather
        ' than from Persona, so DNI holds whatever CrearCertificado put in DocIdentidad.
        Dim Rc2 = PKICOAS.PKI_SOLDEREL.CrearCertificado(dcca, Tipocert, drv, Titulo, Codigo, "", Nothing, 0, -1.0, Nothing)
        .Tipo = Tipo
        .DNI = Rc2.DocIdentidad
        .Titulo = Rc2.Titulo
        .Tipo_Contenido = Rc2.TipoContenido
        .CERT_ID = Rc2.CertIDhex
        ' Creation time comes from the local machine clock, while the validity window comes from
        ' the issued certificate.
        .Fecha_Creacion = Now
        .Fecha_Validez = Rc2.ValidoDesde
        .Fecha_Caducidad = Rc2.ValidoHasta
        .Numero_Personal = Rc2.NumPersonal
        .Contenedor_Claves = Rc2.ContenedorClavesBin
      End With
      ' The row is only added and saved after CrearCertificado succeeds, so a failure there leaves
      ' no partial record.
      bdSrv.certificados.AddObject(c)
      bdSrv.SaveChanges()

    Catch ex As Exception
      Throw New Exception(ex.Message, ex)
    End Try
  End Sub
#End Region
End Class
