' Lists cheque records ("talones") in a grid, filtered by search text, a date range and a
' pending-only flag, and posts the selected ones to the ledger as journal entries. Loading goes
' from EstableceDCPrincipal or the search button to ObtieneTalonesAsync, which reads the filter
' controls and calls ObtieneTalones, either on a worker thread or behind a splash screen. Posting
' runs from action 1 in ucTalones_EjecutarAccion and ends by reloading the grid. Every query and
' save goes through the shared bd context, so ObtieneBD must have run before any of them.
Imports System.Linq.Dynamic
Imports System.Windows
Imports DevExpress.Xpf.Core

Public Class ucTalones
    Inherits tsWPF.tsUserControl

    ''' <summary>
    ''' Entity context shared by loading, link lookups and posting; each call to ObtieneBD replaces
    ''' it, and posted entries are added to and saved through whichever context it holds.
    ''' </summary>
    Dim bd As bdCOASVD.COASVDEntities
    ''' <summary>
    ''' When True, quick search is hidden, loading is forced in EstableceDCPrincipal and every
    ''' loaded row is preselected.
    ''' </summary>
    Dim PendientesContabilizar As Boolean

    Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub
    ''' <summary>
    ''' Sets the default filter: the end date is today and the start date is 30 days earlier, so the
    ''' range covers 31 days counting both ends.
    ''' </summary>
    Public Overrides Sub Cargado()
        If PendientesContabilizar = True Then
            BusquedaRapida.Visibility = Visibility.Collapsed
        End If
        ContenedorAplicacion.btGuardar.IsVisible = False
        ContenedorAplicacion.siEstado.IsVisible = False
        GridSeleccion = gc
        Dim fIni As Date
        Dim fFin As Date
        fFin = Date.Today
        fIni = fFin.AddDays(-30)
        teFechaFin.EditValue = fFin
        teFechaInicio.EditValue = fIni
        If PendientesContabilizar = True Then
            BusquedaRapida.Visibility = Visibility.Collapsed
            ' The checkbox column plus SelectAll leaves every row ticked, ready for the posting
            ' action.
            tv.ShowCheckBoxSelectorColumn = True
            gc.SelectAll()
        End If

    End Sub

    ''' <summary>
    ''' Only reloads when a background load, a refresh or pending mode is requested; otherwise the
    ''' grid keeps its rows until the search button is used. It always reports the Grid state.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion

        If (Background Or Refrescar Or PendientesContabilizar) Then
            ' Async Sub that is not awaited, so the action list below is filled while the load may
            ' still be running.
            ObtieneTalonesAsync(bd, Background)
        End If
        Dim acciones As New List(Of tsWPF.Accion)
        ' idAccion 1 is the value matched by the Select Case in ucTalones_EjecutarAccion.
        acciones.Add(New tsWPF.Accion With {.idAccion = 1, .Descripcion = "CONTABILIZAR TALONES SELECCIONADOS"})
        ContenedorAplicacion.cbAcciones.ItemsSource = acciones
        ' With the single action added above this is always true, so action 1 starts selected.
        If acciones.Count > 0 Then
            ContenedorAplicacion.beAcciones.EditValue = acciones.First.idAccion
        End If
        Return tsWPF.Comun.EstadosAplicacion.Grid

    End Function

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Talones"
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual() As String
        Get
            Return "talones"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase() As String
        Get
            Return "talones"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro() As String
        Get
            Return "talones"
        End Get
    End Property

    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False)
        Return bd
    End Function

    ''' <summary>
    ''' The permission flags read for the current user are kept, except new, modify and delete,
    ''' which are forced off whatever was stored.
    ''' </summary>
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ObtienePermisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.CONTAPAR", bdCOASVD.Utilidades.dsc.idUsuario)
        ObtienePermisos.Nuevos = False
        ObtienePermisos.Modificar = False
        ObtienePermisos.Eliminar = False
    End Function

    Private Sub Nuevo() Handles Me.BotonNuevoPulsado
        AbrirApEnPestaña(New ucFacturaRecibida(), OtrosParametros)
    End Sub

    ''' <summary>
    ''' Opens the record behind the clicked cell in a new tab, chosen by the lower-cased field name
    ''' of the column.
    ''' </summary>
    Private Sub ap_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        Dim reg As bdCOASVD.talones = gc.CurrentItem
        Select Case Celda.Column.FieldName.ToLower
            Case "idtalon", "codigohp"
                Dim idRegistro As Integer = reg.idTalon
                AbrirApEnPestaña(New ucTalon(idRegistro), OtrosParametros)
            Case "asientos.numeroasiento"
                ' idAsiento is nullable; Value needs the cheque to have been posted already.
                Dim idRegistro As Integer = reg.idAsiento.Value
                AbrirApEnPestaña(New ucDiario(idRegistro), OtrosParametros)
            Case "facturasrecibidas.numerofactura"
                Dim idRegistro As Integer = reg.FacturasRecibidas.idFactura
                AbrirApEnPestaña(New ucFacturaRecibida(idRegistro), OtrosParametros)
        End Select

    End Sub

    Private Sub ap_AntesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, OpcionGuardado As Integer) Handles Me.AntesGuardar

    End Sub

    ''' <summary>
    ''' Builds the query against the bd field, applying the optional filters one after another;
    ''' includes of cajas and FacturasRecibidas load the relations used by the links and by posting.
    ''' Results come newest first.
    ''' </summary>
    Public Function ObtieneTalones(ByRef DataContext As Object, TextoBusqueda As String, FechaInicio As Date?, FechaFin As Date?, SoloPendientesContabilizar As Boolean) As List(Of bdCOASVD.talones)

        Dim q As IQueryable(Of bdCOASVD.talones)
        Dim lista As List(Of bdCOASVD.talones) = Nothing

        Dim CuantasVeces As Integer = 0
        ' Up to four attempts are made (CuantasVeces 0 to 3) to get past a dropped MySQL
        ' connection. After the fourth failure the exception is rethrown to the caller.
        While CuantasVeces <= 3 'Intento evitar el error MySql.Data.MySqlClient.MySqlException (0x80004005): Connection Reset by Peer
            Try
                If SoloPendientesContabilizar Then
                    q = bd.talones.Include("cajas").Include("FacturasRecibidas").Where(Function(x) x.FechaContabilizacion.HasValue = False)
                Else
                    q = bd.talones.Include("cajas").Include("FacturasRecibidas").AsQueryable
                End If

                If TextoBusqueda <> "" Then
                    Dim Param(0) As Object
                    Dim str As String = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda,
                                                                                 New String() {"Importe", "CodigoHP"},
                                                                                 New String() {"RazonSocial", "Concepto"},
                                                                                 New String() {"NIF"})
                    ' Dynamic LINQ string predicate, built from the search text over the listed
                    ' field groups.
                    q = q.Where(str, Param)
                End If
                If FechaInicio.HasValue Then
                    q = q.Where(Function(x) x.Fecha >= FechaInicio.Value)
                End If
                If FechaFin.HasValue Then
                    q = q.Where(Function(x) x.Fecha <= FechaFin.Value)
                End If
                ' ToList runs the query, so connection failures surface here and land in the retry
                ' handler.
                lista = q.OrderByDescending(Function(x) x.Fecha).ToList
                Exit While
            Catch ex As Exception
                CuantasVeces += 1
                If CuantasVeces > 3 Then
                    Throw
                End If
            End Try
        End While
        Return lista

    End Function

    ''' <summary>
    ''' Foreground load: blocks behind a splash screen instead of disabling the container.
    ''' </summary>
    Private Sub BtBuscar_Click(sender As Object, e As RoutedEventArgs) Handles btBuscar.Click
        ObtieneTalonesAsync(bd, False)
    End Sub

    ''' <summary>
    ''' Clears the dates and the text so the next search returns every pending cheque whatever its
    ''' date; it does not start a search itself.
    ''' </summary>
    Private Sub cbPendientesCont_Checked(sender As Object, e As RoutedEventArgs) Handles cbPendientesCont.Checked
        teFechaFin.EditValue = Nothing
        teFechaInicio.EditValue = Nothing
        teBusqueda.EditValue = ""
    End Sub

    ''' <summary>
    ''' Posts each selected cheque as one balanced entry. Checks run first: something selected,
    ''' nothing already posted, and each cheque has a contra account or a supplier. Exit Try skips
    ''' to Finally, which re-enables the container.
    ''' </summary>
    Private Sub ucTalones_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion
        Select Case idAccion
            Case 1 'CONTABILIZAR TALONES SELECCIONADOS
                Dim ListEjercicios As List(Of bdCOASVD.ejercicioscontables)
                Dim Cuentas As List(Of bdCOASVD.cuentas)
                Dim Talones As List(Of bdCOASVD.talones)
                Try
                    If gc.ElementosSeleccionados.Count = 0 Then
                        DXMessageBox.Show("Seleccione los talones a contabilizar", "Atención")
                    Else
                        ListEjercicios = bd.ejercicioscontables.Where(Function(x) x.FechaCierre.HasValue = False).ToList
                        ' Accounts of all open years are loaded once and then filtered in memory
                        ' for each cheque.
                        Cuentas = bd.cuentas.Where(Function(x) Not x.ejercicioscontables.FechaCierre.HasValue).ToList
                        Talones = gc.SelectedItems.Cast(Of bdCOASVD.talones).ToList
                        If Talones.Any(Function(x) x.FechaContabilizacion.HasValue) Then
                            DXMessageBox.Show("Ya Existe algún talón contabilizado de las seleccionados. Marque sólo los pendientes, pulse el botón de buscar y pruebe de nuevo.", "Atención")
                            Exit Try
                        End If
                        ' In VB a Nothing string equals "", so a null Contrapartida also counts as
                        ' empty here.
                        If Talones.Any(Function(x) x.Contrapartida = "" And Not x.idProveedor.HasValue) Then
                            DXMessageBox.Show("Existen talones que no tienen ni contrapartida ni proveedor.", "Atención")
                            Exit Try
                        End If
                        ' The date dialog is limited to the span from the earliest start to the
                        ' latest end of the open years; with no open years, First throws and the
                        ' outer Catch shows the error.
                        Dim fInicio As Date = ListEjercicios.OrderBy(Function(x) x.FechaInicio).First.FechaInicio
                        Dim fFin As Date = ListEjercicios.OrderByDescending(Function(x) x.FechaFin).First.FechaFin
                        Dim dxwFechaCont As New dxwFechaContabilizacion("Contabilización de Talones", Date.Today, fInicio, fFin)
                        If dxwFechaCont.ShowDialog Then
                            ' If the chosen date lies in no open year, ej is Nothing and the first
                            ' cheque raises the exception in the Else branch, which stops the
                            ' loop.
                            Dim ej As bdCOASVD.ejercicioscontables = ListEjercicios.FirstOrDefault(Function(x) x.FechaInicio <= dxwFechaCont.Fecha And x.FechaFin >= dxwFechaCont.Fecha)
                            DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)()
                            DXSplashScreen.SetState("Contabilizando Talones ...")
                            ' Each cheque gets its own entry and its own SaveChanges, so cheques
                            ' saved before a failure stay posted, and the wrapped exception skips
                            ' the rest.
                            For Each talon In Talones
                                Try
                                    DXSplashScreen.SetState("Contabilizando talón " & talon.idTalon)
                                    If Not ej Is Nothing Then
                                        Dim ApunteCliente As bdCOASVD.apuntes
                                        Dim ApunteCaja As bdCOASVD.apuntes
                                        Dim a As New bdCOASVD.asientos
                                        ' Entry time is taken from the database server.
                                        Dim ahora As DateTime = tsl5.bbdd.AhoraSqlServer(bd)
                                        a.Fecha = dxwFechaCont.Fecha
                                        a.idEjercicio = ej.idEjercicio
                                        a.Importe = talon.Importe
                                        a.Tipo = bdCOASVD.TiposAsientos.Talones
                                        a.EstableceNumeroAsiento(bd)
                                        a.FechaIntroduccion = ahora
                                        a.idUsuario = bdCOASVD.Utilidades.idUsuario
                                        ApunteCliente = New bdCOASVD.apuntes
                                        With ApunteCliente
                                            .asientos = a
                                            If talon.Contrapartida = "" Then
                                                ' Debit account: the supplier's ledger account when
                                                ' there is no contra account, otherwise the contra
                                                ' account, always within the entry's year; First
                                                ' throws if no such account exists.
                                                .idCuenta = Cuentas.Where(Function(x) x.idEjercicio = a.idEjercicio And x.NumeroCuenta = talon.proveedores.CuentaContable).First.idCuenta
                                            Else
                                                .idCuenta = Cuentas.Where(Function(x) x.idEjercicio = a.idEjercicio And x.NumeroCuenta = talon.Contrapartida).First.idCuenta
                                            End If
                                            ' Both lines carry the full amount: a cheque of 150
                                            ' debits 150 here and credits 150 to the cash box
                                            ' account, so the entry balances.
                                            .Debe = talon.Importe
                                            .Haber = 0
                                            ' Trim removes the trailing space when RazonSocial is
                                            ' empty, e.g. 1234 and "" give "1234".
                                            .Concepto = (talon.NumeroTalon.ToString & " " & talon.RazonSocial).Trim
                                        End With
                                        a.apuntes.Add(ApunteCliente)
                                        ApunteCaja = New bdCOASVD.apuntes
                                        With ApunteCaja
                                            .asientos = a
                                            .idCuenta = Cuentas.Where(Function(x) x.idEjercicio = a.idEjercicio And x.NumeroCuenta = talon.cajas.CuentaContable).First.idCuenta
                                            .Debe = 0
                                            .Haber = talon.Importe
                                            .Concepto = (talon.NumeroTalon.ToString & " " & talon.RazonSocial).Trim
                                        End With
                                        a.apuntes.Add(ApunteCaja)
                                        bd.asientos.AddObject(a)
                                        ' Setting the posting date and the entry link before the
                                        ' save keeps the cheque out of pending searches and makes
                                        ' the already-posted check reject it.
                                        talon.FechaContabilizacion = a.Fecha
                                        talon.asientos = a
                                        bd.SaveChanges()
                                    Else
                                        Throw New Exception("El talón " & talon.NumeroTalon & " no pertenece a los ejercicios abiertos. Fecha: " & talon.Fecha.ToShortDateString)
                                    End If
                                Catch ex As Exception
                                    ' Adds the cheque id to the message; the outer Catch logs it
                                    ' and shows it.
                                    Throw New Exception("Error contabilizando el talón " & talon.idTalon.ToString & ". " & ex.Message, ex)
                                End Try

                            Next
                            DXSplashScreen.Close()
                            ' Reached only when every cheque posted, so the count equals the
                            ' number selected.
                            DXMessageBox.Show(Talones.Count.ToString & " Asientos Generados", "Atención")
                            ' Refrescar True forces a reload, so posted cheques show their new
                            ' state.
                            EstableceDCPrincipal(False, False, True)
                        End If
                    End If
                Catch ex As Exception
                    ErrorNoControladoAp(Me, ex)
                    If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
                    DXMessageBox.Show(ex.Message, "Error")
                Finally
                    ' Runs on every path, including early exits and a cancelled date dialog.
                    ContenedorAplicacion.IsEnabled = True
                    If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
                End Try
        End Select
    End Sub

    ''' <summary>
    ''' Async Sub, so callers cannot await it; all errors are caught and shown here. The filter
    ''' values are read from the controls before any thread switch, because WPF controls may only be
    ''' touched on the UI thread.
    ''' </summary>
    Public Async Sub ObtieneTalonesAsync(bd As bdCOASVD.COASVDEntities, Background As Boolean)
        Try
            Dim TextoBusqueda As String = tsl5.Extensiones.ObjetExtensions.ObjetoNothingAVacio(teBusqueda.EditValue)
            Dim FechaInicio As Date? = teFechaInicio.EditValue
            Dim FechaFin As Date? = teFechaFin.EditValue
            ' IsChecked is nullable; Nothing converts to False.
            Dim SoloPendientesContabilizar As Boolean = cbPendientesCont.IsChecked
            Dim lt As New List(Of bdCOASVD.talones)
            If Background Then
                ContenedorAplicacion.IsEnabled = False
                ' Background path: the container is disabled while the query runs on the thread
                ' pool, and the await returns to the UI thread before the grid is assigned.
                Await Task.Run(Sub()
                                   lt = ObtieneTalones(bd, TextoBusqueda, FechaInicio, FechaFin, SoloPendientesContabilizar)
                               End Sub)

            Else
                If DXSplashScreen.IsActive = False Then DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)()
                DXSplashScreen.SetState("Buscando Movimientos Caja ...")
                lt = ObtieneTalones(bd, TextoBusqueda, FechaInicio, FechaFin, SoloPendientesContabilizar)
            End If
            ' Grid and DataContext share the same list instance.
            gc.ItemsSource = lt
            Me.DataContext = lt
        Catch ex As Exception
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ' Re-enables the container and closes any splash screen whether the load succeeded or
            ' failed.
            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()

        End Try
    End Sub

End Class
