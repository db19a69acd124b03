' Lists received invoices in a DevExpress grid and posts the selected ones into accounting
' entries. EstableceDCPrincipal reads the "OPAR" parameter to choose pending-only mode, starts the
' load and fills the action and template menus. ObtienefacturasAsync gathers the filter values
' from the screen and hands them to ObtieneFacturasRecibidas, which builds and runs the query
' against the shared context bd. The context must come from ObtieneBD before any query or posting
' runs. Posting action 1 builds one entry per invoice with its lines, saves it and then refreshes
' the list through EstableceDCPrincipal.
Imports System.Data.Objects
Imports System.Windows
Imports bdCOASVD
Imports System.Linq.Dynamic
Imports tsl5
Imports tsWPF

Public Class ucFacturasRecibidas
    Inherits tsUserControl

    ''' <summary>
    ''' Shared Entity Framework context, created in ObtieneBD and used by the queries, the
    ''' permission lookup and the posting of entries.
    ''' </summary>
    Private bd As COASVDEntities
    ''' <summary>
    ''' True when "OPAR" is "PC". It is set in EstableceDCPrincipal and read later by Cargado to
    ''' change the grid.
    ''' </summary>
    Private PendientesContabilizar As Boolean

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Public Overrides Sub Cargado()
        'Parametro a false que me oculta el botón guardar de la cabecera
        ContenedorAplicacion.btGuardar.IsVisible = False
        ContenedorAplicacion.siEstado.IsVisible = False

        ' Registers the grid as the selection grid, so ElementosSeleccionados in the posting
        ' action refers to this grid.
        GridSeleccion = gc
        Dim Hoy = Date.Today
        teFechaFin.EditValue = Hoy
        ' The default range runs from January 1 of the current year to today. Pending mode ignores
        ' these dates.
        teFechaInicio.EditValue = New Date(Hoy.Year, 1, 1)
        If PendientesContabilizar Then
            BusquedaRapida.Visibility = Visibility.Collapsed
            ' In pending mode the quick search is hidden and a checkbox column is shown, with
            ' every row selected so that all pending invoices can be posted at once.
            tv.ShowCheckBoxSelectorColumn = True
            gc.SelectAll()
        End If
    End Sub


    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion

        ' Ttagi reads the "OPAR" value from OtrosParametros, split on "|". Only "PC" turns on
        ' pending mode.
        PendientesContabilizar = Ttagi(OtrosParametros, "OPAR", "|") = "PC"
        ' A plain first load with neither flag set does not query; the data then comes from the
        ' search button. Pending mode always loads at once.
        If Background Or Refrescar Or PendientesContabilizar Then ObtienefacturasAsync(bd, Background, PendientesContabilizar)

        Dim oacciones As New List(Of Accion)
        ' Action id 1 is the one that ucFacturasRecibidas_EjecutarAccion handles. It posts the
        ' selected invoices.
        oacciones.Add(New Accion With {.idAccion = 1, .Descripcion = "CONTABILIZAR FACTURAS SELECCIONADAS"})
        ContenedorAplicacion.cbAcciones.ItemsSource = oacciones
        If oacciones.Count > 0 Then ContenedorAplicacion.beAcciones.EditValue = oacciones.First.idAccion

        Dim oplantillas As New List(Of Plantilla)
        ' Template id 1 is handled in ucFacturasRecibidas_ImprimirPlantilla, which opens the
        ' listing screen.
        oplantillas.Add(New Plantilla With {.idPlantilla = 1, .Descripcion = "LISTADO OFICIAL DE FACTURAS RECIBIDAS"})
        ContenedorAplicacion.cbPlantillaAImprimir.ItemsSource = oplantillas
        If oplantillas.Count > 0 Then ContenedorAplicacion.bePlantilla.EditValue = oplantillas.First.idPlantilla

        Return tsWPF.Comun.EstadosAplicacion.Ninguno
    End Function

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Facturas Recibidas"
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "FacturasRecibidas"
        End Get
    End Property
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "facturasrecibidas"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Facturas Recibidas"
        End Get
    End Property

    Public Overrides Function ObtieneBD() As Object
        ' Replaces the field with a new context on each call, so later queries and saves use
        ' whichever context was created last.
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim opRet = bdCOASVD.permisos.ObtienePermisos(bd, "AP.CONTAPAR", bdCOASVD.Utilidades.dsc.idUsuario)
        ' Whatever the "AP.CONTAPAR" permission grants, this screen never allows creating,
        ' modifying or deleting. Other permission flags keep the returned values.
        opRet.Nuevos = False
        opRet.Modificar = False
        opRet.Eliminar = False
        Return opRet
    End Function

#Region "Eventos Aplicacion"

    Private Sub Nuevo() Handles Me.BotonNuevoPulsado
        ' The new-record button opens an empty single-invoice screen in its own tab and passes on
        ' the same OtrosParametros.
        FuncionesDinamicas.AbrirApEnPestaña(New ucFacturaRecibida(Nothing), OtrosParametros)
    End Sub

    Private Sub ap_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        ' The link uses the grid's current row, not the clicked cell's row, so the two must match
        ' when a cell link is followed.
        Dim x = CType(gc.CurrentItem, FacturasRecibidas)
        Select Case Celda.Column.FieldName.ToLower
            ' The invoice id and code columns open that invoice in ucFacturaRecibida. The supplier
            ' name column reads the supplier id but opens nothing.
            Case "idfactura", "codigo"
                Dim id = x.idFactura
                FuncionesDinamicas.AbrirApEnPestaña(New ucFacturaRecibida(id), OtrosParametros)
            Case "entidades.razonsocial"
                Dim id = x.idProveedor
        End Select
    End Sub

    Private Sub ap_AntesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, OpcionGuardado As Integer) Handles Me.AntesGuardar
    End Sub


    ''' <summary>
    ''' Field lists passed to GeneraExpresionBusqueda. Numeric and text fields are kept apart so
    ''' that the search text can be matched as a number or as a substring.
    ''' </summary>
    Private _CamposBusquedaNumericos() As String = {"TotalFactura"}
    ''' <summary>
    ''' Dotted names refer to the included "proveedores" navigation, which the query loads through
    ''' Include.
    ''' </summary>
    Private _CamposBusquedaAlfabeticos() As String = {"Codigo", "proveedores.RazonSocial", "proveedores.CIF", "NumeroFactura"}
    Public Function ObtieneFacturasRecibidas(TextoBusqueda As String, FechaInicio As Date?, FechaFin As Date?, PendientesContabilizar As Boolean) As List(Of FacturasRecibidas)
        Dim opRet As New List(Of FacturasRecibidas)
        Dim queTot As IQueryable(Of FacturasRecibidas)
        Dim Reintentos As Integer = 0
        ' There are at most four attempts. After the fourth failure the error is passed on to
        ' the caller.
        Do
            Try
                If PendientesContabilizar Then
                    ' Pending means not yet posted: FechaContabilizacion is empty. Include loads
                    ' the supplier with each invoice so the grid and posting need no lazy loads.
                    queTot = (From x In bd.FacturasRecibidas.Include("proveedores") Where x.FechaContabilizacion Is Nothing)
                Else
                    queTot = bd.FacturasRecibidas.Include("proveedores").AsQueryable
                End If
                If TextoBusqueda <> "" Then
                    Dim vParams(0) As Object
                    ' The search text becomes a Dynamic LINQ string combined with "and", which
                    ' Where(String, Object()) parses at run time.
                    Dim expr As String = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, _CamposBusquedaNumericos, _CamposBusquedaAlfabeticos, Nothing, Nothing, "and")
                    queTot = queTot.Where(expr, vParams)
                End If
                ' Both date filters require FechaContabilizacion to have a value. In pending mode
                ' (FechaContabilizacion Is Nothing) the date filters are therefore not applied,
                ' and checking cbPendientesCont clears both dates.
                If Not PendientesContabilizar AndAlso FechaInicio.HasValue Then queTot = queTot.Where(Function(x) x.FechaContabilizacion.HasValue AndAlso x.FechaContabilizacion >= FechaInicio.Value)
                If Not PendientesContabilizar AndAlso FechaFin.HasValue Then queTot = queTot.Where(Function(x) x.FechaContabilizacion.HasValue AndAlso x.FechaContabilizacion <= FechaFin.Value)

                ' Sorting by NumeroFactura happens on the server. The list is only filled once the
                ' query succeeds, and then the loop ends.
                opRet = queTot.OrderBy(Function(x) x.NumeroFactura).ToList
                Exit Do
            Catch ex As Exception
                Reintentos += 1
                If Reintentos > 3 Then
                    Throw
                End If
            End Try
        Loop
        Return opRet
    End Function

    ''' <summary>
    ''' Async Sub, so callers cannot await it or see its errors. Every exception is caught here and
    ''' shown in a message box.
    ''' </summary>
    Public Async Sub ObtienefacturasAsync(bd As COASVDEntities, Background As Boolean, PendientesContabilizar As Boolean)
        Try
            Dim Facturas As New List(Of FacturasRecibidas)
            ' All editor values are read on the UI thread before any background work, because
            ' Task.Run cannot touch WPF controls.
            Dim TextoBusqueda As String = tsl5.Extensiones.ObjetExtensions.ObjetoNothingAVacio(teBusqueda.EditValue)
            Dim FechaInicio As Date? = CType(teFechaInicio.EditValue, Date?)
            Dim FechaFin As Date? = CType(teFechaFin.EditValue, Date?)
            ' Pending mode set by the caller forces pending results. Otherwise the screen checkbox
            ' decides.
            Dim Pendientes As Boolean = If(PendientesContabilizar, True, cbPendientesCont.IsChecked).Value
            If Background Then
                ' In background mode the container is disabled and the query runs on a worker
                ' thread. The Finally block enables it again on both paths.
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub() Facturas = ObtieneFacturasRecibidas(TextoBusqueda, FechaInicio, FechaFin, Pendientes))
            Else
                ' In foreground mode the query runs on the UI thread behind a splash screen. A
                ' splash that is already open is reused rather than opened twice.
                If Not DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation.CenterScreen, Nothing, DevExpress.Xpf.Core.SplashScreenClosingMode.Default)
                DevExpress.Xpf.Core.DXSplashScreen.SetState("Buscando Facturas Recibidas ...")
                Facturas = ObtieneFacturasRecibidas(TextoBusqueda, FechaInicio, FechaFin, Pendientes)
            End If
            ' The grid and the control's DataContext share the same list, so bindings on the
            ' control see the rows shown in the grid.
            gc.ItemsSource = Facturas
            Me.DataContext = Facturas
        Catch ex As Exception
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        Finally
            ContenedorAplicacion.IsEnabled = True
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
        End Try
    End Sub

    Private Sub BtBuscar_Click(sender As Object, e As RoutedEventArgs)
        ' The search button works out pending mode again from the parameters rather than the
        ' field, and always runs in the foreground.
        Dim Pendientes = Ttagi(Me.OtrosParametros, "OPAR", "|") = "PC"
        ObtienefacturasAsync(bd, False, Pendientes)
    End Sub


    Private Sub ucFacturasRecibidas_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion

        Select Case idAccion
            Case 1 'Contabilizar Facturas
                Try
                    If gc.ElementosSeleccionados.Count = 0 Then
                        DevExpress.Xpf.Core.DXMessageBox.Show("Seleccione las facturas a contabilizar", "Atención")
                    Else
                        DevExpress.Xpf.Core.DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation.CenterScreen, Nothing, DevExpress.Xpf.Core.SplashScreenClosingMode.Default)
                        DevExpress.Xpf.Core.DXSplashScreen.SetState("Contabilizando Facturas ...")
                        ' Open fiscal years and their accounts are loaded into memory once. Each
                        ' lookup per invoice then runs as LINQ to Objects with no further queries.
                        Dim ejercicios = bd.ejercicioscontables.Where(Function(x) x.FechaCierre Is Nothing).ToList
                        Dim cuentas = bd.cuentas.Where(Function(x) x.ejercicioscontables.FechaCierre Is Nothing).ToList
                        ' Invoices are posted in order of registration date, so the entries are
                        ' created in date order.
                        Dim lista = gc.SelectedItems.Cast(Of FacturasRecibidas).OrderBy(Of Date)(Function(x) x.FechaRegistro).ToList
                        ' A selection that includes an already posted invoice is refused as a
                        ' whole, before any entry is built.
                        If lista.Any(Function(x) x.FechaContabilizacion.HasValue) Then
                            DevExpress.Xpf.Core.DXSplashScreen.Close()
                            DevExpress.Xpf.Core.DXMessageBox.Show("Ya Existe alguna factura contabilizada de las seleccionadas. Marque sólo las pendientes, pulse el botón de buscar y pruebe de nuevo.", "Atención")
                        Else
                            For Each item In lista
                                Try
                                    DevExpress.Xpf.Core.DXSplashScreen.SetState(String.Concat("Contabilizando factura ", item.NumeroFactura))

                                    ' The fiscal year is chosen by registration date within its
                                    ' start and end dates, inclusive. With no match, the invoice
                                    ' fails through the Else branch.
                                    Dim ejo = (From x In ejercicios Where x.FechaInicio <= item.FechaRegistro And x.FechaFin >= item.FechaRegistro).FirstOrDefault
                                    If ejo IsNot Nothing Then
                                        Dim asiento As New asientos
                                        With asiento
                                            Dim fecha = AhoraSqlServer(bd)
                                            .Fecha = item.FechaRegistro
                                            .idEjercicio = ejo.idEjercicio
                                            .Importe = item.TotalFactura
                                            ' Codigo must have the form "type/number". For "3/125"
                                            ' and a registration year whose remainder mod 100 is
                                            ' 7, Tipo is 3 and NumeroAsiento is "03.125_7". The
                                            ' year part is not zero-padded.
                                            .Tipo = Integer.Parse(item.Codigo.Split("/"c)(0))
                                            .NumeroAsiento = .Tipo.ToString.PadLeft(2, "0"c) & "." & item.Codigo.Split("/"c)(1) & "_" & (.Fecha.Year Mod 100).ToString
                                            .FechaIntroduccion = fecha
                                            .idUsuario = bdCOASVD.Utilidades.idUsuario
                                        End With
                                        'Primero Lineas Gasto
                                        For Each l In item.DetallesFacturasRecibidas
                                            Dim ap As New apuntes
                                            With ap
                                                .asientos = asiento
                                                ' Each expense detail line becomes a debit to its
                                                ' expense account in the entry's year. If that
                                                ' account is missing, First throws and the invoice
                                                ' fails.
                                                .idCuenta = (From x In cuentas Where x.idEjercicio = asiento.idEjercicio And x.NumeroCuenta = l.CuentaGastos).First.idCuenta
                                                .Haber = 0
                                                .Debe = l.Importe
                                                .Concepto = String.Concat(item.NumeroFactura, " ", item.FechaFactura.ToString("dd-MM-yyyy"), " ", item.RazonSocial)
                                            End With
                                            asiento.apuntes.Add(ap)
                                        Next
                                        'Segundo Linea impuestos
                                        If item.TotalIVA <> 0 Then
                                            Dim apI As New apuntes
                                            With apI
                                                .asientos = asiento
                                                ' Input VAT is posted as a debit to account
                                                ' 4720000000, and only when TotalIVA is not zero.
                                                .idCuenta = (From x In cuentas Where x.idEjercicio = asiento.idEjercicio And x.NumeroCuenta = "4720000000").First.idCuenta
                                                .Haber = 0
                                                .Debe = item.TotalIVA
                                                .Concepto = String.Concat(item.NumeroFactura, " ", item.FechaFactura.ToString("dd-MM-yyyy"), " ", item.RazonSocial)
                                            End With
                                            asiento.apuntes.Add(apI)
                                        End If
                                        'Tercera retencion
                                        If item.IRPF <> 0 Then
                                            Dim apR As New apuntes
                                            With apR
                                                .asientos = asiento

                                                Dim CuentaRet As String
                                                ' The withholding account depends on the invoice
                                                ' type code, with 4751100000 for any code other than
                                                ' the two listed.
                                                Select Case item.Enumeraciones.Codigo
                                                    Case "TIPFR.F"
                                                        CuentaRet = "4751090000" 'Pagos por IRPF Trabajo Autonomo
                                                    Case "AL"
                                                        CuentaRet = "4751800000" 'Otras retenciones por IRPF
                                                    Case Else
                                                        CuentaRet = "4751100000" 'Retencion Estimacion Objetiva Modulos
                                                End Select
                                                Dim ocuenta = (From x In cuentas Where x.idEjercicio = asiento.idEjercicio And x.NumeroCuenta = CuentaRet).FirstOrDefault
                                                ' Unlike the other lookups, a missing withholding
                                                ' account gives a message that names the account and
                                                ' the fiscal year.
                                                If ocuenta Is Nothing Then Throw New Exception(String.Concat("No existe la cuenta ", CuentaRet, " para el ejercicio ", ejo.Descripcion))
                                                .idCuenta = ocuenta.idCuenta
                                                .Haber = item.IRPF
                                                .Debe = 0
                                                ' The concept adds the withholding percentage and
                                                ' the taxable base, formatted as currency with the
                                                ' current culture.
                                                .Concepto = String.Concat(item.NumeroFactura, " ", item.FechaFactura.ToString("dd-MM-yyyy"), " ", item.RazonSocial, " ", item.PorcentajeIRPF.ToString, "% Base:", item.TotalBaseImponible.ToString("c2"))
                                            End With
                                            asiento.apuntes.Add(apR)
                                        End If
                                        'Ultimo Proveedor
                                        Dim ap2 As New apuntes
                                        With ap2
                                            .asientos = asiento
                                            ' The supplier credit goes to the invoice's own
                                            ' account when one is set, and to the supplier's
                                            ' account otherwise.
                                            If item.CuentaContable Is Nothing Then
                                                .idCuenta = (From x In cuentas Where x.idEjercicio = asiento.idEjercicio And x.NumeroCuenta = item.proveedores.CuentaContable).First.idCuenta
                                            Else
                                                .idCuenta = (From x In cuentas Where x.idEjercicio = asiento.idEjercicio And x.NumeroCuenta = item.CuentaContable).First.idCuenta
                                            End If

                                            .Debe = 0
                                            ' Credit total: TotalFactura plus any withholding.
                                            ' Debit total: the detail amounts plus VAT.
                                            .Haber = item.TotalFactura
                                            .Concepto = item.RazonSocial
                                        End With
                                        asiento.apuntes.Add(ap2)

                                        bd.asientos.AddObject(asiento)
                                        ' Stamping FechaContabilizacion and linking the entry take
                                        ' the invoice out of the pending query and block it from
                                        ' being posted again.
                                        item.FechaContabilizacion = asiento.Fecha.Date
                                        item.asientos = asiento
                                        ' Each invoice is saved on its own. If a later invoice
                                        ' fails, those already saved stay posted and the loop
                                        ' stops at the failing one.
                                        bd.SaveChanges()
                                    Else
                                        Throw New Exception(String.Concat("La factura ", item.Codigo, " no pertenece a los ejercicios abiertos. Fecha: ", item.FechaFactura.ToShortDateString))
                                    End If
                                Catch ex As Exception
                                    ' Wraps the error with the invoice code and keeps the original
                                    ' exception as its inner exception. The outer handler then
                                    ' logs it and shows it.
                                    Throw New Exception(String.Concat("Error contabilizando la factura ", item.Codigo, ". ", ex.Message), ex)
                                End Try
                            Next
                            DevExpress.Xpf.Core.DXSplashScreen.Close()
                            DevExpress.Xpf.Core.DXMessageBox.Show(String.Concat(lista.Count.ToString, " Asientos Generados"), "Atención")
                            ' Reloads the list with the current filters so that posted invoices
                            ' drop out of the pending view.
                            EstableceDCPrincipal(Refrescar:=True)
                        End If
                    End If
                Catch ex As Exception
                    ' Any failure is first passed to ErrorNoControladoAp, then the splash is
                    ' closed and the message is shown.
                    Comun.ErrorNoControladoAp(Me, ex)
                    If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
                    DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
                Finally
                    ContenedorAplicacion.IsEnabled = True
                    If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
                End Try


        End Select

    End Sub
#End Region

    Private Sub CbPendientesCont_Checked(sender As Object, e As RoutedEventArgs)
        ' Checking the pending box clears the dates and the search text, so the next search
        ' returns every unposted invoice.
        teFechaFin.EditValue = Nothing
        teFechaInicio.EditValue = Nothing
        teBusqueda.EditValue = ""
    End Sub

    Private Sub ucFacturasRecibidas_ImprimirPlantilla(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idPlantilla As Integer) Handles Me.ImprimirPlantilla
        Select Case idPlantilla
            Case 1
                ' The official listing opens as a separate screen, ucListadoFacturasRecibidas. The
                ' grid selection is not passed to it.
                FuncionesDinamicas.AbrirApEnPestaña(New ucListadoFacturasRecibidas(), OtrosParametros)
        End Select
    End Sub
End Class
