Imports tsWPF
Imports tsl5
Imports tsl5.Extensiones
Imports System.IO
Imports System.Windows
Imports DevExpress.Xpf.Core
Imports PKICOAS
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports SelladoPdf
Imports TSpdf.kernel.pdf
Imports TSpdfUtils


''' <summary>
''' Checks a folder of signed PDF vote-delegation forms for one assembly. For each PDF it reads the
''' form fields naming the represented and the representative member and matches them against the
''' Colegiados table. It then verifies the PDF's digital signature, certificate chain and revocation
''' status, and stores the outcome, with any error text, as a delegacionesvotos row of the assembly.
''' ComprobarFirmas drives the loop, Obtienedelegacionesvotos builds one row per file, and the
''' shared CompruebaFirmaPDF overloads do the cryptographic checks after ValidarAutoridadesFNMT has
''' validated the stored authority certificates. Everything shares the entity context bd, created by
''' ObtieneBD, and the assembly held in DataContext, set by EstableceDCPrincipal, so both must exist
''' before any action runs. Rows can also be added or reassigned by hand, and ObtieneDVCorrectas
''' filters the correct rows and warns about conflicting delegations before printing and after
''' saving.
''' </summary>
Public Class ucCompruebaFirmasDelegacionDeVotos
    Inherits tsUserControl
    ''' <summary>
    ''' Entity context assigned only in ObtieneBD. Every query, AddObject and DeleteObject in this
    ''' control goes through it, so the rows found, added and deleted here all belong to the same
    ''' context.
    ''' </summary>
    Dim bd As bdCOASVD.COASVDEntities
    ''' <summary>
    ''' Id of the assembly to load. Nothing means a new assembly, and EstableceDCPrincipal clears it
    ''' again whenever it builds a new one.
    ''' </summary>
    Dim _idAsamblea As Integer?
    Public Sub New(Optional idAsamblea As Integer? = Nothing)
        MyBase.New
        _idAsamblea = idAsamblea
        Me.InitializeComponent()
    End Sub
    ''' <summary>
    ''' Sets the search control type and adds the reassignment item to the grid's context menu. The
    ''' item is added once per call to this method.
    ''' </summary>
    Public Overrides Sub Cargado()
        Tipo_ucControlBusqueda = GetType(ucAsambleas)
        Dim miContextual As New Controls.MenuItem
        miContextual.Header = "Reasignar Representante y Representado"
        AddHandler miContextual.Click, AddressOf ReasignarColegiados
        gc.ContextMenu.Items.Add(miContextual)
    End Sub

    ''' <summary>
    ''' Lets the user replace the member data of a row that failed checking. It overwrites only the
    ''' SOLDEREL number and name fields, the represented NIF and the flags. Mensajes and the fields
    ''' read from the PDF are left as they were.
    ''' </summary>
    Private Sub ReasignarColegiados(sender As Object, e As RoutedEventArgs)
        If gc.CurrentItem Is Nothing Then Return
        Dim dv As bdCOASVD.delegacionesvotos = gc.CurrentItem
        ' A row whose message text is empty after trimming is already considered correct, so
        ' reassignment is refused for it.
        If Extensiones.StringExtensions.NothingAVacio(dv.Mensajes).Trim = "" Then
            DXMessageBox.Show("No se puede reasignar los colegiados si no existen errores", "Atención")
            Return
        End If
        ' Same candidate list used by the manual entry and the Excel export: members with no
        ' FechaBaja, type code TIPCOL.RE and province SEVILLA, ordered by surname then name. The
        ' dialog is built from this list, so the First calls below find the ids it returns.
        Dim ParaVentana = (From x In bd.Colegiados Where x.FechaBaja Is Nothing And x.Enumeraciones1.Codigo = "TIPCOL.RE" And x.ProvinciaResidencia = "SEVILLA" Order By x.Apellidos, x.Nombre).ToList
        Dim cjl As New dxwAgregarDelegacionVotoManual(ParaVentana)
        ' ShowDialog returns a nullable Boolean, and VB treats Nothing in this If as False, so
        ' closing the dialog without confirming changes nothing.
        If cjl.ShowDialog Then
            Dim ColReprePresentado = ParaVentana.First(Function(x) x.idColegiado = cjl.idColegiadoRepresentado)
            Dim ColRepresentante = ParaVentana.First(Function(x) x.idColegiado = cjl.idColegiadoRepresentante)
            With dv
                .CIFColegiadoRepresentado = ColReprePresentado.NIF
                .FechaHoraComprobacion = Now
                ' CorrectoGeneral is forced to True even though Mensajes keeps its old errors, so
                ' ObtieneDVCorrectas will include this row in reports and in the duplicate checks.
                .CorrectoGeneral = True
                .NombreColegiadoRepresentadoSOLDEREL = ColReprePresentado.Apellidos & ", " & ColReprePresentado.Nombre
                .NombreColegiadoRepresentanteSOLDEREL = ColRepresentante.Apellidos & ", " & ColRepresentante.Nombre
                .NumeroColegiadoRepresentadoSOLDEREL = ColReprePresentado.NumeroColegiado
                .NumeroColegiadoRepresentanteSOLDEREL = ColRepresentante.NumeroColegiado
                .RegistroManual = True
            End With
            ' The row is already in the grid's source collection, so a refresh is enough to show
            ' the new values.
            gc.RefreshData()
        End If

    End Sub

    ''' <summary>
    ''' Either creates a new assembly with default values, or loads the one identified by
    ''' _idAsamblea. It then binds the form and the grid to that assembly and returns the resulting
    ''' application state. First throws if the id no longer exists in the database.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion

        Dim Asamblea As bdCOASVD.asambleas
        Dim Estado As Comun.EstadosAplicacion
        If FuerzaNuevo OrElse Not _idAsamblea.HasValue Then
            Asamblea = New bdCOASVD.asambleas
            DataContext = Asamblea
            _idAsamblea = Nothing
            Asamblea.FechaAsamblea = Today
            Asamblea.FechaReferencia = Now
            ' Tipo 1 makes Obtienedelegacionesvotos read the AGO form fields. Only Tipo 2 selects
            ' the AGE prefix.
            Asamblea.Tipo = 1
            Estado = Comun.EstadosAplicacion.Nuevo
        Else
            Asamblea = (From x In bd.asambleas Where x.idAsamblea = _idAsamblea).First()
            ' The reference date is reset to the load time. Every certificate validity and OCSP
            ' integrity check in ComprobarFirmas uses this value unless the user edits it, or
            ' accepts the refresh offered when it is over an hour old.
            Asamblea.FechaReferencia = Now
            Estado = Comun.EstadosAplicacion.Busqueda
        End If

        DataContext = Asamblea
        ' The grid is bound directly to the assembly's navigation collection. ObtieneDVCorrectas
        ' and DespuesGuardar treat a non-Nothing ItemsSource as the sign that delegations are
        ' loaded.
        gc.ItemsSource = Asamblea.delegacionesvotos
        ' The type combo is filled from the enum only the first time, because later reloads reuse
        ' the existing list.
        If cbTipo.ItemsSource Is Nothing Then cbTipo.ItemsSource = DescripcionValor.EnumADescripcionValor(GetType(bdCOASVD.asambleas.TipoAsambleaEnum), Nothing)
        Return Estado

    End Function

    ''' <summary>
    ''' Fills the shell's action and print-template combos and preselects the first entry of each.
    ''' The ids given here are the ones matched by the Select Case blocks in ap_EjecutarAccion and
    ''' ImprimirPlantilla.
    ''' </summary>
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

        Dim LAcciones = New List(Of Accion)
        LAcciones.Add(New Accion With {.idAccion = 1, .Descripcion = "COMPROBAR FIRMAS"})
        LAcciones.Add(New Accion With {.idAccion = 2, .Descripcion = "MUESTRA INFORMACIÓN DE FICHERO OCSP"})

        ContenedorAplicacion.cbAcciones.ItemsSource = LAcciones
        If LAcciones.Count > 0 Then ContenedorAplicacion.beAcciones.EditValue = LAcciones.First.idAccion

        Dim LPlantillas = New List(Of Plantilla)
        LPlantillas.Add(New Plantilla With {.idPlantilla = 1, .Descripcion = "LISTADO DELEGACIONES"})
        LPlantillas.Add(New Plantilla With {.idPlantilla = 2, .Descripcion = "EXCEL TODOS COLEGIADOS DE ALTA"})

        ContenedorAplicacion.cbPlantillaAImprimir.ItemsSource = LPlantillas
        If LPlantillas.Count > 0 Then ContenedorAplicacion.bePlantilla.EditValue = LPlantillas.First.idPlantilla

    End Sub

    ''' <summary>
    ''' Dispatches the selected action id: 1 runs the folder check and 2 shows a saved OCSP file.
    ''' Any exception ends up in a message box instead of propagating to the shell.
    ''' </summary>
    Private Sub ap_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion

        Try

            Select Case idAccion
                Case 1
                    ComprobarFirmas()
                Case 2
                    Dim openFileDialog1 As New Microsoft.Win32.OpenFileDialog
                    openFileDialog1.Filter = "Fichero ocsp (*.ocsp|*.ocsp"
                    openFileDialog1.DefaultExt = ".ocsp"
                    If openFileDialog1.ShowDialog Then
                        ' The whole file is read into memory and rendered as text by
                        ' UtilsCert.RespuestaOCSPToString, using CRLF as the line separator. It is
                        ' only displayed and is never stored in the database.
                        Dim bRespuestaOCSP As Byte() = File.ReadAllBytes(openFileDialog1.FileName)
                        Dim StringOCSP As String = UtilsCert.RespuestaOCSPToString(bRespuestaOCSP, vbCrLf)
                        Dim v As New VentanaMensajes() With {.Title = "Información OCSP"}
                        v.Texto.Text = StringOCSP
                        v.Titulo.Content = "Detalle del fichero " & openFileDialog1.FileName
                        v.ShowDialog()
                    End If
            End Select

        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Processes every PDF in the chosen folder into a delegation row of the current assembly,
    ''' replacing any earlier row that was built from identical file bytes. It stores the PDF and,
    ''' when one was obtained, the OCSP response as Ficheros entities linked to the row.
    ''' </summary>
    Private Sub ComprobarFirmas()

        Try

            ' Requires DataContext to hold an assembly, which EstableceDCPrincipal guarantees.
            Dim asamblea As bdCOASVD.asambleas = DataContext
            Dim FechaReferencia As DateTime = asamblea.FechaReferencia
            ' Both enumeration codes must exist, or First throws and the whole run stops. Their
            ' ids tag the stored files as the delegation PDF and as the OCSP response.
            Dim idEnueracionOCSP As Integer = (From X In bd.Enumeraciones Where X.Codigo = "TIPFIC.OCSPDV").First.idEnumeracion
            Dim idEnueracionPDF As Integer = (From X In bd.Enumeraciones Where X.Codigo = "TIPFIC.PDFDV").First.idEnumeracion

            ' Only the directory is tested here. FechaReferencia is a non-nullable DateTime and
            ' always has a value.
            If beDirectorio.EditValue IsNot Nothing Then
                ' Worked example: a reference time of 09:00 and a run at 10:30 give 1.5 hours,
                ' which is more than 1, so the user is asked. Answering yes updates both the
                ' assembly and the local copy that is passed for every file in the loop.
                If Now.Subtract(asamblea.FechaReferencia).TotalHours > 1 Then
                    If DXMessageBox.Show("¿Desea cambiar la fecha de referencia por la actual?", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                        asamblea.FechaReferencia = Now
                        FechaReferencia = asamblea.FechaReferencia
                    End If
                End If

                Dim Directorio As String = beDirectorio.EditValue.ToString
                ' Only *.pdf files directly inside the folder are taken; subfolders are not
                ' searched. They are processed in the order the file system returns them.
                Dim ficheros As String() = Directory.GetFiles(Directorio, "*.pdf")
                DXSplashScreen.Show(Of SplashScreenJalberen)(startupLocation:=WindowStartupLocation.CenterScreen)
                DXSplashScreen.SetState("Comprobando Ficheros ...")
                For Each Fichero In ficheros
                    DXSplashScreen.SetState("Comprobando " & Fichero)
                    '---compruebo si el pdf ya ha sido procesado
                    Dim bPdf As Byte() = File.ReadAllBytes(Fichero)
                    ' The SHA-256 of the file bytes identifies a PDF across runs. Re-checking an
                    ' unchanged file finds and replaces its previous row, while a file whose bytes
                    ' changed gets a new row and its old row stays.
                    Dim shaPdf As String = PKI_SOLDEREL.CalcularHashSHA256(bPdf)
                    Dim Dv = asamblea.delegacionesvotos.FirstOrDefault(Function(x) x.SHA256FicheroPDF = shaPdf)
                    Dim bOCSP As Byte() = Nothing
                    ' The previous row is deleted before the new one is built, so a re-run does
                    ' not leave two rows for the same file.
                    If Dv IsNot Nothing Then bd.delegacionesvotos.DeleteObject(Dv)

                    ' bOCSP is passed ByRef. Obtienedelegacionesvotos resets it to Nothing and
                    ' fills it only when the revocation lookup produced an effective OCSP
                    ' response.
                    Dv = Obtienedelegacionesvotos(Fichero, FechaReferencia, bOCSP)
                    ' Adding the new row to the assembly's collection is what links it to the
                    ' assembly.
                    asamblea.delegacionesvotos.Add(Dv)
                    Dv.SHA256FicheroPDF = shaPdf
                    ' Ficheros1 holds the PDF and Ficheros holds the OCSP response. The PDF entity
                    ' is not added to bd.Ficheros explicitly, but reaches the context through the
                    ' row's relationship.
                    If Dv.Ficheros1 Is Nothing Then Dv.Ficheros1 = New bdCOASVD.Ficheros
                    ' The stored name is the file name without extension passed through Acortar
                    ' with 55, plus ".pdf".
                    Dv.Ficheros1.NombreFichero = Extensiones.StringExtensions.Acortar(System.IO.Path.GetFileNameWithoutExtension(Fichero), 55) & ".pdf"
                    Dv.Ficheros1.Descripcion = "PDF Delegación Voto CIF: " & Dv.CIFFirmantePDF
                    Dv.Ficheros1.idTipo = idEnueracionPDF
                    Dv.Ficheros1.Fichero = bPdf
                    ' Without an OCSP response, any OCSP file entity already linked to the row is
                    ' deleted. With one, the entity is created and explicitly added to bd.Ficheros
                    ' before it is filled.
                    If bOCSP Is Nothing Then
                        If Dv.Ficheros IsNot Nothing Then bd.Ficheros.DeleteObject(Dv.Ficheros)
                    Else
                        If Dv.Ficheros Is Nothing Then Dv.Ficheros = New bdCOASVD.Ficheros : bd.Ficheros.AddObject(Dv.Ficheros)
                        Dv.Ficheros.NombreFichero = Extensiones.StringExtensions.Acortar(System.IO.Path.GetFileNameWithoutExtension(Fichero), 55) & ".ocsp"
                        Dv.Ficheros.Descripcion = "OCSP Delegación Voto CIF: " & Dv.CIFFirmantePDF
                        Dv.Ficheros.idTipo = idEnueracionOCSP
                        Dv.Ficheros.Fichero = bOCSP
                    End If

                Next
                ' The grid is rebound so the rows added during the loop are displayed.
                gc.ItemsSource = asamblea.delegacionesvotos
                DXSplashScreen.Close()
            Else
                ' Reached only when no directory has been chosen.
                DXMessageBox.Show("La fecha de referencia, la asamblea y el directorio son obligatorios.", "Atención")
            End If

        Catch ex As Exception
            ' Obtienedelegacionesvotos rethrows every failure, so one unreadable PDF stops the
            ' whole run. Rows already built stay in the collection. The splash screen is closed
            ' before the message so it does not cover the dialog.
            Comun.ErrorNoControladoAp(Me, ex)
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Comprueba firma delegación de votos"
    End Sub
    ''' <summary>
    ''' Record key for the shell: "asambleas.Nuevo" while the state is Nuevo, otherwise the id
    ''' appended, for example "asambleas.42".
    ''' </summary>
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Estado = Comun.EstadosAplicacion.Nuevo Then
                Return "asambleas.Nuevo"
            Else
                Return "asambleas." & DirectCast(DataContext, bdCOASVD.asambleas).idAsamblea.ToString
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "asambleas"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Asamblea"
        End Get
    End Property

    ''' <summary>
    ''' Each call replaces bd with a new context. Entities loaded earlier belong to the context they
    ''' were loaded from.
    ''' </summary>
    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    ''' <summary>
    ''' Looks up the permissions of the current user under the key AP.DELEGACIONVOTOS. It needs bd,
    ''' so ObtieneBD must have run first.
    ''' </summary>
    Public Overrides Function ObtienePermisos() As Permisos
        Dim ap As Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.DELEGACIONVOTOS", bdCOASVD.Utilidades.idUsuario)
        Return ap
    End Function

    ''' <summary>
    ''' Builds one unattached delegation row from a PDF file. Problems with form fields, member
    ''' lookups and names are appended to an error string rather than stopping the check. Signature
    ''' problems come back from CompruebaFirmaPDF as a message placed in front of that string. bOCSP
    ''' returns the OCSP response bytes, or Nothing. Any other exception is rethrown, and the reader
    ''' is always closed in the Finally block.
    ''' </summary>
    Private Function Obtienedelegacionesvotos(Fichero As String, FechaReferencia As DateTime, ByRef bOCSP As Byte()) As bdCOASVD.delegacionesvotos
        Dim PdfReader As TSpdf.kernel.pdf.PdfReader = Nothing
        Try


            Dim asamblea As bdCOASVD.asambleas = DataContext
            Dim delegacionesvotos As New bdCOASVD.delegacionesvotos
            PdfReader = New TSpdf.kernel.pdf.PdfReader(Fichero)
            Dim pdfDocument As PdfDocument = New PdfDocument(PdfReader)
            ' AllFormFields stays Nothing when the PDF has no AcroForm. Each field read below then
            ' throws, and its Try block turns that into a "could not read" message. A missing
            ' field name ends the same way, so a form-less PDF yields four such messages instead
            ' of an exception.
            Dim AllFormFields As IDictionary(Of String, TSpdf.forms.fields.PdfFormField) = Nothing
            Dim form As TSpdf.forms.PdfAcroForm = TSpdf.forms.PdfAcroForm.GetAcroForm(pdfDocument, False)
            If form IsNot Nothing Then AllFormFields = form.GetAllFormFields()
            Dim Errores As String = ""
            ' Field names depend on the assembly type. For Tipo 2 the represented member's number
            ' is read from "AGE_numerocolegiado_1"; for any other type it comes from
            ' "AGO_numerocolegiado_1". Suffix _1 is the represented member and _2 the
            ' representative.
            Dim sufijo As String = If(asamblea.Tipo = 2, "AGE", "AGO")
            Dim colRepresentado As bdCOASVD.Colegiados = Nothing
            Try
                delegacionesvotos.NumeroColegiadoRepresentadoPDF = AllFormFields(sufijo & "_numerocolegiado_1").GetValueAsString.Acortar(20)
            Catch ex As Exception
                delegacionesvotos.NumeroColegiadoRepresentadoPDF = ""
                Errores = "No se ha podido leer el campo nº colegiado del Representado del PDF" & vbCrLf
            End Try

            If delegacionesvotos.NumeroColegiadoRepresentadoPDF <> "" Then
                ' The number is first matched exactly as written. If nothing is found, it is
                ' matched again with dots removed and left-padded with zeros to six characters,
                ' for example "1.234" becomes "001234" and "12345" becomes "012345".
                colRepresentado = (From x In bd.Colegiados Where x.NumeroColegiado = delegacionesvotos.NumeroColegiadoRepresentadoPDF).FirstOrDefault
                If colRepresentado Is Nothing Then
                    Dim ncrp As String = delegacionesvotos.NumeroColegiadoRepresentadoPDF.Replace(".", "").PadLeft(6, "0"c)
                    colRepresentado = (From x In bd.Colegiados Where x.NumeroColegiado = ncrp).FirstOrDefault
                End If
                If colRepresentado Is Nothing Then
                    Errores &= "No se ha podido encontrar el nº de colegiado del Representado en la B.D. " & vbCrLf
                    delegacionesvotos.NumeroColegiadoRepresentadoSOLDEREL = ""
                    delegacionesvotos.NombreColegiadoRepresentadoSOLDEREL = ""
                Else
                    delegacionesvotos.CIFColegiadoRepresentado = colRepresentado.NIF
                    If colRepresentado.FechaBaja.HasValue Then Errores = Errores & "El colegiado " & colRepresentado.NumeroColegiado & " tiene fecha de baja en el SOLDEREL."
                    ' The resident rule is the same one used for the candidate lists: type code
                    ' TIPCOL.RE and province SEVILLA. Or evaluates both sides, which is harmless
                    ' here because colRepresentado is not Nothing.
                    If colRepresentado.Enumeraciones1.Codigo <> "TIPCOL.RE" Or colRepresentado.ProvinciaResidencia <> "SEVILLA" Then Errores &= "El colegiado Representado no es Residente en Sevilla."
                    delegacionesvotos.NumeroColegiadoRepresentadoSOLDEREL = colRepresentado.NumeroColegiado
                    delegacionesvotos.NombreColegiadoRepresentadoSOLDEREL = " " & colRepresentado.Apellidos & ", " & colRepresentado.Nombre
                End If
            End If
            Try
                ' The name read from the PDF is limited with Acortar to 100.
                delegacionesvotos.NombreColegiadoRepresentadoPDF = AllFormFields(sufijo & "_colegiado_1").GetValueAsString.Acortar(100)
            Catch ex As Exception
                delegacionesvotos.NombreColegiadoRepresentadoPDF = ""
                Errores = Errores & "No se ha podido leer el campo Nombre del Representado del PDF" & vbCrLf
            End Try

            Dim cNomSolPers As String

            ' The PDF name is compared with the database name in three orders: "nombre apellidos",
            ' "apellidos nombre" and "apellidos, nombre". An error is recorded only if all three
            ' differ, so a PDF entry like "Pérez Gil, José" still matches through the third form.
            ' Both sides go through ConvierteAAlfanumerico with the same accent pairs and
            ' character set, then lower-casing and trimming, so the comparison is symmetric.
            If Not colRepresentado Is Nothing AndAlso delegacionesvotos.NombreColegiadoRepresentadoPDF <> "" Then
                cNomSolPers = (colRepresentado.Nombre & " " & colRepresentado.Apellidos).ToLower.Trim
                If tsl5.Extensiones.StringExtensions.ConvierteAAlfanumerico(cNomSolPers, "ÁÉÍÓÚÜáéíóúü", "AEIOUUaeiouu", "ABCDEFGHIJKLMNÑOPQRSTUVWXYZabcdefghijklmnñopqrstuvwxyz0123456789,.").ToLower.Trim <> tsl5.Extensiones.StringExtensions.ConvierteAAlfanumerico(delegacionesvotos.NombreColegiadoRepresentadoPDF, "ÁÉÍÓÚÜáéíóúü", "AEIOUUaeiouu", "ABCDEFGHIJKLMNÑOPQRSTUVWXYZabcdefghijklmnñopqrstuvwxyz0123456789,.").ToLower.Trim Then
                    cNomSolPers = (colRepresentado.Apellidos & " " & colRepresentado.Nombre).ToLower.Trim
                    If tsl5.Extensiones.StringExtensions.ConvierteAAlfanumerico(cNomSolPers, "ÁÉÍÓÚÜáéíóúü", "AEIOUUaeiouu", "ABCDEFGHIJKLMNÑOPQRSTUVWXYZabcdefghijklmnñopqrstuvwxyz0123456789,.").ToLower.Trim <> tsl5.Extensiones.StringExtensions.ConvierteAAlfanumerico(delegacionesvotos.NombreColegiadoRepresentadoPDF, "ÁÉÍÓÚÜáéíóúü", "AEIOUUaeiouu", "ABCDEFGHIJKLMNÑOPQRSTUVWXYZabcdefghijklmnñopqrstuvwxyz0123456789,.").ToLower.Trim Then
                        cNomSolPers = (colRepresentado.Apellidos & ", " & colRepresentado.Nombre).ToLower.Trim
                        If tsl5.Extensiones.StringExtensions.ConvierteAAlfanumerico(cNomSolPers, "ÁÉÍÓÚÜáéíóúü", "AEIOUUaeiouu", "ABCDEFGHIJKLMNÑOPQRSTUVWXYZabcdefghijklmnñopqrstuvwxyz0123456789,.").ToLower.Trim <> tsl5.Extensiones.StringExtensions.ConvierteAAlfanumerico(delegacionesvotos.NombreColegiadoRepresentadoPDF, "ÁÉÍÓÚÜáéíóúü", "AEIOUUaeiouu", "ABCDEFGHIJKLMNÑOPQRSTUVWXYZabcdefghijklmnñopqrstuvwxyz0123456789,.").ToLower.Trim Then
                            Errores = Errores & "No coinciden los nombres del representado en el PDF con la B.D."
                        End If
                    End If
                End If

            End If
            ' The same steps are repeated for the representative using the _2 fields. Its NIF is
            ' not stored, and only the represented member's NIF is later compared with the signer.
            Dim colRespresentante As bdCOASVD.Colegiados = Nothing
            Try
                delegacionesvotos.NumeroColegiadoRepresentantePDF = AllFormFields(sufijo & "_numerocolegiado_2").GetValueAsString
            Catch ex As Exception
                delegacionesvotos.NumeroColegiadoRepresentantePDF = ""
                Errores = Errores & "No se ha podido leer el campo nº colegiado del Representante del PDF" & vbCrLf
            End Try

            If delegacionesvotos.NumeroColegiadoRepresentantePDF <> "" Then
                colRespresentante = (From x In bd.Colegiados Where x.NumeroColegiado = delegacionesvotos.NumeroColegiadoRepresentantePDF).FirstOrDefault
                If colRespresentante Is Nothing Then
                    Dim ncrp As String = delegacionesvotos.NumeroColegiadoRepresentantePDF.Replace(".", "").PadLeft(6, "0"c)
                    colRespresentante = (From x In bd.Colegiados Where x.NumeroColegiado = ncrp).FirstOrDefault
                End If
                If colRespresentante Is Nothing Then
                    Errores = Errores & "No se ha podido encontrar el nº de colegiado del Representante en la B.D. " & vbCrLf
                    delegacionesvotos.NumeroColegiadoRepresentanteSOLDEREL = ""
                    delegacionesvotos.NombreColegiadoRepresentanteSOLDEREL = ""
                Else
                    If colRespresentante.FechaBaja.HasValue Then Errores = Errores & "El colegiado " & colRespresentante.NumeroColegiado & " tiene fecha de baja en el SOLDEREL."
                    If colRespresentante.Enumeraciones1.Codigo <> "TIPCOL.RE" Or colRespresentante.ProvinciaResidencia <> "SEVILLA" Then Errores = Errores & "El colegiado Representante no es Residente en Sevilla."
                    delegacionesvotos.NumeroColegiadoRepresentanteSOLDEREL = colRespresentante.NumeroColegiado
                    delegacionesvotos.NombreColegiadoRepresentanteSOLDEREL = colRespresentante.Apellidos & ", " & colRespresentante.Nombre
                End If
            End If
            Try
                delegacionesvotos.NombreColegiadoRepresentantePDF = AllFormFields(sufijo & "_colegiado_2").GetValueAsString
            Catch ex As Exception
                delegacionesvotos.NombreColegiadoRepresentantePDF = ""
                Errores = Errores & "No se ha podido leer el campo Nombre del Representante del PDF" & vbCrLf
            End Try

            Dim cNomSolRep As String
            If Not colRespresentante Is Nothing AndAlso delegacionesvotos.NombreColegiadoRepresentantePDF <> "" Then
                cNomSolRep = (colRespresentante.Nombre & " " & colRespresentante.Apellidos).ToLower.Trim
                If tsl5.Extensiones.StringExtensions.ConvierteAAlfanumerico(cNomSolRep, "ÁÉÍÓÚÜáéíóúü", "AEIOUUaeiouu", "ABCDEFGHIJKLMNÑOPQRSTUVWXYZabcdefghijklmnñopqrstuvwxyz0123456789,.").ToLower.Trim <> tsl5.Extensiones.StringExtensions.ConvierteAAlfanumerico(delegacionesvotos.NombreColegiadoRepresentantePDF, "ÁÉÍÓÚÜáéíóúü", "AEIOUUaeiouu", "ABCDEFGHIJKLMNÑOPQRSTUVWXYZabcdefghijklmnñopqrstuvwxyz0123456789,.").ToLower.Trim Then
                    cNomSolRep = (colRespresentante.Apellidos & " " & colRespresentante.Nombre).ToLower.Trim
                    If tsl5.Extensiones.StringExtensions.ConvierteAAlfanumerico(cNomSolRep, "ÁÉÍÓÚÜáéíóúü", "AEIOUUaeiouu", "ABCDEFGHIJKLMNÑOPQRSTUVWXYZabcdefghijklmnñopqrstuvwxyz0123456789,.").ToLower.Trim <> tsl5.Extensiones.StringExtensions.ConvierteAAlfanumerico(delegacionesvotos.NombreColegiadoRepresentantePDF, "ÁÉÍÓÚÜáéíóúü", "AEIOUUaeiouu", "ABCDEFGHIJKLMNÑOPQRSTUVWXYZabcdefghijklmnñopqrstuvwxyz0123456789,.").ToLower.Trim Then
                        cNomSolRep = (colRespresentante.Apellidos & ", " & colRespresentante.Nombre).ToLower.Trim
                        If tsl5.Extensiones.StringExtensions.ConvierteAAlfanumerico(cNomSolRep, "ÁÉÍÓÚÜáéíóúü", "AEIOUUaeiouu", "ABCDEFGHIJKLMNÑOPQRSTUVWXYZabcdefghijklmnñopqrstuvwxyz0123456789,.").ToLower.Trim <> tsl5.Extensiones.StringExtensions.ConvierteAAlfanumerico(delegacionesvotos.NombreColegiadoRepresentantePDF, "ÁÉÍÓÚÜáéíóúü", "AEIOUUaeiouu", "ABCDEFGHIJKLMNÑOPQRSTUVWXYZabcdefghijklmnñopqrstuvwxyz0123456789,.").ToLower.Trim Then
                            Errores &= "No coinciden los nombres del Representante en el PDF con la B.D."
                        End If
                    End If
                End If
            End If
            ' Flags a form where both numbers resolve to the same member. Both Nothing checks are
            ' evaluated by And, and that is harmless here.
            If Not colRespresentante Is Nothing And Not colRepresentado Is Nothing Then
                If colRespresentante.idColegiado = colRepresentado.idColegiado Then
                    Errores &= "El colegiado Representante es el mismo que el Representado"
                End If
            End If
            Dim mensaje As String = ""
            Dim txtOCSP As String = ""
            Dim DNI_EnPdf As String = ""
            Dim CIFRepresentado As String = ""
            If Not colRepresentado Is Nothing Then CIFRepresentado = colRepresentado.NIF
            ' Cleared so a response left from an earlier file cannot be returned for this one.
            bOCSP = Nothing
            ' With no template hash on the assembly, the overload that requires exactly one
            ' signature is used. Otherwise the template overload is used, which also accepts two
            ' or more signatures and compares the revision covered by the first one with
            ' asamblea.HashPlantilla.
            If Extensiones.StringExtensions.NothingAVacio(asamblea.HashPlantilla) = "" Then
                delegacionesvotos.FirmaCorrecta = CompruebaFirmaPDF(bd, bOCSP, pdfDocument, CIFRepresentado, mensaje, txtOCSP, DNI_EnPdf, FechaReferencia)
            Else
                delegacionesvotos.FirmaCorrecta = CompruebaFirmaPDF(bd, bOCSP, pdfDocument, CIFRepresentado, mensaje, txtOCSP, DNI_EnPdf, FechaReferencia, asamblea.HashPlantilla)
            End If


            ' Fallback for when no represented member was found from the PDF number: if the
            ' signature is valid, the member is looked up by the signer's NIF and the SOLDEREL
            ' fields are filled from it. The signature check has already produced "El documento
            ' fue firmado por el DNI" in this case, so the row stays not correct and needs
            ' reassignment.
            If delegacionesvotos.FirmaCorrecta And CIFRepresentado = "" Then
                colRepresentado = (From x In bd.Colegiados Where x.NIF = DNI_EnPdf).FirstOrDefault
                If Not colRepresentado Is Nothing Then
                    delegacionesvotos.CIFColegiadoRepresentado = colRepresentado.NIF
                    If colRepresentado.FechaBaja.HasValue Then Errores = Errores & "El colegiado " & colRepresentado.NumeroColegiado & " tiene fecha de baja en el SOLDEREL."
                    If colRepresentado.Enumeraciones1.Codigo <> "TIPCOL.RE" Or colRepresentado.ProvinciaResidencia <> "SEVILLA" Then Errores &= "El colegiado Representado no es Residente en Sevilla."
                    delegacionesvotos.NumeroColegiadoRepresentadoSOLDEREL = colRepresentado.NumeroColegiado
                    delegacionesvotos.NombreColegiadoRepresentadoSOLDEREL = " " & colRepresentado.Apellidos & ", " & colRepresentado.Nombre
                End If
            End If

            ' Signature messages go first, ahead of the field and lookup errors.
            If mensaje <> "" Then Errores = mensaje & vbCrLf & Errores
            delegacionesvotos.CIFFirmantePDF = DNI_EnPdf
            delegacionesvotos.Mensajes = Errores
            ' The OCSP text is limited with Acortar to 4000.
            delegacionesvotos.TextoOCSP = txtOCSP.Acortar(4000)
            delegacionesvotos.CorrectoGeneral = Extensiones.StringExtensions.NothingAVacio(delegacionesvotos.Mensajes) = ""
            delegacionesvotos.RegistroManual = False
            delegacionesvotos.FechaHoraComprobacion = Now
            delegacionesvotos.NombreFichero = Extensiones.StringExtensions.Acortar(System.IO.Path.GetFileNameWithoutExtension(Fichero), 251) & ".pdf"
            ' A copy of the OCSP response is written next to the source PDF, for example
            ' "acta.pdf.<yyyyMMddHHmmss>_NO-CorrectoGeneral_FIRMAINCORRECTA.ocsp". Both flags are
            ' encoded in the name because a response can be captured even when the later validity
            ' checks fail. A failed write throws and stops the run.
            If Not bOCSP Is Nothing Then
                Dim FicheroOCSP As String = Fichero & "." & Now.ToString("yyyyMMddHHmmss")
                If delegacionesvotos.CorrectoGeneral Then
                    FicheroOCSP &= "_CorrectoGeneral"
                Else
                    FicheroOCSP &= "_NO-CorrectoGeneral"
                End If
                If delegacionesvotos.FirmaCorrecta Then
                    FicheroOCSP &= "_FIRMACORRECTA"
                Else
                    FicheroOCSP &= "_FIRMAINCORRECTA"
                End If
                FicheroOCSP &= ".ocsp"
                File.WriteAllBytes(FicheroOCSP, bOCSP)
            End If

            Return delegacionesvotos
        Catch ex As Exception
            ' The exception is rewrapped with the same message and keeps the original as its inner
            ' exception.
            Throw New Exception(ex.Message, ex)
        Finally
            If PdfReader IsNot Nothing Then PdfReader.Close()
        End Try
    End Function

    ''' <summary>
    ''' Single-signature check. It returns True when integrity, issuer lookup, revocation and
    ''' validity at FechaReferencia all pass. A signer NIF that differs from NIF is reported through
    ''' MensajesError but still returns True. Every failure is thrown inside the method, caught,
    ''' copied to MensajesError and returned as False. DNI_EnPdf is set only once the issuer is
    ''' accepted, and RespuestaOCSP only when an effective response arrives.
    ''' </summary>
    Shared Function CompruebaFirmaPDF(ByVal bd As bdCOASVD.COASVDEntities, ByRef RespuestaOCSP As Byte(), ByVal pdfd As PdfDocument, ByVal NIF As String, ByRef MensajesError As String, ByRef TextoOCSP As String, ByRef DNI_EnPdf As String, ByVal FechaReferencia As DateTime) As Boolean
        Try
            MensajesError = ""
            'Preparamos las claves y certificados de confianza
            Dim signUtil = New TSpdf.signatures.SignatureUtil(pdfd)
            Dim names As IList(Of String) = signUtil.GetSignatureNames()
            Dim ahora As DateTime = bbdd.AhoraSqlServer(bd)
            ' The form is expected to carry exactly one signature, so zero signatures and more
            ' than one are both rejected with their own message codes.
            If names.Count = 0 Then Throw New PKICOAS.TSException("El documento no tiene ninguna firma digital", "COMPROBANDO_FIRMAS_PDF.PDF_SIN_FIRMAR", Nothing)
            If names.Count <> 1 Then Throw New PKICOAS.TSException("El documento no sigue el protocolo de plantilla firmada correcta", "COMPROBANDO_FIRMAS_PDF.PDF_ERRONEO", Nothing)
            Dim cadenaCertificacion As New List(Of Byte())
            ' Every public certificate of type OTROS goes into the pool used for the issuer
            ' search, the revocation lookup and the chain validation. The three authority codes
            ' below must be among them, or First throws and the check returns False with that
            ' message.
            Dim Cert = (From x In bd.CertificadosPublicos Where x.Tipo = "OTROS" Select x.Codigo, x.ContenedorClaves).ToList
            For Each c In Cert
                cadenaCertificacion.Add(c.ContenedorClaves)
            Next

            Dim cadenaCertificacionBin As Byte()() = cadenaCertificacion.ToArray


            '#6552/2022 NEW Validar Raíz y SubRaices SHA2
            Dim raizFnmtBin As Byte() = Cert.First(Function(x) x.Codigo = "FNMT_RAIZ_SHA256").ContenedorClaves
            Dim acFnmtUsuariosBin As Byte() = Cert.First(Function(x) x.Codigo = "FNMT_AC_Usuarios").ContenedorClaves
            Dim acFnmtRepresentacionBin As Byte() = Cert.First(Function(x) x.Codigo = "FNMT_AC_REP").ContenedorClaves
            ' The authority certificates, including their revocation lookups, are validated again
            ' for every PDF checked.
            ValidarAutoridadesFNMT(raizFnmtBin, acFnmtUsuariosBin, acFnmtRepresentacionBin)

            '------firma 1
            Dim fName As String = names(0)
            Dim pkcs7 As TSpdf.signatures.PdfPKCS7 = signUtil.ReadSignatureData(fName)
            ' Checks that the signed digest matches the byte ranges the signature covers. A
            ' failure is treated as tampering and rejects the file.
            If Not pkcs7.VerifySignatureIntegrityAndAuthenticity() Then
                Throw New PKICOAS.TSException("El documento fue modificado después de la segunda firma", "COMPROBANDO_FIRMAS_PDF.PDF_MODIFICADO", Nothing)
            End If
            ' Partial coverage is only a message, not a rejection. The NIF comparison below
            ' assigns MensajesError rather than appending to it, so a mismatch replaces this
            ' message.
            If Not signUtil.SignatureCoversWholeDocument(fName) Then
                MensajesError = "La firma no cubre todo el documento"
            End If
            Dim cerFirmante As TSpdf.commons.bouncycastle.cert.IX509Certificate = pkcs7.GetSigningCertificate()
            ' The BouncyCastle certificate is converted to a .NET X509Certificate2 to get the DER
            ' bytes that every UtilsCert call here expects.
            Dim x509CertFirmante1 As New System.Security.Cryptography.X509Certificates.X509Certificate2(cerFirmante.GetEncoded)
            Dim bcerFirmante As Byte() = x509CertFirmante1.Export(X509ContentType.Cert)
            ' A negative position means no certificate in the pool is the issuer of the signer's
            ' certificate.
            Dim PosCertificadoPadre As Integer = UtilsCert.BuscarCertPadre(bcerFirmante, cadenaCertificacionBin)
            If PosCertificadoPadre < 0 Then
                Throw New PKICOAS.TSException("Certificado no admitido", "COMPROBANDO_FIRMAS_PDF.CERTIFICADO_NO_ADMITIDO", Nothing)
            End If

            DNI_EnPdf = UtilsCert.ObtenerValorAtributoDN(bcerFirmante, "2.5.4.5", True)
            If DNI_EnPdf.StartsWith("IDCES-") Then DNI_EnPdf = DNI_EnPdf.Split("-"c)(1)

            '---Compruebo OCSP de la firma
            Dim info1 As UtilsCert.InfoRevoc = UtilsCert.ConsultarInfoRevoc(bcerFirmante, cadenaCertificacionBin, Nothing, Nothing, Nothing, Nothing, Nothing, 15, 4, 3000, Nothing, Nothing, Nothing)
            ' When an effective response arrives, the response bytes are returned and a readable
            ' report is built. The report holds the certificate text with doubled blank lines
            ' collapsed, the decoded response, and whether certificate and response are intact at
            ' FechaReferencia. That integrity result is only reported and does not fail the check.
            If info1.RespuestaEfectiva AndAlso info1.RespuestaOCSPBin IsNot Nothing Then
                RespuestaOCSP = info1.RespuestaOCSPBin
                Dim certFirmante = New X509Certificate2(bcerFirmante)
                TextoOCSP = certFirmante.ToString.Replace(vbCrLf & vbCrLf, vbCrLf) & vbCrLf & vbCrLf & UtilsCert.RespuestaOCSPToString(info1.RespuestaOCSPBin, vbCrLf) & vbCrLf & vbCrLf & vbCrLf
                Dim mensaparaOCSP As String = ""
                Dim IntegrosOCSP As Boolean = UtilsCert.IntegrosCertYRespuestaOCSP(bcerFirmante, cadenaCertificacionBin, info1.RespuestaOCSPBin, FechaReferencia, Nothing, Nothing, Nothing, Nothing, mensaparaOCSP)
                TextoOCSP = TextoOCSP & "Íntegros certificado y respuesta OCSP: " & IntegrosOCSP & vbCrLf & If(IntegrosOCSP, "", "Mensaje de integridad:" & vbCrLf & UtilsCert.Indent(mensaparaOCSP, 4, "", True) & vbCrLf) & vbCrLf
            End If

            ' Any revocation state other than NoRevocado, including a state where the lookup gave
            ' no answer, rejects the signature.
            If info1.EstadoRevoc <> UtilsCert.EstadoRevocEnum.NoRevocado Then Throw New PKICOAS.TSException("No se puede confiar en el certificado. Estado de revocación: " & UtilsCert.EstadoRevocToString(info1.EstadoRevoc), "COMPROBANDO_FIRMAS_PDF.COMPROBANDO_REVOCACION", Nothing)

            Dim msj1 As String = ""
            ' Validity is checked at the reference date converted to UTC, without revocation,
            ' since revocation was checked just above.
            If Not UtilsCert.ValidoCertSinRevoc(bcerFirmante, cadenaCertificacionBin, FechaReferencia.ToUniversalTime, msj1) Then Throw New PKICOAS.TSException("Certificado Inválido: " & msj1, "COMPROBANDO_FIRMAS_PDF.CERTIFICADO_INVALIDO", Nothing)

            ' Comparison is case-insensitive. An empty NIF means the represented member was not
            ' identified, so the message just names the signer.
            If NIF.ToLower <> DNI_EnPdf.ToLower Then
                If NIF = "" Then
                    MensajesError = "El documento fue firmado por el DNI: " & DNI_EnPdf
                Else
                    MensajesError = "El documento no ha sido firmado por el Representado que se especificó en el PDF. Documento de identidad encontrado: " & DNI_EnPdf
                End If
            End If
            Return True
        Catch ex As Exception
            MensajesError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Template-aware check used when the assembly stores a template hash. With one signature it
    ''' runs the single-signature checks but always reports that the template cannot be confirmed,
    ''' so such a row is never CorrectoGeneral. With two or more it compares the revision covered by
    ''' the first signature with SHA256VersionEnBlanco and fully validates the last signature.
    ''' MensajesError is assigned, not appended, at each step, so only the last message set
    ''' survives.
    ''' </summary>
    Shared Function CompruebaFirmaPDF(ByVal bd As bdCOASVD.COASVDEntities, ByRef RespuestaOCSP As Byte(), ByVal pdfd As PdfDocument, ByVal NIF As String, ByRef MensajesError As String, ByRef TextoOCSP As String, ByRef DNI_EnPdf As String, ByVal FechaReferencia As DateTime, SHA256VersionEnBlanco As String) As Boolean
        Try
            MensajesError = ""
            'Preparamos las claves y certificados de confianza
            Dim signUtil = New TSpdf.signatures.SignatureUtil(pdfd)
            Dim names As IList(Of String) = signUtil.GetSignatureNames()
            Dim cadenaCertificacion As New List(Of Byte())
            Dim Cert = (From x In bd.CertificadosPublicos Where x.Tipo = "OTROS" Select x.Codigo, x.ContenedorClaves).ToList
            For Each c In Cert
                cadenaCertificacion.Add(c.ContenedorClaves)
            Next
            Dim cadenaCertificacionBin As Byte()() = cadenaCertificacion.ToArray


            '#6552/2022 NEW Validar Raíz y SubRaices SHA2
            Dim raizFnmtBin As Byte() = Cert.First(Function(x) x.Codigo = "FNMT_RAIZ_SHA256").ContenedorClaves
            Dim acFnmtUsuariosBin As Byte() = Cert.First(Function(x) x.Codigo = "FNMT_AC_Usuarios").ContenedorClaves
            Dim acFnmtRepresentacionBin As Byte() = Cert.First(Function(x) x.Codigo = "FNMT_AC_REP").ContenedorClaves
            ValidarAutoridadesFNMT(raizFnmtBin, acFnmtUsuariosBin, acFnmtRepresentacionBin)

            Select Case names.Count
                Case 0
                    Throw New PKICOAS.TSException("El documento no tiene ninguna firma digital", "COMPROBANDO_FIRMAS_PDF.PDF_SIN_FIRMAR", Nothing)

                Case 1
                    ' Set before any other check. With a single signature the template hash cannot
                    ' be compared, so a later message can replace this text but never leave it
                    ' empty.
                    MensajesError = "No se puede asegurar que la plantilla firmada sea la oficial"
                    Dim plantillaModificada As Boolean = False

                    '------firma 1
                    Dim fName As String = names.First
                    Dim pkcs7 As TSpdf.signatures.PdfPKCS7 = signUtil.ReadSignatureData(fName)
                    Dim cerFirmante As TSpdf.commons.bouncycastle.cert.IX509Certificate = pkcs7.GetSigningCertificate()
                    If Not pkcs7.VerifySignatureIntegrityAndAuthenticity() Then
                        Throw New PKICOAS.TSException("El documento fue modificado después de la segunda firma", "COMPROBANDO_FIRMAS_PDF.PDF_MODIFICADO", Nothing)
                    End If
                    If Not signUtil.SignatureCoversWholeDocument(fName) Then
                        MensajesError = "La firma no cubre todo el documento"
                    End If
                    Dim x509CertFirmante1 As New System.Security.Cryptography.X509Certificates.X509Certificate2(cerFirmante.GetEncoded)
                    Dim bcerFirmante As Byte() = x509CertFirmante1.Export(X509ContentType.Cert)
                    Dim PosCertificadoPadre As Integer = UtilsCert.BuscarCertPadre(bcerFirmante, cadenaCertificacionBin)
                    If PosCertificadoPadre < 0 Then
                        Throw New PKICOAS.TSException("Certificado no admitido", "COMPROBANDO_FIRMAS_PDF.CERTIFICADO_NO_ADMITIDO", Nothing)
                    End If

                    DNI_EnPdf = UtilsCert.ObtenerValorAtributoDN(bcerFirmante, "2.5.4.5", True)
                    If DNI_EnPdf.StartsWith("IDCES-") Then DNI_EnPdf = DNI_EnPdf.Split("-"c)(1)

                    Dim info1 As UtilsCert.InfoRevoc = UtilsCert.ConsultarInfoRevoc(bcerFirmante, cadenaCertificacionBin, Nothing, Nothing, Nothing, Nothing, Nothing, 15, 4, 3000, Nothing, Nothing, Nothing)
                    If info1.RespuestaEfectiva AndAlso info1.RespuestaOCSPBin IsNot Nothing Then
                        RespuestaOCSP = info1.RespuestaOCSPBin
                        Dim certFirmante = New X509Certificate2(bcerFirmante)
                        TextoOCSP = certFirmante.ToString.Replace(vbCrLf & vbCrLf, vbCrLf) & vbCrLf & vbCrLf & UtilsCert.RespuestaOCSPToString(info1.RespuestaOCSPBin, vbCrLf) & vbCrLf & vbCrLf & vbCrLf
                        Dim mensaparaOCSP As String = ""
                        Dim IntegrosOCSP As Boolean = UtilsCert.IntegrosCertYRespuestaOCSP(bcerFirmante, cadenaCertificacionBin, info1.RespuestaOCSPBin, FechaReferencia, Nothing, Nothing, Nothing, Nothing, mensaparaOCSP)
                        TextoOCSP = TextoOCSP & "Íntegros certificado y respuesta OCSP: " & IntegrosOCSP & vbCrLf & If(IntegrosOCSP, "", "Mensaje de integridad:" & vbCrLf & UtilsCert.Indent(mensaparaOCSP, 4, "", True) & vbCrLf) & vbCrLf
                    End If

                    If info1.EstadoRevoc <> UtilsCert.EstadoRevocEnum.NoRevocado Then Throw New PKICOAS.TSException("No se puede confiar en el certificado. Estado de revocación: " & UtilsCert.EstadoRevocToString(info1.EstadoRevoc), "COMPROBANDO_FIRMAS_PDF.COMPROBANDO_REVOCACION", Nothing)

                    Dim msj1 As String = ""
                    If Not UtilsCert.ValidoCertSinRevoc(bcerFirmante, cadenaCertificacionBin, FechaReferencia.ToUniversalTime, msj1) Then Throw New PKICOAS.TSException("Certificado Inválido: " & msj1, "COMPROBANDO_FIRMAS_PDF.CERTIFICADO_INVALIDO", Nothing)

                    If NIF.ToLower <> DNI_EnPdf.ToLower Then
                        If NIF = "" Then
                            MensajesError = "El documento fue firmado por el DNI: " & DNI_EnPdf
                        Else
                            MensajesError = "El documento no ha sido firmado por el Representado que se especificó en el PDF. Documento de identidad encontrado: " & DNI_EnPdf
                        End If
                    End If
                    Return True

                Case Else
                    Dim PlantillaModificada = False
                    Dim fName As String = names.First
                    Dim pkcs7 As TSpdf.signatures.PdfPKCS7 = signUtil.ReadSignatureData(fName)
                    ' Integrity failure of the first signature only produces a warning here,
                    ' unlike the last signature, which must be intact.
                    If Not pkcs7.VerifySignatureIntegrityAndAuthenticity() Then
                        MensajesError = "No se puede asegurar que la plantilla firmada sea la oficial"
                    End If
                    If names.Count > 2 Then
                        MensajesError = "El documento contiene más firmas digitales de las esperadas"
                    End If
                    ' The revision covered by the first signature name is extracted and copied
                    ' into memory to be hashed.
                    Dim documentoSinUltimaFirma As System.IO.Stream = signUtil.ExtractRevision(fName)
                    Dim msRevision As New MemoryStream
                    documentoSinUltimaFirma.CopyTo(msRevision)
                    documentoSinUltimaFirma.Dispose()
                    Dim SHA256DocSinUltimaFirma As String = PKICOAS.PKI_SOLDEREL.CalcularHashSHA256(msRevision.ToArray)
                    ' Worked case: with exactly two signatures, the hash of that revision must
                    ' equal the stored template hash, otherwise the template warning is set. With
                    ' three or more the hash is not compared and the extra-signatures message
                    ' stands, unless a later step replaces it.
                    If names.Count = 2 And SHA256DocSinUltimaFirma <> SHA256VersionEnBlanco Then
                        MensajesError = "No se puede asegurar que la plantilla firmada sea la oficial"
                    End If
                    '------Segunda firma
                    fName = names.Last
                    Dim pkcs72 As TSpdf.signatures.PdfPKCS7 = signUtil.ReadSignatureData(fName)
                    If Not pkcs72.VerifySignatureIntegrityAndAuthenticity() Then
                        Throw New PKICOAS.TSException("El documento fue modificado después de la última firma", "COMPROBANDO_FIRMAS_PDF.PDF_MODIFICADO", Nothing)
                    End If
                    If Not signUtil.SignatureCoversWholeDocument(fName) Then
                        MensajesError = "La última firma del documento no cubre todo el documento"
                    End If
                    Dim cerFirmante As TSpdf.commons.bouncycastle.cert.IX509Certificate = pkcs72.GetSigningCertificate()
                    Dim x509CertFirmante1 As New System.Security.Cryptography.X509Certificates.X509Certificate2(cerFirmante.GetEncoded)
                    Dim bcerFirmante As Byte() = x509CertFirmante1.Export(X509ContentType.Cert)
                    Dim PosCertificadoPadre As Integer = UtilsCert.BuscarCertPadre(bcerFirmante, cadenaCertificacionBin)
                    If PosCertificadoPadre < 0 Then
                        Throw New PKICOAS.TSException("Certificado no admitido", "COMPROBANDO_FIRMAS_PDF.CERTIFICADO_NO_ADMITIDO", Nothing)
                    End If

                    DNI_EnPdf = UtilsCert.ObtenerValorAtributoDN(bcerFirmante, "2.5.4.5", True)
                    If DNI_EnPdf.StartsWith("IDCES-") Then DNI_EnPdf = DNI_EnPdf.Split("-"c)(1)

                    '---Compruebo OCSP segunda firma
                    Dim info2 As UtilsCert.InfoRevoc = UtilsCert.ConsultarInfoRevoc(bcerFirmante, cadenaCertificacionBin, Nothing, Nothing, Nothing, Nothing, Nothing, 15, 4, 3000, Nothing, Nothing, Nothing)
                    If info2.RespuestaEfectiva AndAlso info2.RespuestaOCSPBin IsNot Nothing Then
                        RespuestaOCSP = info2.RespuestaOCSPBin
                        Dim certFirmante = New X509Certificate2(bcerFirmante)
                        TextoOCSP = certFirmante.ToString.Replace(vbCrLf & vbCrLf, vbCrLf) & vbCrLf & vbCrLf & UtilsCert.RespuestaOCSPToString(info2.RespuestaOCSPBin, vbCrLf) & vbCrLf & vbCrLf & vbCrLf
                        Dim mensaparaOCSP As String = ""
                        Dim IntegrosOCSP As Boolean = UtilsCert.IntegrosCertYRespuestaOCSP(bcerFirmante, cadenaCertificacionBin, info2.RespuestaOCSPBin, FechaReferencia, Nothing, Nothing, Nothing, Nothing, mensaparaOCSP)
                        TextoOCSP = TextoOCSP & "Íntegros certificado y respuesta OCSP: " & IntegrosOCSP & vbCrLf & If(IntegrosOCSP, "", "Mensaje de integridad:" & vbCrLf & UtilsCert.Indent(mensaparaOCSP, 4, "", True) & vbCrLf) & vbCrLf
                    End If

                    If info2.EstadoRevoc <> UtilsCert.EstadoRevocEnum.NoRevocado Then Throw New PKICOAS.TSException("No se puede confiar en el certificado. Estado de revocación: " & UtilsCert.EstadoRevocToString(info2.EstadoRevoc), "COMPROBANDO_FIRMAS_PDF.COMPROBANDO_REVOCACION", Nothing)

                    Dim msj2 As String = ""
                    If Not UtilsCert.ValidoCertSinRevoc(bcerFirmante, cadenaCertificacionBin, FechaReferencia.ToUniversalTime, msj2) Then Throw New PKICOAS.TSException("Certificado Inválido: " & msj2, "COMPROBANDO_FIRMAS_PDF.CERTIFICADO_INVALIDO", Nothing)

                    If NIF.ToLower <> DNI_EnPdf.ToLower Then
                        If NIF = "" Then
                            MensajesError = "El documento fue firmado por el DNI: " & DNI_EnPdf
                        Else
                            MensajesError = "El documento no ha sido firmado por el Representado que se especificó en el PDF. Documento de identidad encontrado: " & DNI_EnPdf
                        End If
                    End If
                    Return True
            End Select
        Catch ex As Exception
            MensajesError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Validates the authority certificates loaded from CertificadosPublicos at the current UTC
    ''' time, not at the reference date. The root is validated against itself and its SHA-1
    ''' fingerprint is compared with a fixed value. Each subordinate authority is validated against
    ''' the root and must report NoRevocado. Every failure throws a plain Exception, which the
    ''' calling CompruebaFirmaPDF turns into a False result carrying the message.
    ''' </summary>
    Shared Sub ValidarAutoridadesFNMT(ByVal raizFnmtBin As Byte(), ByVal acFnmtUsuariosBin As Byte(), ByVal acFnmtRepresentacionBin As Byte())
        Dim AHORA As Date = Date.UtcNow
        Dim msjValidacionCertPadre As String = ""
        ' The root is passed as its own chain, so this checks a self-signed certificate. The same
        ' message variable is reused by the two later validations.
        If Not UtilsCert.ValidoCertSinRevoc(raizFnmtBin, raizFnmtBin, AHORA, msjValidacionCertPadre) Then
            Throw New Exception("La Raíz de la FNMT NO es válida." & vbCrLf & msjValidacionCertPadre)
        End If

        ' Plain string comparison with the fixed uppercase hex fingerprint, so it depends on the
        ' letter case returned by CalcularSHA1Str.
        If UtilsCert.CalcularSHA1Str(raizFnmtBin) <> "EC503507B215C4956219E2A89A5B42992C4C2C20" Then
            Throw New Exception("Problema de seguridad encontrado.")
        End If

        If Not UtilsCert.ValidoCertSinRevoc(acFnmtUsuariosBin, raizFnmtBin, AHORA, msjValidacionCertPadre) Then
            Throw New Exception("La AC FNMT Usuarios NO es válida." & vbCrLf & msjValidacionCertPadre)
        End If
        '22/03/2023 ------Obtenemos OCSP
        Dim infoRevocActual As UtilsCert.InfoRevoc = UtilsCert.ConsultarInfoRevoc(acFnmtUsuariosBin, raizFnmtBin, True, Nothing, Nothing, True, Nothing, 15, 4, 3000, Nothing, Nothing, Nothing)
        If infoRevocActual.EstadoRevoc <> UtilsCert.EstadoRevocEnum.NoRevocado Then
            Throw New Exception("No se puede confiar en la AC FNMT Usuarios." & vbCrLf & "Estado de revocación: " & UtilsCert.EstadoRevocToString(infoRevocActual.EstadoRevoc) & vbCrLf & infoRevocActual.MsjEstadoRevoc)
        End If

        If Not UtilsCert.ValidoCertSinRevoc(acFnmtRepresentacionBin, raizFnmtBin, AHORA, msjValidacionCertPadre) Then
            Throw New Exception("La AC FNMT Representación NO es válida." & vbCrLf & msjValidacionCertPadre)
        End If
        '22/03/2023 ------Obtenemos OCSP
        Dim infoRevocAcNo As UtilsCert.InfoRevoc = UtilsCert.ConsultarInfoRevoc(acFnmtRepresentacionBin, raizFnmtBin, True, Nothing, Nothing, True, Nothing, 15, 4, 3000, Nothing, Nothing, Nothing)
        If infoRevocAcNo.EstadoRevoc <> UtilsCert.EstadoRevocEnum.NoRevocado Then
            Throw New Exception("No se puede confiar en la AC FNMT Representación." & vbCrLf & "Estado de revocación: " & UtilsCert.EstadoRevocToString(infoRevocAcNo.EstadoRevoc) & vbCrLf & infoRevocAcNo.MsjEstadoRevoc)
        End If

    End Sub


    ''' <summary>
    ''' Lets the user pick the folder whose PDFs ComprobarFirmas will process, and stores the path
    ''' only when the dialog ends with OK.
    ''' </summary>
    Private Sub BeDirectorio_DefaultButtonClick(sender As Object, e As RoutedEventArgs)
        Dim fd As New Forms.FolderBrowserDialog
        fd.Description = "Seleccione la ruta donde se encuentran los pdf's a comprobar"
        Dim result As Forms.DialogResult = fd.ShowDialog()
        If result = Forms.DialogResult.OK Then
            beDirectorio.EditValue = fd.SelectedPath
        End If


    End Sub


    ''' <summary>
    ''' Link-click handler for the grid, keyed by the lower-cased field name of the clicked column.
    ''' It expects a current row. The file-name column opens the stored PDF, and the signer column
    ''' shows the OCSP text and offers to save the stored response.
    ''' </summary>
    Private Sub ucCompruebaFirmasDelegacionDeVotos_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        Dim dv As bdCOASVD.delegacionesvotos = gc.CurrentItem

        Select Case Celda.Column.FieldName.ToLower
            Case "nombrefichero"
                If dv.Ficheros1 Is Nothing Then Exit Select
                ' The PDF bytes go to a new temporary file, which is opened with the application
                ' the shell associates with .pdf. Rows without a stored PDF, such as manual ones,
                ' do nothing.
                Dim TempFileName = tsl5.Utilidades.ObtieneFicheroAleatorio("pdf")
                System.IO.File.WriteAllBytes(TempFileName, dv.Ficheros1.Fichero)
                System.Diagnostics.Process.Start(TempFileName)
            Case "ciffirmantepdf"
                DXMessageBox.Show(dv.TextoOCSP, "Mensaje OCSP")

                If dv.Ficheros IsNot Nothing AndAlso DXMessageBox.Show("¿Desea guardar el fichero ocsp?", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                    Dim fileDialog As New Microsoft.Win32.SaveFileDialog
                    ' The suggested name comes from NombreFichero with its extension swapped, for
                    ' example "acta.pdf" becomes "acta.ocsp".
                    fileDialog.FileName = System.IO.Path.GetFileNameWithoutExtension(dv.NombreFichero)
                    fileDialog.Filter = "Fichero ocsp | *.ocsp"
                    fileDialog.DefaultExt = "ocsp"
                    fileDialog.FileName &= ".ocsp"
                    fileDialog.AddExtension = True
                    If fileDialog.ShowDialog Then
                        System.IO.File.WriteAllBytes(fileDialog.FileName, dv.Ficheros.Fichero)
                    End If
                End If
        End Select
    End Sub


    ''' <summary>
    ''' Exports the correct delegations. Template 1 is a PDF report and template 2 is an Excel sheet
    ''' of all active resident members. Pending grid edits are committed first so they are included.
    ''' ObtieneDVCorrectas throws before any dialog if the grid was never loaded, and that ends in
    ''' the error message box.
    ''' </summary>
    Private Sub ucCompruebaFirmasDelegacionDeVotos_ImprimirPlantilla(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idPlantilla As Integer) Handles Me.ImprimirPlantilla

        Try
            Dim asamblea As bdCOASVD.asambleas = DataContext
            tv.CommitEditing()
            Dim Dv As List(Of bdCOASVD.delegacionesvotos) = ObtieneDVCorrectas()
            Select Case idPlantilla
                Case 1
                    Dim fileDialog As New Microsoft.Win32.SaveFileDialog
                    ' Default name: the assembly description with slashes and backslashes replaced
                    ' by spaces, then today's date as dd-MM-yyyy. For example "Junta 1/2" becomes
                    ' "Junta 1 2 <dd-MM-yyyy>.pdf".
                    fileDialog.FileName = asamblea.Descripcion.Replace("/", " ").Replace("\", " ") & " " & Now.ToString("dd-MM-yyyy")
                    fileDialog.Filter = "Fichero Pdf | *.pdf"
                    fileDialog.DefaultExt = "pdf"
                    fileDialog.FileName &= ".pdf"
                    fileDialog.AddExtension = True
                    If fileDialog.ShowDialog Then
                        Dim xr = New xrDelegacionesVoto
                        xr.Rotulo.Value = asamblea.Descripcion
                        xr.DataSource = Dv
                        xr.CreateDocument()
                        xr.ExportToPdf(fileDialog.FileName)

                        Process.Start(fileDialog.FileName)
                    End If

                Case 2
                    Dim fileDialog As New Microsoft.Win32.SaveFileDialog
                    fileDialog.FileName = asamblea.Descripcion.Replace("/", " ").Replace("\", " ") & " " & Now.ToString("dd-MM-yyyy")
                    fileDialog.Filter = "Fichero Excel | *.xlsx"
                    fileDialog.DefaultExt = "xlsx"
                    fileDialog.FileName &= ".xlsx"
                    fileDialog.AddExtension = True
                    If fileDialog.ShowDialog Then
                        ' The workbook starts from a template stored in the project resources, so
                        ' the header rows come from that resource.
                        Dim sPlantilla As New System.IO.MemoryStream(My.Resources.PlantillaDelegacionesVotos)
                        Dim wb = New DevExpress.Spreadsheet.Workbook()
                        Dim dvAux As List(Of bdCOASVD.delegacionesvotos) = Dv
                        wb.LoadDocument(sPlantilla, DevExpress.Spreadsheet.DocumentFormat.Xlsx)
                        Dim LRepetidoPresentado As New List(Of bdCOASVD.cuentas)
                        ' The counter is incremented before each write, so data starts on row 3;
                        ' for example, the first member fills A3, B3 and C3.
                        Dim cont As Integer = 2
                        Dim ParaVentana = (From x In bd.Colegiados Where x.FechaBaja Is Nothing And x.Enumeraciones1.Codigo = "TIPCOL.RE" And x.ProvinciaResidencia = "SEVILLA" Order By x.Apellidos, x.Nombre).ToList
                        For Each col In ParaVentana
                            cont += 1
                            wb.Worksheets(0).Cells("A" & cont.ToString).Value = col.NumeroColegiado
                            wb.Worksheets(0).Cells("B" & cont.ToString).Value = col.Apellidos
                            wb.Worksheets(0).Cells("C" & cont.ToString).Value = col.Nombre

                            ' Column E gets how many correct delegations name this member as
                            ' representative, and stays blank when that count is 0. Column F gets
                            ' the representative of the first correct delegation in which this
                            ' member is represented, as "Apellidos, Nombre (number)".
                            Dim NumeroDVcomoRep As Integer = dvAux.Where(Function(x) x.NumeroColegiadoRepresentanteSOLDEREL = col.NumeroColegiado).Count
                            If NumeroDVcomoRep > 0 Then
                                wb.Worksheets(0).Cells("E" & cont.ToString).Value = NumeroDVcomoRep
                            End If
                            Dim dvRepre As bdCOASVD.delegacionesvotos = dvAux.FirstOrDefault(Function(x) x.NumeroColegiadoRepresentadoSOLDEREL = col.NumeroColegiado)
                            If Not dvRepre Is Nothing Then
                                wb.Worksheets(0).Cells("F" & cont.ToString).Value = dvRepre.NombreColegiadoRepresentanteSOLDEREL & " (" & dvRepre.NumeroColegiadoRepresentanteSOLDEREL & ")"
                            End If


                        Next

                        ' Every active resident member gets a row, whether or not they appear in a
                        ' delegation. The saved file is then opened with its associated
                        ' application.
                        wb.SaveDocument(fileDialog.FileName, DevExpress.Spreadsheet.DocumentFormat.Xlsx)
                        Process.Start(fileDialog.FileName)
                    End If

            End Select

        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the rows marked CorrectoGeneral and warns, without filtering anything out, about
    ''' three conflicts. The first is members represented in a correct row who also act as
    ''' representative. The second is members represented more than once. The third is
    ''' representatives holding more than three delegations. It throws if the grid was never bound.
    ''' </summary>
    Private Function ObtieneDVCorrectas() As List(Of bdCOASVD.delegacionesvotos)


        Dim asamblea As bdCOASVD.asambleas = DataContext
        If gc.ItemsSource Is Nothing Then Throw New Exception("Antes de utilizar este listado debe comprobar las delegaciones de voto")
        Dim LDv As List(Of bdCOASVD.delegacionesvotos) = asamblea.delegacionesvotos.ToList
        Dim ldvAux As List(Of bdCOASVD.delegacionesvotos) = LDv.Where(Function(x) x.CorrectoGeneral).ToList
        '4798 / 2023 Nueva Comprobación
        Dim MsjNverNumeroColegiadoRepresentadoSOLDEREL As String = ""
        Dim Lrep As New List(Of String)
        For Each Dv In ldvAux
            ' Lrep keeps each number from being listed twice. The representative search runs over
            ' all rows, LDv, so a representative role in a row that is not correct still triggers
            ' the warning.
            If tsl5.Extensiones.StringExtensions.NothingAVacio(Dv.NumeroColegiadoRepresentadoSOLDEREL) <> "" AndAlso Not Lrep.Contains(Dv.NumeroColegiadoRepresentadoSOLDEREL) Then
                If LDv.Any(Function(x) x.NumeroColegiadoRepresentanteSOLDEREL = Dv.NumeroColegiadoRepresentadoSOLDEREL) Then
                    MsjNverNumeroColegiadoRepresentadoSOLDEREL &= ", " & Dv.NumeroColegiadoRepresentadoSOLDEREL
                    Lrep.Add(Dv.NumeroColegiadoRepresentadoSOLDEREL)
                End If
            End If
        Next


        If MsjNverNumeroColegiadoRepresentadoSOLDEREL <> "" Then
            ' Every entry was prefixed with ", ", so Substring(1) drops the first comma; for
            ' example ", 001234, 005678" is shown as " 001234, 005678".
            DXMessageBox.Show("Los siguientes colegiados están siendo representados y representantes al mismo tiempo: " & MsjNverNumeroColegiadoRepresentadoSOLDEREL.Substring(1), "Atención")
        End If

        ' Groups correct rows by represented member number and keeps the groups with more than one
        ' row.
        Dim gr = From X In ldvAux Group By X.NumeroColegiadoRepresentadoSOLDEREL Into Count()
        Dim oo = gr.Where(Function(x) x.Count > 1)
        Dim TextoMasOcurrencias = ""
        For Each o In oo
            TextoMasOcurrencias &= ", " & ldvAux.Where(Function(x) x.NumeroColegiadoRepresentadoSOLDEREL = o.NumeroColegiadoRepresentadoSOLDEREL).First.NumeroColegiadoRepresentadoSOLDEREL
        Next
        If TextoMasOcurrencias <> "" Then
            DXMessageBox.Show("Los siguientes colegiados están siendo representados más de una vez: " & TextoMasOcurrencias.Substring(1), "Atención")
        End If
        Dim gr2 = From X In ldvAux Group By X.NumeroColegiadoRepresentanteSOLDEREL Into Count()
        ' The limit is more than 3: a representative with 3 correct delegations passes and one
        ' with 4 is listed.
        Dim oo2 = gr2.Where(Function(x) x.Count > 3)
        Dim TextoMasOcurrencias2 = ""
        For Each o In oo2
            TextoMasOcurrencias2 &= ", " & ldvAux.Where(Function(x) x.NumeroColegiadoRepresentanteSOLDEREL = o.NumeroColegiadoRepresentanteSOLDEREL).First.NumeroColegiadoRepresentanteSOLDEREL
        Next
        If TextoMasOcurrencias2 <> "" Then
            DXMessageBox.Show("Los siguientes colegiados tienen más de 3 delegaciones de voto: " & TextoMasOcurrencias2.Substring(1), "Atención")
        End If

        Return ldvAux
    End Function

    ''' <summary>
    ''' Adds a delegation entered by hand, with no PDF or OCSP file. It is created already marked as
    ''' signed and correct, with empty Mensajes, so reports and duplicate checks treat it like a
    ''' verified row.
    ''' </summary>
    Private Sub BtDVManual_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        Dim asamblea As bdCOASVD.asambleas = DataContext
        Dim ParaVentana = (From x In bd.Colegiados Where x.FechaBaja Is Nothing And x.Enumeraciones1.Codigo = "TIPCOL.RE" And x.ProvinciaResidencia = "SEVILLA" Order By x.Apellidos, x.Nombre).ToList
        Dim cjl As New dxwAgregarDelegacionVotoManual(ParaVentana)
        If cjl.ShowDialog Then
            Dim ColReprePresentado = ParaVentana.First(Function(x) x.idColegiado = cjl.idColegiadoRepresentado)
            Dim ColRepresentante = ParaVentana.First(Function(x) x.idColegiado = cjl.idColegiadoRepresentante)


            Dim delegacionesvotos As New bdCOASVD.delegacionesvotos
            With delegacionesvotos
                .CIFColegiadoRepresentado = ColReprePresentado.NIF
                .FechaHoraComprobacion = Now
                .FirmaCorrecta = True
                .CorrectoGeneral = True
                .NombreColegiadoRepresentadoSOLDEREL = ColReprePresentado.Apellidos & ", " & ColReprePresentado.Nombre
                .NombreColegiadoRepresentanteSOLDEREL = ColRepresentante.Apellidos & ", " & ColRepresentante.Nombre
                .NumeroColegiadoRepresentadoSOLDEREL = ColReprePresentado.NumeroColegiado
                .NumeroColegiadoRepresentanteSOLDEREL = ColRepresentante.NumeroColegiado
                .RegistroManual = True
            End With

            ' Adding to the collection attaches the row to the assembly, and rebinding plus
            ' refreshing shows it in the grid.
            asamblea.delegacionesvotos.Add(delegacionesvotos)
            gc.ItemsSource = asamblea.delegacionesvotos
            gc.RefreshData()
        End If

    End Sub


    ''' <summary>
    ''' Shows the splash screen before the shell saves. DespuesGuardar closes it.
    ''' </summary>
    Private Sub ucCompruebaFirmasDelegacionDeVotos_AntesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, OpcionGuardado As Integer) Handles Me.AntesGuardar
        DXSplashScreen.Show(Of SplashScreenJalberen)(startupLocation:=WindowStartupLocation.CenterScreen)
        DXSplashScreen.SetState("Guardando ...")

    End Sub

    Private Sub ucCompruebaFirmasDelegacionDeVotos_DespuesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar
        If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        ' After saving, the duplicate and conflict warnings are shown again. The returned list is
        ' not used.
        If gc.ItemsSource IsNot Nothing Then ObtieneDVCorrectas()
    End Sub

End Class
