' Drives the edit screen for one received invoice. ObtieneBD creates the entity context `bd`,
' which every later query uses, so it has to run before the other overrides. EstableceDCPrincipal
' loads or creates the invoice, binds the detail, cash-movement and cheque grids, and sets
' DataContext. EstableceDataContextSecundarios then reads that DataContext to fill the lookup
' combos and the print templates. Event handlers validate the supplier, require detail lines
' before saving, and open related entries in tabs. Two actions download the attached original or
' signed invoice by FTP into a temporary folder and open it.
Imports System.Linq.Dynamic
Imports System.Windows
Imports System.Windows.Data
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Core.Native
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Validation
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Spreadsheet
Imports DevExpress.XtraEditors.DXErrorProvider
Imports VelreRex.ContenedorListados
Imports System.Data.Objects
Imports bdCOASVD
Imports System.Linq.Expressions
Imports tsWPF
Imports System.IO
Imports tsl5
Imports tsl5.Extensiones
Imports tsFluentFTP

Public Class ucFacturaRecibida
    ''' <summary>
    ''' Context replaced on every ObtieneBD call; all queries, lookups and validations in this class
    ''' read through it.
    ''' </summary>
    Private bd As COASVDEntities
    ''' <summary>
    ''' Invoice to load; Nothing means a new record. Set by the constructor and cleared when a new
    ''' record is forced.
    ''' </summary>
    Friend _idFactura As Nullable(Of Int32)
    ''' <summary>
    ''' Concepts narrowed to those used by the current invoice's detail lines; rebuilt on each
    ''' EstableceDataContextSecundarios call.
    ''' </summary>
    Private lConceptos As List(Of conceptosapuntes)

    Public Overrides Sub Cargado()
        Tipo_ucControlBusqueda = GetType(ucFacturasRecibidas)
    End Sub

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
        Try
            ' Relies on EstableceDCPrincipal having already assigned the invoice as DataContext.
            Dim facturaRecibida As FacturasRecibidas = DataContext

            ' Loads every concept ordered by description, then the next step keeps only those
            ' referenced by detail lines, preserving that order; if the details use concepts 3 and
            ' 7, only those two remain.
            lConceptos = bd.conceptosapuntes.OrderBy(Function(x) x.Descripcion).ToList

            Dim idsConceptos = facturaRecibida.DetallesFacturasRecibidas.Select(Function(x) x.idConcepto).ToArray
            lConceptos = (From c In lConceptos Where idsConceptos.Contains(c.idConcepto)).ToList

            'CARGA DE LISTAS LOOKUPS
            Dim iva As List(Of Double) = (From x In bd.Enumeraciones Where x.GruposEnumeraciones.Grupo = "PIVA").Select(Function(X) X.ValorNumerico1.Value).ToList
            ' Each enum becomes description/value pairs for its combo.
            cbFormaPago.ItemsSource = DescripcionValor.EnumADescripcionValor(GetType(FacturasRecibidas.FormaPagoEnum), Nothing)
            cbEstadoPago.ItemsSource = DescripcionValor.EnumADescripcionValor(GetType(FacturasRecibidas.EstadosPagoEnum), Nothing)
            cbEstadoVisado.ItemsSource = DescripcionValor.EnumADescripcionValor(GetType(FacturasRecibidas.EstadosVisadoEnum), Nothing)
            cbDiario.ItemsSource = DescripcionValor.EnumADescripcionValor(GetType(asientos.TipoAsiento), Nothing)
            ' Left as an unmaterialised query over `bd`, so it is evaluated when the combo
            ' enumerates it.
            Dim qTipoDomicilio = (From t In bd.Enumeraciones Where t.GruposEnumeraciones.Grupo = "TD")
            cbTipoDomicilio.ItemsSource = qTipoDomicilio
            cbTipo.ItemsSource = From x In bd.Enumeraciones Where x.GruposEnumeraciones.Grupo = "TIPFR"

            'Obtiene todos los IVAs utilizados en el documento y los introducir en el combo de los detalles para que sean los disponibles de elegir
            For Each detalle In facturaRecibida.DetallesFacturasRecibidas
                ' Adds any VAT rate used by a detail line but missing from the PIVA group, so old
                ' rates still display: PIVA giving 21, 10, 4 plus a line at 7 yields 21, 10, 4, 7.
                If Not iva.Contains(detalle.PorcentajeIVA) Then
                    iva.Add(detalle.PorcentajeIVA)
                End If
            Next
            cbIVA.ItemsSource = iva

            ' Only users linked to at least one person, ordered by name.
            cbVBAdministrativo.ItemsSource = (From X In bd.usuarios Where X.Personas.Any).OrderBy(Function(x) x.Nombre).ToList

            'se leen los datos de las plantillas de factura recibida
            Dim plantillas As List(Of Plantilla)
            ' Templates of group GRUPLA.FACREC; the first is preselected, and with none the
            ' selection is left untouched.
            plantillas = Comun.ObtienePlantillas(bd, {"GRUPLA.FACREC"}, False)
            MyBase.ContenedorAplicacion.cbPlantillaAImprimir.ItemsSource = plantillas
            If plantillas.Count > 0 Then
                MyBase.ContenedorAplicacion.bePlantilla.EditValue = plantillas.First.idPlantilla
            End If
        Catch ex As Exception
            ' Rethrows with the same message, keeping the original exception as inner.
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion

        Dim res As tsWPF.Comun.EstadosAplicacion
        Dim facturaRecibida As FacturasRecibidas
        Dim listaCajas As List(Of cajas) = bd.cajas.ToList
        ' A new invoice is built when forced or when no id is held; FechaFactura takes today's
        ' date only, FechaRegistro the current date and time.
        If FuerzaNuevo OrElse Not _idFactura.HasValue Then
            facturaRecibida = New FacturasRecibidas
            facturaRecibida.FechaFactura = Date.Today
            ' Clearing the id means later calls without FuerzaNuevo also produce a new record
            ' instead of reloading the previous one.
            _idFactura = Nothing
            facturaRecibida.FechaRegistro = Now
            res = tsWPF.Comun.EstadosAplicacion.Nuevo
        Else
            ' First throws if no invoice has this id, so a deleted id fails here rather than
            ' yielding an empty screen.
            facturaRecibida = bd.FacturasRecibidas.First(Function(x) x.idFactura = _idFactura)
            res = tsWPF.Comun.EstadosAplicacion.Modificando
        End If

        ' Grids bind straight to the entity's navigation collections, so grid edits change the
        ' tracked entity.
        gcDetalle.ItemsSource = facturaRecibida.DetallesFacturasRecibidas

        ' Cash movements are reached through the link rows and copied to a list, so the grid shows
        ' a snapshot taken at load.
        gcMovimientos.ItemsSource = (From x In facturaRecibida.detallesmovimientoscaja Select x.movimientoscaja).ToList

        gcTalones.ItemsSource = facturaRecibida.talones

        ' Ids 1 and 2 match the cases handled in EjecutarAccion; the first action is preselected.
        Dim acciones As New List(Of Accion)()
        acciones.Add(New Accion() With {
            .idAccion = 1,
            .Descripcion = "VER FACTURA ORIGINAL"
        })
        acciones.Add(New Accion() With {
            .idAccion = 2,
            .Descripcion = "VER FACTURA FIRMADA"
        })
        MyBase.ContenedorAplicacion.cbAcciones.ItemsSource = acciones
        MyBase.ContenedorAplicacion.beAcciones.EditValue = acciones.First.idAccion

        ' DataContext is assigned after the grids are bound; the returned state tells the caller
        ' whether this is a new or existing record.
        DataContext = facturaRecibida
        Return res
    End Function

    Public Overrides Function ObtieneBD() As Object
        ' Fresh context each call, replacing the one used by earlier loads.
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "facturasrecibidas"
        End Get
    End Property

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            ' Identifier is "Factura Recibida." followed by the numeric id, or by "Nuevo" for a
            ' new record.
            If Estado = tsWPF.Comun.EstadosAplicacion.Nuevo Then
                Return "Factura Recibida.Nuevo"
            Else
                Dim factura As FacturasRecibidas = DataContext
                Return "Factura Recibida." & factura.idFactura.ToString
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Factura Recibida"
        End Get
    End Property

    ''' <summary>
    ''' Passing no id makes the first load create a new invoice.
    ''' </summary>
    Public Sub New(Optional idFactura As Nullable(Of Int32) = Nothing)
        MyBase.New()

        InitializeComponent()
        _idFactura = idFactura
    End Sub

    Public Overrides Sub EstableceTitulo()

        ' In edit mode caption and Tag use the invoice Codigo rather than its numeric id.
        If Estado = tsWPF.Comun.EstadosAplicacion.Modificando Then
            Dim fc As FacturasRecibidas
            fc = DataContext
            Me.docpanel.Caption = "Factura Recibida " & fc.Codigo
            Me.docpanel.Tag = "Factura Recibida." & fc.Codigo
        Else
            Me.docpanel.Caption = "Factura Recibida Nueva"
            Me.docpanel.Tag = "FacturaRecibida.Nuevo"
        End If
    End Sub

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Stored permissions for AP.CONTAPAR and the current user are read, then delete, modify
        ' and new are forced off whatever they grant, so the screen only consults.
        Dim p As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.CONTAPAR", bdCOASVD.Utilidades.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\Contabilidad\ucFacturaRecibida.xaml.vb")
        p.Eliminar = False
        p.Modificar = False
        p.Nuevos = False
        Return p
    End Function

    Private Sub ap_ValidarControl(sender As Object, e As ValidationEventArgs, ByRef ev As ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles Me.ValidarControl
        ' Field metadata is read late-bound from the sender's parent; editors without it skip
        ' validation.
        Dim ps As PropiedadesTS = sender.parent.propiedadests
        Try
            If ps IsNot Nothing Then
                ' Removes the earlier error for this field before revalidating, so a corrected
                ' value leaves no stale error.
                Me.ErroresValidacion.EliminaError("validando-" & ps.NombreCampo)
                Dim factura As FacturasRecibidas = DataContext
                Select Case ps.NombreCampo.ToLower
                    Case "idproveedor_nulable"
                        ' An empty value converts to 0; if no supplier has the id, First throws
                        ' and the catch marks the field invalid.
                        Dim idProveedor As Integer = CInt(e.Value)
                        Dim proveedor As proveedores = bd.proveedores.First(Function(x) x.idProveedor = idProveedor)
                        factura.idTipoDomicilio = proveedor.idTipoDomicilio
                        factura.Domicilio = proveedor.Domicilio
                        factura.Poblacion = proveedor.Poblacion
                        factura.Provincia = proveedor.Provincia
                        factura.proveedores = proveedor

                End Select
            End If

        Catch ex As Exception
            ' Uses the same "validando-" key removed above, so the next validation of this field
            ' clears it.
            ev = New ErrorValidacion("validando-" & If(ps Is Nothing, "", ps.NombreCampo), sender, ex.Message, ex, ErrorType.Critical)
            e.IsValid = False
        End Try
    End Sub

    Private Sub ap_DespuesGuardar(sender As Object, e As ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar
    End Sub

    Private Sub ap_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        Select Case Celda.Column.FieldName.ToLower
            Case "idtalon"
                ' The cheque id comes from the row currently focused in gcTalones, and the cheque
                ' opens in its own tab.
                Dim talon As talones = gcTalones.CurrentItem
                Dim idTalon As Integer = talon.idTalon
                FuncionesDinamicas.AbrirApEnPestaña(New ucTalon(idTalon), OtrosParametros)
        End Select
    End Sub

    Private Sub ap_EstadoCambiado(EstadoAnterior As tsWPF.Comun.EstadosAplicacion, EstadoNuevo As tsWPF.Comun.EstadosAplicacion) Handles Me.EstadoCambiado
        Select Case EstadoNuevo
            Case tsWPF.Comun.EstadosAplicacion.Modificando
                Dim fc As FacturasRecibidas = DataContext
        End Select
    End Sub

    Private Sub BiBuscarProducto_Click(sender As Object, e As RoutedEventArgs) Handles biBuscarProducto.Click

    End Sub

    Private Sub ap_AntesGuardar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, OpcionGuardado As Integer) Handles Me.AntesGuardar
        Dim facturaRecibida As FacturasRecibidas = DataContext
        Dim Mensajes As New Hashtable
        ' Saving is cancelled with a keyed message when the invoice has no detail lines.
        If facturaRecibida.DetallesFacturasRecibidas.Count = 0 Then Mensajes.Add("ALMACENAR-DETALLE_OBLIGATORIO", "Es obligatorio introducir al menos un artículo")
        If Mensajes.Count > 0 Then
            MensajesError = Mensajes
            Cancelar = True
        Else

        End If
    End Sub

    Private Sub BiBuscarProveedor_Click(sender As Object, e As RoutedEventArgs) Handles biBuscarProveedor.Click

    End Sub

    Sub CalculaTotales()


    End Sub

    Private Sub gcDetalle_DespuesEliminar(gc As tsGridControl) Handles gcDetalle.DespuesEliminar
        ' Totals are recalculated after a detail line is deleted and when the IRPF percentage
        ' changes.
        CalculaTotales()
    End Sub

    Private Sub ucFacturaRecibida_CampoActualizado(sender As Object, e As DataTransferEventArgs) Handles Me.CampoActualizado
        Dim ps As PropiedadesTS = sender.parent.propiedadests
        If ps IsNot Nothing Then
            Dim factura As FacturasRecibidas = DataContext
            Select Case ps.NombreCampo.ToLower
                Case "porcentajeirpf"
                    CalculaTotales()
            End Select
        End If
    End Sub

    Private Sub BeCodigoPostal_DefaultButtonClick(sender As Object, e As RoutedEventArgs)
        Dim factura As FacturasRecibidas = DataContext
        ' After the postal code dialog is confirmed, the municipality is fetched by code; First
        ' throws if it is absent. Its name and province name overwrite the address fields.
        Dim f As New dxwCodigosPostales(bd, "")
        If f.ShowDialog Then
            Dim codigoMunicipio = f.CodigoMunicipio
            Dim municipio As Municipios = bd.Municipios.First(Function(x) x.CodigoMunicipio = codigoMunicipio)
            factura.CodigoMunicipio = f.CodigoMunicipio
            factura.CodigoPostal = f.CodigoPostal
            factura.Poblacion = municipio.Nombre
            factura.Provincia = municipio.Provincias.Nombre
        End If
    End Sub

    Private Sub HlAsiento_Click(sender As Object, e As RoutedEventArgs)
        Dim factura As FacturasRecibidas = DataContext
        ' The journal entry id is converted to Integer before opening the diary tab for it.
        Dim idAsiento As Integer = factura.idAsiento
        FuncionesDinamicas.AbrirApEnPestaña(New ucDiario(idAsiento), OtrosParametros)
    End Sub

    Private Sub ucFacturaRecibida_EjecutarAccion(sender As Object, e As ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion

        Try
            Select Case idAccion
                Case 1 'ver factura original
                    Dim factura As FacturasRecibidas = DataContext
                    ' Shows a notice instead of downloading when there is no journal entry or its
                    ' file name comes out empty.
                    If factura.asientos Is Nothing OrElse factura.asientos.NombreFichero.NothingAVacio = "" Then
                        DXMessageBox.Show("Factura sin documento adjunto.", "Atención")
                    Else
                        If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen, Nothing, SplashScreenClosingMode.Default)

                        DXSplashScreen.SetState("Descargando Factura " & factura.Codigo & " ...")

                        Dim anyo As String = factura.asientos.Fecha.Year.ToString()
                        ' Remote name is year folder plus entry id plus the stored file's
                        ' extension: entry 15 with file fra.pdf maps to
                        ' CONTABILIDAD/ASIENTOS/<year>/15.pdf.
                        Dim ficheroFtpOriginal As String = "CONTABILIDAD/ASIENTOS/" & anyo & "/" & factura.asientos.idAsiento.ToString & Path.GetExtension(factura.asientos.NombreFichero)

                        Dim servidorFtp As ServidorFTP = bdCOASVD.Utilidades.ConfiguraFTP(bd)

                        If Not Directory.Exists(Comun.RutaTemporal) Then tsl5.Utilidades.CreaEstructuraDirectorio(Comun.RutaTemporal)

                        ' Local copy keeps the stored file name in the temporary folder, so
                        ' repeated downloads overwrite it.
                        Dim ficheroLocal As String = Comun.RutaTemporal & Path.GetFileName(factura.asientos.NombreFichero)
                        ' Downloads with no post-transfer verification.
                        tsFluentFTP.ftp.DescargaFichero(ficheroLocal, ficheroFtpOriginal, servidorFtp, Nothing, FluentFTP.FtpVerify.None)

                        ' Opens the file with the application the operating system associates with
                        ' its extension.
                        Process.Start(ficheroLocal)

                        DXSplashScreen.Close()
                    End If
                Case 2 'ver factura firmada
                    Dim factura As FacturasRecibidas = DataContext
                    If factura.asientos Is Nothing OrElse factura.asientos.NombreFichero.NothingAVacio = "" Then
                        DXMessageBox.Show("Factura sin documento adjunto.", "Atención")
                    Else
                        ' The signed copy is fetched only once a digital signature date is
                        ' recorded.
                        If factura.FechaFirmaDigital.HasValue Then
                            If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen, Nothing, SplashScreenClosingMode.Default)

                            DXSplashScreen.SetState("Descargando Factura " & factura.Codigo & " ...")

                            Dim anyo As String = factura.asientos.Fecha.Year.ToString()
                            ' Signed copy sits beside the original with _FIRMADA before the
                            ' extension, such as 15_FIRMADA.pdf.
                            Dim ficheroFtpFirmada As String = "CONTABILIDAD/ASIENTOS/" & anyo & "/" & factura.asientos.idAsiento.ToString & "_FIRMADA" & Path.GetExtension(factura.asientos.NombreFichero)

                            Dim servidorFtp As ServidorFTP = bdCOASVD.Utilidades.ConfiguraFTP(bd)

                            If Not Directory.Exists(Comun.RutaTemporal) Then tsl5.Utilidades.CreaEstructuraDirectorio(Comun.RutaTemporal)

                            ' Same local name as the original download, so opening one copy
                            ' replaces the other on disk.
                            Dim ficheroLocal As String = Comun.RutaTemporal & Path.GetFileName(factura.asientos.NombreFichero)
                            tsFluentFTP.ftp.DescargaFichero(ficheroLocal, ficheroFtpFirmada, servidorFtp, Nothing, FluentFTP.FtpVerify.None)

                            Process.Start(ficheroLocal)

                            DXSplashScreen.Close()
                        Else
                            DXMessageBox.Show("Factura aún sin firma digital.", "Atención")

                        End If
                    End If

            End Select
        Catch ex As Exception
            ' Any failure is logged, the splash closed if still showing, and the message
            ' displayed; without this, a failed download would leave the splash open, since Close
            ' is reached only on success.
            Comun.ErrorNoControladoAp(Me, ex)
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        End Try

    End Sub

End Class
