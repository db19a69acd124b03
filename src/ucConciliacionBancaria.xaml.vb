' Lets a user reconcile a cash account's ledger entries (apuntes) against its bank-statement
' movements for one month, inside the tsWPF application shell. ObtieneBD creates the context in
' bd, which every other member reads, so it has to run before EstableceDCPrincipal. That method
' creates or loads the reconciliation, makes it the DataContext and fills both grids through
' ObtieneExtractosYApuntes, which runs again whenever the year, month or cash account changes.
' Ticking rows, by hand or through the automatic action, updates the two totals on the
' reconciliation, and saving is refused unless those totals agree to two decimals.
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Bars
Imports System.Windows.Controls
Imports System.ComponentModel
Imports System.Windows.Data
Imports System.Data.Entity
Imports tsWPF
Imports bdCOASVD
Imports VelreRex.Comun

Public Class ucConciliacionBancaria
    Inherits tsUserControl
    ''' <summary>
    ''' Context created by ObtieneBD; every query in this control goes through it, so it must be set
    ''' before any other member runs.
    ''' </summary>
    Dim bd As COASVDEntities
    ''' <summary>
    ''' Id of the reconciliation to open; Nothing means a new one. Set by the constructor and
    ''' cleared when a new record is built.
    ''' </summary>
    Friend _idConciliacion As Integer?
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        Dim resultado As tsWPF.Comun.EstadosAplicacion
        Dim conba As conciliacionesbancarias
        ' Only cash accounts that have an IBAN can be picked, so the combo and the default below
        ' come from the same filtered list.
        Dim listcajas As List(Of cajas) = (From x In bd.cajas Where x.IBAN IsNot Nothing).ToList
        cbCaja.ItemsSource = listcajas
        ' A new record is built when the shell is in Nuevo state, no id was given, or the caller
        ' forces it; otherwise the stored one is loaded.
        If (Estado = EstadosAplicacion.Nuevo OrElse _idConciliacion Is Nothing) Or FuerzaNuevo Then
            conba = New conciliacionesbancarias
            Me.DataContext = conba
            conba.FechaConciliacion = Now
            ' Defaults to the first account with an IBAN; First throws if there is none.
            conba.idCaja = listcajas.First(Function(x) x.IBAN IsNot Nothing).idCaja
            _idConciliacion = Nothing
            resultado = EstadosAplicacion.Nuevo
        Else
            ' First throws if the id is not found in conciliacionesbancarias.
            conba = (From x In bd.conciliacionesbancarias Where x.idConciliacion = _idConciliacion.Value).First
            resultado = EstadosAplicacion.Modificar
        End If
        Me.DataContext = conba
        ' Grids are filled only after DataContext is set, since the total calculations read the
        ' record from there.
        ObtieneExtractosYApuntes(conba)
        Return resultado
    End Function
    Public Overrides Function ObtieneBD() As Object
        bd = Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "conciliacionesbancarias"
        End Get
    End Property
    ''' <summary>
    ''' Key of the open record for the shell, e.g. "ConciliacionBancaria.12" for id 12, or a fixed
    ''' key while the record is new.
    ''' </summary>
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Estado = EstadosAplicacion.Nuevo Then
                Return "ConciliacionBancaria.Nuevo"
            Else
                Return "ConciliacionBancaria." & DirectCast(Me.DataContext, conciliacionesbancarias).idConciliacion.ToString
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Conciliación Bancaria"
        End Get
    End Property
    Public Sub New(Optional ByVal idConciliacion As System.Nullable(Of Integer) = Nothing)
        ' Llamada necesaria para el diseñador.
        InitializeComponent()
        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        _idConciliacion = idConciliacion
    End Sub
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

        Dim acciones As New List(Of Accion)
        ' The id 1 given here is the value ucConciliacionBancaria_EjecutarAccion matches to run
        ' the automatic reconciliation.
        acciones.Add(New Accion With {.idAccion = 1, .Descripcion = "CONCILIACIÓN AUTOMÁTICA"})
        ContenedorAplicacion.cbAcciones.ItemsSource = acciones
        If acciones.Count > 0 Then ContenedorAplicacion.beAcciones.EditValue = acciones.First.idAccion

        ' Only templates with code CONBAN are offered, the one code
        ' ucConciliacionBancaria_ImprimirPlantilla prints; the first is preselected.
        Dim plants = Comun.ObtienePlantillasPorCodigo(bd, New String() {"CONBAN"})
        ContenedorAplicacion.cbPlantillaAImprimir.ItemsSource = plants
        If plants.Count > 0 Then ContenedorAplicacion.bePlantilla.EditValue = plants.First.idPlantilla


    End Sub
    Public Overrides Sub EstableceTitulo()
        If Estado = EstadosAplicacion.Modificar Then
            Dim conba = DirectCast(Me.DataContext, conciliacionesbancarias)
            docpanel.Caption = "Conciliación Bancaria " & conba.idConciliacion.ToString
            docpanel.Tag = "Conciliacion Bancaria." & conba.idConciliacion.ToString
        Else
            docpanel.Caption = "Conciliación Bancaria Nueva"
            docpanel.Tag = "Conciliacion Bancaria.Nueva"
        End If
    End Sub
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim permiso As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.CONTABILIDAD", Utilidades.dsc.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\Contabilidad\ucConciliacionBancaria.xaml.vb")
        Return permiso
    End Function
    Public Overrides Sub Cargado()
        ' Sets the type the shell uses for its search control and fills the month combo.
        Tipo_ucControlBusqueda = GetType(ucExtractosBancarios)
        cbMes.ItemsSource = tsl5.Utilidades.Meses
    End Sub
    ''' <summary>
    ''' Loads the ledger entries and bank movements this reconciliation can use and binds them to
    ''' the two grids. Nothing is loaded until both year and month are set. Any error closes the
    ''' splash screen, is logged and shown, and leaves the grids as they were.
    ''' </summary>
    Private Sub ObtieneExtractosYApuntes(ra As conciliacionesbancarias)

        Try
            If ra.Año.HasValue And ra.Mes.HasValue Then
                If Not DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Show(Of SplashScreenJalberen)(System.Windows.WindowStartupLocation.CenterScreen, Nothing, DevExpress.Xpf.Core.SplashScreenClosingMode.Default)
                DevExpress.Xpf.Core.DXSplashScreen.SetState("Obteniendo Movimientos Bancarios y apuntes, por favor espere ...")
                Dim fechainicio As Date = #1/1/2020#
                Dim fechafin As Date = New Date(ra.Año.Value, ra.Mes.Value, Date.DaysInMonth(ra.Año.Value, ra.Mes.Value))
                ' Ledger entries are tied to the cash account through its CuentaContable; First
                ' throws if idCaja does not exist.
                Dim cc As String = bd.cajas.First(Function(x) x.idCaja = ra.idCaja).CuentaContable
                ' Only entries on the ledger account whose number equals the cash account's
                ' CuentaContable, dated on or after fechainicio, are loaded. Among those, an entry
                ' is kept if it is unreconciled and dated no later than FechaFin, dated within the
                ' period, or already in this reconciliation.
                Dim apuntes = (From x In bd.apuntes.Include(Function(i) i.conciliacionesbancarias).Include(Function(i) i.asientos) _
                               Where x.asientos.Fecha >= fechainicio And x.cuentas.NumeroCuenta = cc And
                                   ((x.idConciliacion Is Nothing And x.asientos.Fecha <= ra.FechaFin) Or (x.asientos.Fecha >= ra.FechaInicio And x.asientos.Fecha <= ra.FechaFin) Or
                                   x.idConciliacion = ra.idConciliacion)).ToList

                ' A movement qualifies under the same rules as entries, tested on its operation
                ' date or its value date, so one inside the period by either date is included;
                ' only movements from this cash account's statements are read.
                Dim movimientos = (From x In bd.movimientosbancarios.Include(Function(i) i.conciliacionesbancarias) _
                                   Where x.extractosbancarios.idCaja = ra.idCaja And
                                       ((x.idConciliacion Is Nothing And x.FechaOperacion <= ra.FechaFin) Or (x.FechaOperacion >= ra.FechaInicio And x.FechaOperacion <= ra.FechaFin) Or
                                       (x.idConciliacion Is Nothing And x.FechaValor <= ra.FechaFin) Or (x.FechaValor >= ra.FechaInicio And x.FechaValor <= ra.FechaFin) Or
                                       x.idConciliacion = ra.idConciliacion)).ToList
                ' Every loaded row is pointed at the open reconciliation through
                ' ConciliacionActual_TMP.
                For Each apu In apuntes
                    apu.ConciliacionActual_TMP = ra
                Next
                For Each mov In movimientos
                    mov.ConciliacionActual_TMP = ra
                Next

                gcApuntes.ItemsSource = apuntes
                gcMovimientos.ItemsSource = movimientos
            End If
        Catch ex As Exception
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
            ErrorNoControladoAp(Me, ex)
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        Finally
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Year, month and cash account decide which rows qualify, so a change to any of them reloads
    ''' the grids; other fields change nothing here.
    ''' </summary>
    Private Sub ucConciliacionBancaria_CampoActualizado(sender As Object, e As DataTransferEventArgs) Handles Me.CampoActualizado
        Dim pr As PropiedadesTS = sender.parent.propiedadests
        If pr IsNot Nothing Then
            Dim aque As conciliacionesbancarias = DirectCast(Me.DataContext, conciliacionesbancarias)

            Select Case pr.NombreCampo.ToLower
                Case "año", "mes", "idcaja"
                    ObtieneExtractosYApuntes(aque)
                Case Else

            End Select
        End If
    End Sub
    ''' <summary>
    ''' Ticks entries and movements that pair up by amount. Unticked entries are grouped by Saldo
    ''' and unticked movements by Importe; an entry group matches the first movement group with the
    ''' same count and the same sum, which for groups of one value means the same amount and the
    ''' same number of rows. For example, three entries of 100 (sum 300) match three movements of
    ''' 100 but not two; then both groups are ticked and cont grows by 3.
    ''' </summary>
    Private Sub ConciliacionAutomatica()
        Try
            If Not DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Show(Of SplashScreenJalberen)(System.Windows.WindowStartupLocation.CenterScreen, Nothing, DevExpress.Xpf.Core.SplashScreenClosingMode.Default)
            DevExpress.Xpf.Core.DXSplashScreen.SetState("Conciliando automáticamente movimientos bancarios y apuntes, por favor espere ...")

            Dim apuntes = DirectCast(gcApuntes.ItemsSource, List(Of apuntes))
            Dim extractos = DirectCast(gcMovimientos.ItemsSource, List(Of movimientosbancarios))

            Dim apuntesagsaldo = apuntes.Where(Function(x) x.Conciliado = False).GroupBy(Function(x) x.Saldo)
            Dim extractosagimporte = extractos.Where(Function(x) x.Conciliado = False).GroupBy(Function(x) x.Importe)
            Dim cont As Integer = 0
            For Each apunt In apuntesagsaldo
                Dim extr = extractosagimporte.FirstOrDefault(Function(x) x.Count = apunt.Count And x.Sum(Function(y) y.Importe) = apunt.Sum(Function(z) z.Saldo))
                If extr IsNot Nothing Then
                    cont += apunt.Count
                    For Each ext In extr
                        ext.Conciliado = True
                    Next
                    For Each apu In apunt
                        apu.Conciliado = True
                    Next
                End If
            Next
            ' Totals are recomputed from the ticked rows so the save check sees the new marks.
            CalculaTotalesApuntes()
            CalculaTotalesMovimientos()
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
            DevExpress.Xpf.Core.DXMessageBox.Show("Se han conciliado " & cont.ToString & " apuntes y movimientos bancarios", "Conciliación Automática")
        Catch ex As Exception
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
            ErrorNoControladoAp(Me, ex)
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        Finally
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Dispatches the shell's action menu; only id 1, added in EstableceDataContextSecundarios,
    ''' does anything.
    ''' </summary>
    Private Sub ucConciliacionBancaria_EjecutarAccion(sender As Object, e As ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion
        Select Case idAccion
            Case 1
                ConciliacionAutomatica()
            Case Else

        End Select
    End Sub
    Private Sub tvApuntes_ValidateRow(sender As Object, e As GridRowValidationEventArgs) Handles tvApuntes.ValidateRow
        CalculaTotalesApuntes()
    End Sub
    ''' <summary>
    ''' TotalApuntes is the sum of Saldo over ticked entries, 0 when none is ticked.
    ''' </summary>
    Private Sub CalculaTotalesApuntes()
        Dim conba As conciliacionesbancarias = DirectCast(Me.DataContext, conciliacionesbancarias)
        Dim apuntes = DirectCast(gcApuntes.ItemsSource, List(Of apuntes))
        conba.TotalApuntes = (From x In apuntes Where x.Conciliado = True).Sum(Function(y) y.Saldo)
    End Sub
    ''' <summary>
    ''' TotalMovimientosBancarios is the sum of Importe over ticked movements, 0 when none is
    ''' ticked.
    ''' </summary>
    Private Sub CalculaTotalesMovimientos()
        Dim conba As conciliacionesbancarias = DirectCast(Me.DataContext, conciliacionesbancarias)
        Dim mov = DirectCast(gcMovimientos.ItemsSource, List(Of movimientosbancarios))
        conba.TotalMovimientosBancarios = (From x In mov Where x.Conciliado = True).Sum(Function(y) y.Importe)
    End Sub
    ''' <summary>
    ''' Commits the edit first so the new Conciliado value is in the row before the total is summed;
    ''' otherwise the sum would still use the old value.
    ''' </summary>
    Private Sub tvApuntes_CellValueChanging(sender As Object, e As CellValueChangedEventArgs) Handles tvApuntes.CellValueChanging
        tvApuntes.CommitEditing()
        CalculaTotalesApuntes()
    End Sub
    ''' <summary>
    ''' Same as for entries: commit, then recompute the movements total.
    ''' </summary>
    Private Sub tvMovimientos_CellValueChanging(sender As Object, e As CellValueChangedEventArgs) Handles tvMovimientos.CellValueChanging
        tvMovimientos.CommitEditing()
        CalculaTotalesMovimientos()
    End Sub
    ''' <summary>
    ''' Validates edited fields; any exception thrown inside becomes a critical validation error for
    ''' that field and marks the value invalid.
    ''' </summary>
    Private Sub ap_ValidarControl(sender As Object, e As DevExpress.Xpf.Editors.ValidationEventArgs, ByRef ev As ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles Me.ValidarControl
        Dim pr As PropiedadesTS = sender.parent.propiedadests
        Try
            If pr IsNot Nothing Then
                ' Clears the field's previous error first, so a corrected value leaves no stale
                ' message.
                ErroresValidacion.EliminaError("validando-" & pr.NombreCampo)
                Dim conba As conciliacionesbancarias = DirectCast(Me.DataContext, conciliacionesbancarias)
                Select Case pr.NombreCampo.ToLower
                    Case "año"
                        If e.Value IsNot Nothing Then
                            Dim v As Integer = e.Value
                            ' Accepted years run from 2019 to 2100 inclusive; 2018 or 2101 fails,
                            ' and an empty value is not checked.
                            If v < 2019 Or v > 2100 Then Throw New Exception("Valor del año incorrecto")
                        End If
                    Case Else

                End Select
            End If
        Catch ex As Exception
            ev = New ErrorValidacion("validando-" & If(pr IsNot Nothing, pr.NombreCampo, ""), sender, ex.Message, ex, DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical)
            e.IsValid = False
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the Conciliado cell of a movement read-only while its ConciliadoEn is not empty.
    ''' </summary>
    Private Sub tvMovimientos_ShowingEditor(sender As Object, e As ShowingEditorEventArgs)
        Dim movimiento As movimientosbancarios = gcMovimientos.GetRow(e.RowHandle)
        Select Case e.Column.FieldName.ToLower
            Case "conciliado"
                If movimiento.ConciliadoEn <> "" Then
                    e.Cancel = True
                    e.Handled = True
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Same rule for ledger entries: a non-empty ConciliadoEn blocks editing Conciliado.
    ''' </summary>
    Private Sub tvApuntes_ShowingEditor(sender As Object, e As ShowingEditorEventArgs)
        Dim apunte As apuntes = gcApuntes.GetRow(e.RowHandle)
        Select Case e.Column.FieldName.ToLower
            Case "conciliado"
                If apunte.ConciliadoEn <> "" Then
                    e.Cancel = True
                    e.Handled = True
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Opens the reconciliation the current row belongs to in a new tab, reading the entries grid
    ''' when the link comes from tvApuntes and the movements grid otherwise; the row must already
    ''' belong to a reconciliation.
    ''' </summary>
    Private Sub ucConciliacionBancaria_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        Select Case Celda.View.Name.ToLower
            Case "tvapuntes"
                Dim apu As apuntes = DirectCast(gcApuntes.CurrentItem, apuntes)
                Dim idc As Integer = apu.conciliacionesbancarias.idConciliacion
                FuncionesDinamicas.AbrirApEnPestaña(New ucConciliacionBancaria(idc), OtrosParametros)

            Case Else
                Dim mob As movimientosbancarios = DirectCast(gcMovimientos.CurrentItem, movimientosbancarios)
                Dim idc As Integer = mob.conciliacionesbancarias.idConciliacion
                FuncionesDinamicas.AbrirApEnPestaña(New ucConciliacionBancaria(idc), OtrosParametros)
        End Select
    End Sub
    ''' <summary>
    ''' Refuses the save unless both totals agree once rounded to two decimals, half away from zero:
    ''' 150.004 rounds to 150.00 and agrees with 150.00, while 150.006 rounds to 150.01 and does
    ''' not.
    ''' </summary>
    Private Sub ucConciliacionBancaria_AntesGuardar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, OpcionGuardado As Integer) Handles Me.AntesGuardar
        Dim cb As conciliacionesbancarias = DirectCast(Me.DataContext, conciliacionesbancarias)
        Dim ErroresValid As New Hashtable

        If Math.Round(cb.TotalApuntes, 2, MidpointRounding.AwayFromZero) <> Math.Round(cb.TotalMovimientosBancarios, 2, MidpointRounding.AwayFromZero) Then
            ErroresValid.Add("Almacenar-SUMA", "La suma de los apuntes debe coincidir con la de los movimientosbancarios")
        End If

        ' Errors are handed back through MensajesError and Cancelar only when at least one was
        ' found.
        If ErroresValid.Count > 0 Then
            MensajesError = ErroresValid
            Cancelar = True
        End If
    End Sub
    Private Sub ucConciliacionBancaria_ImprimirPlantilla(sender As Object, e As ItemClickEventArgs, idPlantilla As Integer) Handles Me.ImprimirPlantilla
        Try
            ' The template's code picks the report; First throws if idPlantilla is unknown, and
            ' the message is shown.
            Select Case bd.plantillas.First(Function(x) x.idPlantilla = idPlantilla).Codigo
                Case "CONBAN"
                    Dim conba As conciliacionesbancarias = DirectCast(Me.DataContext, conciliacionesbancarias)
                    Dim Informes As New List(Of bdCOASVD.InformeConciliacionBancaria)
                    ' The report is built from the cash account's ledger account and the
                    ' reconciliation's end date.
                    Dim inf As New InformeConciliacionBancaria(bd, conba.cajas.CuentaContable, conba.FechaFin)
                    Informes.Add(inf)
                    Comun.ImprimirPlantilla(bd, idPlantilla, Informes, False, 1, Nothing)
            End Select
        Catch ex As Exception
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub
    ''' <summary>
    ''' After the record is deleted its dock panel is removed, when both the panel and the dock
    ''' manager exist.
    ''' </summary>
    Private Sub ucConciliacionBancaria_DespuesEliminar(sender As Object) Handles Me.DespuesEliminar
        If Me.docpanel IsNot Nothing AndAlso tsWPF.Comun.dm IsNot Nothing Then
            tsWPF.Comun.dm.DockController.RemovePanel(Me.docpanel)
        End If
    End Sub
End Class
