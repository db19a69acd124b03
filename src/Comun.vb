' Shared helpers for the client. They list print templates the current user may print, and keep
' grid layouts as ficherosconfiguracion rows of type "USUARIO-G". They turn unhandled exceptions
' into queued e-mail records with an optional image, and open tabbed applications with Diseño and
' the error handlers wired in as delegates. They upload files by FTP under a temporary ".tmp" name
' with retries, and print report templates with parameters and copies. The layout rows follow a
' convention used across Diseño's branches: the user's unnamed row is the working layout, and
' named rows with a Nothing idUsuario are shared with all users.
Imports tsl5.bbdd
Imports Dc = DevExpress.Xpf.Core
Imports Dxc = DevExpress.XtraReports.UI
Imports bd = bdCOASVD.COASVDEntities
Imports System.Windows
Imports tsWPF

''' <summary>
''' Every member is Shared, so the class holds process-wide state next to the inherited base
''' behaviour.
''' </summary>
Public Class Comun
    Inherits tsWPF.Comun
    Friend Shared dcfg As New tsl5.Datos.DatosConfiguracionCliente
    Friend Shared dcn As New tsl5.Datos.DatosConexionCliente
    ''' <summary>
    ''' IniciaFichero builds its output path from this folder, so it must be set before that method
    ''' runs.
    ''' </summary>
    Friend Shared Property RutaTemporal As String
    Friend Shared ServidorTiempo As String
    ''' <summary>
    ''' Cache for the remote URL filled by ObtieneVdRemoto; while it is Nothing or empty, the next
    ''' call reads it again from the database.
    ''' </summary>
    Friend Shared _urlNR As String
    Friend Shared OtrosParametros As String = ""
    ''' <summary>
    ''' AbrirAP reads grupodoc from this field, and the error handlers call ObtieneImagen on it
    ''' inside a Try, so it must be assigned before tabs are opened.
    ''' </summary>
    Public Shared dwi As dxwInicio

    ''' <summary>
    ''' The result contains only templates whose group enumeration code is in Grupos and that the
    ''' current user can print. Templates with no group are dropped, and templates with no
    ''' permission pass without a check. Example: a template with idGrupo set, group code "X" in
    ''' Grupos and idPermiso Nothing is returned.
    ''' </summary>
    Friend Shared Function ObtienePlantillas(ByVal bd As bd, ByVal Grupos() As String, Optional ByVal IncluirTipoListado As Boolean = True) As List(Of tsWPF.Plantilla)
        ' The projection pulls CodigoPermiso and the group Codigo through navigation properties,
        ' so one query brings everything the loop needs.
        Dim info = From p In bd.plantillas Select p.idPlantilla, p.Descripcion, p.idGrupo, p.idPermiso, CodigoPermiso = p.permisos.CodigoPermiso, Codigo = p.Enumeraciones.Codigo, p.TipoListado
        If Not IncluirTipoListado Then
            ' Applied before materialisation, so list-type templates are excluded inside the
            ' database query.
            info = info.Where(Function(p) p.TipoListado = False)
        End If
        Dim InfoPermisos As New List(Of tsWPF.Plantilla)
        ' First throws if the session user id has no row in usuarios.
        Dim un = bd.usuarios.First(Function(x) x.idUsuario = bdCOASVD.Utilidades.dsc.idUsuario)
        ' Both authorisation tables are loaded once and reused for every template, so
        ' ObtienePermisos does not have to query per row.
        Dim aus = bd.autorizacionesusuarios.ToList
        Dim aug = bd.autorizacionesgrupos.ToList
        For Each c In info.ToList
            ' Grupos must not be Nothing; Contains is evaluated in memory on the materialised
            ' rows.
            If c.idGrupo IsNot Nothing AndAlso Grupos.Contains(c.Codigo) Then
                If c.idPermiso Is Nothing OrElse bdCOASVD.permisos.ObtienePermisos(un, aus, aug, c.CodigoPermiso, bdCOASVD.Utilidades.dsc.idUsuario).Impresion Then
                    Dim d As New tsWPF.Plantilla
                    d.idPlantilla = c.idPlantilla
                    d.Descripcion = c.Descripcion
                    InfoPermisos.Add(d)
                End If
            End If
        Next
        Return InfoPermisos
    End Function

    ''' <summary>
    ''' Same permission filter as ObtienePlantillas, but templates are chosen by their own Codigo
    ''' instead of the group code, with no group or TipoListado restriction.
    ''' </summary>
    Friend Shared Function ObtienePlantillasPorCodigo(ByVal bd As bd, ByVal Codigos() As String) As List(Of tsWPF.Plantilla)
        ' Codigos.Contains runs inside the query, so only the requested templates are loaded.
        Dim info = From p In bd.plantillas Where Codigos.Contains(p.Codigo) Select p.idPlantilla, p.Descripcion, p.idGrupo, p.idPermiso, CodigoPermiso = p.permisos.CodigoPermiso, Codigo = p.Enumeraciones.Codigo, p.TipoListado
        Dim InfoPermisos As New List(Of tsWPF.Plantilla)
        Dim un = bd.usuarios.First(Function(x) x.idUsuario = bdCOASVD.Utilidades.dsc.idUsuario)
        Dim aus = bd.autorizacionesusuarios.ToList
        Dim aug = bd.autorizacionesgrupos.ToList
        For Each c In info.ToList
            If c.idPermiso Is Nothing OrElse bdCOASVD.permisos.ObtienePermisos(un, aus, aug, c.CodigoPermiso, bdCOASVD.Utilidades.dsc.idUsuario).Impresion Then
                Dim d As New tsWPF.Plantilla
                d.idPlantilla = c.idPlantilla
                d.Descripcion = c.Descripcion
                InfoPermisos.Add(d)
            End If
        Next
        Return InfoPermisos
    End Function

    Friend Shared Function Diseño(ByVal bd As System.Data.Objects.ObjectContext, ByVal Operacion As tsWPF.OperacionDiseñoEnum, ByVal CodigoAplicacion As String, ByRef DescripcionDiseño As String, ByRef TodosUsuarios As Boolean, ByVal DiseñoActual() As Byte) As Byte()
        Try
            Dim bd3 = bdCOASVD.Utilidades.NuevoContextoCOASVD
            Dim Todos As Boolean = TodosUsuarios
            Select Case Operacion
                Case tsWPF.OperacionDiseñoEnum.DiseñoPorDefecto
                    Dim fc As bdCOASVD.ficherosconfiguracion = Nothing
                    ' Takes the first "USUARIO-G" row of this user for this code, whatever its
                    ' description. Any followed by First means two queries.
                    If bd3.ficherosconfiguracion.Any(Function(x) x.Codigo = CodigoAplicacion And x.idUsuario = bdCOASVD.Utilidades.dsc.idUsuario And x.Tipo = "USUARIO-G") Then fc = bd3.ficherosconfiguracion.First(Function(x) x.Codigo = CodigoAplicacion And x.idUsuario = bdCOASVD.Utilidades.dsc.idUsuario And x.Tipo = "USUARIO-G")
                    ' With no stored row, Nothing tells the caller to keep its built-in layout.
                    If fc Is Nothing Then Return Nothing
                    Return fc.Configuracion
                Case tsWPF.OperacionDiseñoEnum.ViewDialogLoad
                    Dim Disenyoguardado As List(Of tsWPF.DiseñoGuardado) = Nothing
                    Disenyoguardado = (From fc In bd3.ficherosconfiguracion Select fc.idFicheroConfiguracion, fc.idUsuario, fc.Descripcion, fc.Codigo, fc.Tipo Where Codigo = CodigoAplicacion And Tipo = "USUARIO-G" And (idUsuario Is Nothing OrElse idUsuario = bdCOASVD.Utilidades.dsc.idUsuario) And Descripcion IsNot Nothing).Select(Function(fc) New tsWPF.DiseñoGuardado With {.Descripcion = fc.Descripcion, .TodosLosUsuarios = (fc.idUsuario Is Nothing), .idDiseño = fc.idFicheroConfiguracion}).ToList
                    ' DelegadoEliminarPlantilla is handed to the dialog so deletions it performs
                    ' reach the database directly.
                    Dim vm As New tsWPF.dxwDiseñoColumnas(CodigoAplicacion, DescripcionDiseño, TodosUsuarios, True, Disenyoguardado, AddressOf DelegadoEliminarPlantilla)
                    If vm.ShowDialog Then
                        ' First throws if the selected id no longer exists; the Catch below
                        ' rethrows it to the caller.
                        Dim di = (From x In bd3.ficherosconfiguracion Where x.idFicheroConfiguracion = vm._IdDiseño).First
                        TodosUsuarios = vm._TodosLosUsuarios
                        DescripcionDiseño = vm._Descripcion
                        Return di.Configuracion
                    End If
                    Return Nothing
                Case tsWPF.OperacionDiseñoEnum.ViewDialogoOk
                    Dim fc As bdCOASVD.ficherosconfiguracion = Nothing
                    ' Looks for the user's unnamed working row, where the description is Nothing
                    ' or empty, so named designs are never overwritten here.
                    If bd3.ficherosconfiguracion.Any(Function(x) x.Codigo = CodigoAplicacion And x.idUsuario = bdCOASVD.Utilidades.dsc.idUsuario And x.Tipo = "USUARIO-G" And (x.Descripcion Is Nothing OrElse x.Descripcion = "")) Then fc = bd3.ficherosconfiguracion.First(Function(x) x.Codigo = CodigoAplicacion And x.idUsuario = bdCOASVD.Utilidades.dsc.idUsuario And x.Tipo = "USUARIO-G" And (x.Descripcion Is Nothing OrElse x.Descripcion = ""))
                    If fc Is Nothing Then
                        ' Upsert: if no working row exists, one is created owned by the user with
                        ' no description, and SaveChanges below inserts it.
                        fc = New bdCOASVD.ficherosconfiguracion
                        fc.Codigo = CodigoAplicacion
                        fc.idUsuario = bdCOASVD.Utilidades.dsc.idUsuario
                        fc.Tipo = "USUARIO-G"
                        fc.Descripcion = Nothing
                        bd3.AddToficherosconfiguracion(fc)
                    End If
                    fc.Configuracion = DiseñoActual
                    bd3.SaveChanges()
                    Return Nothing
                Case tsWPF.OperacionDiseñoEnum.ViewDialogoSaveAs
                    Dim Disenyoguardado As List(Of tsWPF.DiseñoGuardado) = Nothing
                    ' Unlike the load list, this query filters neither Tipo nor Descripcion; it
                    ' keeps rows of this code that are the user's own or shared.
                    Disenyoguardado = (From fc In bd3.ficherosconfiguracion Select fc.idFicheroConfiguracion, fc.idUsuario, fc.Descripcion, fc.Codigo Where Codigo = CodigoAplicacion And (idUsuario IsNot Nothing AndAlso idUsuario = bdCOASVD.Utilidades.dsc.idUsuario Or idUsuario Is Nothing)).Select(Function(fc) New tsWPF.DiseñoGuardado With {.Descripcion = fc.Descripcion, .TodosLosUsuarios = (fc.idUsuario Is Nothing), .idDiseño = fc.idFicheroConfiguracion}).ToList
                    Dim vm As New tsWPF.dxwDiseñoColumnas(CodigoAplicacion, DescripcionDiseño, TodosUsuarios, False, Disenyoguardado, AddressOf DelegadoEliminarPlantilla)
                    If vm.ShowDialog Then
                        TodosUsuarios = vm._TodosLosUsuarios
                        DescripcionDiseño = vm._Descripcion
                        Dim di As bdCOASVD.ficherosconfiguracion
                        ' An existing id overwrites that design and keeps its stored description;
                        ' Nothing creates a new named row.
                        If vm._IdDiseño IsNot Nothing Then
                            di = (From x In bd3.ficherosconfiguracion Where x.idFicheroConfiguracion = vm._IdDiseño).First
                        Else
                            'Grabar guardar como
                            di = New bdCOASVD.ficherosconfiguracion
                            bd3.AddToficherosconfiguracion(di)
                            di.Codigo = CodigoAplicacion
                            di.Descripcion = vm._Descripcion
                        End If
                        ' Ownership is reset on every save: Nothing makes the design shared,
                        ' otherwise it belongs to the current user. Overwriting can therefore move
                        ' a design between shared and personal.
                        di.idUsuario = Nothing
                        If Not vm._TodosLosUsuarios Then di.idUsuario = bdCOASVD.Utilidades.dsc.idUsuario
                        di.Tipo = "USUARIO-G"
                        di.Configuracion = DiseñoActual
                        bd3.SaveChanges()
                    End If
                    Return Nothing
                Case Else
                    ' Any other operation deletes the first "USUARIO-G" row of the user for this
                    ' code, whatever its description, if one exists.
                    If bd3.ficherosconfiguracion.Any(Function(x) x.Codigo = CodigoAplicacion And x.idUsuario = bdCOASVD.Utilidades.dsc.idUsuario And x.Tipo = "USUARIO-G") Then
                        bd3.ficherosconfiguracion.DeleteObject(bd3.ficherosconfiguracion.First(Function(x) x.Codigo = CodigoAplicacion And x.idUsuario = bdCOASVD.Utilidades.dsc.idUsuario And x.Tipo = "USUARIO-G"))
                        bd3.SaveChanges()
                    End If
                    Return Nothing
            End Select
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Each ErrorNoControlado handler first tries to get an image. A failure is swallowed, so the
    ''' report still goes out without an attachment. The overloads differ only in how the routine
    ''' name is built: from the control's type name or from the given string.
    ''' </summary>
    Friend Shared Sub ErrorNoControladoApCL(Aplicacion As tsWPF.ApCabLin, ex As Exception)
        Dim image As Byte() = Nothing
        Try
            image = dwi.ObtieneImagen(1, 100)
        Catch
        End Try
        GeneraRegistroCorreoExcepcion(Nothing, ex, Aplicacion.uc.GetType.ToString, image)
    End Sub
    Friend Shared Sub ErrorNoControladoApL(Aplicacion As tsWPF.ApLineas, ex As Exception)
        Dim image As Byte() = Nothing
        Try
            image = dwi.ObtieneImagen(1, 100)
        Catch
        End Try
        GeneraRegistroCorreoExcepcion(Nothing, ex, Aplicacion.uc.GetType.ToString, image)
    End Sub
    Friend Shared Sub ErrorNoControladoAp(Aplicacion As tsWPF.tsUserControl, ex As Exception)
        Dim image As Byte() = Nothing
        Try
            image = dwi.ObtieneImagen(1, 100)
        Catch
        End Try
        GeneraRegistroCorreoExcepcion(Nothing, ex, Aplicacion.GetType.ToString, image)
    End Sub

    Friend Shared Sub ErrorNoControladoAp(Aplicacion As String, ex As Exception)
        Dim image As Byte() = Nothing
        Try
            image = dwi.ObtieneImagen(1, 100)
        Catch
        End Try
        GeneraRegistroCorreoExcepcion(Nothing, ex, Aplicacion, image)
    End Sub

    Friend Shared Sub ErrorNoControlado(Aplicacion As String, ex As Exception)
        Dim image As Byte() = Nothing
        Try
            image = dwi.ObtieneImagen(1, 100)
        Catch
        End Try
        GeneraRegistroCorreoExcepcion(Nothing, ex, Aplicacion, image)
    End Sub

    ''' <summary>
    ''' Skips exceptions that TSException.Es matches with "ERROR_SIMPLE.*". For all others it queues
    ''' an e-mail record whose body holds the assembly version, the user name, the exception text
    ''' and every stack trace down the InnerException chain. Any failure while doing so is shown in
    ''' a message box instead of being thrown, so calling this from an error handler cannot raise a
    ''' new exception.
    ''' </summary>
    Public Shared Sub GeneraRegistroCorreoExcepcion(bd As bdCOASVD.COASVDEntities, ex As Exception, Rutina As String, Optional FicheroImagen() As Byte = Nothing)
        Try
            If Not PKICOAS.TSException.Es(ex, "ERROR_SIMPLE.*") Then
                If bd Is Nothing Then bd = bdCOASVD.Utilidades.NuevoContextoCOASVD
                ' The user name is looked up only when Utilidades.idUsuario is positive; with zero
                ' or a negative id the name is left empty and no query runs.
                Dim Cuerpo As String = "Versión Programa: " & Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString & " Usuario: " & If(bdCOASVD.Utilidades.idUsuario <= 0, "", bd.usuarios.First(Function(x) x.idUsuario = bdCOASVD.Utilidades.idUsuario).Nombre)
                ' ex.ToString comes first. The loop then appends each level's StackTrace while
                ' walking InnerException until Nothing. Example: an error with one inner exception
                ' adds the outer trace and then the inner one. The loop reassigns only the local
                ' parameter.
                Dim stackTrace As String = "Tipo excepción: " & ex.ToString & vbCrLf
                Try
                    Do
                        stackTrace += ex.StackTrace & vbCrLf
                        ex = ex.InnerException
                    Loop While Not IsNothing(ex)
                    If stackTrace <> "" Then Cuerpo += vbCrLf & "StackTrace: " & stackTrace
                Catch
                End Try
                ' First throws if no account has Codigo "DEFECTO"; the outer Catch turns that into
                ' a message box.
                Dim cl = (From c In bd.cuentascorreo Where c.Codigo = "DEFECTO").First
                ' The attachment name is built from the current time, so repeated reports get
                ' different file names.
                bdCOASVD.Correos.CreaRegistroEmailAdjuntoByteArray(bd, cl, "alertas@soporte.example", "Mensaje Automático. Error en " & Rutina, Cuerpo, FicheroImagen, "CapturaError-" & Now.ToString("yyyyMMddhhmmss") & ".jpg", "Error en VelreRex")
            End If
        Catch ex1 As Exception
            DevExpress.Xpf.Core.DXMessageBox.Show(ex1.Message & vbCrLf & ex1.StackTrace, "Error Generando Correo Excepcion")
        End Try
    End Sub

    ''' <summary>
    ''' Thin wrapper that injects Comun.Diseño and ErrorNoControladoApCL, so header-line
    ''' applications store layouts and report errors through this class. The dcfg and dcn parameters
    ''' hide the Shared fields of the same names.
    ''' </summary>
    Friend Shared Sub AbrirUcCL(Aplicacion As tsWPF.IApCabLin, DocumentGroup As DevExpress.Xpf.Docking.DocumentGroup, TagsApARefrescar() As String, dcfg As tsl5.Datos.DatosConfiguracionCliente, dcn As tsl5.Datos.DatosConexionCliente, NumeroBD As Integer, dsc As tsl5.Datos.DatosSesionCliente, OtrosParametros As String, ValorCampoIndice As Object, Optional SoloUnNuevo As Boolean = True)
        tsWPF.ApCabLin.AbrirUcCL(Aplicacion, DocumentGroup, TagsApARefrescar, dcfg, dcn, NumeroBD, dsc, OtrosParametros, ValorCampoIndice, SoloUnNuevo, Nothing, AddressOf Comun.Diseño, AddressOf Comun.ErrorNoControladoApCL)
    End Sub
    Friend Shared Sub AbrirUcL(uc As tsWPF.IApLineas, DocumentGroup As DevExpress.Xpf.Docking.DocumentGroup, dcfg As tsl5.Datos.DatosConfiguracionCliente, dcn As tsl5.Datos.DatosConexionCliente, NumeroBD As Integer, dsc As tsl5.Datos.DatosSesionCliente, OtrosParametros As String, Optional EditarEnDobleClick As Boolean = True, Optional FuncionAyuda As tsWPF.ApCabLin.Ayuda = Nothing, Optional FuncionDiseño As tsWPF.ApCabLin.Diseño = Nothing)
        ' FuncionAyuda is rewrapped because ApLineas expects its own Ayuda delegate type. When
        ' FuncionDiseño is Nothing, If falls back to Comun.Diseño.
        tsWPF.ApLineas.AbrirUcL(uc, DocumentGroup, dcfg, dcn, dsc, OtrosParametros, EditarEnDobleClick, If(FuncionAyuda Is Nothing, Nothing, New tsWPF.ApLineas.Ayuda(AddressOf FuncionAyuda.Invoke)), If(FuncionDiseño, New tsWPF.ApCabLin.Diseño(AddressOf Comun.Diseño)), AddressOf Comun.ErrorNoControladoApL)
    End Sub
    Friend Shared Sub AbrirAP(uc As tsWPF.tsUserControl, idAp As String, OtrosParametros As String)
        ' The tab opens in dwi.grupodoc, which is why dwi must be assigned first.
        uc.AbreAplicacionEnPestaña(dwi.grupodoc, Nothing, AddressOf Comun.Diseño, AddressOf ErrorNoControladoAp, OtrosParametros, Nothing)
    End Sub
    ''' <summary>
    ''' The URL comes from enumeration "CONF.URLNRCOAS" on the first call and is cached in _urlNR.
    ''' Activator.GetObject builds a remoting proxy without contacting the server, so connection
    ''' errors surface only on the first call made through the returned object.
    ''' </summary>
    Friend Shared Function ObtieneVdRemoto() As IVisadoDigitalRemoto.IVisadoDigitalRemoto
        If _urlNR = "" Then
            Dim bd = bdCOASVD.Utilidades.NuevoContextoCOASVD
            _urlNR = bd.Enumeraciones.First(Function(x) x.Codigo = "CONF.URLNRCOAS").ValorAlfabeticoLargo
        End If
        Dim VdRemoto As IVisadoDigitalRemoto.IVisadoDigitalRemoto = DirectCast(Activator.GetObject(GetType(IVisadoDigitalRemoto.IVisadoDigitalRemoto), _urlNR), IVisadoDigitalRemoto.IVisadoDigitalRemoto)
        Return VdRemoto
    End Function

    ''' <summary>
    ''' Runs in its own context, separate from the one Diseño uses. First throws if the id is
    ''' already gone.
    ''' </summary>
    Private Shared Sub DelegadoEliminarPlantilla(ByVal idDiseño As Integer)
        Dim bd = bdCOASVD.Utilidades.NuevoContextoCOASVD
        bd.ficherosconfiguracion.DeleteObject((From x In bd.ficherosconfiguracion Where x.idFicheroConfiguracion = idDiseño).First)
        bd.SaveChanges()
    End Sub

    ''' <summary>
    ''' Writes the bytes into RutaTemporal and opens the file. If an existing file cannot be
    ''' deleted, for example because it is still open, a counter is appended to the base name. Each
    ''' pass resets to the original name, so the counter keeps growing. Example: "informe.pdf" is
    ''' locked, so i=1 gives "informe1.pdf". If that name also exists, the next pass fails on
    ''' "informe.pdf" again and gives "informe2.pdf". Existing numbered files are skipped, not
    ''' deleted.
    ''' </summary>
    Public Shared Sub IniciaFichero(b As Byte(), NombreFichero As String)
        Dim i As Integer = 0
        Dim ficRuta As String
        Dim fic As String
        Do
            ficRuta = RutaTemporal
            fic = ficRuta & "\" & NombreFichero
            Try
                If System.IO.File.Exists(fic) Then System.IO.File.Delete(fic)
            Catch ex As Exception
                i += 1
                fic = ficRuta & "\" & System.IO.Path.GetFileNameWithoutExtension(NombreFichero) & CStr(i) & System.IO.Path.GetExtension(NombreFichero)
            End Try
        Loop While System.IO.File.Exists(fic)
        tsl5.Utilidades.ByteArrayAFichero(b, fic, True)
        ' Process.Start with a file path hands it to the shell, which opens it with the program
        ' associated with its extension.
        Process.Start(fic)

    End Sub

    ''' <summary>
    ''' Uploads under FicheroDestino plus ".tmp" and renames only after the upload finishes, so the
    ''' final name appears only once the file is complete. Each attempt rebuilds the FTP
    ''' configuration and repeats every step. Returns the SHA-256 hash of the local source file. A
    ''' splash screen is opened only if none is active, and is closed in Finally.
    ''' </summary>
    Friend Shared Function EnviaFicheroFTP(bd As bdCOASVD.COASVDEntities, FicheroOrigen As String, FicheroDestino As String) As String
        Try
            Dim ficheroDestinoTemp As String = FicheroDestino & ".tmp"
            If Not Dc.DXSplashScreen.IsActive Then Dc.DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
            Dim intentos As Integer
            Dim HasOriginal As String
            Do
                Try
                    Dim ftp = bdCOASVD.Utilidades.ConfiguraFTP(bd)
                    ' Normalises separators to get the remote folder: "a/b/c.pdf" becomes
                    ' "a\b\c.pdf", GetDirectoryName gives "a\b", and that is turned back into
                    ' "a/b".
                    Dim dir As String = IO.Path.GetDirectoryName(FicheroDestino.Replace("/", "\")).Replace("\", "/")
                    Dc.DXSplashScreen.SetState("Creando estructura de directorio " & If(intentos > 0, "(intento " & intentos.ToString & ")", "") & "...")
                    tsFluentFTP.ftp.CreaDirectorio(dir, ftp)
                    Dc.DXSplashScreen.SetState("Enviando fichero al servidor " & If(intentos > 0, "(intento " & intentos.ToString & ")", "") & "...")
                    tsFluentFTP.ftp.EnviaFichero(FicheroOrigen, ficheroDestinoTemp, ftp)
                    Dc.DXSplashScreen.SetState("Comprobando envio " & If(intentos > 0, "(intento " & intentos.ToString & ")", "") & "...")
                    ' The hash is taken from the local FicheroOrigen after the upload, and that
                    ' value is what the caller receives.
                    HasOriginal = PKICOAS.PKI_SOLDEREL.CalcularHashSHA256(FicheroOrigen)
                    Dc.DXSplashScreen.SetState("Finalizando Envio " & If(intentos > 0, "(intento " & intentos.ToString & ")", "") & "...")
                    tsFluentFTP.ftp.RenombraFichero(ficheroDestinoTemp, FicheroDestino, ftp)
                    ' The loop is left only after every step, including the rename, has succeeded.
                    Exit Do
                Catch ex As Exception
                    intentos += 1
                    ' intentos starts at 0 and grows on each failure, so the sixth failure
                    ' rethrows. That makes six attempts in all.
                    If intentos > 5 Then Throw
                    Dc.DXSplashScreen.SetState("Enviando fichero sellado al servidor. Intento nº " & intentos.ToString)
                End Try
            Loop
            Return HasOriginal
        Catch ex As Exception
            ' The rethrown error keeps the message, with the original exception as InnerException.
            Throw New Exception(ex.Message, ex)
        Finally
            ' Closes any active splash screen, including one that was already open before this
            ' call.
            If Dc.DXSplashScreen.IsActive Then Dc.DXSplashScreen.Close()
        End Try
    End Function
    ''' <summary>
    ''' Same temporary-name, retry and hash pattern as EnviaFicheroFTP, but it uses
    ''' ConfiguraFTPREGES and takes the content as bytes. The splash screen is shown without first
    ''' checking IsActive.
    ''' </summary>
    Friend Shared Function EnviaFicheroFTPRegES(bd As bdCOASVD.COASVDEntities, FicheroOrigen As Byte(), FicheroDestino As String) As String
        Try
            Dim ficheroDestinoTemp As String = FicheroDestino & ".tmp"
            ' First throws if "CONF.DIRJALBEREN" is missing. This runs before the retry loop, so
            ' that error is not retried.
            Dim dirRemoto As String = bd.Enumeraciones.First(Function(x) x.Codigo = "CONF.DIRJALBEREN").ValorAlfabeticoLargo & ficheroDestinoTemp
            dirRemoto = dirRemoto.Replace("/", "\")
            Dc.DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
            Dim intentos As Integer
            Dim HasOriginal As String
            Do
                Try
                    Dim ftp = bdCOASVD.Utilidades.ConfiguraFTPREGES(bd)
                    Dim dir As String = IO.Path.GetDirectoryName(FicheroDestino.Replace("/", "\")).Replace("\", "/")
                    Dc.DXSplashScreen.SetState("Creando estructura de directorio " & If(intentos > 0, "(intento " & intentos.ToString & ")", "") & "...")
                    tsFluentFTP.ftp.CreaDirectorio(dir, ftp)
                    Dc.DXSplashScreen.SetState("Enviando fichero al servidor " & If(intentos > 0, "(intento " & intentos.ToString & ")", "") & "...")
                    tsFluentFTP.ftp.EnviaFichero(FicheroOrigen, ficheroDestinoTemp, ftp)
                    Dc.DXSplashScreen.SetState("Comprobando envio " & If(intentos > 0, "(intento " & intentos.ToString & ")", "") & "...")
                    HasOriginal = PKICOAS.PKI_SOLDEREL.CalcularHashSHA256(FicheroOrigen)
                    Dc.DXSplashScreen.SetState("Finalizando Envio " & If(intentos > 0, "(intento " & intentos.ToString & ")", "") & "...")
                    tsFluentFTP.ftp.RenombraFichero(ficheroDestinoTemp, FicheroDestino, ftp)
                    Exit Do
                Catch ex As Exception
                    intentos += 1
                    If intentos > 5 Then Throw
                    Dc.DXSplashScreen.SetState("Enviando fichero sellado al servidor. Intento nº " & intentos.ToString)
                End Try
            Loop
            Return HasOriginal
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        Finally
            If Dc.DXSplashScreen.IsActive Then Dc.DXSplashScreen.Close()
        End Try
    End Function
    ''' <summary>
    ''' Path-based twin of the byte overload: the same steps and retry count, with the upload and
    ''' the hash read from a local file.
    ''' </summary>
    Friend Shared Function EnviaFicheroFTPRegES(bd As bdCOASVD.COASVDEntities, FicheroOrigen As String, FicheroDestino As String) As String
        Try
            Dim ficheroDestinoTemp As String = FicheroDestino & ".tmp"
            Dim dirRemoto As String = bd.Enumeraciones.First(Function(x) x.Codigo = "CONF.DIRJALBEREN").ValorAlfabeticoLargo & ficheroDestinoTemp
            dirRemoto = dirRemoto.Replace("/", "\")
            Dc.DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
            Dim intentos As Integer
            Dim HasOriginal As String
            Do
                Try
                    Dim ftp = bdCOASVD.Utilidades.ConfiguraFTPREGES(bd)
                    Dim dir As String = IO.Path.GetDirectoryName(FicheroDestino.Replace("/", "\")).Replace("\", "/")
                    Dc.DXSplashScreen.SetState("Creando estructura de directorio " & If(intentos > 0, "(intento " & intentos.ToString & ")", "") & "...")
                    tsFluentFTP.ftp.CreaDirectorio(dir, ftp)
                    Dc.DXSplashScreen.SetState("Enviando fichero al servidor " & If(intentos > 0, "(intento " & intentos.ToString & ")", "") & "...")
                    tsFluentFTP.ftp.EnviaFichero(FicheroOrigen, ficheroDestinoTemp, ftp)
                    Dc.DXSplashScreen.SetState("Comprobando envio " & If(intentos > 0, "(intento " & intentos.ToString & ")", "") & "...")
                    HasOriginal = PKICOAS.PKI_SOLDEREL.CalcularHashSHA256(FicheroOrigen)
                    Dc.DXSplashScreen.SetState("Finalizando Envio " & If(intentos > 0, "(intento " & intentos.ToString & ")", "") & "...")
                    tsFluentFTP.ftp.RenombraFichero(ficheroDestinoTemp, FicheroDestino, ftp)
                    Exit Do
                Catch ex As Exception
                    intentos += 1
                    If intentos > 5 Then Throw
                    Dc.DXSplashScreen.SetState("Enviando fichero sellado al servidor. Intento nº " & intentos.ToString)
                End Try
            Loop
            Return HasOriginal
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        Finally
            If Dc.DXSplashScreen.IsActive Then Dc.DXSplashScreen.Close()
        End Try
    End Function
    ''' <summary>
    ''' Loads the template's layout, fills the parameters, sets "Fecha" from the database clock and
    ''' hands everything to ImprimeInforme. Any error, including idPlantilla 0 meaning nothing was
    ''' selected, is shown in a message box and not thrown.
    ''' </summary>
    Friend Shared Sub ImprimirPlantilla(bd As bdCOASVD.COASVDEntities, idPlantilla As Integer, Datasource As Object, ImpresoraPredeterminada As Boolean, Copias As Integer, Optional Parametros As Hashtable = Nothing)
        Try
            If idPlantilla = 0 Then Throw New Exception("Seleccione primero la plantilla a imprimir")
            Dim xr As New DevExpress.XtraReports.UI.XtraReport
            ' OverwriteChanges makes this query refresh an entity already cached in the context,
            ' so a template edited elsewhere is read with its current database content.
            bd.plantillas.MergeOption = System.Data.Objects.MergeOption.OverwriteChanges
            Dim plantilla = bd.plantillas.First(Function(x) x.idPlantilla = idPlantilla)
            ' The stored bytes are decoded as UTF-8 and written back through a StreamWriter, which
            ' also encodes UTF-8 by default. The report is then loaded from that in-memory stream.
            Dim Contenido = System.Text.Encoding.UTF8.GetString(plantilla.Ficheros.Fichero)
            Using archivo As New System.IO.StreamWriter(New System.IO.MemoryStream())
                archivo.Write(Contenido)
                archivo.Flush()
                xr = DevExpress.XtraReports.UI.XtraReport.FromStream(archivo.BaseStream, True)
            End Using
            If Parametros IsNot Nothing Then
                ' Each key is matched by name to a report parameter, which receives the value and
                ' is hidden. Keys with no matching parameter make First throw, and the empty Catch
                ' ignores them.
                For Each ph In Parametros.Keys
                    Try
                        Dim par As DevExpress.XtraReports.Parameters.Parameter = xr.Parameters.Cast(Of Object).Select(Function(p) DirectCast(p, DevExpress.XtraReports.Parameters.Parameter)).Where(Function(p) p.Name = ph.ToString).First
                        par.Value = Parametros.Item(ph)
                        par.Visible = False
                    Catch ex As Exception
                    End Try
                Next
            End If
            Try
                ' A report without a "Fecha" parameter is accepted; First's exception is
                ' swallowed.
                Dim par As DevExpress.XtraReports.Parameters.Parameter = xr.Parameters.Cast(Of Object).Select(Function(p) DirectCast(p, DevExpress.XtraReports.Parameters.Parameter)).Where(Function(p) p.Name = "Fecha").First
                par.Value = tsl5.bbdd.AhoraMysql(bd)
                par.Visible = False
            Catch ex As Exception
            End Try
            ImprimeInforme(xr, ImpresoraPredeterminada, Copias, tsl5.bbdd.AhoraMysql(bd), Datasource)
        Catch ex As Exception
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Atención", System.Windows.MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Hides every parameter, overwrites "Fecha", binds Datos and builds the document before
    ''' printing. With the default printer, fewer than 2 copies prints once. Otherwise the copy
    ''' count travels in Tag and is applied by xr_StartPring when printing starts. Without the
    ''' default printer, the print dialog lets the user choose, and Copias is not used.
    ''' </summary>
    Friend Shared Sub ImprimeInforme(ByVal xr As DevExpress.XtraReports.UI.XtraReport, ByVal ImpresoraPredeterminada As Boolean, Copias As Integer, Fecha As DateTime, Datos As Object)
        For Each p As DevExpress.XtraReports.Parameters.Parameter In xr.Parameters
            p.Visible = False
            If p.Name = "Fecha" Then p.Value = Fecha
        Next
        xr.DataSource = Datos
        xr.CreateDocument(True)
        If ImpresoraPredeterminada Then
            If Copias < 2 Then
                ' Copias of 0 or a negative value also lands here, giving Tag 1 and a single Print
                ' call.
                xr.Tag = 1
                xr.Print()
            Else
                'No me vale printTo porque no soporta más de una hoja
                xr.Tag = Copias
                ' The handler is attached to this report instance's PrintingSystem, so it affects
                ' only this print.
                AddHandler xr.PrintingSystem.StartPrint, AddressOf Comun.xr_StartPring
                xr.Print()
            End If
        Else
            DevExpress.XtraReports.UI.XtraReportPreviewExtensions.PrintDialog(xr)
        End If
    End Sub
    ''' <summary>
    ''' Reads tag from the event sender through late binding and assigns it to the printer's copy
    ''' count.
    ''' </summary>
    Private Shared Sub xr_StartPring(ByVal sender As Object, ByVal e As DevExpress.XtraPrinting.PrintDocumentEventArgs)
        e.PrintDocument.PrinterSettings.Copies = sender.tag
    End Sub
End Class
