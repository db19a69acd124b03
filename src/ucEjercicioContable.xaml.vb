' Edits one accounting exercise (ejercicioscontables) inside the tsWPF user-control framework.
' EstableceDCPrincipal either builds a new calendar-year exercise or loads one by _idEjercicio,
' then fills the entries grid and the accounts grid, which is filtered by the number length chosen
' in cbNivel. The shared bd context is created by ObtieneBD and replaced by several actions, so
' entities read through one context can outlive it. After a save, the id is kept for reloads and
' the user may copy the accounts of the previous exercise. The action list built in
' EstableceDataContextSecundarios feeds ap_EjecutarAccion, which dispatches by number to closing
' and opening entries, an Excel report built from a stored template, balance recalculation,
' renumbering and the 347 text file.
Imports System.Windows
Imports System.Windows.Controls
Imports bdCOASVD
Imports DevExpress.Spreadsheet
Imports DevExpress.Xpf
Imports DevExpress.Xpf.Core

Public Class ucEjercicioContable
    Inherits tsWPF.tsUserControl


    ''' <summary>
    ''' Registers ucEjerciciosContables as the search-control type the base class uses for this
    ''' record kind. Only the type is stored; no instance is built here.
    ''' </summary>
    Public Overrides Sub Cargado()
        Tipo_ucControlBusqueda = GetType(ucEjerciciosContables)
    End Sub

    ''' <summary>
    ''' Returns Insertando when it builds a new record and Editando when it loads a stored one. The
    ''' base class uses that value as the control's state, which Estado() later reports to
    ''' idRegistroAplicacionActual and EstableceTitulo.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        Dim csh As ejercicioscontables
        Dim Resultado As tsWPF.Comun.EstadosAplicacion
        ' A new record is built when the caller forces it or when no id has been set yet. Run on
        ' 15 Mar 2024, the defaults are opening date 15 Mar 2024, description "2024", and the
        ' range 1 Jan 2024 to 31 Dec 2024.
        If FuerzaNuevo OrElse _idEjercicio Is Nothing Then
            csh = New ejercicioscontables
            csh.FechaApertura = Now.Date
            csh.Descripcion = Now.Year.ToString
            csh.FechaInicio = New Date(Now.Year, 1, 1)
            csh.FechaFin = New Date(Now.Year, 12, 31)

            DataContext = csh
            ' Clearing the id makes a forced new record behave like a control opened without an
            ' id, so a later refresh builds another new record until ap_DespuesGuardar stores the
            ' saved id.
            _idEjercicio = Nothing
            Resultado = tsWPF.Comun.EstadosAplicacion.Insertando
        Else
            ' First throws when no exercise has this id, so the id must point at a stored row.
            csh = (From x In bd.ejercicioscontables Where x.idEjercicio = _idEjercicio).First
            Resultado = tsWPF.Comun.EstadosAplicacion.Editando
        End If

        DataContext = csh

        ' Entries are loaded together with their lines and each line's account in one query.
        gcAsientos.ItemsSource = (From x In bd.asientos.Include("apuntes.cuentas") Where x.idEjercicio = csh.idEjercicio).ToList
        ' On the first call the level list is filled and the level is set to the final-account
        ' length, and the accounts grid is filled through cbNivel_EditValueChanged when that
        ' EditValue change raises the event. Later calls keep the chosen level and refill the grid
        ' directly through ObtieneCuentas.
        If cbNivel.ItemsSource Is Nothing Then
            cbNivel.ItemsSource = cuentas.ListadoGruposCuentas()
            cbNivel.EditValue = cuentas.LongitudCuentaFinal
        Else
            ObtieneCuentas(csh)
        End If
        Return Resultado
    End Function

    ''' <summary>
    ''' Each call creates a fresh context and stores it in bd, which every query and SaveChanges in
    ''' this control then goes through.
    ''' </summary>
    Public Overrides Function ObtieneBD() As Object
        bd = Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function
    Public Overrides ReadOnly Property NombreTablaBase() As String
        Get
            Return "ejercicioscontables"
        End Get
    End Property
    ''' <summary>
    ''' The key "Ejercicio.&lt;Descripcion&gt;" matches the Tag that EstableceTitulo gives the
    ''' docking panel. A record being inserted always yields "Ejercicio.Nuevo".
    ''' </summary>
    Public Overrides ReadOnly Property idRegistroAplicacionActual() As String
        Get
            If Estado() = tsWPF.Comun.EstadosAplicacion.Insertando Then
                Return "Ejercicio.Nuevo"
            End If
            Return "Ejercicio." & DirectCast(DataContext, ejercicioscontables).Descripcion.ToString
        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro() As String
        Get
            Return "Ejercicio Contable"
        End Get
    End Property

    ''' <summary>
    ''' A Nothing id leaves the control to create a new exercise on the first EstableceDCPrincipal
    ''' call.
    ''' </summary>
    Public Sub New(Optional idEjercicio As Integer? = Nothing)

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        _idEjercicio = idEjercicio
    End Sub

    ''' <summary>
    ''' Shared context. ObtieneBD, GeneraAsientoRegularizacionYApertura and GeneraInformeContable
    ''' each replace it. After that, entities loaded through the previous context, such as the one
    ''' in DataContext, are no longer tracked by bd.
    ''' </summary>
    Private bd As COASVDEntities
    ''' <summary>
    ''' Key of the exercise that EstableceDCPrincipal loads; Nothing means a new one is built. It is
    ''' declared Friend, so code elsewhere in the assembly can also set it.
    ''' </summary>
    Friend _idEjercicio As Integer?
    Public Overrides Sub EstableceTitulo()
        ' Without a docking panel the control is hosted in a dxwGenerica window, whose title is
        ' set instead. The conversion fails if the hosting window is of another type.
        If docpanel Is Nothing Then
            Dim dwg As tsWPF.dxwGenerica = Windows.Window.GetWindow(Me)
            dwg.Title = "Agregar nuevo ejercicio"
        Else
            If Estado() = tsWPF.Comun.EstadosAplicacion.Editando Then
                Dim adh As ejercicioscontables = DataContext
                docpanel.Caption = "Ejercicio " & adh.Descripcion
                ' The Tag uses the same "Ejercicio.<Descripcion>" form as
                ' idRegistroAplicacionActual.
                docpanel.Tag = "Ejercicio." & adh.Descripcion
            Else
                docpanel.Caption = "Ejercicio Nuevo"
                docpanel.Tag = "Ejercicio.Nuevo"
            End If
        End If


    End Sub

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim pm = permisos.ObtienePermisos(bd, "AP.CONTABILIDAD", Utilidades.dsc.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\Contabilidad\ucEjercicioContable.xaml.vb")
        ' Whatever the stored permissions say, deleting an exercise is switched off here.
        pm.Eliminar = False
        Return pm
    End Function

    Private Sub ap_ValidarControl(sender As Object, e As Editors.ValidationEventArgs, ByRef ev As tsWPF.ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles Me.ValidarControl
        Dim cmp As tsWPF.PropiedadesTS = sender.parent.propiedadests
        If Not cmp Is Nothing Then
            Dim ej As ejercicioscontables = DataContext
        End If
    End Sub

    ''' <summary>
    ''' The level is the number of digits in an account number: at level 3 an account "572" is
    ''' listed and "5720000001" is not. Only accounts already linked to the exercise through
    ''' ra.cuentas are considered.
    ''' </summary>
    Private Sub ObtieneCuentas(ra As ejercicioscontables)
        Dim Nivel As Integer = cbNivel.EditValue

        Dim ctas = ra.cuentas.Where(Function(x) x.NumeroCuenta.Length = Nivel).ToList
        gcCuentas.ItemsSource = ctas
    End Sub

    ''' <summary>
    ''' Each change of level refills the accounts grid from the exercise in DataContext.
    ''' </summary>
    Private Sub cbNivel_EditValueChanged(sender As Object, e As Editors.EditValueChangedEventArgs) Handles cbNivel.EditValueChanged
        Dim ra As ejercicioscontables = DataContext
        ObtieneCuentas(ra)
    End Sub

    ''' <summary>
    ''' Opens a diary tab on the entry held in AsientoRegularizacion. This throws if the exercise
    ''' has no such entry linked.
    ''' </summary>
    Private Sub HlAsientoRegularizacion_Click(sender As Object, e As RoutedEventArgs)
        Dim id As Integer = DirectCast(DataContext, ejercicioscontables).AsientoRegularizacion.idAsiento
        FuncionesDinamicas.AbrirApEnPestaña(New ucDiario(id), OtrosParametros)
    End Sub

    ''' <summary>
    ''' The idAccion values 1 to 5 set here are the cases ap_EjecutarAccion switches on, so both
    ''' lists must change together. The first action is preselected.
    ''' </summary>
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

        Dim acc As New List(Of tsWPF.Accion)
        acc.Add(New tsWPF.Accion With {.idAccion = 1, .Descripcion = "GENERA ASIENTO CIERRE Y DE APERTURA"})
        acc.Add(New tsWPF.Accion With {.idAccion = 2, .Descripcion = "GENERA BALANCE DE SITUACION"})
        acc.Add(New tsWPF.Accion With {.idAccion = 3, .Descripcion = "RECALCULA SALDOS DE CUENTAS"})
        acc.Add(New tsWPF.Accion With {.idAccion = 4, .Descripcion = "REENUMERA ASIENTOS DIARIO 3"})
        acc.Add(New tsWPF.Accion With {.idAccion = 5, .Descripcion = "GENERA ARCHIVO 347"})

        ContenedorAplicacion.cbAcciones.ItemsSource = acc
        If acc.Count > 0 Then ContenedorAplicacion.beAcciones.EditValue = acc.First.idAccion
    End Sub

    ''' <summary>
    ''' Same as the AsientoRegularizacion link, but for the entry held in AsientoApertura.
    ''' </summary>
    Private Sub HlAsientoApertura_Click(sender As Object, e As RoutedEventArgs)
        Dim id As Integer = DirectCast(DataContext, ejercicioscontables).AsientoApertura.idAsiento
        FuncionesDinamicas.AbrirApEnPestaña(New ucDiario(id), OtrosParametros)
    End Sub

    ''' <summary>
    ''' Raised for link cells in the grids. The column's field name, compared in lower case, decides
    ''' whether the current entry opens in a diary tab or the current account opens in an account
    ''' tab. Other columns do nothing.
    ''' </summary>
    Private Sub ap_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        Select Case Celda.Column.FieldName.ToLower
            Case "idasiento"
                Dim idasiento As Integer = DirectCast(gcAsientos.CurrentItem, asientos).idAsiento
                FuncionesDinamicas.AbrirApEnPestaña(New ucDiario(idasiento), OtrosParametros)
            Case "idcuenta"
                Dim idcuenta As Integer = DirectCast(gcCuentas.CurrentItem, cuentas).idCuenta
                FuncionesDinamicas.AbrirApEnPestaña(New ucCuenta(idcuenta), OtrosParametros)
        End Select

    End Sub

    ''' <summary>
    ''' Runs after every save; storing the new id makes later refreshes load this record instead of
    ''' building a new one. The copy offer only appears for an exercise without FechaCierre whose
    ''' opening date falls in the current calendar year. The view is refreshed only if the user
    ''' accepts.
    ''' </summary>
    Private Sub ap_DespuesGuardar(sender As Object, e As Bars.ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar
        Dim ej As ejercicioscontables = DataContext
        _idEjercicio = ej.idEjercicio
        If ej.FechaCierre Is Nothing AndAlso ej.FechaApertura.Year = Now.Year Then
            Dim EjAnt = (From x In bd.ejercicioscontables Order By x.FechaInicio Descending Where x.FechaInicio < ej.FechaInicio).FirstOrDefault
            If DXMessageBox.Show("¿Desea copiar las cuentas del Ejercicio Anterior?", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                CopiaCuentas(ej)
                RefrescaUC(True, False)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Copies from the exercise with the latest FechaInicio before the new one's; with no such
    ''' exercise nothing happens and no message is shown. NuevoEjercicio must already be saved,
    ''' since its idEjercicio is written into every copied account.
    ''' </summary>
    Friend Sub CopiaCuentas(NuevoEjercicio As ejercicioscontables)
        Try
            Dim EjAnt = (From x In bd.ejercicioscontables Order By x.FechaInicio Descending Where x.FechaInicio < NuevoEjercicio.FechaInicio).FirstOrDefault
            If EjAnt Is Nothing Then Exit Sub

            ' The splash screen is shown only if not already up, and the Finally block closes it
            ' on every path.
            If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)()

            DXSplashScreen.SetState("Copiando Cuentas del Ejercicio " & EjAnt.Descripcion & " ...")

            ' Accounts are grouped by number length and copied shortest first (1, 2, 3, 4, then 10
            ' digits), so group accounts are added before the longer accounts below them. Accounts
            ' whose number has any other length are not copied.
            Dim ctas = EjAnt.cuentas.Where(Function(x) x.NumeroCuenta.Length = 1).ToList
            Dim ctas2 = EjAnt.cuentas.Where(Function(x) x.NumeroCuenta.Length = 2).ToList
            Dim ctas3 = EjAnt.cuentas.Where(Function(x) x.NumeroCuenta.Length = 3).ToList
            Dim ctasfin = EjAnt.cuentas.Where(Function(x) x.NumeroCuenta.Length = 4).ToList
            Dim ctas10 = EjAnt.cuentas.Where(Function(x) x.NumeroCuenta.Length = 10).ToList
            Dim numctas As Integer = 0
            For Each cta In ctas
                numctas += CopiaCuenta(NuevoEjercicio, cta)
            Next
            For Each cta In ctas2
                numctas += CopiaCuenta(NuevoEjercicio, cta)
            Next
            For Each cta In ctas3
                numctas += CopiaCuenta(NuevoEjercicio, cta)
            Next
            For Each cta In ctasfin
                numctas += CopiaCuenta(NuevoEjercicio, cta)
            Next
            For Each cta In ctas10
                numctas += CopiaCuenta(NuevoEjercicio, cta)
            Next

            ' All new accounts are written in one SaveChanges. If it throws, the error is shown
            ' and the count message is not.
            bd.SaveChanges()
            DXSplashScreen.Close()

            DXMessageBox.Show("Se han copiado " & numctas.ToString, "Información")
        Catch ex As Exception
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Returns 1 when it queues a copy and 0 when the new exercise already has an account with that
    ''' number, so the caller can sum the results into the count it reports. Name, flags, notes and
    ''' the twelve monthly budgets are copied; totals and balances are not. The new row is only
    ''' added to bd, not saved.
    ''' </summary>
    Friend Function CopiaCuenta(NuevoEjercicio As ejercicioscontables, CtaAnterior As cuentas) As Integer
        If Not NuevoEjercicio.cuentas.Any(Function(X) X.NumeroCuenta = CtaAnterior.NumeroCuenta) Then
            Dim cta As New cuentas
            cta.Denominacion = CtaAnterior.Denominacion
            cta.EsCuentaFinal = CtaAnterior.EsCuentaFinal
            cta.Mote = CtaAnterior.Mote
            cta.Observaciones = CtaAnterior.Observaciones
            cta.NumeroCuenta = CtaAnterior.NumeroCuenta
            cta.idEjercicio = NuevoEjercicio.idEjercicio

            cta.PresupuestoEnero = CtaAnterior.PresupuestoEnero
            cta.PresupuestoFebrero = CtaAnterior.PresupuestoFebrero
            cta.PresupuestoMarzo = CtaAnterior.PresupuestoMarzo
            cta.PresupuestoAbril = CtaAnterior.PresupuestoAbril
            cta.PresupuestoMayo = CtaAnterior.PresupuestoMayo
            cta.PresupuestoJunio = CtaAnterior.PresupuestoJunio
            cta.PresupuestoJulio = CtaAnterior.PresupuestoJulio
            cta.PresupuestoAgosto = CtaAnterior.PresupuestoAgosto
            cta.PresupuestoSeptiembre = CtaAnterior.PresupuestoSeptiembre
            cta.PresupuestoOctubre = CtaAnterior.PresupuestoOctubre
            cta.PresupuestoNoviembre = CtaAnterior.PresupuestoNoviembre
            cta.PresupuestoDiciembre = CtaAnterior.PresupuestoDiciembre

            bd.AddTocuentas(cta)
            Return 1
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Builds two entries in order: first the Tipo 99 entry of the exercise in DataContext, then
    ''' the Tipo 0 entry of the next exercise, which is the one with the smallest FechaInicio later
    ''' than this one's. It stops with a message when no next exercise exists or when the current
    ''' one already has FechaCierre. Any exception is shown and the splash screen closed.
    ''' </summary>
    Friend Sub GeneraAsientoRegularizacionYApertura()
        Try
            ' A fresh context starts without the pending changes of the previous bd, so the
            ' SaveChanges calls below write only what this method adds or deletes.
            bd = Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
            Dim ej As ejercicioscontables = DataContext
            Dim EjSig As ejercicioscontables = bd.ejercicioscontables.Where(Function(x) x.FechaInicio > ej.FechaInicio).OrderBy(Function(x) x.FechaInicio).FirstOrDefault()
            If EjSig Is Nothing Then
                DXMessageBox.Show("Antes debe crear el nuevo ejercicio", "Información")
                Exit Sub
            End If

            Dim EjecutarDeNuevo As Boolean = True
            If ej.FechaCierre IsNot Nothing Then
                DXMessageBox.Show("El ejercicio actual ya tiene fecha de cierre. Si desea volverlo a cerrar primer debe quitar dicha fecha.", "Atención")
                Exit Sub
            End If
            ' An existing Tipo 99 entry of this exercise is taken as an earlier closing, and the
            ' user chooses whether to delete and rebuild it. Answering No ends the method without
            ' changes.
            Dim Asiento As asientos = bd.asientos.FirstOrDefault(Function(x) x.idEjercicio = ej.idEjercicio And x.Tipo = 99)
            If Asiento IsNot Nothing Then
                EjecutarDeNuevo = DXMessageBox.Show("El Ejercicio " & ej.Descripcion & " ya tiene un asiento de regularización. ¿Desea eliminar dicho asiento y generarlo de nuevo?", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.Yes
            End If

            If EjecutarDeNuevo Then
                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)()

                DXSplashScreen.SetState("Generando Cierre Ejercicio " & ej.Descripcion & " ...")

                If Asiento IsNot Nothing Then
                    ' The old entry is deleted and saved before the new one is built.
                    bd.asientos.DeleteObject(Asiento)
                    bd.SaveChanges()
                End If


                ' Takes final accounts of this exercise whose number starts with 6 or 7. The
                ' TotalSaldo filter runs in memory after ToList, so only accounts with a nonzero
                ' balance get lines.
                Dim Ctas = bd.cuentas.Where(Function(x) x.idEjercicio = ej.idEjercicio And x.EsCuentaFinal And (x.NumeroCuenta.StartsWith("6") Or x.NumeroCuenta.StartsWith("7"))).OrderBy(Function(X) X.NumeroCuenta).ToList.Where(Function(x) x.TotalSaldo <> 0)
                Dim aseg = New asientos
                bd.asientos.AddObject(aseg)
                With aseg
                    .Fecha = ej.FechaFin
                    .idEjercicio = ej.idEjercicio
                    .idUsuario = Utilidades.dsc.idUsuario
                    .Tipo = 99

                End With

                ' Each account gives two lines, one on the account itself and one on account
                ' "1290000000", which must exist in the exercise or First throws. Worked: a
                ' 6-account with balance 150 gets Haber 150 on itself and Debe 150 on
                ' "1290000000". A 7-account with balance -200 gets Debe 200 on itself and Haber
                ' 200 on "1290000000". Importe accumulates the debit side, 150 + 200 = 350 here.
                For Each Cta As cuentas In Ctas
                    Dim ap As New apuntes
                    aseg.apuntes.Add(ap)
                    With ap
                        .idCuenta = ej.cuentas.First(Function(x) x.NumeroCuenta = Cta.NumeroCuenta).idCuenta
                        .Concepto = "A PERDIDAS Y GANANCIAS"
                        If Cta.NumeroCuenta.StartsWith("6") Then
                            .Debe = 0
                            .Haber = Cta.TotalSaldo
                        Else
                            .Debe = Cta.TotalSaldo * -1
                            .Haber = 0
                        End If

                        aseg.Importe += .Debe
                    End With

                    Dim ap2 As New apuntes
                    aseg.apuntes.Add(ap2)
                    With ap2
                        .idCuenta = ej.cuentas.First(Function(x) x.NumeroCuenta = "1290000000").idCuenta
                        .Concepto = Cta.Denominacion
                        If Cta.NumeroCuenta.StartsWith("6") Then
                            .Debe = Cta.TotalSaldo
                            .Haber = 0
                        Else
                            .Debe = 0
                            .Haber = Cta.TotalSaldo * -1
                        End If
                        aseg.Importe += .Debe
                    End With
                Next
                ' Importe is rounded to two decimals, with halves going away from zero, before the
                ' entry gets its number and is saved.
                aseg.Importe = Math.Round(aseg.Importe, 2, MidpointRounding.AwayFromZero)
                aseg.EstableceNumeroAsiento(bd)
                bd.SaveChanges()

                ' The opening part uses another fresh context, so the accounts read below come
                ' from the database as it stands after the closing entry was saved, not from
                ' entities cached by the previous context.
                bd = Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
                DXSplashScreen.SetState("Generando Apertura Ejercicio " & EjSig.Descripcion & " ...")
                ' An earlier Tipo 0 entry of the next exercise is deleted without a further
                ' question.
                Asiento = bd.asientos.FirstOrDefault(Function(x) x.idEjercicio = EjSig.idEjercicio And x.Tipo = 0)
                If Asiento IsNot Nothing Then
                    bd.asientos.DeleteObject(Asiento)
                    bd.SaveChanges()
                End If


                ' Uses final accounts of the closing exercise with a nonzero TotalDebe -
                ' TotalHaber, filtered in the query itself. Each must have an account with the
                ' same number in the next exercise, or First throws; the closing entry already
                ' saved then stays.
                Dim CtasApertura = bd.cuentas.Where(Function(x) x.idEjercicio = ej.idEjercicio And x.EsCuentaFinal And x.TotalDebe - x.TotalHaber <> 0).OrderBy(Function(X) X.NumeroCuenta).ToList
                aseg = New asientos
                bd.asientos.AddObject(aseg)
                With aseg
                    .Fecha = EjSig.FechaInicio
                    .idEjercicio = EjSig.idEjercicio
                    .idUsuario = Utilidades.dsc.idUsuario
                    .Tipo = 0
                End With

                ' A positive balance opens on Debe, and any other balance opens on Haber with its
                ' sign flipped: balance 80 gives Debe 80, and balance -80 gives Haber 80. Importe
                ' again sums the debit side.
                For Each Cta As cuentas In CtasApertura
                    Dim ap As New apuntes
                    aseg.apuntes.Add(ap)
                    With ap
                        .idCuenta = EjSig.cuentas.First(Function(x) x.NumeroCuenta = Cta.NumeroCuenta).idCuenta
                        .Concepto = "ASIENTO APERTURA"
                        If Cta.TotalSaldo > 0 Then
                            .Haber = 0
                            .Debe = Cta.TotalSaldo
                        Else
                            .Haber = Cta.TotalSaldo * -1
                            .Debe = 0
                        End If
                        aseg.Importe += .Debe
                    End With

                Next
                aseg.Importe = Math.Round(aseg.Importe, 2, MidpointRounding.AwayFromZero)
                aseg.EstableceNumeroAsiento(bd)
                bd.SaveChanges()
                RefrescaUC(False, False)
            End If
        Catch ex As Exception
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try

    End Sub

    ''' <summary>
    ''' idAccion comes from the action list set in EstableceDataContextSecundarios.
    ''' </summary>
    Private Sub ap_EjecutarAccion(sender As Object, e As Bars.ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion
        Dim ej As ejercicioscontables = DataContext
        Select Case idAccion
            Case 1
                GeneraAsientoRegularizacionYApertura()
            Case 2
                GeneraInformeContable("BALSIT")
            Case 3
                RecalculaSaldosDeCuentas()
            Case 4
                ReenumeraAsientosDiario3()
            Case 5
                ' The suggested name ends up as "Modelo347  dd-MM-yyyy.txt" with today's date. The
                ' file is generated for the calendar year of the exercise's FechaInicio, and
                ' cancelling the dialog does nothing.
                Dim sfd As New Microsoft.Win32.SaveFileDialog
                sfd.FileName = "Modelo347  " & Now.ToString("dd-MM-yyyy")
                sfd.Filter = "Fichero txt | *.txt"
                sfd.DefaultExt = "txt"
                sfd.FileName &= ".txt"
                sfd.AddExtension = True
                If sfd.ShowDialog Then
                    Try
                        If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)()

                        DXSplashScreen.SetState("Generando Fichero 347 ...")

                        bdCOASVD.Modelo347.GeneraFichero347(bd, sfd.FileName, ej.FechaInicio.Year)

                        If DXSplashScreen.IsActive Then DXSplashScreen.Close()

                    Catch ex As Exception
                        If DXSplashScreen.IsActive Then DXSplashScreen.Close()
                        ErrorNoControladoAp(Me, ex)
                        DXMessageBox.Show(ex.Message, "Error")
                    End Try

                End If
        End Select

    End Sub

    ''' <summary>
    ''' Renumbers every Tipo 3 entry of an open exercise, ordered by date and then by old number.
    ''' Exercises with FechaCierre set are refused with a message.
    ''' </summary>
    Private Sub ReenumeraAsientosDiario3()
        Try
            Dim ej As ejercicioscontables = DataContext
            If ej.FechaCierre IsNot Nothing Then
                DXMessageBox.Show("Operación no admitida en ejercicios cerrados", "Atención")
            Else
                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)()

                DXSplashScreen.SetState("Reenumerando Asientos ...")

                ' The SQL first appends "_ANT" to every old number of these entries in the
                ' database, so while renumbering no row still carries a number in the new form.
                bd.ExecuteStoreCommand("UPDATE ASIENTOS SET NumeroAsiento=(NumeroAsiento + '_ANT') where idEjercicio={0} AND Tipo=3;", ej.idEjercicio)

                Dim Aseg = bd.asientos.Where(Function(x) x.idEjercicio = ej.idEjercicio And x.Tipo = 3).OrderBy(Function(x) x.Fecha).ThenBy(Function(x) x.NumeroAsiento).ToList
                ' The sequence starts at the two-digit year times 100000 plus 1. For 2024 that is
                ' 2400001, giving "03.2400001_24"; for 2005 it is 500001, padded to
                ' "03.0500001_05". The suffix after the underscore comes from each entry's own
                ' date, not from the exercise.
                Dim NumeroAsiento As Integer = (ej.FechaInicio.Year Mod 100) * 100000 + 1
                Dim cont As Integer = 0
                For Each ase In Aseg
                    cont += 1
                    DXSplashScreen.SetState("Reenumerando Asiento " & cont.ToString & " de " & Aseg.Count)

                    ase.NumeroAsiento = "03." & NumeroAsiento.ToString.PadLeft(7, "0"c) & "_" & (ase.Fecha.Year Mod 100).ToString
                    ' Each entry is saved as soon as it gets its number. An error part way leaves
                    ' the earlier entries renumbered and the rest still ending in "_ANT".
                    bd.SaveChanges()
                    NumeroAsiento += 1
                Next
                If DXSplashScreen.IsActive Then DXSplashScreen.Close()
                RefrescaUC(True, False)

            End If


        Catch ex As Exception
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try

    End Sub


    ''' <summary>
    ''' Rebuilds the stored totals of every account in the exercise from the lines of its entries. A
    ''' final account takes only lines posted to it; any other account takes lines of all accounts
    ''' whose number starts with its own, so group "57" adds up "570", "5720000001" and so on.
    ''' Monthly debit and credit totals use the month of the entry's date.
    ''' </summary>
    Private Sub RecalculaSaldosDeCuentas()
        Try
            Dim ej As ejercicioscontables = DataContext
            ' Accounts and lines are each read once into memory, and the per-account filtering
            ' below runs over these lists.
            Dim CuentasEj = bd.cuentas.Where(Function(x) x.idEjercicio = ej.idEjercicio).ToList
            Dim ApuntesEj = bd.apuntes.Include("asientos").Include("cuentas").Where(Function(x) x.asientos.idEjercicio = ej.idEjercicio).ToList

            Dim num, tot As Integer
            tot = CuentasEj.Count
            For Each cta In CuentasEj
                Dim apte As List(Of apuntes)
                If cta.EsCuentaFinal Then
                    apte = ApuntesEj.Where(Function(x) x.idCuenta = cta.idCuenta).ToList
                Else
                    apte = ApuntesEj.Where(Function(x) x.cuentas.NumeroCuenta.StartsWith(cta.NumeroCuenta)).ToList
                End If

                cta.TotalDebe = apte.Sum(Function(x) x.Debe)
                cta.TotalHaber = apte.Sum(Function(x) x.Haber)
                cta.DebeEnero = apte.Where(Function(x) x.asientos.Fecha.Month = 1).Sum(Function(x) x.Debe)
                cta.DebeFebrero = apte.Where(Function(x) x.asientos.Fecha.Month = 2).Sum(Function(x) x.Debe)
                cta.DebeMarzo = apte.Where(Function(x) x.asientos.Fecha.Month = 3).Sum(Function(x) x.Debe)
                cta.DebeAbril = apte.Where(Function(x) x.asientos.Fecha.Month = 4).Sum(Function(x) x.Debe)
                cta.DebeMayo = apte.Where(Function(x) x.asientos.Fecha.Month = 5).Sum(Function(x) x.Debe)
                cta.DebeJunio = apte.Where(Function(x) x.asientos.Fecha.Month = 6).Sum(Function(x) x.Debe)
                cta.DebeJulio = apte.Where(Function(x) x.asientos.Fecha.Month = 7).Sum(Function(x) x.Debe)
                cta.DebeAgosto = apte.Where(Function(x) x.asientos.Fecha.Month = 8).Sum(Function(x) x.Debe)
                cta.DebeSeptiembre = apte.Where(Function(x) x.asientos.Fecha.Month = 9).Sum(Function(x) x.Debe)
                cta.DebeOctubre = apte.Where(Function(x) x.asientos.Fecha.Month = 10).Sum(Function(x) x.Debe)
                cta.DebeNoviembre = apte.Where(Function(x) x.asientos.Fecha.Month = 11).Sum(Function(x) x.Debe)
                cta.DebeDiciembre = apte.Where(Function(x) x.asientos.Fecha.Month = 12).Sum(Function(x) x.Debe)

                cta.HaberEnero = apte.Where(Function(x) x.asientos.Fecha.Month = 1).Sum(Function(x) x.Haber)
                cta.HaberFebrero = apte.Where(Function(x) x.asientos.Fecha.Month = 2).Sum(Function(x) x.Haber)
                cta.HaberMarzo = apte.Where(Function(x) x.asientos.Fecha.Month = 3).Sum(Function(x) x.Haber)
                cta.HaberAbril = apte.Where(Function(x) x.asientos.Fecha.Month = 4).Sum(Function(x) x.Haber)
                cta.HaberMayo = apte.Where(Function(x) x.asientos.Fecha.Month = 5).Sum(Function(x) x.Haber)
                cta.HaberJunio = apte.Where(Function(x) x.asientos.Fecha.Month = 6).Sum(Function(x) x.Haber)
                cta.HaberJulio = apte.Where(Function(x) x.asientos.Fecha.Month = 7).Sum(Function(x) x.Haber)
                cta.HaberAgosto = apte.Where(Function(x) x.asientos.Fecha.Month = 8).Sum(Function(x) x.Haber)
                cta.HaberSeptiembre = apte.Where(Function(x) x.asientos.Fecha.Month = 9).Sum(Function(x) x.Haber)
                cta.HaberOctubre = apte.Where(Function(x) x.asientos.Fecha.Month = 10).Sum(Function(x) x.Haber)
                cta.HaberNoviembre = apte.Where(Function(x) x.asientos.Fecha.Month = 11).Sum(Function(x) x.Haber)
                cta.HaberDiciembre = apte.Where(Function(x) x.asientos.Fecha.Month = 12).Sum(Function(x) x.Haber)

                ' Saved after each account, so an exception stops with earlier accounts already
                ' updated. The view is not refreshed here.
                bd.SaveChanges()
                num += 1
            Next

        Catch ex As Exception
            ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try

    End Sub

    ''' <summary>
    ''' Fills a stored Excel template for the report row whose Codigo matches, and First throws if
    ''' none does. The result is saved as xlsx under the chosen name and then opened with the
    ''' program registered for that file type. The default name always starts with "Balance
    ''' Situación" whatever the code.
    ''' </summary>
    Public Sub GeneraInformeContable(Codigo As String)
        Try
            Dim fd As New Microsoft.Win32.SaveFileDialog
            fd.FileName = "Balance Situación  " & Now.ToString("dd-MM-yyyy")
            fd.Filter = "Fichero Excel | *.xlsx"
            fd.DefaultExt = "xlsx"
            fd.FileName &= ".xlsx"
            fd.AddExtension = True
            If fd.ShowDialog Then
                bd = Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)

                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)()

                DXSplashScreen.SetState("Generando Informe ...")

                Dim Ej As ejercicioscontables = DataContext
                Dim inf = bd.informescontables.First(Function(x) x.Codigo = Codigo)
                Dim inflivbin As Byte() = inf.Ficheros.Fichero

                Dim stm As New IO.MemoryStream(inflivbin)
                Dim wb As New DevExpress.Spreadsheet.Workbook

                ' The stored file's name picks the load format: a ".xls" ending loads as Xls,
                ' anything else as Xlsx. The result is always saved as Xlsx.
                If inf.Ficheros.NombreFichero.ToLower.EndsWith(".xls") Then
                    wb.LoadDocument(stm, DocumentFormat.Xls)
                Else
                    wb.LoadDocument(stm, DocumentFormat.Xlsx)
                End If

                Dim ctas = Ej.cuentas.ToList
                Dim ctasant As New List(Of cuentas)
                ' The previous exercise is the one with the latest FechaInicio before this one.
                ' Without it, every previous-exercise field is left as the template has it.
                Dim EjAnt = (From x In bd.ejercicioscontables Where x.FechaInicio < Ej.FechaInicio Order By x.FechaInicio Descending).FirstOrDefault
                If EjAnt IsNot Nothing Then
                    ctasant = EjAnt.cuentas.ToList
                End If

                ' Each cell definition names a sheet, a column letter and a row, joined into the
                ' address (column "B", row 12 gives "B12"), plus a field name that chooses the
                ' value. Unknown field names are skipped, and any failure is rethrown with the
                ' sheet and address added.
                For Each c In inf.celdasinformescontables
                    Dim rg As String = c.Columna & c.Fila.ToString
                    Try
                        Select Case c.NombreCampo.ToLower
                            Case "totalsaldoejant"
                                If EjAnt IsNot Nothing Then wb.Worksheets(c.Hoja).Cells(rg).Value = ObtieneTotalSaldo(ctasant, c)
                            Case "totalsaldo"
                                wb.Worksheets(c.Hoja).Cells(rg).Value = ObtieneTotalSaldo(ctas, c)
                            Case "totalsaldoac"
                                wb.Worksheets(c.Hoja).Cells(rg).Value = ObtieneTotalSaldoAC(ctas, c)
                            Case "totalsaldoacejant"
                                If EjAnt IsNot Nothing Then wb.Worksheets(c.Hoja).Cells(rg).Value = ObtieneTotalSaldoAC(ctasant, c)
                            Case "ejercicio"
                                wb.Worksheets(c.Hoja).Cells(rg).Value = Ej.Descripcion
                            Case "ejercicioant"
                                If EjAnt IsNot Nothing Then wb.Worksheets(c.Hoja).Cells(rg).Value = EjAnt.Descripcion

                        End Select
                    Catch ex As Exception
                        Throw New Exception("Error en Hoja " & c.Hoja.ToString & " Columna " & rg & " " & ex.Message, ex)
                    End Try

                Next
                wb.SaveDocument(fd.FileName, DocumentFormat.Xlsx)

                If DXSplashScreen.IsActive Then DXSplashScreen.Close()

                Process.Start(fd.FileName)

            End If
        Catch ex As Exception
            ErrorNoControladoAp(Me, ex)
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        End Try

    End Sub

    ''' <summary>
    ''' Adds TotalSaldo times Factor over the account numbers mapped to the cell, and numbers
    ''' missing from the list add nothing. SoloSiNegativo is checked before SoloSiPositivo, so with
    ''' both set only negative balances count. Worked: balance -500 with Factor -1 and
    ''' SoloSiNegativo adds 500, while balance 300 with the same flags adds nothing.
    ''' </summary>
    Private Function ObtieneTotalSaldo(ctas As List(Of cuentas), c As celdasinformescontables) As Double
        Dim Suma As Double = 0
        For Each cta In c.cuentasceldasinformescontables.ToList
            Dim ctabal = ctas.FirstOrDefault(Function(x) x.NumeroCuenta = cta.NumeroCuenta)
            If ctabal IsNot Nothing Then
                If cta.SoloSiNegativo Then
                    If ctabal.TotalSaldo < 0 Then
                        Suma += (ctabal.TotalSaldo * cta.Factor)
                    End If
                Else
                    If cta.SoloSiPositivo Then
                        If ctabal.TotalSaldo > 0 Then
                            Suma += (ctabal.TotalSaldo * cta.Factor)
                        End If
                    Else
                        Suma += (ctabal.TotalSaldo * cta.Factor)
                    End If
                End If
            End If
        Next
        Return Suma

    End Function
    ''' <summary>
    ''' Same rules as ObtieneTotalSaldo, applied to TotalSaldoAntesCierre instead of TotalSaldo.
    ''' </summary>
    Private Function ObtieneTotalSaldoAC(ctas As List(Of cuentas), c As celdasinformescontables) As Double
        Dim Suma As Double = 0
        For Each cta In c.cuentasceldasinformescontables.ToList
            Dim ctabal = ctas.FirstOrDefault(Function(x) x.NumeroCuenta = cta.NumeroCuenta)
            If ctabal IsNot Nothing Then
                If cta.SoloSiNegativo Then
                    If ctabal.TotalSaldoAntesCierre < 0 Then
                        Suma += (ctabal.TotalSaldoAntesCierre * cta.Factor)
                    End If
                Else
                    If cta.SoloSiPositivo Then
                        If ctabal.TotalSaldoAntesCierre > 0 Then
                            Suma += (ctabal.TotalSaldoAntesCierre * cta.Factor)
                        End If
                    Else
                        Suma += (ctabal.TotalSaldoAntesCierre * cta.Factor)
                    End If
                End If
            End If
        Next
        Return Suma

    End Function

    Private Sub EstableceEstiloGrupo(rg As CellRange)
        With rg.BeginUpdateFormatting
            .Font.Bold = True
            .Fill.BackgroundColor = System.Drawing.Color.LightCyan
            .Borders.BottomBorder.LineStyle = BorderLineStyle.DashDot
            .Borders.TopBorder.LineStyle = BorderLineStyle.DashDot
            .Borders.LeftBorder.LineStyle = BorderLineStyle.DashDot
            .Borders.RightBorder.LineStyle = BorderLineStyle.DashDot

        End With
    End Sub


    ''' <summary>
    ''' Shows a blinking warning with the exercise description whenever the exercise's start year
    ''' differs from the current year, and hides it otherwise. It does nothing until TbAlerta_Loaded
    ''' has captured the text block. The "sbBlink" storyboard must be found as a resource, or
    ''' FindResource throws.
    ''' </summary>
    Private Sub EstableceAlerta()
        If tbAlerta IsNot Nothing Then
            Dim ej As ejercicioscontables = DataContext
            If ej.FechaInicio.Year <> Now.Year Then

                tbAlerta.Visibility = Visibility.Visible
                Dim nx As String = ej.Descripcion
                tbAlerta.Text = "Atención: Ejercicio " & nx
                Dim sb As Media.Animation.Storyboard = FindResource("sbBlink")
                Media.Animation.Storyboard.SetTarget(sb, tbAlerta)
                BeginStoryboard(sb)
            Else
                tbAlerta.Visibility = Visibility.Hidden

            End If

        End If

    End Sub

    ''' <summary>
    ''' Rechecks the warning on every state change, such as after a new record or a different
    ''' exercise is loaded.
    ''' </summary>
    Private Sub ucEjercicioContable_EstadoCambiado(EstadoAnterior As tsWPF.Comun.EstadosAplicacion, EstadoNuevo As tsWPF.Comun.EstadosAplicacion) Handles Me.EstadoCambiado
        EstableceAlerta()
    End Sub

    ''' <summary>
    ''' Set from the Loaded event rather than by name, and kept after the first load.
    ''' </summary>
    Private tbAlerta As TextBlock
    ''' <summary>
    ''' Only the first Loaded event captures the block and shows the warning at once, since state
    ''' changes can occur before the block exists.
    ''' </summary>
    Private Sub TbAlerta_Loaded(sender As Object, e As RoutedEventArgs)
        If tbAlerta Is Nothing Then
            tbAlerta = DirectCast(sender, TextBlock)
            EstableceAlerta()
        End If
    End Sub
End Class
