' Lists cash movements in a grid, filtered by search text, a date range and whether they are still
' unposted, and posts the selected ones into accounting entries (asientos made of apuntes).
' EstableceDCPrincipal turns pending mode on or off from OtrosParametros, and Cargado uses that
' flag to shape the grid. Loading always goes through ObtienemovimientosAsync, which reads the
' filter editors and calls Obtienemovimientos against the shared context bd. The posting action
' builds and saves one entry per selected movement, then reloads the list through
' EstableceDCPrincipal.
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Core
Imports bdCOASVD
Imports tsl5
Imports DevExpress.Mvvm.UI
Imports System.ComponentModel
Imports System.Linq.Dynamic
Imports System.Windows
Imports tsWPF
Imports ComunSolderel
Imports Microsoft.Web.WebView2.Wpf

Public Class ucMovimientosCaja

    ''' <summary>
    ''' Context created by ObtieneBD and shared by loading, permissions and posting, so the
    ''' movements shown in the grid are the same objects that posting changes and saves.
    ''' </summary>
    Dim bd As COASVDEntities
    ''' <summary>
    ''' True when the control is opened in pending mode (OPAR=PC); in that mode only unposted
    ''' movements are loaded.
    ''' </summary>
    Dim PendientesContabilizar As Boolean

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Overrides Sub Cargado()
        GridSeleccion = gc

        ' In pending mode the quick search is hidden and every row gets a check box and is
        ' selected, so the whole pending list can be posted in one action.
        If PendientesContabilizar Then
            BusquedaRapida.Visibility = Visibility.Collapsed
            tv.ShowCheckBoxSelectorColumn = True
            gc.SelectAll()
        End If

        'Nos cargamos el botón de guardar
        ContenedorAplicacion.btGuardar.IsVisible = False
        ContenedorAplicacion.siEstado.IsVisible = False

        ' Default window: 30 days back from today up to today; ObtienemovimientosAsync later
        ' widens the end by one day so today itself is included.
        Dim vFechaFin As Date = Date.Today
        GridSeleccion = gc
        teFechaFin.EditValue = vFechaFin

        teFechaInicio.EditValue = vFechaFin.AddDays(-30)

    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion

        ' Pending mode is on only when Ttagi returns "PC" for key OPAR of OtrosParametros with "|"
        ' as separator.
        PendientesContabilizar = (Rutinas.Ttagi(OtrosParametros, "OPAR", "|") = "PC")

        ' Data is loaded only for background loads, refreshes or pending mode; otherwise the grid
        ' stays empty until the search button is pressed.
        If Background = True Or Refrescar = True Or PendientesContabilizar = True Then
            ObtienemovimientosAsync(bd, Background)
        End If

        ' A single action, id 1, is offered and preselected; it is handled in
        ' ucMovimientosCaja_EjecutarAccion.
        Dim OpcionesBeAcciones As New List(Of Accion)
        OpcionesBeAcciones.Add(New tsWPF.Accion With {.idAccion = 1, .Descripcion = "CONTABILIZAR MOVIMIENTOS SELECCIONADOS"})
        ContenedorAplicacion.cbAcciones.ItemsSource = OpcionesBeAcciones
        If OpcionesBeAcciones.Count > 0 Then ContenedorAplicacion.beAcciones.EditValue = OpcionesBeAcciones.First.idAccion

        Return Comun.EstadosAplicacion.navegando

    End Function

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Movimientos Caja"
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "movimientoscaja"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "movimientoscaja"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Movimientos Caja"
        End Get
    End Property

    Public Overrides Function ObtieneBD() As Object
        bd = Utilidades.NuevoContextoCOASVD
        Return bd
    End Function

    ''' <summary>
    ''' Starts from the AP.CONTAPAR permissions of the current user, then turns off new, modify and
    ''' delete, so records cannot be created, changed or removed from here; posting happens only
    ''' through the action.
    ''' </summary>
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim vPermisos As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.CONTAPAR", dsc.idUsuario)
        vPermisos.Nuevos = False
        vPermisos.Modificar = False
        vPermisos.Eliminar = False
        Return vPermisos
    End Function

    Private Sub Nuevo() Handles Me.BotonNuevoPulsado
        AbrirApEnPestaña(New ucFacturaRecibida, OtrosParametros)
    End Sub

    ''' <summary>
    ''' Link cells: the code opens the movement itself, the entry number opens the journal on that
    ''' movement's entry (idAsiento is read with .Value).
    ''' </summary>
    Private Sub ap_Enlazar(ByVal Celda As EditGridCellData, ByVal Defecto As Boolean) Handles Me.Enlazar

        Dim d As movimientoscaja = CType(gc.CurrentItem, movimientoscaja)

        Select Case Celda.Column.FieldName.ToLower
            Case "codigo"
                Dim vidMovimiento As Integer = d.idMovimiento
                AbrirApEnPestaña(New ucMovimientoCaja(vidMovimiento), OtrosParametros)
            Case "asientos.numeroasiento"
                Dim vidAsiento As Integer = d.idAsiento.Value
                AbrirApEnPestaña(New ucDiario(vidAsiento), OtrosParametros)
            Case Else
        End Select

    End Sub

    Private Sub ap_AntesGuardar(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, ByVal OpcionGuardado As Integer) Handles Me.AntesGuardar

    End Sub

    ''' <summary>
    ''' Queries go through the field bd, not the DataContext parameter. Only building the query is
    ''' retried, for at most 4 attempts in total, after which the error is rethrown. Errors raised
    ''' when the query runs in ToList are not caught here.
    ''' </summary>
    Function Obtienemovimientos(ByRef DataContext As Object, TextoBusqueda As String, FechaInicio As Date?, FechaFin As Date?, PendientesContabilizar As Boolean) As List(Of movimientoscaja)

        Dim qr As IQueryable(Of movimientoscaja)
        Dim ReintentosTotales As Integer = 0

Reintentar:
        Try

            If PendientesContabilizar Then
                qr = From x In bd.movimientoscaja.Include("cajas") Where x.FechaContabilizacion.HasValue = False
            Else
                qr = From x In bd.movimientoscaja.Include("cajas")
            End If

            If TextoBusqueda <> "" Then

                ' One-element parameter array for the dynamic Where; its single slot is left
                ' empty.
                Dim CamposAdic() As Object = New Object(0) {}
                ' Builds a dynamic LINQ filter from the typed text over the Importe and Codigo
                ' fields, joining terms with "and".
                Dim ExpresionBusqueda As String = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, New String() {"Importe"}, New String() {"Codigo"}, , , "and")
                qr = qr.Where(ExpresionBusqueda, CamposAdic)

            End If

            If FechaInicio.HasValue Then
                qr = From x In qr Where x.Fecha >= FechaInicio.Value
            End If
            If FechaFin.HasValue Then
                ' The end bound is exclusive; with an end date of the 15th the caller passes the
                ' 16th at midnight, so a movement on the 15th at 23:59 is still included.
                qr = From x In qr Where x.Fecha < FechaFin.Value
            End If

        Catch ex As Exception
            ReintentosTotales += 1
            If ReintentosTotales > 3 Then
                Throw
            Else
                GoTo Reintentar
            End If
        End Try

        ' Newest movements first; the query runs here, outside the retry block.
        Return (From x In qr Order By x.Fecha Descending).ToList

    End Function

    Private Sub BtBuscar_Click(sender As Object, e As RoutedEventArgs)
        ObtienemovimientosAsync(bd, False)
    End Sub

    ''' <summary>
    ''' Clears dates and search text so the next search lists every pending movement whatever its
    ''' date.
    ''' </summary>
    Private Sub cbPendientesCont_Checked(sender As Object, e As RoutedEventArgs)
        teFechaFin.EditValue = Nothing
        teFechaInicio.EditValue = Nothing
        teBusqueda.EditValue = ""
    End Sub

    Private Sub ucMovimientosCaja_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion
        Select Case idAccion
            Case 1
                Try
                    If gc.ElementosSeleccionados.Count = 0 Then
                        DXMessageBox.Show("Seleccione los movimientos a contabilizar", "Atención")
                    Else
                        DXSplashScreen.Show(Of SplashScreenJalberen)()
                        DXSplashScreen.SetState("Contabilizando Facturas ...")
                        ' Open fiscal years and their accounts are read once before the loop and
                        ' reused for every movement.
                        Dim Ejercicios_Abiertos As List(Of ejercicioscontables) = (From x In bd.ejercicioscontables Where x.FechaCierre.HasValue = False).ToList
                        Dim CuentasEjAbiertos As List(Of cuentas) = (From x In bd.cuentas Where x.ejercicioscontables.FechaCierre.HasValue = False).ToList
                        Dim selitems As IEnumerable(Of movimientoscaja) = gc.SelectedItems.Cast(Of movimientoscaja)()
                        ' Movements are posted in ascending date order, so their entries are
                        ' created in that order.
                        Dim itemslist As List(Of movimientoscaja) = selitems.OrderBy(Function(x) x.Fecha).ToList
                        ' If any selected movement is already posted, nothing at all is posted.
                        If itemslist.Any(Function(x) x.FechaContabilizacion.HasValue) Then
                            DXSplashScreen.Close()
                            DXMessageBox.Show("Ya existe algún movimiento contabilizado de las seleccionados. Marque sólo las pendientes, pulse el botón de buscar y pruebe de nuevo.", "Atención")
                        Else

                            For Each m In itemslist
                                Try
                                    DXSplashScreen.SetState("Contabilizando movimiento " + m.Codigo)

                                    Dim vFecha As Date = m.Fecha.Date

                                    ' The year whose range contains the movement's date, both ends
                                    ' inclusive; with no match the movement is rejected below.
                                    Dim Ej As ejercicioscontables = Ejercicios_Abiertos.FirstOrDefault(Function(x) x.FechaInicio <= vFecha And x.FechaFin >= vFecha)

                                    If Ej IsNot Nothing Then

                                        Dim A As New asientos

                                        With A
                                            ' Entry time comes from the database server.
                                            Dim vAhora As Date = AhoraSqlServer(bd)
                                            .Fecha = m.Fecha
                                            .idEjercicio = Ej.idEjercicio
                                            .Importe = m.Importe
                                            .Tipo = TiposAsientos.Asiento
                                            A.EstableceNumeroAsiento(bd)
                                            .FechaIntroduccion = vAhora
                                            .idUsuario = idUsuario
                                        End With

                                        ' One apunte per movement detail: money in goes to Debe,
                                        ' money out to Haber, and the detail's Identificacion
                                        ' becomes the concept.
                                        For Each DM As bdCOASVD.detallesmovimientoscaja In m.detallesmovimientoscaja
                                            Dim d As New apuntes
                                            With d
                                                .asientos = A
                                                ' A cash key without an account uses account
                                                ' 5592000000; either account must exist in the
                                                ' entry's year, or First throws and that movement
                                                ' fails.
                                                If DM.clavescaja.CuentaContable = "" Then
                                                    .idCuenta = CuentasEjAbiertos.Where(Function(x) x.idEjercicio = A.idEjercicio And x.NumeroCuenta = "5592000000").First.idCuenta
                                                Else
                                                    .idCuenta = CuentasEjAbiertos.Where(Function(x) x.idEjercicio = A.idEjercicio And x.NumeroCuenta = DM.clavescaja.CuentaContable).First.idCuenta
                                                End If
                                                .Haber = DM.ImporteSalida
                                                .Debe = DM.ImporteEntrada
                                                .Concepto = DM.Identificacion
                                            End With
                                            A.apuntes.Add(d)
                                        Next

                                        bd.asientos.AddObject(A)

                                        ' Marks the movement as posted on the entry's date and
                                        ' links it to the entry, so both are saved together.
                                        m.FechaContabilizacion = A.Fecha.Date
                                        m.asientos = A

                                        ' Each movement is saved on its own; movements saved
                                        ' earlier stay posted if a later one fails, and the
                                        ' failure stops the loop.
                                        Try
                                            bd.SaveChanges()
                                        Catch
                                            m.FechaContabilizacion = Nothing
                                            m.asientos = Nothing
                                            ' Undoes the posting marks and removes the new entry
                                            ' and its lines from the context, iterating over a
                                            ' copy because deleting changes A.apuntes.
                                            For Each ap In A.apuntes.ToList
                                                bd.DeleteObject(ap)
                                            Next
                                            bd.DeleteObject(A)
                                            Throw
                                        End Try
                                    Else
                                        Throw New Exception("El movimiento " + m.Codigo + " no pertenece a los ejercicios abiertos. Fecha: " + m.Fecha.ToShortDateString)
                                    End If
                                Catch ex As Exception
                                    ' Adds the movement code to the message; the outer handler
                                    ' reports it and closes the splash screen.
                                    Throw New Exception("Error contabilizando el movimiento " + m.Codigo + ". " + ex.Message, ex)
                                End Try
                            Next

                            DXSplashScreen.Close()

                            ' Reached only when every selected movement was saved, so the count
                            ' equals the entries created.
                            DXMessageBox.Show(itemslist.Count.ToString + " Asientos Generados", "Atención")
                            ' Reloads with Refrescar so posted movements show their entry or leave
                            ' the pending list.
                            Me.EstableceDCPrincipal(, , True)

                        End If
                    End If

                Catch ex As Exception
                    ErrorNoControladoAp(Me, ex)
                    If DXSplashScreen.IsActive Then DXSplashScreen.Close()
                    DXMessageBox.Show(ex.Message, "Error")
                Finally
                    ContenedorAplicacion.IsEnabled = True
                    If DXSplashScreen.IsActive Then DXSplashScreen.Close() 'Importante (por ejemplo Si salta un Inputbox al obtener fichas)
                End Try
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Async Sub, so callers continue without waiting and errors are shown here rather than
    ''' returned. Filter values are read from the editors before any await, while still on the UI
    ''' thread.
    ''' </summary>
    Async Sub ObtienemovimientosAsync(bd As COASVDEntities, Background As Boolean)

        Dim movs As New List(Of movimientoscaja)

        Dim TextoBusqueda As String = tsl5.Extensiones.ObjetExtensions.ObjetoNothingAVacio(teBusqueda.EditValue)
        Dim FechaInicio As Date? = teFechaInicio.EditValue
        Dim FechaFin As Date? = teFechaFin.EditValue
        ' Adds one day because Obtienemovimientos treats the end date as exclusive.
        If FechaFin.HasValue Then FechaFin = FechaFin.Value.AddDays(1)
        ' The pending filter follows the pending mode set in EstableceDCPrincipal (OPAR=PC, where
        ' the check box is hidden) or the check box.
        Dim PendientesContabilizar As Boolean = Me.PendientesContabilizar OrElse cbPendientesCont.IsChecked

        Try

            ' A background load runs the query on a worker thread with the container disabled;
            ' otherwise it runs on the UI thread behind the splash screen.
            If Background Then
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub() movs = Me.Obtienemovimientos(bd, TextoBusqueda, FechaInicio, FechaFin, PendientesContabilizar))
            Else
                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)()
                DXSplashScreen.SetState("Buscando Movimientos Caja ...")
                movs = Me.Obtienemovimientos(bd, TextoBusqueda, FechaInicio, FechaFin, PendientesContabilizar)
            End If

            ' The same list feeds the grid and the control's DataContext.
            gc.ItemsSource = movs
            Me.DataContext = movs

        Catch ex As Exception
            If DXSplashScreen.IsActive Then DXSplashScreen.Close() 'Importante (por ejemplo Si salta un Inputbox al obtener fichas)
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then DXSplashScreen.Close() 'Importante (por ejemplo Si salta un Inputbox al obtener fichas)
        End Try

    End Sub

End Class
