' Shows issued invoices in a grid and lets the user either post the selected ones to the
' accounting journal or queue Verifactu correction records for them. ObtieneBD creates the entity
' context held in bd. Every query, permission check and save here goes through that context, so
' ObtieneBD must run before the rest. EstableceDCPrincipal reads the mode from OtrosParametros
' and, when a load is due, calls ObtienefacturasAsync; the search button takes the same path.
' ObtienefacturasAsync gathers the filter editors and hands them to ObtieneFacturasEmitidas, which
' builds and runs the query. Both grid actions work on the checked rows, save through bd and then
' reload the grid through EstableceDCPrincipal.
Imports System.Windows
Imports System.Linq.Dynamic
Imports System.Data.Entity
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Bars

''' <summary>
''' Runs in one of three modes: a plain search, a pending-to-post mode taken from OtrosParametros,
''' or a Verifactu-errors mode fixed at construction. The mode drives the title, the record id, the
''' query and which controls are visible.
''' </summary>
Public Class ucFacturasEmitidas
    Inherits tsWPF.tsUserControl

    ''' <summary>
    ''' Fixes the Verifactu-errors mode for the life of the control. In that mode the query ignores
    ''' search text and dates, so the quick search bar is hidden.
    ''' </summary>
    Sub New(ByVal SoloErroresVerifactu As Boolean)

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        _SoloErroresVerifactu = SoloErroresVerifactu

        If _SoloErroresVerifactu Then
            BusquedaRapida.Visibility = Windows.Visibility.Collapsed
        End If

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub

    ''' <summary>
    ''' Leaves _SoloErroresVerifactu at False, which gives the ordinary issued-invoice list.
    ''' </summary>
    Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub

    ''' <summary>
    ''' Manual search runs in the foreground behind the splash screen. Passing False for the pending
    ''' flag lets the cbPendientesCont checkbox decide instead.
    ''' </summary>
    Private Sub BtBuscar_Click(sender As Object, e As RoutedEventArgs)
        ObtienefacturasAsync(bd, False, False)
    End Sub

    ''' <summary>
    ''' Created by ObtieneBD and shared by permissions, queries and both grid actions. The posting
    ''' action edits the grid's invoice entities directly and saves them through this same context.
    ''' </summary>
    Dim bd As bdCOASVD.COASVDEntities
    ''' <summary>
    ''' Assigned only in EstableceDCPrincipal, from OtrosParametros. Cargado reads it to switch the
    ''' grid into multi-select mode.
    ''' </summary>
    Dim PendientesContabilizar As Boolean

    Private _SoloErroresVerifactu As Boolean = False

    ''' <summary>
    ''' Hides the host's save button and status, registers gc as the selection grid the actions
    ''' read, and seeds the date range.
    ''' </summary>
    Public Overrides Sub Cargado()
        MyBase.ContenedorAplicacion.btGuardar.IsVisible = False
        MyBase.ContenedorAplicacion.siEstado.IsVisible = False
        GridSeleccion = gc

        ' This branch sees whatever EstableceDCPrincipal last stored in PendientesContabilizar. In
        ' that mode every row starts checked, so all pending invoices can be posted at once.
        If PendientesContabilizar Then
            BusquedaRapida.Visibility = Windows.Visibility.Collapsed
            tv.ShowCheckBoxSelectorColumn = True
            gc.SelectAll()
        End If

        ' Sets an inclusive range covering today and the 30 previous days. In pending mode
        ' ObtienefacturasAsync discards these values anyway.
        Dim Hoy = Date.Today
        teFechaFin.EditValue = Hoy
        teFechaInicio.EditValue = Hoy.AddDays(-30)

    End Sub

    ''' <summary>
    ''' Decides whether to load now. A plain open with no flags leaves the grid empty until the user
    ''' searches, while background, refresh, pending or error mode queries at once.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional ByVal Background As Boolean = False, Optional ByVal FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        ' Pending mode turns on only when the value Ttagi returns for OPAR, with | as separator,
        ' is exactly PC.
        PendientesContabilizar = (tsWPF.Rutinas.Ttagi(MyBase.OtrosParametros, "OPAR", "|") = "PC")
        If Background Or Refrescar Or PendientesContabilizar Or _SoloErroresVerifactu Then
            ObtienefacturasAsync(bd, Background, PendientesContabilizar)
        End If

        ' The action list is built once per host. Ids 1 and 2 are the cases handled in
        ' ucFacturasEmitidas_EjecutarAccion, and posting (1) is preselected.
        If Me.ContenedorAplicacion.cbAcciones.ItemsSource Is Nothing Then
            Dim Acciones = New List(Of tsWPF.Accion)
            Acciones.Add(New tsWPF.Accion With {.idAccion = 1, .Descripcion = "CONTABILIZAR FACTURAS SELECCIONADAS"})
            Acciones.Add(New tsWPF.Accion With {.idAccion = 2, .Descripcion = "GENERAR REGISTRO SUBSANACIÓN VERIFACTU"})
            Me.ContenedorAplicacion.cbAcciones.ItemsSource = Acciones
            Me.ContenedorAplicacion.beAcciones.EditValue = Acciones.First.idAccion
        End If

        ' Reports Editable whatever the mode or load outcome.
        Return tsWPF.Comun.EstadosAplicacion.Editable
    End Function

    Public Overrides Sub EstableceDataContextSecundarios(Optional ByVal Background As Boolean = False)

    End Sub

    Public Overrides Sub EstableceTitulo()
        If _SoloErroresVerifactu Then
            Me.docpanel.Caption = "Facturas con errores en Verifactu"
        Else
            Me.docpanel.Caption = "Facturas Emitidas"
        End If

    End Sub
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            ' Boolean.ToString gives True or False, so the two modes get distinct ids:
            ' FacturasEmitidasFalse and FacturasEmitidasTrue.
            Return "FacturasEmitidas" & _SoloErroresVerifactu.ToString
        End Get
    End Property
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "facturas"
        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Facturas Emitidas"
        End Get
    End Property
    ''' <summary>
    ''' Must run before ObtienePermisos and any query, since they all use the bd field assigned
    ''' here.
    ''' </summary>
    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    ''' <summary>
    ''' Permissions come from the AP.CONTAPAR entry for the current user, but deletion is switched
    ''' off whatever the stored setting.
    ''' </summary>
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim p = bdCOASVD.permisos.ObtienePermisos(bd, "AP.CONTAPAR", bdCOASVD.Utilidades.dsc.idUsuario)
        p.Eliminar = False
        Return p
    End Function

    Private Sub Nuevo() Handles MyBase.BotonNuevoPulsado
        ' Opens the invoice editor with Nothing as id and passes on this list's OtrosParametros.
        AbrirApEnPestaña(New ucFacturaEmitida(Nothing), MyBase.OtrosParametros)
    End Sub

    ''' <summary>
    ''' The invoice comes from the grid's current row, not from the cell. The column is matched by
    ''' its lower-cased field name, so the case used in the grid definition does not matter.
    ''' </summary>
    Private Sub ap_Enlazar(ByVal Celda As EditGridCellData, ByVal Defecto As Boolean) Handles MyBase.Enlazar
        Dim fe = CType(gc.CurrentItem, bdCOASVD.facturasemitidas)
        Dim col = Celda.Column.FieldName.ToLower
        If col = "numerofactura" Then
            AbrirApEnPestaña(New ucFacturaEmitida(fe.idFactura), MyBase.OtrosParametros)
        ElseIf col = "idasiento" OrElse col = "asientos.numeroasiento" Then
            ' Both the id column and the related journal-number column open the journal view on
            ' the invoice's linked entry.
            AbrirApEnPestaña(New ucDiario(fe.idAsiento.Value), MyBase.OtrosParametros)
        End If
    End Sub
    Private Sub ap_AntesGuardar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, OpcionGuardado As Integer) Handles MyBase.AntesGuardar
    End Sub


    ''' <summary>
    ''' Builds and runs the invoice query through the bd field and retries on any exception. Error
    ''' mode replaces every other filter and returns the invoices behind rejected Verifactu records
    ''' that have no correction yet. Otherwise the query starts from pending or all invoices, then
    ''' narrows by search text and an inclusive date range. Both modes load the related records and
    ''' sort by NumeroFactura.
    ''' </summary>
    Public Function ObtieneFacturasEmitidas(ByRef DataContext As Object, BackGround As Boolean, TextoBusqueda As String, FechaInicio As Date?, FechaFin As Date?, PendientesContabilizar As Boolean, ConErroresVerifactu As Boolean) As List(Of bdCOASVD.facturasemitidas)

        Dim consulta As IQueryable(Of bdCOASVD.facturasemitidas)
        Dim Resultado As New List(Of bdCOASVD.facturasemitidas)
        ' Up to four attempts are made. After the fourth failure the error is passed to the
        ' caller.
        Dim cReintentos = 0
        While True
            Try
                If ConErroresVerifactu Then
                    ' A rejected record stops counting once idRegistroCorreccion points to the
                    ' correction created by action 2.
                    consulta = From x In bd.registrosverifactu
                               Where x.Estado = bdCOASVD.registrosverifactu.EstadoEnum.IncorrectoDesestimado AndAlso x.idRegistroCorreccion Is Nothing
                               Select x.facturasemitidas
                Else
                    If PendientesContabilizar Then
                        ' Pending means not yet posted and from a series that is not a
                        ' pre-invoice. These are the same conditions action 1 checks before
                        ' posting.
                        consulta = From x In bd.facturasemitidas
                                   Where x.FechaContabilizacion.HasValue = False And x.seriesfacturas.EsPrefactura = False
                    Else
                        consulta = bd.facturasemitidas.AsQueryable
                    End If

                    ' An empty text skips the filter entirely.
                    If TextoBusqueda <> "" Then
                        Dim args(0) As Object
                        Dim camposNum = {"idFactura"}
                        Dim campos = {"RazonSocial", "NIF", "Domicilio", "Poblacion", "NumeroFactura"}
                        Dim camposRel = {"Documentos.NumeroExpedienteDocumento"}
                        ' Produces a Dynamic LINQ predicate string over the numeric id, the listed
                        ' text columns and the related document field, with and passed as the
                        ' joining operator. System.Linq.Dynamic's string-based Where applies it.
                        Dim ConsultaBusqueda As String = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, camposNum, campos, camposRel, Nothing, "and")

                        consulta = consulta.Where(ConsultaBusqueda, args)
                    Else
                        consulta = consulta.AsQueryable
                    End If

                    ' Both bounds are inclusive, and each is skipped when its editor is empty, so
                    ' either side can stay open.
                    If FechaInicio.HasValue Then
                        consulta = consulta.Where(Function(x) x.FechaFactura >= FechaInicio.Value)
                    End If
                    If FechaFin.HasValue Then
                        consulta = consulta.Where(Function(x) x.FechaFactura <= FechaFin.Value)
                    End If

                End If

                ' Entries, documents, series and Verifactu records are loaded together with the
                ' invoices; the grid columns and both actions read them.
                Resultado = consulta.Include(Function(x) x.asientos).Include("Documentos").Include(Function(x) x.seriesfacturas).Include(Function(x) x.registrosverifactu).OrderBy(Function(x) x.NumeroFactura).ToList
                Exit While
            Catch ex As Exception
                'probando error de entity framework "Spatial types are not supported in LINQ to Entities"
                cReintentos += 1
                ' Each retry rebuilds the whole query from the start with no delay. Throw rethrows
                ' the last error unchanged, keeping its stack.
                If cReintentos > 3 Then
                    Throw
                Else
                    Continue While
                End If
            Finally

            End Try
        End While

        Return Resultado

    End Function

    ''' <summary>
    ''' Declared Async Sub, so callers cannot await it; it catches and shows its own errors. It
    ''' reads the filter editors on the UI thread before any await. It then either runs the query on
    ''' a worker thread with the host disabled (background) or runs it in place behind a splash
    ''' screen. Either way the result becomes both the grid source and the DataContext.
    ''' </summary>
    Public Async Sub ObtienefacturasAsync(ByVal bd As bdCOASVD.COASVDEntities, ByVal Background As Boolean, ByVal PendientesContabilizar As Boolean)

        Try
            Dim vm As New List(Of bdCOASVD.facturasemitidas)
            Dim TextoBusqueda As String = tsl5.Extensiones.ObjetExtensions.ObjetoNothingAVacio(teBusqueda.EditValue)
            Dim FechaInicio As Date? = teFechaInicio.EditValue
            Dim FechaFin As Date? = teFechaFin.EditValue
            ' When the caller forces pending mode, the checkbox is not consulted and the dates are
            ' not applied.
            If PendientesContabilizar Then
                FechaInicio = Nothing
                FechaFin = Nothing
            End If
            ' A forced pending call always queries pending invoices; otherwise the checkbox state
            ' decides.
            Dim Pendientes As Boolean = If(PendientesContabilizar, True, cbPendientesCont.IsChecked)

            If Background Then
                ' Disabled so no second search or action can start while the worker runs; Finally
                ' turns it back on, even after an error.
                Me.ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub() vm = ObtieneFacturasEmitidas(bd, Background, TextoBusqueda, FechaInicio, FechaFin, Pendientes, _SoloErroresVerifactu))
            Else
                ' A splash is shown only if none is already open, so a call made while another
                ' step shows one reuses it.
                If Not DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation.CenterScreen, Nothing, DevExpress.Xpf.Core.SplashScreenClosingMode.Default)
                DevExpress.Xpf.Core.DXSplashScreen.SetState("Buscando Facturas Emitidas ...")
                vm = ObtieneFacturasEmitidas(bd, Background, TextoBusqueda, FechaInicio, FechaFin, Pendientes, _SoloErroresVerifactu)
            End If
            ' Runs back on the UI thread, because the Await resumes on the captured WPF context.
            gc.ItemsSource = vm
            Me.DataContext = vm
        Catch ex As Exception
            ' Closed before the message box so the error is not hidden behind the splash.
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        Finally
            Me.ContenedorAplicacion.IsEnabled = True
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Runs the action chosen in the host's action list against the rows checked in gc.
    ''' </summary>
    Private Sub ucFacturasEmitidas_EjecutarAccion(sender As Object, e As ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion
        Select Case idAccion
            Case 1
                Try
                    ' Exit Sub here leaves before the splash is shown; Finally still runs and
                    ' re-enables the host.
                    If gc.ElementosSeleccionados.Count = 0 Then
                        DevExpress.Xpf.Core.DXMessageBox.Show("Seleccione las facturas a contabilizar", "Atención")
                        Exit Sub
                    End If
                    DevExpress.Xpf.Core.DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation.CenterScreen, Nothing, DevExpress.Xpf.Core.SplashScreenClosingMode.Default)
                    DevExpress.Xpf.Core.DXSplashScreen.SetState("Contabilizando Facturas ...")

                    ' Obtenemos el modelo
                    Dim ejercicios = (From x In bd.ejercicioscontables
                                      Where x.FechaCierre.HasValue = False).ToList
                    ' Open years and their accounts are loaded once into memory. Each invoice then
                    ' finds its year and accounts in these lists.
                    Dim CtasDefecto = (From x In bd.cuentas
                                       Where x.ejercicioscontables.FechaCierre.HasValue = False).ToList

                    ' Determinamos las facturas seleccionadas en el formulario
                    Dim ListaFacturasSeleccionadas = (From x As bdCOASVD.facturasemitidas In gc.ElementosSeleccionados Order By x.FechaFactura).ToList
                    ' These checks run before anything is saved, so a failing check posts nothing.
                    ' Exit Try jumps to Finally, skipping the success message and the refresh.
                    If ListaFacturasSeleccionadas.Any(Function(x) x.seriesfacturas.EsPrefactura) Then
                        DevExpress.Xpf.Core.DXSplashScreen.Close()
                        DevExpress.Xpf.Core.DXMessageBox.Show("Existe alguna prefactura de las seleccionadas que no se contabilizan. Marque sólo las facturas, pulse el botón de buscar y pruebe de nuevo.", "Atención")
                        Exit Try
                    End If
                    If ListaFacturasSeleccionadas.Any(Function(x) x.FechaContabilizacion.HasValue) Then
                        DevExpress.Xpf.Core.DXSplashScreen.Close()
                        DevExpress.Xpf.Core.DXMessageBox.Show("Ya Existe alguna factura contabilizada de las seleccionadas. Marque sólo las pendientes, pulse el botón de buscar y pruebe de nuevo.", "Atención")
                        Exit Try
                    End If
                    ' Collects the numbers of accounts created during posting, each followed by a
                    ' comma and space, for the final warning.
                    Dim cuentasSinDenominacion = ""
                    If ListaFacturasSeleccionadas.Any(Function(x) x.detallesfacturasemitidas.Any(Function(y) y.conceptosfacturas.CuentaContable Is Nothing OrElse y.conceptosfacturas.CuentaContable = "")) Then
                        DevExpress.Xpf.Core.DXSplashScreen.Close()
                        DevExpress.Xpf.Core.DXMessageBox.Show("Algunos conceptos de facturas no tienen definida cuenta contable.", "Atención")
                        Exit Try
                    Else
                        ' Invoices are posted in date order and each one is saved on its own. If
                        ' one fails, the earlier ones stay posted and the rest are not attempted;
                        ' the wrapped error reaches the outer Catch.
                        For Each Factura In ListaFacturasSeleccionadas
                            Try
                                DevExpress.Xpf.Core.DXSplashScreen.SetState("Contabilizando factura " & Factura.NumeroFactura)
                                ' The year must contain the invoice date, with both ends
                                ' inclusive. With no matching open year, the invoice is rejected
                                ' below.
                                Dim ejer = ejercicios.FirstOrDefault(Function(x) x.FechaInicio <= Factura.FechaFactura And x.FechaFin >= Factura.FechaFactura)

                                If Not ejer Is Nothing Then
                                    Dim asi = New bdCOASVD.asientos
                                    With asi
                                        Dim Ahora As Date = tsl5.bbdd.AhoraSqlServer(bd)
                                        .Fecha = Factura.FechaFactura
                                        .idEjercicio = ejer.idEjercicio
                                        .Importe = Factura.TotalFactura
                                        .Tipo = bdCOASVD.tiposasientos.Facturas
                                        ' Joins the type text left-padded with zeros to two
                                        ' characters, a dot, the invoice number and the year's
                                        ' last two digits. Mod 100 is not padded, so a year ending
                                        ' in 07 gives _7 while one ending in 24 gives _24.
                                        .NumeroAsiento = .Tipo.ToString.PadLeft(2, "0") & "." & Factura.NumeroFactura & "_" & (.Fecha.Year Mod 100).ToString
                                        .FechaIntroduccion = Ahora
                                        .idUsuario = bdCOASVD.Utilidades.idUsuario
                                    End With
                                    ' Each invoice line becomes a credit of its amount to the
                                    ' concept's account in the invoice's year.
                                    For Each lin In Factura.detallesfacturasemitidas
                                        Dim apl = New bdCOASVD.apuntes
                                        With apl
                                            .asientos = asi
                                            Dim cta = CtasDefecto.FirstOrDefault(Function(x) x.idEjercicio = asi.idEjercicio And x.NumeroCuenta = lin.conceptosfacturas.CuentaContable)
                                            Dim Creada As Boolean = False
                                            ' An account missing from the cached list is created
                                            ' through CreaCuenta, and its Creada flag decides
                                            ' whether the number is reported at the end. The new
                                            ' account is not added to CtasDefecto, so later
                                            ' lookups of the same number in this batch miss the
                                            ' cache again.
                                            If cta Is Nothing Then
                                                cta = bdCOASVD.cuentas.CreaCuenta(bd, lin.conceptosfacturas.CuentaContable, ejer, Creada)
                                            End If
                                            If Creada Then
                                                cuentasSinDenominacion &= lin.conceptosfacturas.CuentaContable & ", "
                                            End If
                                            .cuentas = cta
                                            .Haber = lin.Importe
                                            .Debe = 0
                                            .Concepto = lin.Descripcion
                                        End With
                                        asi.apuntes.Add(apl)
                                    Next

                                    ' VAT is credited to account 4770000000 of the same year.
                                    ' First throws if that account does not exist, which stops the
                                    ' batch at this invoice.
                                    If Factura.TotalIVA <> 0 Then
                                        Dim aplp4770 = New bdCOASVD.apuntes
                                        With aplp4770
                                            .asientos = asi
                                            .idCuenta = CtasDefecto.Where(Function(x) x.idEjercicio = asi.idEjercicio And x.NumeroCuenta = "4770000000").First.idCuenta
                                            .Haber = Factura.TotalIVA
                                            .Debe = 0
                                            .Concepto = Factura.RazonSocial
                                        End With
                                        asi.apuntes.Add(aplp4770)
                                    End If
                                    ' Withheld IRPF is a debit, on the same side as the customer
                                    ' line, to account 4730000001.
                                    If Factura.CuotaIRPF <> 0 Then
                                        Dim aplp4770 = New bdCOASVD.apuntes
                                        With aplp4770
                                            .asientos = asi
                                            .idCuenta = CtasDefecto.Where(Function(x) x.idEjercicio = asi.idEjercicio And x.NumeroCuenta = "4730000001").First.idCuenta
                                            .Debe = Factura.CuotaIRPF
                                            .Haber = 0
                                            ' The c2 format shows the base as currency with two
                                            ' decimals in the current culture.
                                            .Concepto = Factura.RazonSocial & " " & Factura.PorcentajeIRPF.ToString & "% Base:" & Factura.BaseImponible.ToString("c2")

                                        End With
                                        asi.apuntes.Add(aplp4770)
                                    End If

                                    ' The customer line debits the full TotalFactura to the
                                    ' series' account. With lines summing to 100, VAT 21 and IRPF
                                    ' 15, a total of 106 gives credits 100+21=121 and debits
                                    ' 106+15=121. The entry balances whenever TotalFactura equals
                                    ' the lines plus VAT minus IRPF.
                                    Dim aplp43 = New bdCOASVD.apuntes
                                    With aplp43
                                        .asientos = asi
                                        .idCuenta = CtasDefecto.Where(Function(x) x.idEjercicio = asi.idEjercicio And x.NumeroCuenta = Factura.seriesfacturas.NumeroCuentaContable).First.idCuenta
                                        .Debe = Factura.TotalFactura
                                        .Haber = 0
                                        .Concepto = Factura.RazonSocial
                                    End With
                                    asi.apuntes.Add(aplp43)

                                    bd.asientos.AddObject(asi)

                                    ' Marked as posted with the invoice date, not the posting day,
                                    ' and linked to the new entry. The pending filter and the
                                    ' already-posted check then exclude it.
                                    Factura.FechaContabilizacion = asi.Fecha.Date
                                    Factura.asientos = asi

                                    ' Saving once per invoice commits this entry, its lines and
                                    ' the invoice update together.
                                    bd.SaveChanges()
                                Else
                                    ' Raised inside the inner Try, so it reaches the user with the
                                    ' invoice prefix added below.
                                    Throw New Exception("La factura " & Factura.NumeroFactura & " no pertenece a los ejercicios abiertos. Fecha: " & Factura.FechaFactura.Value.ToShortDateString)
                                End If
                            Catch ex As Exception
                                Throw New Exception("Error contabilizando la factura " & Factura.NumeroFactura & ". " & ex.Message, ex)
                            End Try
                        Next

                        DevExpress.Xpf.Core.DXSplashScreen.Close()
                    End If
                    ' The count reported is the number selected; reaching this point means every
                    ' one of them was posted.
                    If cuentasSinDenominacion <> "" Then
                        DevExpress.Xpf.Core.DXMessageBox.Show(ListaFacturasSeleccionadas.Count.ToString & " Asientos Generados. Se han generado las cuentas " & cuentasSinDenominacion & " cuya denominación no se ha podido determinar. Cambie la denominación a la correcta.", "Atención")
                    Else
                        DevExpress.Xpf.Core.DXMessageBox.Show(ListaFacturasSeleccionadas.Count.ToString & " Asientos Generados", "Atención")
                    End If
                    ' Refrescar True forces a reload, so posted invoices drop out of pending mode
                    ' or show their entry.
                    Me.EstableceDCPrincipal(False, False, True)

                Catch ex As Exception
                    ErrorNoControladoAp(Me, ex)
                    If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
                    DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
                Finally
                    Me.ContenedorAplicacion.IsEnabled = True
                    If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
                End Try
            Case 2 'Generar registro subsanación
                Try
                    ' Only rejected records in this state get linked to the new correction.
                    Dim estado = bdCOASVD.registrosverifactu.EstadoEnum.IncorrectoDesestimado
                    If gc.ElementosSeleccionados.Count = 0 Then
                        DevExpress.Xpf.Core.DXMessageBox.Show("Seleccione las facturas a subsanar", "Atención")
                        Exit Sub
                    End If
                    ' Determinamos las facturas seleccionadas en el formulario
                    Dim ListaFacturasSeleccionadas = (From x As bdCOASVD.facturasemitidas In gc.ElementosSeleccionados Order By x.FechaFactura).ToList
                    ' Every selected invoice must be either rejected or accepted with errors;
                    ' otherwise nothing is created.
                    If ListaFacturasSeleccionadas.Any(Function(x) x.EstadoVerifactu <> bdCOASVD.facturasemitidas.EstadoVerifactuEnum.IncorrectoDesestimado AndAlso Not x.EstadoVerifactu = bdCOASVD.facturasemitidas.EstadoVerifactuEnum.AceptadaConErrores) Then
                        DevExpress.Xpf.Core.DXSplashScreen.Close()
                        DevExpress.Xpf.Core.DXMessageBox.Show("Alguna de las facturas seleccionadas no estan en estado de 'INCORRECTO' o 'ACEPTADA CON ERRORES'.", "Atención")
                        Exit Try
                    Else
                        For Each Factura In ListaFacturasSeleccionadas
                            Try
                                Dim Ahora As Date = tsl5.bbdd.AhoraSqlServer(bd)
                                Dim nuevo As New bdCOASVD.registrosverifactu
                                With nuevo
                                    .idFactura = Factura.idFactura
                                    .FechaGeneracion = Now
                                    ' An invoice whose last record was accepted with errors gets a
                                    ' correction. Any other invoice, such as a rejected one, gets
                                    ' a new registration after rejection.
                                    .Operacion = If(Factura.UltimoRegistroVerifactu.Estado = bdCOASVD.registrosverifactu.EstadoEnum.AceptadoConErrores, _
                                                     bdCOASVD.registrosverifactu.OperacionEnum.Subsanacion, _
                                                     bdCOASVD.registrosverifactu.OperacionEnum.AltaPorRechazoPrevio)
                                    .Estado = bdCOASVD.registrosverifactu.EstadoEnum.Pendiente
                                End With
                                bd.registrosverifactu.AddObject(nuevo)
                                ' Saved before linking so the new record's key is available for
                                ' idRegistroCorreccion.
                                bd.SaveChanges()
                                ' The link goes to the newest rejected record that has no
                                ' correction yet. If there is none, as for an invoice accepted
                                ' with errors, no link is made.
                                Dim RegistroIncorrecto = Factura.registrosverifactu.Where(Function(x) x.Estado = estado AndAlso x.idRegistroCorreccion Is Nothing).OrderByDescending(Function(x) x.idRegistro).FirstOrDefault
                                If RegistroIncorrecto IsNot Nothing Then
                                    RegistroIncorrecto.idRegistroCorreccion = nuevo.idRegistro
                                    bd.SaveChanges()
                                End If
                            Catch ex As Exception
                                ' Records already saved for earlier invoices remain, and the loop
                                ' stops at the failing one.
                                Throw New Exception("Error generando la subsanación/alta por rechazo de la factura " & Factura.NumeroFactura & ". " & ex.Message, ex)
                            End Try
                        Next

                        DevExpress.Xpf.Core.DXMessageBox.Show(ListaFacturasSeleccionadas.Count.ToString & " Operaciones de subsanación generadas", "Atención")
                        ' Reloads so corrected invoices leave the Verifactu-errors list.
                        Me.EstableceDCPrincipal(False, False, True)

                    End If

                Catch ex As Exception
                    ErrorNoControladoAp(Me, ex)
                    If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
                    DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
                End Try
        End Select

    End Sub

    ''' <summary>
    ''' Turning pending mode on clears the dates and the search text, so the next search covers
    ''' every pending invoice.
    ''' </summary>
    Private Sub CbPendientesCont_Checked(sender As Object, e As RoutedEventArgs)
        teFechaFin.EditValue = Nothing
        teFechaInicio.EditValue = Nothing
        teBusqueda.EditValue = ""
    End Sub

End Class
