' Edits one issued invoice (facturasemitidas) inside the tsWPF record framework. ObtieneBD creates
' the context held in bd, and the other members query through it. EstableceDCPrincipal either
' loads the invoice or creates a new one in ra, then binds it as DataContext.
' EstableceDataContextSecundarios fills the combos and reads ra's detail lines, so it needs ra to
' be set first. Detail-grid edits recalculate the totals, and customer lookups copy address data
' into ra. AntesGuardar validates, numbers new invoices and may add a Verifactu correction record;
' DespuesGuardar then logs the update and refreshes when AntesGuardar asked for it.
Imports PKICOAS
Imports tsl5
Imports tsl5.Extensiones
Imports System.Data.EntityClient
Imports bdCOASVD
Imports System.Linq
Imports DevExpress.Data.Filtering
Imports InformesSOLDEREL
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Core
Imports System.Windows
Imports tsWPF

Public Class ucFacturaEmitida
    Inherits tsWPF.tsUserControl

    ''' <summary>
    ''' Context returned by ObtieneBD; ra and every lookup list come from it, so pending edits to ra
    ''' are saved by any SaveChanges on this context.
    ''' </summary>
    Dim bd As COASVDEntities
    ''' <summary>
    ''' Nothing means the control opens on a new invoice; the constructor sets it, and
    ''' EstableceDCPrincipal clears it when a new invoice is forced.
    ''' </summary>
    Friend _idFactura As Integer?
    Dim lConceptos As List(Of conceptosfacturas)
    ''' <summary>
    ''' Customer list loaded on the first click of the customer search button and reused afterwards.
    ''' </summary>
    Dim lClientes As List(Of Clientes)
    ''' <summary>
    ''' Invoice being edited; after EstableceDCPrincipal it is the same object as DataContext.
    ''' </summary>
    Dim ra As facturasemitidas
    ''' <summary>
    ''' Set by AntesGuardar only when it creates a Verifactu correction record; DespuesGuardar reads
    ''' it to decide whether to reload the control.
    ''' </summary>
    Dim Refrescar As Boolean
    ''' <summary>
    ''' Customer picked in dxwClientes; ActualizaDatosCliente uses it once and then clears it, so
    ''' later NIF changes fall back to a search by NIF.
    ''' </summary>
    Dim idClienteTmp As Integer?
    Dim idTipoClienteTmp As Clientes.TipoClienteENUM?

#Region " TSPADRECAMPOS - PROPIEDADES Y FUNCIONES"
    Public Overrides Sub Cargado()

        Me.Tipo_ucControlBusqueda = GetType(ucFacturasEmitidas)

    End Sub

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

        Try

            ' Kept in lConceptos as well as bound, because biBuscarConcepto_Click hands the same
            ' list to its search dialog and resolves the picked id against it.
            Me.lConceptos = bd.conceptosfacturas.OrderBy(Function(x) x.Descripcion).ToList
            Me.cbConcepto.ItemsSource = lConceptos

            Me.cbFormaPago.ItemsSource = DescripcionValor.EnumADescripcionValor(GetType(FacturasRecibidas.FormaPagoEnum), Nothing)

            ' VAT choices come from the "PIVA" enumeration group as decimals; the loop then adds
            ' any rate already used by a detail line, so a rate that is no longer in the catalogue
            ' still shows for existing lines.
            Dim lIVA = (From X In bd.Enumeraciones Where X.GruposEnumeraciones.Grupo = "PIVA" Select X.ValorNumerico1.Value).ToList.ConvertAll(Function(v) CDec(v))
            For Each detalle In ra.detallesfacturasemitidas
                If Not lIVA.Contains(detalle.PorcentajeIVA) Then
                    lIVA.Add(detalle.PorcentajeIVA)
                End If
            Next
            Me.cbIVA.ItemsSource = lIVA

            Dim lTipoDomicilio = From t In bd.Enumeraciones Where t.GruposEnumeraciones.Grupo = "TD"
            Me.cbTipoDomicilio.ItemsSource = lTipoDomicilio

            ' Entry 0 is not a stored template: ap_ImprimirPlantilla treats id 0 as "print the
            ' invoice with its series template". Only stored templates whose Codigo contains "QR"
            ' follow it, and entry 0 is preselected.
            Dim lPlantillas As New List(Of Plantilla)
            lPlantillas.Add(New Plantilla With {.idPlantilla = 0, .Descripcion = "IMPRIMIR FACTURA"})
            Dim plantillas = bd.plantillas.Where(Function(x) x.Codigo.Contains("QR")).ToList
            For Each p In plantillas
                lPlantillas.Add(New Plantilla With {.idPlantilla = p.idPlantilla, .Descripcion = p.Descripcion})
            Next
            Me.ContenedorAplicacion.cbPlantillaAImprimir.ItemsSource = lPlantillas
            Me.ContenedorAplicacion.bePlantilla.EditValue = lPlantillas.First.idPlantilla

        Catch ex As Exception

            ' Wraps the error with the same message and keeps the original as InnerException.
            Throw New Exception(ex.Message, ex)

        End Try

    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion

        Dim lcaja = bd.cajas.ToList

        ' A forced new invoice discards any loaded id, so later refreshes also stay on a new
        ' record.
        If FuerzaNuevo OrElse Not _idFactura.HasValue Then

            ra = New facturasemitidas
            ra.FechaFactura = Today
            ra.Observaciones = ""
            ra.Nacion = ""
            ra.CodigoMinuta = ""
            _idFactura = Nothing
            ra.FechaEmision = Now
            ' New invoices may only use series with ExportarAHP set, ordered by code; AntesGuardar
            ' checks the same flag again.
            Me.cbSerie.ItemsSource = bd.seriesfacturas.Where(Function(x) x.ExportarAHP).OrderBy(Function(x) x.Codigo).ToList
            EstableceDCPrincipal = tsWPF.Comun.EstadosAplicacion.Nuevo

        Else

            ' First throws if the id no longer exists.
            Me.ra = bd.facturasemitidas.First(Function(x) x.idFactura = Me._idFactura)
            ' An existing invoice only gets its own series in the list, so its series cannot be
            ' changed here.
            Me.cbSerie.ItemsSource = bd.seriesfacturas.Where(Function(x) x.idSerie = Me.ra.idSerieFactura).ToList
            EstableceDCPrincipal = tsWPF.Comun.EstadosAplicacion.Visualizacion

        End If

        Me.gcDetalle.ItemsSource = ra.detallesfacturasemitidas
        ' Enlazamos los movimientos de caja
        Me.gcMovimientos.ItemsSource = (From X In (From d In ra.detallesmovimientoscaja Select d.movimientoscaja).ToList Group X By X.idMovimiento Into Group Select Group.First).ToList

        ' Both grids get a materialised snapshot of the navigation collections; the NumeroFactura
        ' link in ap_Enlazar opens the rows of the second grid.
        Me.gcVerifactu.ItemsSource = ra.registrosverifactu.ToList
        Me.gcFrasRectificadas.ItemsSource = ra.facturasemitidas1.ToList

        ' CalculaTotales, CampoActualizado and idRegistroAplicacionActual read the invoice back
        ' from DataContext, so they depend on this assignment.
        Me.DataContext = ra

        ' The action list is built only once per container; ids 1 and 2 match the cases handled in
        ' ucFacturaEmitida_EjecutarAccion.
        If Me.ContenedorAplicacion.cbAcciones.ItemsSource Is Nothing Then
            Dim lAcciones As New List(Of Accion)
            lAcciones.Add(New Accion With {.idAccion = 1, .Descripcion = "GENERAR FACTURA NEGATIVA"})
            lAcciones.Add(New Accion With {.idAccion = 2, .Descripcion = "GENERAR REGISTRO DE CORRECCIÓN VERIFACTU"})
            Me.ContenedorAplicacion.cbAcciones.ItemsSource = lAcciones
            Me.ContenedorAplicacion.beAcciones.EditValue = lAcciones.First.idAccion
        End If

    End Function

    Public Overrides Function ObtieneBD() As Object

        ' Each call creates a new, independent context and replaces the field.
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd

    End Function

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "facturasemitidas"
        End Get
    End Property

    ''' <summary>
    ''' Record key for the framework: "Factura Emitida.Nuevo" while new, otherwise "Factura
    ''' Emitida." followed by the database id.
    ''' </summary>
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Me.Estado = tsWPF.Comun.EstadosAplicacion.Nuevo Then
                Return "Factura Emitida.Nuevo"
            Else
                Dim fRA = DirectCast(Me.DataContext, facturasemitidas)
                Return "Factura Emitida." & fRA.idFactura.ToString
            End If
        End Get
    End Property

    Public Sub New(Optional idFactura As Integer? = Nothing)
        InitializeComponent()
        _idFactura = idFactura
    End Sub

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Factura Emitida"
        End Get
    End Property

    Public Overrides Sub EstableceTitulo()

        If Me.Estado = tsWPF.Comun.EstadosAplicacion.Visualizacion Then
            Me.docpanel.Caption = "Factura Emitida " & Me.ra.NumeroFactura
            Me.docpanel.Tag = "Factura Emitida." & Me.ra.NumeroFactura
        Else
            Me.docpanel.Caption = "Factura Emitida Nueva"
            Me.docpanel.Tag = "FacturaEmitida.Nuevo"
        End If

    End Sub

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos

        ' Permissions come from the "AP.CONTAPAR" entry for the current user; Eliminar is then
        ' forced to False whatever is stored, so invoices cannot be deleted from this screen.
        Dim p = bdCOASVD.permisos.ObtienePermisos(Me.bd, "AP.CONTAPAR", bdCOASVD.Utilidades.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\Contabilidad\ucFacturaEmitida.xaml.vb")
        p.Eliminar = False

        Return p

    End Function

#End Region

#Region " TSPADRECAMPOS - EVENTOS DEL FORMULARIO"

    ''' <summary>
    ''' Field-level validation: the field name comes from the PropiedadesTS attached to the editor's
    ''' parent. Any exception inside the Try becomes a critical validation error on that field.
    ''' </summary>
    Private Sub ap_ValidarControl(sender As Object, e As DevExpress.Xpf.Editors.ValidationEventArgs, ByRef ev As ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles Me.ValidarControl

        Dim p = DirectCast(sender.parent.propiedadests, PropiedadesTS)
        Try

            If Not p Is Nothing Then

                ' Removes the error left by an earlier failed validation of this field; the catch
                ' block adds it again under the same "validando-<campo>" key.
                Me.ErroresValidacion.EliminaError("validando-" & p.NombreCampo)

                Select Case p.NombreCampo.ToLower
                    Case "nif"
                        ' Obtenemos el dni correcto
                        If Not e.Value Is Nothing Then
                            ' CalculoLetraCif returns the identifier with its computed letter.
                            ' When that differs from the typed value in upper case, it is written
                            ' to ra and passed back via ValorOriginalCambiado so the editor shows
                            ' it.
                            Dim dni = tsl5.Utilidades.CalculoLetraCif(e.Value)
                            If dni <> e.Value.ToString.ToUpper Then
                                ra.NIF = dni
                                ValorOriginalCambiado = dni
                            End If
                            ' Runs on every non-null NIF validation;
                            ' ucFacturaEmitida_CampoActualizado also calls it when the NIF binding
                            ' updates.
                            ActualizaDatosCliente()

                        End If

                    Case "codigopostal"

                        ' Skips empty values and values equal to the stored one, so an unchanged
                        ' postal code does not open lookup dialogs again.
                        If Not e.Value Is Nothing AndAlso e.Value.ToString <> "" AndAlso e.Value.ToString <> ra.CodigoPostal Then

                            Dim CodigoPostal = e.Value.ToString

                            ' Example: "2800" fails the length check. "28001" passes and gives
                            ' province prefix "28", which must exist in Provincias.
                            If CodigoPostal.Length <> 5 Then
                                Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO", Nothing)
                            End If

                            Dim CodigoProvincia = CodigoPostal.Substring(0, 2)

                            If bd.Provincias.Any(Function(x) x.CodigoProvincia = CodigoProvincia) = False Then
                                Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO", Nothing)
                            End If

                            ' The number of rows with this postal code decides the path: none
                            ' offers to add it, exactly one is used directly, and several make the
                            ' user pick the municipality.
                            Select Case bd.CodigosPostales.Count(Function(x) x.CodigoPostal = CodigoPostal)
                                Case 0
                                    ' El código postal no existe, preguntamos si desea agregarlo
                                    Dim dxwAgregar As New dxwAgregarNuevoCodigoPostal(CodigoPostal)
                                    ' After the add dialog confirms, the code is queried again;
                                    ' First throws if no row exists by then.
                                    If dxwAgregar.ShowDialog = True Then

                                        Dim CodigoPostalEscogido = bd.CodigosPostales.First(Function(x) x.CodigoPostal = CodigoPostal)
                                        ra.Poblacion = CodigoPostalEscogido.Municipios.Nombre
                                        ra.Provincia = CodigoPostalEscogido.Municipios.Provincias.Nombre

                                    Else

                                        ' El código postal no existe, se cancela
                                        Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_CONTRARIO_INCORRECTO", Nothing)

                                    End If

                                Case 1
                                    Dim CodigoPostalEscogido = bd.CodigosPostales.First(Function(x) x.CodigoPostal = CodigoPostal)
                                    ra.Poblacion = CodigoPostalEscogido.Municipios.Nombre
                                    ra.Provincia = CodigoPostalEscogido.Municipios.Provincias.Nombre

                                Case Else
                                    Dim x As New dxwCodigosPostales(Me.bd, CodigoPostal)
                                    If x.ShowDialog Then
                                        Dim Municipio = bd.Municipios.First(Function(y) y.CodigoMunicipio = x.CodigoMunicipio)
                                        ra.Poblacion = Municipio.Nombre
                                        ra.Provincia = Municipio.Provincias.Nombre
                                    Else
                                        ' El código postal no existe, se cancela
                                        Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO", Nothing)
                                    End If

                            End Select

                        End If


                End Select

            End If


        Catch ex As Exception
            Dim t = "validando-"
            If Not p Is Nothing Then
                t &= p.NombreCampo
            End If
            ' Reports the error under the field's key and marks the editor value invalid, so the
            ' edit is rejected.
            ev = New ErrorValidacion(t, sender, ex.Message, ex, DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical)
            e.IsValid = False
        End Try

    End Sub

    Private Sub ap_DespuesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar

        ' Runs after every save, new or existing, and records a "FACTUEMI" update with type
        ' Modificado for this id and number.
        bdCOASVD.actualizacioneshp.GeneraActualizacionHP(Me.bd, "FACTUEMI", ra.idFactura, ra.NumeroFactura, False, bdCOASVD.actualizacioneshp.TipoActualizacionEnum.Modificado)
        If Me.Refrescar Then RefrescaUC(False, False)

    End Sub

    ''' <summary>
    ''' Handles grid link cells by column field name; each case reads the current row of a specific
    ''' grid.
    ''' </summary>
    Private Sub ap_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles Me.Enlazar

        Select Case Celda.Column.FieldName.ToLower
            Case "codigo"
                Dim m = CType(gcMovimientos.CurrentItem, movimientoscaja)
                Dim idMovimiento = m.idMovimiento
                FuncionesDinamicas.AbrirApEnPestaña(New ucMovimientoCaja(idMovimiento), OtrosParametros)
            ' The stored request bytes are written to the chosen file, named with a yyyyMMddHHmmss
            ' timestamp of the request, and opened with the program associated with .xml. This
            ' runs only when the record has idRespuestaVerifactu.
            Case "verpeticion"
                Dim registro = CType(Me.gcVerifactu.CurrentItem, registrosverifactu)
                If registro.idRespuestaVerifactu.HasValue Then
                    Dim dia As New Microsoft.Win32.SaveFileDialog
                    dia.FileName = "Petición Verifactu " & registro.peticionesverifactu.FechaHoraPeticion.ToString("yyyyMMddHHmmss") & ".xml"
                    dia.Filter = "Fichero XML|*.xml"
                    dia.DefaultExt = ".xml"
                    If dia.ShowDialog Then
                        IO.File.WriteAllBytes(dia.FileName, registro.peticionesverifactu.Peticion)
                        Process.Start(dia.FileName)
                    End If
                Else
                    DXMessageBox.Show("No existe petición para este registro.", "Atención", MessageBoxButton.OK, MessageBoxImage.Warning)
                End If
            ' Also requires a stored response, because FechaHoraRespuesta.Value and Respuesta are
            ' read unconditionally inside.
            Case "verrespuesta"
                Dim registro = CType(Me.gcVerifactu.CurrentItem, registrosverifactu)
                If registro.idRespuestaVerifactu.HasValue AndAlso Not registro.peticionesverifactu.Respuesta Is Nothing Then
                    Dim dia As New Microsoft.Win32.SaveFileDialog
                    dia.FileName = "Respuesta Verifactu " & registro.peticionesverifactu.FechaHoraRespuesta.Value.ToString("yyyyMMddHHmmss") & ".xml"
                    dia.Filter = "Fichero XML|*.xml"
                    dia.DefaultExt = ".xml"
                    If dia.ShowDialog Then
                        IO.File.WriteAllBytes(dia.FileName, registro.peticionesverifactu.Respuesta)
                        Process.Start(dia.FileName)
                    End If
                Else
                    DXMessageBox.Show("No existe respuesta para este registro.", "Atención", MessageBoxButton.OK, MessageBoxImage.Warning)
                End If
            Case "numerofactura"
                Dim factura = CType(Me.gcFrasRectificadas.CurrentItem, facturasemitidas)
                FuncionesDinamicas.AbrirApEnPestaña(New ucFacturaEmitida(factura.idFactura), OtrosParametros)
        End Select

    End Sub

    Private Sub ap_EstadoCambiado(EstadoAnterior As tsWPF.Comun.EstadosAplicacion, EstadoNuevo As tsWPF.Comun.EstadosAplicacion) Handles Me.EstadoCambiado

        Select Case EstadoNuevo
            ' The Verifactu check runs only on entering Visualizacion. It looks for a record of
            ' this invoice with Estado 1, Operacion 0 and no correction link.
            Case tsWPF.Comun.EstadosAplicacion.Visualizacion
                ' Si hay registro pendiente, bloqueamos la edición
                If bd.registrosverifactu.Any(Function(x) x.idFactura = Me.ra.idFactura AndAlso x.Estado = 1 AndAlso x.Operacion = 0 AndAlso x.idRegistroCorreccion Is Nothing) Then
                    EstableceSoloLectura(False)
                End If
        End Select

    End Sub

    Private Sub ap_AntesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, OpcionGuardado As Integer) Handles Me.AntesGuardar

        ' Cleared on every save attempt so a refresh requested by an earlier save is not repeated.
        Refrescar = False

        Dim lErrores As New Hashtable

        ' FirstOrDefault returns Nothing for an unknown series, and m.ExportarAHP is then read
        ' directly, so an invoice without a valid series fails here.
        Dim m = bd.seriesfacturas.FirstOrDefault(Function(x) x.idSerie = ra.idSerieFactura)
        If m.ExportarAHP = False Then
            lErrores.Add("ALMACENAR-CONTROLADA_EN_HP", "No se puede crear/modificar factura controlada desde el HP")
        End If

        If Me.ra.detallesfacturasemitidas.Count = 0 Then
            lErrores.Add("ALMACENAR-DETALLE_OBLIGATORIO", "Es obligatorio introducir al menos un artículo")
        End If

        Dim FacturaMayorTmp As Boolean
        ' Only new invoices: a save is rejected if any invoice of the same series has a later
        ' FechaFactura, so dates stay in order within a series. The comparison is strict, so the
        ' same date is accepted.
        If Estado = tsWPF.Comun.EstadosAplicacion.Nuevo Then
            FacturaMayorTmp = bd.facturasemitidas.Any(Function(x) x.idSerieFactura = ra.idSerieFactura AndAlso x.FechaFactura > ra.FechaFactura)
        Else
            FacturaMayorTmp = False
        End If

        If FacturaMayorTmp Then
            lErrores.Add("ALMACENAR-FECHA_FACTURA_ERRONEA", "Existen facturas con fecha posterior a la escogida")
        End If

        ' The NIF is checked only for invoices with no country or with Spain; other countries skip
        ' the check.
        If ra.idPais Is Nothing OrElse ra.idPais.Value = bdCOASVD.Enumeraciones.idPaisEspaña Then
            Dim vdi As New ValidarDocumentoIdentidad(ra.NIF)
            If Not vdi.EsCorrecto Then
                lErrores.Add("ALMACENAR-DNI_CIF_INCORRECTO", "El DNI/CIF es incorrecto. Si es extranjero, especifique su país")
            End If
        End If

        ' For existing invoices, the stored values are read through a new context. Querying bd
        ' would return the tracked ra itself, edits included, so nothing could be compared.
        If Estado = tsWPF.Comun.EstadosAplicacion.Visualizacion Then

            ' Comprobamos si la factura tiene registros VERIFACTU no anulados
            Dim FacturaTmp = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
            Dim facturaTmp2 = FacturaTmp.facturasemitidas.First(Function(x) x.idFactura = ra.idFactura)
            ' A record exists and its Estado is not 3, so any change in the bases, VAT amounts,
            ' NIF, business name, date or number is rejected.
            If Not facturaTmp2.UltimoRegistroVerifactu Is Nothing AndAlso facturaTmp2.UltimoRegistroVerifactu.Estado <> 3 Then
                ' Comprobamos si alguno de los datos que envía VeriFactu han sido modificados
                ' Si algún dato es distinto, generamos el mensaje de error
                If Not (facturaTmp2.BaseImponible1 = ra.BaseImponible1 AndAlso facturaTmp2.BaseImponible2 = ra.BaseImponible2 AndAlso facturaTmp2.BaseImponible3 = ra.BaseImponible3 AndAlso facturaTmp2.ImporteIVA1 = ra.ImporteIVA1 AndAlso facturaTmp2.ImporteIVA2 = ra.ImporteIVA2 AndAlso facturaTmp2.ImporteIVA3 = ra.ImporteIVA3 AndAlso facturaTmp2.NIF = ra.NIF AndAlso facturaTmp2.RazonSocial = ra.RazonSocial AndAlso facturaTmp2.FechaFactura = ra.FechaFactura AndAlso facturaTmp2.NumeroFactura = ra.NumeroFactura) Then
                    lErrores.Add("ALMACENAR-FACTURA_VERIFACTU", "No se puede modificar una factura que ya ha sido registrada para Verifactu")
                End If
            End If

            ' Offered only when validation passed and the stored record has Estado 3 or 2.
            ' Example: Estado 3 gives a new record with Operacion 2, and Estado 2 gives Operacion
            ' 1.
            If lErrores.Count = 0 AndAlso Not Me.ra.UltimoRegistroVerifactu Is Nothing AndAlso (facturaTmp2.UltimoRegistroVerifactu.Estado = 3 OrElse facturaTmp2.UltimoRegistroVerifactu.Estado = 2) Then
                ' Ha modificado algún dato y tiene un registro correcto o erróneo
                If DXMessageBox.Show("Desea generar un nuevo envío a Verifactu con los cambios realizados?", "Atención", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                    Dim hoy = Today
                    ' The block is the "VF.SI-" enumeration with the latest Fecha1 not after
                    ' today; its ValorNumerico3 becomes idBloque, and .Value throws if none
                    ' qualifies.
                    Dim bloqueFactura = bd.Enumeraciones.Where(Function(x) x.Codigo.StartsWith("VF.SI-") AndAlso x.Fecha1.HasValue AndAlso x.Fecha1.Value <= hoy).OrderByDescending(Function(x) x.Fecha1).FirstOrDefault
                    ' Generamos el registro de corrección
                    Dim ahora = tsl5.bbdd.AhoraSqlServer(bd)
                    Dim f = ra.UltimoRegistroVerifactu
                    Dim rv As New registrosverifactu With {.idFactura = ra.idFactura, .FechaGeneracion = Now, .Operacion = If(ra.UltimoRegistroVerifactu.Estado = 3, 2, 1), .Estado = 0, .idBloque = CInt(bloqueFactura.ValorNumerico3.Value)}
                    bd.registrosverifactu.AddObject(rv)
                    ' The first save assigns rv.idRegistro so the previous record can point at it.
                    ' Both saves run on bd, which also tracks ra, so the invoice edits are written
                    ' at this point too.
                    bd.SaveChanges()
                    f.idRegistroCorreccion = rv.idRegistro
                    bd.SaveChanges()
                    ' Makes ap_DespuesGuardar reload the control after the save completes.
                    Refrescar = True
                End If
            End If

        End If

        ' Errors cancel the save and are passed back to the framework, keyed by their codes.
        If lErrores.Count > 0 Then
            MensajesError = lErrores
            Cancelar = True
        Else

            If Estado = tsWPF.Comun.EstadosAplicacion.Nuevo Then

                ' The number is requested only for new invoices that passed every check, using the
                ' series code and invoice date.
                ra.NumeroFactura = bdCOASVD.seriesfacturas.ObtieneNumeroFactura(m.Codigo, ra.FechaFactura.Value)

            End If

        End If

    End Sub

    ''' <summary>
    ''' Groups detail lines by VAT rate into at most three slots, in order of first appearance.
    ''' Example: lines of 100 at 21 and 50 at 10 give base1 100, VAT1 21.00, base2 50, VAT2 5.00,
    ''' and slot 3 zero. A fourth distinct rate throws.
    ''' </summary>
    Public Sub CalculaTotales()

        Dim ra = DirectCast(Me.DataContext, facturasemitidas)
        Dim lPIVA(2) As Double?
        For Each d In ra.detallesfacturasemitidas
            Dim i = 0
            ' i reaches 3 only when all three slots hold rates different from this line's rate.
            Do While i <= 3
                If i = 3 Then
                    Throw New Exception("Demasiados tipos de iva en la misma factura.")
                Else
                    If lPIVA(i) Is Nothing OrElse lPIVA(i) = d.PorcentajeIVA Then
                        lPIVA(i) = d.PorcentajeIVA
                        Exit Do
                    End If
                End If
                i += 1
            Loop
        Next

        ra.PorcentajeIVA1 = lPIVA(0)
        ra.PorcentajeIVA2 = If(lPIVA(1), 0)
        ra.PorcentajeIVA3 = If(lPIVA(2), 0)

        ra.BaseImponible1 = ra.detallesfacturasemitidas.Where(Function(x) x.PorcentajeIVA = lPIVA(0)).Sum(Function(x) x.Importe)
        ra.BaseImponible2 = If(lPIVA(1) Is Nothing, 0, Math.Round(ra.detallesfacturasemitidas.Where(Function(x) x.PorcentajeIVA = lPIVA(1)).Sum(Function(x) x.Importe), 2))
        ra.BaseImponible3 = If(lPIVA(2) Is Nothing, 0, Math.Round(ra.detallesfacturasemitidas.Where(Function(x) x.PorcentajeIVA = lPIVA(2)).Sum(Function(x) x.Importe), 2))

        ra.ImporteIVA1 = Math.Round(ra.BaseImponible1 * lPIVA(0).Value / 100, 2)
        ra.ImporteIVA2 = If(lPIVA(1) Is Nothing, 0, Math.Round(ra.BaseImponible2 * lPIVA(1).Value / 100, 2))
        ra.ImporteIVA3 = If(lPIVA(2) Is Nothing, 0, Math.Round(ra.BaseImponible3 * lPIVA(2).Value / 100, 2))

        ra.TotalFactura = Math.Round(ra.detallesfacturasemitidas.Sum(Function(x) x.Importe), 2)

        ' The IRPF amount is BaseImponible times PorcentajeIRPF over 100, rounded to two decimals
        ' with midpoints away from zero. Example: a base of 200 at 15 gives 30.00.
        ra.CuotaIRPF = Math.Round(ra.BaseImponible * ra.PorcentajeIRPF / 100, 2, MidpointRounding.AwayFromZero)
        ' The total is recomputed from the base, the VAT total and IRPF, replacing the plain line
        ' sum assigned just above.
        ra.TotalFactura = Math.Round(ra.BaseImponible + ra.TotalIVA - ra.CuotaIRPF, 2)
        ra.RefrescaExtensiones()

    End Sub

    ''' <summary>
    ''' Deleting a detail line changes the bases, so totals are recalculated.
    ''' </summary>
    Private Sub gcDetalle_DespuesEliminar(gc As tsWPF.tsGridControl) Handles gcDetalle.DespuesEliminar

        CalculaTotales()

    End Sub

    ''' <summary>
    ''' Reacts after a binding writes a value: NIF changes refill customer data, and IRPF changes
    ''' recalculate totals.
    ''' </summary>
    Private Sub ucFacturaEmitida_CampoActualizado(sender As Object, e As System.Windows.Data.DataTransferEventArgs) Handles MyBase.CampoActualizado

        Dim p = DirectCast(sender.parent.propiedadests, PropiedadesTS)
        If Not p Is Nothing Then
            Dim s = DirectCast(DataContext, facturasemitidas)

            Select Case p.NombreCampo.ToLower
                Case "nif"

                    ActualizaDatosCliente()

                Case "porcentajeirpf"

                    CalculaTotales()

            End Select

        End If

    End Sub

    ''' <summary>
    ''' Fills customer data into ra. A customer picked in the dialog is matched by id and type in
    ''' lClientes, and idTipo is set from the "TFA.CO", "TFA.SP" or "TFA.OT" enumeration. Otherwise
    ''' the NIF is searched in Colegiados, then Sociedades, then Entidades by CIF; the first match
    ''' wins and idTipo is left as it was.
    ''' </summary>
    Private Sub ActualizaDatosCliente()

        If idClienteTmp.HasValue Then
            Dim cliente = lClientes.First(Function(x) x.id = idClienteTmp AndAlso x.Tipo = idTipoClienteTmp)
            ' Cleared right after use so the dialog choice applies to this call only.
            idClienteTmp = Nothing
            ra.RazonSocial = cliente.RazonSocial
            Select Case cliente.Tipo
                Case Clientes.TipoClienteENUM.Colegiado
                    Dim colegiado = bd.Colegiados.First(Function(x) x.idColegiado = cliente.id)
                    ra.idTipoDomicilio = colegiado.idTipoDomicilio
                    ra.Domicilio = colegiado.Domicilio
                    ra.CodigoPostal = colegiado.CodigoPostal
                    ra.Poblacion = colegiado.Poblacion
                    ra.Provincia = colegiado.Provincia
                    ra.idTipo = bd.Enumeraciones.FirstOrDefault(Function(x) x.Codigo = "TFA.CO").idEnumeracion
                Case Clientes.TipoClienteENUM.Sociedad
                    Dim sociedad = bd.Sociedades.First(Function(x) x.idSociedad = cliente.id)
                    ra.idTipoDomicilio = sociedad.idTipoDomicilio
                    ra.Domicilio = sociedad.Domicilio
                    ra.CodigoPostal = sociedad.CodigoPostal
                    ra.Poblacion = sociedad.Poblacion
                    ra.Provincia = sociedad.Provincia
                    ra.idTipo = bd.Enumeraciones.FirstOrDefault(Function(x) x.Codigo = "TFA.SP").idEnumeracion
                Case Clientes.TipoClienteENUM.Entidad
                    Dim entidad = bd.Entidades.First(Function(x) x.idEntidad = cliente.id)
                    ra.idTipoDomicilio = entidad.idTipoDomicilio
                    ra.Domicilio = entidad.Domicilio.NothingAVacio
                    ra.CodigoPostal = entidad.CodigoPostal
                    ra.Poblacion = entidad.Poblacion
                    ra.Provincia = entidad.Provincia
                    ra.idTipo = bd.Enumeraciones.FirstOrDefault(Function(x) x.Codigo = "TFA.OT").idEnumeracion
            End Select
        Else
            ' With no match in any of the three tables, the fields keep their current values.
            Dim colegiado = bd.Colegiados.FirstOrDefault(Function(x) x.NIF = ra.NIF)
            If Not colegiado Is Nothing Then
                ra.RazonSocial = colegiado.RazonSocial
                ra.idTipoDomicilio = colegiado.idTipoDomicilio
                ra.Domicilio = colegiado.Domicilio
                ra.CodigoPostal = colegiado.CodigoPostal
                ra.Poblacion = colegiado.Poblacion
                ra.Provincia = colegiado.Provincia
            Else
                Dim sociedad = bd.Sociedades.FirstOrDefault(Function(x) x.NIF = ra.NIF)
                If Not sociedad Is Nothing Then
                    ra.RazonSocial = sociedad.RazonSocial
                    ra.idTipoDomicilio = sociedad.idTipoDomicilio
                    ra.Domicilio = sociedad.Domicilio
                    ra.CodigoPostal = sociedad.CodigoPostal
                    ra.Poblacion = sociedad.Poblacion
                    ra.Provincia = sociedad.Provincia
                Else
                    Dim entidad = bd.Entidades.FirstOrDefault(Function(x) x.CIF = ra.NIF)
                    If Not entidad Is Nothing Then
                        ra.RazonSocial = entidad.RazonSocial
                        ra.idTipoDomicilio = entidad.idTipoDomicilio
                        ra.Domicilio = entidad.Domicilio.NothingAVacio
                        ra.CodigoPostal = entidad.CodigoPostal
                        ra.Poblacion = entidad.Poblacion
                        ra.Provincia = entidad.Provincia
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub BeCodigoPostal_DefaultButtonClick(sender As Object, e As System.Windows.RoutedEventArgs)

        ' Opens the postal code picker with no initial filter; on confirmation it clears any
        ' pending postal code error and copies the municipality code, postal code, town and
        ' province.
        Dim dxw As New dxwCodigosPostales(Me.bd, "")
        If dxw.ShowDialog Then
            Me.ErroresValidacion.EliminaError("validando-" & CType(sender.parent.propiedadests, PropiedadesTS).NombreCampo)

            Dim Municipio = bd.Municipios.First(Function(x) x.CodigoMunicipio = dxw.CodigoMunicipio)
            ra.CodigoMunicipio = dxw.CodigoMunicipio
            ra.CodigoPostal = dxw.CodigoPostal
            ra.Poblacion = Municipio.Nombre
            ra.Provincia = Municipio.Provincias.Nombre

        End If

    End Sub

    Private Sub BtCancelarCodigoPostal_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        ' Acts only while the save button is enabled, so a read-only record is not changed.
        If Me.ContenedorAplicacion.btGuardar.IsEnabled Then

            Try

                ra.CodigoPostal = ""

            Catch ex As Exception

                Comun.ErrorNoControladoAp(Me, ex)
                DXMessageBox.Show(ex.Message, "Error")

            End Try

        End If

    End Sub

    Private Sub ap_ImprimirPlantilla(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idPlantilla As Integer) Handles Me.ImprimirPlantilla

        Try

            ' Id 0 prints with the template coded "FACTURA" plus the series code in upper case. If
            ' that is missing, the first series in seriesfacturas1 is tried; other ids use the
            ' chosen stored template.
            Select Case idPlantilla
                Case 0
                    ' Imprimir factura
                    Dim lFacturas As New List(Of facturasemitidas)
                    lFacturas.Add(ra)
                    Dim lFacturasTmp = InformesSOLDEREL.Factura.RellenaFactura(lFacturas)
                    Dim plantilla = bd.plantillas.FirstOrDefault(Function(x) x.Codigo = "FACTURA" & Me.ra.seriesfacturas.Codigo.ToUpper)
                    If plantilla Is Nothing Then
                        ' Si no existe, buscamos la primera serie que genere la factura
                        Dim s = ra.seriesfacturas.seriesfacturas1.FirstOrDefault
                        If Not s Is Nothing Then
                            plantilla = bd.plantillas.FirstOrDefault(Function(x) x.Codigo = "FACTURA" & s.Codigo.ToUpper)
                        End If
                    End If
                    If plantilla Is Nothing Then
                        DXMessageBox.Show("No existe plantilla para imprimir esta serie de facturas")
                    Else
                        Dim p = plantilla.Ficheros.Fichero
                        ' The PDF goes to the temporary folder under a name that does not exist
                        ' yet, based on the invoice number with slashes replaced: "A/12" becomes
                        ' "A-12".
                        Dim ficheropdfNoExistente = tsl5.Utilidades.ObtieneFicheroNoExistente(Comun.RutaTemporal, ra.NumeroFactura.Replace("/", "-").Replace("\", "-"), "pdf")
                        InformesSOLDEREL.Informes.GeneraPDF(p, lFacturasTmp, ficheropdfNoExistente)
                        Process.Start(ficheropdfNoExistente)
                    End If

                Case Else

                    Dim lFacturas As New List(Of facturasemitidas)
                    lFacturas.Add(ra)
                    Dim lFacturasTmp = InformesSOLDEREL.Factura.RellenaFactura(lFacturas)
                    Dim plantilla = bd.plantillas.First(Function(x) x.idPlantilla = idPlantilla).Ficheros.Fichero
                    Dim ficheropdfNoExistente = tsl5.Utilidades.ObtieneFicheroNoExistente(Comun.RutaTemporal, ra.NumeroFactura.Replace("/", "-").Replace("\", "-"), "pdf")
                    InformesSOLDEREL.Informes.GeneraPDF(plantilla, lFacturasTmp, ficheropdfNoExistente)
                    Process.Start(ficheropdfNoExistente)

            End Select

        Catch ex As Exception

            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")

        End Try

    End Sub

    Private Sub HlDocumentoPago_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        ' Opens the linked document; when its work has idTipoActuacion 3, the document tab opens
        ' without the work id.
        If Not Me.ra.idDocumento Is Nothing Then
            Dim doc = bd.Documentos.First(Function(x) x.idDocumento = Me.ra.idDocumento.Value)
            If doc.Trabajos.idTipoActuacion = 3 Then
                FuncionesDinamicas.AbrirApEnPestaña(New ucDocumento(Nothing, doc.idDocumento), OtrosParametros)
            Else
                FuncionesDinamicas.AbrirApEnPestaña(New ucDocumento(doc.idTrabajo, doc.idDocumento), OtrosParametros)
            End If
        End If

    End Sub

    Private Sub HlAsiento_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        ' Requires idAsiento; .Value throws when the invoice has no entry.
        Dim idAsiento = Me.ra.idAsiento.Value
        FuncionesDinamicas.AbrirApEnPestaña(New ucDiario(idAsiento), OtrosParametros)

    End Sub

    Private Sub biBuscarConcepto_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        If Me.tvDetalle.ActiveEditor Is Nothing Then
            Me.Dispatcher.BeginInvoke(New Action(Sub() Me.tvDetalle.ShowEditor(False)), System.Windows.Threading.DispatcherPriority.Render)
        End If
        Dim x As New dxwConceptosFacturas(Me.lConceptos)
        If x.ShowDialog Then
            Dim d = CType(Me.gcDetalle.CurrentItem, detallesfacturasemitidas)
            Dim lConcepto = Me.lConceptos.First(Function(z) z.idConcepto = x.idConcepto)
            If Not Me.tvDetalle.ActiveEditor Is Nothing Then
                Me.tvDetalle.ActiveEditor.EditValue = lConcepto.idConcepto
            End If
            ' Commits the editor value and closes the editor, then redraws the row so the concept
            ' shows.
            Me.tvDetalle.PostEditor()
            Me.tvDetalle.CloseEditor()
            Me.gcDetalle.RefreshRow(Me.tvDetalle.FocusedRowHandle)
        End If

    End Sub

    Private Sub btCIF_DefaultButtonClick(sender As Object, e As System.Windows.RoutedEventArgs)

        Try
            ' The customer list is loaded once behind a splash screen; the catch block closes the
            ' splash if loading fails.
            If Me.lClientes Is Nothing Then
                DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation.CenterScreen, Nothing, SplashScreenClosingMode.Default)
                DXSplashScreen.SetState("Cargando Lista Clientes ...")
                Me.lClientes = Clientes.ObtieneClientes(Me.bd)
                DXSplashScreen.Close()
            End If
            Dim x As New dxwClientes(Me.lClientes)
            If x.ShowDialog Then
                ' The id and type are stored before ActualizaDatosCliente, which uses them for the
                ' id-based lookup.
                idClienteTmp = x.idCliente
                ra.NIF = x.CIF
                idTipoClienteTmp = x.Tipo
                ActualizaDatosCliente()
            End If
        Catch ex As Exception

            Comun.ErrorNoControladoAp(Me, ex)
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()

        End Try

    End Sub

    Private Sub ucFacturaEmitida_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion

        Try


            Select Case idAccion
                Case 1
                    ' A negative invoice is allowed only if this invoice was not already
                    ' rectified, its series names a rectifying series, and it is in Visualizacion.
                    If Me.ra.idFacturaRectificativa Is Nothing Then
                        If Not Me.ra.seriesfacturas.idSerieRectificativa Is Nothing Then
                            Select Case Me.Estado
                                Case tsWPF.Comun.EstadosAplicacion.Visualizacion
                                    If DXMessageBox.Show("¿Está seguro de querer devolver la factura Nº: " & ra.NumeroFactura.ToString & "?", "Atención", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question) = MessageBoxResult.Yes Then
                                        ' The local bd shadows the field, so the copy is built in
                                        ' a separate context; Me.bd below refers to the form's
                                        ' context.
                                        Dim bd As COASVDEntities = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
                                        Dim f = bd.facturasemitidas.First(Function(x) x.idFactura = ra.idFactura)
                                        ' Generamos una nueva factura
                                        f.detallesfacturasemitidas.Load()
                                        ' Marking the loaded invoice and each line as Added makes
                                        ' SaveChanges insert them as new rows. The quantities and
                                        ' amounts are negated, and payment and accounting links
                                        ' are cleared.
                                        bd.ObjectStateManager.ChangeObjectState(f, EntityState.Added)
                                        For Each linea In f.detallesfacturasemitidas
                                            bd.ObjectStateManager.ChangeObjectState(linea, EntityState.Added)
                                            linea.Cantidad = linea.Cantidad * -1
                                        Next
                                        f.BaseImponible1 = f.BaseImponible1 * -1
                                        f.BaseImponible2 = f.BaseImponible2 * -1
                                        f.BaseImponible3 = f.BaseImponible3 * -1
                                        f.ImporteIVA1 = f.ImporteIVA1 * -1
                                        f.ImporteIVA2 = f.ImporteIVA2 * -1
                                        f.ImporteIVA3 = f.ImporteIVA3 * -1
                                        f.CuotaIRPF = f.CuotaIRPF * -1
                                        f.ImportePagado = 0
                                        f.TotalFactura = f.TotalFactura * -1
                                        f.FechaPago = Nothing
                                        f.Observaciones = "Devolución factura nº  " & ra.NumeroFactura.ToString
                                        f.FechaFactura = Today
                                        f.idAsiento = Nothing
                                        f.FechaContabilizacion = Nothing
                                        f.idFacturaRectificativa = Nothing
                                        Dim sf = Me.bd.seriesfacturas.FirstOrDefault(Function(x) x.idSerie = ra.seriesfacturas.idSerieRectificativa)
                                        f.idSerieFactura = sf.idSerie

                                        f.NumeroFactura = bdCOASVD.seriesfacturas.ObtieneNumeroFactura(sf.Codigo, f.FechaFactura.Value)

                                        ' After this save f holds the new invoice's key. The
                                        ' original is then fetched again and linked to it via
                                        ' idFacturaRectificativa.
                                        bd.SaveChanges()

                                        ' Anulamos la factura origen
                                        Dim fa = bd.facturasemitidas.First(Function(x) x.idFactura = ra.idFactura)
                                        fa.Observaciones = "Factura anulada en factura nº " & f.NumeroFactura
                                        fa.idFacturaRectificativa = f.idFactura
                                        bd.SaveChanges()
                                        ' Reloads this control so it shows the original as
                                        ' rectified, then opens the new invoice in its own tab.
                                        RefrescaUC(False, False)

                                        bdCOASVD.actualizacioneshp.GeneraActualizacionHP(Me.bd, "FACTUEMI", f.idFactura, f.NumeroFactura, False, bdCOASVD.actualizacioneshp.TipoActualizacionEnum.Modificado)
                                        FuncionesDinamicas.AbrirApEnPestaña(New ucFacturaEmitida(f.idFactura), OtrosParametros)
                                    End If
                                Case Else
                                    DXMessageBox.Show("Solo se pueden devolver facturas ya generadas", "Error")
                            End Select
                        Else
                            DXMessageBox.Show("Para poder devolver una factura, su serie debe especificar qué serie de rectificativa se debe utilizar", "Error")
                        End If

                    Else
                        DXMessageBox.Show("La factura ya fue rectificada", "Error")
                    End If

                Case 2

                    ' Generamos el registro de corrección
                    If Not Me.ra.UltimoRegistroVerifactu Is Nothing AndAlso (Me.ra.UltimoRegistroVerifactu.Estado = 3 OrElse Me.ra.UltimoRegistroVerifactu.Estado = 2) Then
                        Dim bd As COASVDEntities = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
                        Dim ahora = tsl5.bbdd.AhoraSqlServer(Me.bd)
                        Dim f = bd.registrosverifactu.First(Function(x) x.idRegistro = ra.UltimoRegistroVerifactu.idRegistro)
                        Dim rv As New registrosverifactu With {.idFactura = ra.idFactura, .FechaGeneracion = Now, .Operacion = If(ra.UltimoRegistroVerifactu.Estado = 3, 2, 1), .Estado = 0}
                        bd.registrosverifactu.AddObject(rv)
                        bd.SaveChanges()
                        f.idRegistroCorreccion = rv.idRegistro
                        bd.SaveChanges()
                        DXMessageBox.Show("Generación de Registro VERIFACTU correcta", "Atención")
                        RefrescaUC(False, False)
                    Else
                        DXMessageBox.Show("El estado verifactu de la factura no permite la generación de registros de corrección")
                    End If

            End Select

        Catch ex As Exception
            Comun.ErrorNoControladoAp(Me, ex)
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try

    End Sub

#End Region

#Region " TSPADRECAMPOS - CONTROLES ADICIONALES"

#End Region

#Region " TSPADRECAMPOS - SECUNDARIOS"

#End Region

#Region " TSPADRECAMPOS - CODIGO INSERTADO"

#End Region

    Private Sub tvDetalle_RowUpdated(sender As Object, e As RowEventArgs) Handles tvDetalle.RowUpdated

        CalculaTotales()

    End Sub

    Private Sub hlFraRectificativa_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        ' idFacturaRectificativa is passed as it is; when it is Nothing the new tab opens on a new
        ' invoice.
        FuncionesDinamicas.AbrirApEnPestaña(New ucFacturaEmitida(ra.idFacturaRectificativa), OtrosParametros)

    End Sub

End Class
