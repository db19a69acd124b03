' Edits a single accounting account in a WPF control built on tsUserControl. The account is either
' loaded by id or created new, and the grid shows its entries (apuntes). Navigation also opens the
' journal entry behind a grid row. All database work goes through the context `bd` created in
' ObtieneBD, and the account entity sits in DataContext, where every handler reads it. Field
' validation keeps account numbers at 1, 2, 3, 4 or 10 digits. The save and delete hooks check the
' account hierarchy and keep the monthly budgets of the four parent levels equal to the sum of
' their final accounts.
Imports System.Data.Entity
Imports System.Data.Objects
Imports System.Data.Objects.DataClasses
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports bdCOASVD
Imports DevExpress.Data
Imports DevExpress.Xpf.ConditionalFormatting
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Grid.TableView
Imports tsWPF
Imports tsWPF.Comun
Imports System.Data.SqlClient
Imports bdOficinaConcursos
Imports System.Linq
Imports DevExpress.Xpf.Docking
Imports System.Windows.Media

''' <summary>
''' Account editor. It is driven by base-class hooks for loading, state changes, validation, saving
''' and deleting, all of which work on the `cuentas` entity held in DataContext.
''' </summary>
Public Class ucCuenta
	Inherits tsUserControl

	''' <summary>
	''' Alert text block, captured from the visual tree by TbAlerta_Loaded; until then
	''' EstableceAlerta does nothing.
	''' </summary>
	Private tbAlerta As TextBlock
	''' <summary>
	''' Context created by ObtieneBD; every query and deletion in this control uses it, so entities
	''' bound here belong to it.
	''' </summary>
	Dim bd As COASVDEntities
	''' <summary>
	''' Id of the account to open; Nothing means EstableceDCPrincipal builds a new account instead
	''' of loading one.
	''' </summary>
	Private _idCuenta As Integer?
	''' <summary>
	''' Passing no id opens the control in creation mode, e.g. New ucCuenta() versus New
	''' ucCuenta(15).
	''' </summary>
	Public Sub New(Optional idCuenta As Integer? = Nothing)
		' Llamada necesaria para el diseñador.
		InitializeComponent()
		_idCuenta = idCuenta
	End Sub
	''' <summary>
	''' Establece el título del documento del control, del tabla page o del elemento donde se haya alojado el ucControl.
	''' </summary>
	Public Overrides Sub EstableceTitulo()
		' With no docking panel the control is hosted in a dxwGenerica window, which only ever
		' gets the "add" title.
		Dim w As dxwGenerica
		If docpanel Is Nothing Then
			w = Window.GetWindow(Me)
			w.Title = "Agregar nueva cuenta"
		Else
			' In the initial state the caption and tag use the loaded account's idCuenta, e.g.
			' "Cuenta 15" and "Cuenta.15"; any other state shows the new-account caption.
			If Estado = EstadosAplicacion.Inicial Then
				Dim cuenta = DirectCast(Me.DataContext, cuentas)
				docpanel.Caption = "Cuenta " & cuenta.idCuenta
				docpanel.Tag = "Cuenta." & cuenta.idCuenta
			Else
				docpanel.Caption = "Cuenta Nuevo"
				docpanel.Tag = "Cuenta.Nuevo"
			End If
		End If
	End Sub

	''' <summary>
	''' Record key for the current state: "Cuenta.Nuevo" for a new account, otherwise the account
	''' number plus its exercise description in parentheses, so equal numbers in different exercises
	''' give different keys.
	''' </summary>
	Public Overrides ReadOnly Property idRegistroAplicacionActual As String
		Get
			If Estado = EstadosAplicacion.Nuevo Then
				Return "Cuenta.Nuevo"
			End If
			Dim c = DirectCast(Me.DataContext, cuentas)
			Return "Cuenta." & c.NumeroCuenta.ToString & " (" & c.ejercicioscontables.Descripcion & ")"
		End Get
	End Property

	Public Overrides ReadOnly Property DescripcionRegistro As String
		Get
			Return "Cuenta"
		End Get
	End Property
	Public Overrides ReadOnly Property NombreTablaBase As String
		Get
			Return "cuentas"
		End Get
	End Property

	''' <summary>
	''' Fills the exercise combo with every exercise, newest start date first; apCL_EstadoCambiado
	''' later replaces this list with a narrower one.
	''' </summary>
	Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
		cbEjercicio.ItemsSource = bd.ejercicioscontables.OrderByDescending(Function(x) x.FechaInicio).ToList
	End Sub
	Public Overrides Sub Cargado()
		' Sets the control type used for searching accounts from this editor.
		Me.Tipo_ucControlBusqueda = GetType(ucCuentas)
	End Sub

	''' <summary>
	''' Builds the main DataContext and returns the resulting state. It is Nuevo when forced or when
	''' no id was given, otherwise Inicial.
	''' </summary>
	Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As EstadosAplicacion
		Dim cjt As cuentas
		Dim estadoResultado As EstadosAplicacion
		' FuerzaNuevo also clears _idCuenta, so later calls keep creating new accounts until a new
		' id is supplied.
		If FuerzaNuevo OrElse _idCuenta Is Nothing Then
			cjt = New cuentas()
			' A new account defaults to the exercise with the latest FechaInicio; First throws if
			' there are no exercises at all.
			cjt.idEjercicio = bd.ejercicioscontables.OrderByDescending(Function(x) x.FechaInicio).First.idEjercicio
			DataContext = cjt
			_idCuenta = Nothing
			estadoResultado = EstadosAplicacion.Nuevo
		Else
			' First throws if no account has the stored id.
			cjt = bd.cuentas.First(Function(x) x.idCuenta = _idCuenta.Value)
			estadoResultado = EstadosAplicacion.Inicial
		End If
		DataContext = cjt
		' Final accounts list only their own entries. A non-final account lists entries of every
		' account whose number starts with its own, e.g. "43" includes "430" and "4300000001".
		' Both lists are ordered by the date of their asiento.
		If cjt.EsCuentaFinal Then
			gcApuntes.ItemsSource = cjt.apuntes.OrderBy(Function(x) x.asientos.Fecha).ToList
		Else
			gcApuntes.ItemsSource = bd.apuntes.Where(Function(x) x.cuentas.NumeroCuenta.StartsWith(cjt.NumeroCuenta)).OrderBy(Function(x) x.asientos.Fecha).ToList
		End If
		Return estadoResultado
	End Function
	''' <summary>
	''' Creates the context kept in `bd` and hands it back to the base class, so the context the
	''' base saves is the one this control edits.
	''' </summary>
	Public Overrides Function ObtieneBD() As Object
		bd = Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
		Return bd
	End Function

	''' <summary>
	''' Reads the "AP.CONTABILIDAD" permissions of the current user through `bd`.
	''' </summary>
	Public Overrides Function ObtienePermisos() As tsWPF.Permisos
		Return bdCOASVD.permisos.ObtienePermisos(bd, "AP.CONTABILIDAD", Utilidades.dsc.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\Contabilidad\ucCuenta.xaml.vb")
	End Function
	''' <summary>
	''' Field-level validation; any exception thrown inside becomes a Critical validation error and
	''' marks the value invalid.
	''' </summary>
	Private Sub ucCuenta_ValidarControl(sender As Object, e As DevExpress.Xpf.Editors.ValidationEventArgs, ByRef ev As tsWPF.ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles Me.ValidarControl
		Try
			' The late-bound parent of the editor carries the PropiedadesTS that name the bound
			' field; editors without them skip validation.
			Dim pts = DirectCast(sender.parent.propiedadests, tsWPF.PropiedadesTS)
			If pts Is Nothing Then Exit Try

			Dim apActual = DirectCast(Me.DataContext, cuentas)
			Select Case pts.NombreCampo.ToLower
				Case "numerocuenta"
					' The account number must parse as a non-negative Long and have 10, 4, 3, 2 or
					' 1 characters. Examples: "4300000001" passes, "-5" fails the sign check, and
					' "43000" fails the length check.
					Dim ValorActualControl = CStr(e.Value)
					Dim res As Long
					If Not Long.TryParse(ValorActualControl, res) Then Throw New Exception("Solo se admiten numeros en el nº de cuenta")
					If res < 0 Then Throw New Exception("Solo se admiten numeros en el nº de cuenta")
					If ValorActualControl.Length <> 10 And ValorActualControl.Length <> 4 And ValorActualControl.Length <> 3 And ValorActualControl.Length <> 2 And ValorActualControl.Length <> 1 Then Throw New Exception("Los nº de dígitos de la cuenta deben ser 10,4,3,2 o 1.")
					' Only a 10-digit number makes the account final, e.g. "4300000001" sets
					' EsCuentaFinal True while "430" sets it False. This flag drives the grid
					' contents, the budget rules and budget propagation.
					apActual.EsCuentaFinal = ValorActualControl.Length = 10
			End Select

		Catch ex As Exception
			' The exception message becomes the text shown to the user.
			ev = New tsWPF.ErrorValidacion("validando-", sender, ex.Message, ex, DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical)
			e.IsValid = False
		End Try
	End Sub
	''' <summary>
	''' Adjusts the exercise combo when the editing state changes, then refreshes the alert.
	''' </summary>
	Private Sub apCL_EstadoCambiado(EstadoAnterior As tsWPF.EstadosCablin, EstadoNuevo As tsWPF.EstadosCablin) Handles Me.EstadoCambiado
		Dim cta = DirectCast(Me.DataContext, cuentas)
		Select Case EstadoNuevo
			Case tsWPF.EstadosCablin.Modificado
				' On modification the combo is restricted to exercises whose FechaCierre equals
				' Nothing, newest first, and the first of them is preselected when the list is not
				' empty.
				Dim criterioBusqueda = bd.ejercicioscontables.Where(Function(x) x.FechaCierre = Nothing).OrderByDescending(Function(x) x.FechaInicio).ToList
				cbEjercicio.ItemsSource = criterioBusqueda
				If criterioBusqueda.Count > 0 Then
					cbEjercicio.EditValue = criterioBusqueda.First.idEjercicio
				End If
			Case tsWPF.EstadosCablin.Cargado
				' On load the combo also keeps the account's own exercise in the list, so the
				' current value can still be shown even when that exercise is not in the open
				' list.
				cbEjercicio.ItemsSource = bd.ejercicioscontables.Where(Function(x) x.FechaCierre = Nothing Or x.idEjercicio = cta.idEjercicio).OrderByDescending(Function(x) x.FechaInicio).ToList
				' An account whose exercise has a closing date goes through the base
				' EstableceSoloLectura. Otherwise only the exercise combo is locked, and only once
				' the account has entries.
				If cta.ejercicioscontables.FechaCierre.HasValue Then
					Me.EstableceSoloLectura(False)
				Else
					cbEjercicio.IsReadOnly = cta.apuntes.Count > 0
				End If
		End Select
		EstableceAlerta()
	End Sub
	''' <summary>
	''' Shows a blinking warning when the account's exercise starts in a year other than the current
	''' calendar year, e.g. an exercise starting in a previous year while working today. Otherwise
	''' the warning is hidden.
	''' </summary>
	Private Sub EstableceAlerta()
		If tbAlerta IsNot Nothing Then
			Dim c = DirectCast(Me.DataContext, cuentas)
			If c.ejercicioscontables IsNot Nothing AndAlso c.ejercicioscontables.FechaInicio.Year <> Now.Year Then
				tbAlerta.Visibility = Windows.Visibility.Visible
				Dim strDescripcion = c.ejercicioscontables.Descripcion
				tbAlerta.Text = "Atención: Ejercicio " & strDescripcion
				' "sbBlink" must exist as a resource reachable from this control, or FindResource
				' throws.
				Dim sb As Animation.Storyboard = FindResource("sbBlink")
				Animation.Storyboard.SetTarget(sb, tbAlerta)
				BeginStoryboard(sb)
			Else
				tbAlerta.Visibility = Windows.Visibility.Hidden
			End If
		End If
	End Sub
	''' <summary>
	''' Any field whose name starts with "presupuesto" recalculates the entity's total budget, which
	''' apCL_AntesGuardar later checks.
	''' </summary>
	Private Sub apCL_CampoActualizado(sender As Object, e As System.Windows.Data.DataTransferEventArgs) Handles Me.CampoActualizado
		Dim pts = DirectCast(sender.parent.propiedadests, tsWPF.PropiedadesTS)
		If pts Is Nothing Then Exit Sub

		Dim apActual = DirectCast(Me.DataContext, cuentas)
		If pts.NombreCampo.ToLower.StartsWith("presupuesto") Then apActual.ActualizaTotalPresupuestado()

	End Sub
	''' <summary>
	''' Pre-save checks and budget propagation. Errors are collected in a Hashtable keyed by code,
	''' and any error cancels the save before budgets are touched.
	''' </summary>
	Private Sub apCL_AntesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As System.Collections.Hashtable, ByVal OpcionGuardado As Integer) Handles Me.AntesGuardar
		Dim ctaActual = DirectCast(Me.DataContext, cuentas)
		Dim hsErrores As New Hashtable
		' Uniqueness is per exercise and ignores the account itself. Both checks use the same key,
		' and Hashtable.Add throws on a duplicate key, so the Mote check runs only when the number
		' is unique.
		If bd.cuentas.Any(Function(x) x.idCuenta <> ctaActual.idCuenta And x.NumeroCuenta = ctaActual.NumeroCuenta And x.idEjercicio = ctaActual.idEjercicio) Then
			hsErrores.Add("Almacenar-CUENTA_EXISTENTE", "Ya existe la cuenta del ejercicio indicado")
		Else
			If bd.cuentas.Any(Function(x) x.idCuenta <> ctaActual.idCuenta And x.Mote = ctaActual.Mote And x.idEjercicio = ctaActual.idEjercicio) Then hsErrores.Add("Almacenar-CUENTA_EXISTENTE", "Ya existe una cuenta con el mismo mote")
		End If
		' Every shorter prefix level must already exist in the same exercise. For "4300000001"
		' that means "4300", "430", "43" and "4"; for "4300" it means "430", "43" and "4". A
		' one-digit account has no parent, and any other length is rejected.
		Select Case ctaActual.NumeroCuenta.Length
			Case 10
				Dim num4 = ctaActual.NumeroCuenta.Substring(0, 4)
				If Not bd.cuentas.Any(Function(x) x.NumeroCuenta = num4 And x.idEjercicio = ctaActual.idEjercicio) Then hsErrores.Add("Almacenar-CUENTA_SUPERIOR_4", "La cuenta superior de 4 dígitos no existe. Creela primero.")
				Dim num3 = ctaActual.NumeroCuenta.Substring(0, 3)
				If Not bd.cuentas.Any(Function(x) x.NumeroCuenta = num3 And x.idEjercicio = ctaActual.idEjercicio) Then hsErrores.Add("Almacenar-CUENTA_SUPERIOR_3", "La cuenta superior de 3 dígitos no existe. Creela primero.")
				Dim num2 = ctaActual.NumeroCuenta.Substring(0, 2)
				If Not bd.cuentas.Any(Function(x) x.NumeroCuenta = num2 And x.idEjercicio = ctaActual.idEjercicio) Then hsErrores.Add("Almacenar-CUENTA_SUPERIOR_2", "La cuenta superior de 2 dígitos no existe. Creela primero.")
				Dim num1 = ctaActual.NumeroCuenta.Substring(0, 1)
				If Not bd.cuentas.Any(Function(x) x.NumeroCuenta = num1 And x.idEjercicio = ctaActual.idEjercicio) Then hsErrores.Add("Almacenar-CUENTA_SUPERIOR_1", "La cuenta superior de 1 dígito no existe. Creela primero.")
			Case 4
				Dim num3 = ctaActual.NumeroCuenta.Substring(0, 3)
				If Not bd.cuentas.Any(Function(x) x.NumeroCuenta = num3 And x.idEjercicio = ctaActual.idEjercicio) Then hsErrores.Add("Almacenar-CUENTA_SUPERIOR_3", "La cuenta superior de 3 dígitos no existe. Creela primero.")
				Dim num2 = ctaActual.NumeroCuenta.Substring(0, 2)
				If Not bd.cuentas.Any(Function(x) x.NumeroCuenta = num2 And x.idEjercicio = ctaActual.idEjercicio) Then hsErrores.Add("Almacenar-CUENTA_SUPERIOR_2", "La cuenta superior de 2 dígitos no existe. Creela primero.")
				Dim num1 = ctaActual.NumeroCuenta.Substring(0, 1)
				If Not bd.cuentas.Any(Function(x) x.NumeroCuenta = num1 And x.idEjercicio = ctaActual.idEjercicio) Then hsErrores.Add("Almacenar-CUENTA_SUPERIOR_1", "La cuenta superior de 1 dígito no existe. Creela primero.")
			Case 3
				Dim num2 = ctaActual.NumeroCuenta.Substring(0, 2)
				If Not bd.cuentas.Any(Function(x) x.NumeroCuenta = num2 And x.idEjercicio = ctaActual.idEjercicio) Then hsErrores.Add("Almacenar-CUENTA_SUPERIOR_2", "La cuenta superior de 2 dígitos no existe. Creela primero.")
				Dim num1 = ctaActual.NumeroCuenta.Substring(0, 1)
				If Not bd.cuentas.Any(Function(x) x.NumeroCuenta = num1 And x.idEjercicio = ctaActual.idEjercicio) Then hsErrores.Add("Almacenar-CUENTA_SUPERIOR_1", "La cuenta superior de 1 dígito no existe. Creela primero.")
			Case 2
				Dim num1 = ctaActual.NumeroCuenta.Substring(0, 1)
				If Not bd.cuentas.Any(Function(x) x.NumeroCuenta = num1 And x.idEjercicio = ctaActual.idEjercicio) Then hsErrores.Add("Almacenar-CUENTA_SUPERIOR_1", "La cuenta superior de 1 dígito no existe. Creela primero.")
			Case 1
			Case Else
				hsErrores.Add("Almacenar-NUMERO_DIGITOS_ERRONEOS", "El nº de dígitos es erróneo")
		End Select

		' A budget is allowed only on final accounts whose number starts with 6 or 7. For example,
		' "6000000001" may carry a budget, but "4300000001" or "600" with a TotalPresupuestado
		' above zero is rejected.
		If ctaActual.TotalPresupuestado > 0 And (Not ctaActual.EsCuentaFinal Or (Not ctaActual.NumeroCuenta.StartsWith("6") And Not ctaActual.NumeroCuenta.StartsWith("7"))) Then hsErrores.Add("Almacenar-PRESUPUESTO_CUENTA_INALIDA", "El presupuesto solo se debe rellenar en cuentas finales del grupo 6 y 7")

		If hsErrores.Count > 0 Then
			MensajesError = hsErrores
			Cancelar = True
			Exit Sub
		End If

		' Only final accounts propagate budgets, and each one updates its four parent levels
		' through the CuentaSuperior4 to CuentaSuperior1 properties.
		Select Case Me.Estado
			Case EstadosAplicacion.Nuevo
				' The exercise navigation property is set from idEjercicio before the parent
				' accounts are read.
				ctaActual.ejercicioscontables = bd.ejercicioscontables.First(Function(x) x.idEjercicio = ctaActual.idEjercicio)
				If ctaActual.EsCuentaFinal Then
					ActualizaCuentaSuperior(ctaActual.CuentaSuperior4, ctaActual.PresupuestoEnero, ctaActual.PresupuestoFebrero, ctaActual.PresupuestoMarzo, ctaActual.PresupuestoAbril, ctaActual.PresupuestoMayo, ctaActual.PresupuestoJunio, ctaActual.PresupuestoJulio, ctaActual.PresupuestoAgosto, ctaActual.PresupuestoSeptiembre, ctaActual.PresupuestoOctubre, ctaActual.PresupuestoNoviembre, ctaActual.PresupuestoDiciembre, 1)
					ActualizaCuentaSuperior(ctaActual.CuentaSuperior3, ctaActual.PresupuestoEnero, ctaActual.PresupuestoFebrero, ctaActual.PresupuestoMarzo, ctaActual.PresupuestoAbril, ctaActual.PresupuestoMayo, ctaActual.PresupuestoJunio, ctaActual.PresupuestoJulio, ctaActual.PresupuestoAgosto, ctaActual.PresupuestoSeptiembre, ctaActual.PresupuestoOctubre, ctaActual.PresupuestoNoviembre, ctaActual.PresupuestoDiciembre, 1)
					ActualizaCuentaSuperior(ctaActual.CuentaSuperior2, ctaActual.PresupuestoEnero, ctaActual.PresupuestoFebrero, ctaActual.PresupuestoMarzo, ctaActual.PresupuestoAbril, ctaActual.PresupuestoMayo, ctaActual.PresupuestoJunio, ctaActual.PresupuestoJulio, ctaActual.PresupuestoAgosto, ctaActual.PresupuestoSeptiembre, ctaActual.PresupuestoOctubre, ctaActual.PresupuestoNoviembre, ctaActual.PresupuestoDiciembre, 1)
					ActualizaCuentaSuperior(ctaActual.CuentaSuperior1, ctaActual.PresupuestoEnero, ctaActual.PresupuestoFebrero, ctaActual.PresupuestoMarzo, ctaActual.PresupuestoAbril, ctaActual.PresupuestoMayo, ctaActual.PresupuestoJunio, ctaActual.PresupuestoJulio, ctaActual.PresupuestoAgosto, ctaActual.PresupuestoSeptiembre, ctaActual.PresupuestoOctubre, ctaActual.PresupuestoNoviembre, ctaActual.PresupuestoDiciembre, 1)
				End If
			Case EstadosAplicacion.Inicial
				If ctaActual.EsCuentaFinal Then
					' On edit, the current monthly budgets are added to each parent, and then the
					' stored values are subtracted, leaving only the difference. Example: January
					' going from 100 to 150 adds 150 and removes 100, so each parent's January
					' grows by 50.
					ActualizaCuentaSuperior(ctaActual.CuentaSuperior4, ctaActual.PresupuestoEnero, ctaActual.PresupuestoFebrero, ctaActual.PresupuestoMarzo, ctaActual.PresupuestoAbril, ctaActual.PresupuestoMayo, ctaActual.PresupuestoJunio, ctaActual.PresupuestoJulio, ctaActual.PresupuestoAgosto, ctaActual.PresupuestoSeptiembre, ctaActual.PresupuestoOctubre, ctaActual.PresupuestoNoviembre, ctaActual.PresupuestoDiciembre, 1)
					ActualizaCuentaSuperior(ctaActual.CuentaSuperior3, ctaActual.PresupuestoEnero, ctaActual.PresupuestoFebrero, ctaActual.PresupuestoMarzo, ctaActual.PresupuestoAbril, ctaActual.PresupuestoMayo, ctaActual.PresupuestoJunio, ctaActual.PresupuestoJulio, ctaActual.PresupuestoAgosto, ctaActual.PresupuestoSeptiembre, ctaActual.PresupuestoOctubre, ctaActual.PresupuestoNoviembre, ctaActual.PresupuestoDiciembre, 1)
					ActualizaCuentaSuperior(ctaActual.CuentaSuperior2, ctaActual.PresupuestoEnero, ctaActual.PresupuestoFebrero, ctaActual.PresupuestoMarzo, ctaActual.PresupuestoAbril, ctaActual.PresupuestoMayo, ctaActual.PresupuestoJunio, ctaActual.PresupuestoJulio, ctaActual.PresupuestoAgosto, ctaActual.PresupuestoSeptiembre, ctaActual.PresupuestoOctubre, ctaActual.PresupuestoNoviembre, ctaActual.PresupuestoDiciembre, 1)
					ActualizaCuentaSuperior(ctaActual.CuentaSuperior1, ctaActual.PresupuestoEnero, ctaActual.PresupuestoFebrero, ctaActual.PresupuestoMarzo, ctaActual.PresupuestoAbril, ctaActual.PresupuestoMayo, ctaActual.PresupuestoJunio, ctaActual.PresupuestoJulio, ctaActual.PresupuestoAgosto, ctaActual.PresupuestoSeptiembre, ctaActual.PresupuestoOctubre, ctaActual.PresupuestoNoviembre, ctaActual.PresupuestoDiciembre, 1)
					' A separate context is used so the query returns the values stored in the
					' database rather than the edited entity tracked by `bd`.
					Dim db2 = Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
					Dim ctaOriginal = db2.cuentas.First(Function(x) x.idCuenta = ctaActual.idCuenta)
					ActualizaCuentaSuperior(ctaActual.CuentaSuperior4, ctaOriginal.PresupuestoEnero, ctaOriginal.PresupuestoFebrero, ctaOriginal.PresupuestoMarzo, ctaOriginal.PresupuestoAbril, ctaOriginal.PresupuestoMayo, ctaOriginal.PresupuestoJunio, ctaOriginal.PresupuestoJulio, ctaOriginal.PresupuestoAgosto, ctaOriginal.PresupuestoSeptiembre, ctaOriginal.PresupuestoOctubre, ctaOriginal.PresupuestoNoviembre, ctaOriginal.PresupuestoDiciembre, -1)
					ActualizaCuentaSuperior(ctaActual.CuentaSuperior3, ctaOriginal.PresupuestoEnero, ctaOriginal.PresupuestoFebrero, ctaOriginal.PresupuestoMarzo, ctaOriginal.PresupuestoAbril, ctaOriginal.PresupuestoMayo, ctaOriginal.PresupuestoJunio, ctaOriginal.PresupuestoJulio, ctaOriginal.PresupuestoAgosto, ctaOriginal.PresupuestoSeptiembre, ctaOriginal.PresupuestoOctubre, ctaOriginal.PresupuestoNoviembre, ctaOriginal.PresupuestoDiciembre, -1)
					ActualizaCuentaSuperior(ctaActual.CuentaSuperior2, ctaOriginal.PresupuestoEnero, ctaOriginal.PresupuestoFebrero, ctaOriginal.PresupuestoMarzo, ctaOriginal.PresupuestoAbril, ctaOriginal.PresupuestoMayo, ctaOriginal.PresupuestoJunio, ctaOriginal.PresupuestoJulio, ctaOriginal.PresupuestoAgosto, ctaOriginal.PresupuestoSeptiembre, ctaOriginal.PresupuestoOctubre, ctaOriginal.PresupuestoNoviembre, ctaOriginal.PresupuestoDiciembre, -1)
					ActualizaCuentaSuperior(ctaActual.CuentaSuperior1, ctaOriginal.PresupuestoEnero, ctaOriginal.PresupuestoFebrero, ctaOriginal.PresupuestoMarzo, ctaOriginal.PresupuestoAbril, ctaOriginal.PresupuestoMayo, ctaOriginal.PresupuestoJunio, ctaOriginal.PresupuestoJulio, ctaOriginal.PresupuestoAgosto, ctaOriginal.PresupuestoSeptiembre, ctaOriginal.PresupuestoOctubre, ctaOriginal.PresupuestoNoviembre, ctaOriginal.PresupuestoDiciembre, -1)
				End If
		End Select

	End Sub
	''' <summary>
	''' Pre-delete checks. An account with its own entries cannot be deleted. A non-final account
	''' also cannot be deleted if any account under its number in the same exercise has entries.
	''' </summary>
	Private Sub apCL_AntesEliminar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As System.Collections.Hashtable, ByRef OmitirPreguntaContinuar As Boolean) Handles Me.AntesEliminar
		Dim ctaActual = DirectCast(Me.DataContext, cuentas)
		Dim hs As New Hashtable
		If ctaActual.apuntes.Count > 0 Then hs.Add("Almacenar-CUENTA_CON_APUNTES", "No se puede eliminar una cuenta que ya tiene apuntes.")
		If Not ctaActual.EsCuentaFinal Then
			If bd.apuntes.Any(Function(x) x.cuentas.NumeroCuenta.StartsWith(ctaActual.NumeroCuenta) And x.asientos.idEjercicio = ctaActual.idEjercicio) Then hs.Add("Almacenar-CUENTA_INFERIOR_CON_APUNTES", "No se puede eliminar una cuenta que ya tiene apuntes.")
		End If
		' When deletion of a non-final account is allowed, all accounts in the same exercise whose
		' number starts with its number are removed from `bd`, including the account itself. These
		' deletions happen here, before the base class completes the delete.
		If hs.Count = 0 And Not ctaActual.EsCuentaFinal Then
			Dim l = bd.cuentas.Where(Function(x) x.idEjercicio = ctaActual.idEjercicio And x.NumeroCuenta.StartsWith(ctaActual.NumeroCuenta)).ToList
			' The budget of each final account being deleted is taken back out of its four parent levels.
			For Each ctaSub In l.Where(Function(x) x.EsCuentaFinal).ToList
				' Each final descendant's budget is subtracted month by month from its own four
				' parents, so ancestors above the deleted branch keep matching totals.
				ActualizaCuentaSuperior(ctaSub.CuentaSuperior4, ctaSub.PresupuestoEnero, ctaSub.PresupuestoFebrero, ctaSub.PresupuestoMarzo, ctaSub.PresupuestoAbril, ctaSub.PresupuestoMayo, ctaSub.PresupuestoJunio, ctaSub.PresupuestoJulio, ctaSub.PresupuestoAgosto, ctaSub.PresupuestoSeptiembre, ctaSub.PresupuestoOctubre, ctaSub.PresupuestoNoviembre, ctaSub.PresupuestoDiciembre, -1)
				ActualizaCuentaSuperior(ctaSub.CuentaSuperior3, ctaSub.PresupuestoEnero, ctaSub.PresupuestoFebrero, ctaSub.PresupuestoMarzo, ctaSub.PresupuestoAbril, ctaSub.PresupuestoMayo, ctaSub.PresupuestoJunio, ctaSub.PresupuestoJulio, ctaSub.PresupuestoAgosto, ctaSub.PresupuestoSeptiembre, ctaSub.PresupuestoOctubre, ctaSub.PresupuestoNoviembre, ctaSub.PresupuestoDiciembre, -1)
				ActualizaCuentaSuperior(ctaSub.CuentaSuperior2, ctaSub.PresupuestoEnero, ctaSub.PresupuestoFebrero, ctaSub.PresupuestoMarzo, ctaSub.PresupuestoAbril, ctaSub.PresupuestoMayo, ctaSub.PresupuestoJunio, ctaSub.PresupuestoJulio, ctaSub.PresupuestoAgosto, ctaSub.PresupuestoSeptiembre, ctaSub.PresupuestoOctubre, ctaSub.PresupuestoNoviembre, ctaSub.PresupuestoDiciembre, -1)
				ActualizaCuentaSuperior(ctaSub.CuentaSuperior1, ctaSub.PresupuestoEnero, ctaSub.PresupuestoFebrero, ctaSub.PresupuestoMarzo, ctaSub.PresupuestoAbril, ctaSub.PresupuestoMayo, ctaSub.PresupuestoJunio, ctaSub.PresupuestoJulio, ctaSub.PresupuestoAgosto, ctaSub.PresupuestoSeptiembre, ctaSub.PresupuestoOctubre, ctaSub.PresupuestoNoviembre, ctaSub.PresupuestoDiciembre, -1)
			Next
			' The list is walked from its last element to its first, marking each account for
			' deletion in `bd`.
			For i = l.Count - 1 To 0 Step -1
				bd.DeleteObject(l(i))
			Next
		End If

		If hs.Count > 0 Then
			MensajesError = hs
			Cancelar = True
			Exit Sub
		End If

		' A final account being deleted removes its whole monthly budget from its four parent
		' levels.
		If ctaActual.EsCuentaFinal Then
			ActualizaCuentaSuperior(ctaActual.CuentaSuperior4, ctaActual.PresupuestoEnero, ctaActual.PresupuestoFebrero, ctaActual.PresupuestoMarzo, ctaActual.PresupuestoAbril, ctaActual.PresupuestoMayo, ctaActual.PresupuestoJunio, ctaActual.PresupuestoJulio, ctaActual.PresupuestoAgosto, ctaActual.PresupuestoSeptiembre, ctaActual.PresupuestoOctubre, ctaActual.PresupuestoNoviembre, ctaActual.PresupuestoDiciembre, -1)
			ActualizaCuentaSuperior(ctaActual.CuentaSuperior3, ctaActual.PresupuestoEnero, ctaActual.PresupuestoFebrero, ctaActual.PresupuestoMarzo, ctaActual.PresupuestoAbril, ctaActual.PresupuestoMayo, ctaActual.PresupuestoJunio, ctaActual.PresupuestoJulio, ctaActual.PresupuestoAgosto, ctaActual.PresupuestoSeptiembre, ctaActual.PresupuestoOctubre, ctaActual.PresupuestoNoviembre, ctaActual.PresupuestoDiciembre, -1)
			ActualizaCuentaSuperior(ctaActual.CuentaSuperior2, ctaActual.PresupuestoEnero, ctaActual.PresupuestoFebrero, ctaActual.PresupuestoMarzo, ctaActual.PresupuestoAbril, ctaActual.PresupuestoMayo, ctaActual.PresupuestoJunio, ctaActual.PresupuestoJulio, ctaActual.PresupuestoAgosto, ctaActual.PresupuestoSeptiembre, ctaActual.PresupuestoOctubre, ctaActual.PresupuestoNoviembre, ctaActual.PresupuestoDiciembre, -1)
			ActualizaCuentaSuperior(ctaActual.CuentaSuperior1, ctaActual.PresupuestoEnero, ctaActual.PresupuestoFebrero, ctaActual.PresupuestoMarzo, ctaActual.PresupuestoAbril, ctaActual.PresupuestoMayo, ctaActual.PresupuestoJunio, ctaActual.PresupuestoJulio, ctaActual.PresupuestoAgosto, ctaActual.PresupuestoSeptiembre, ctaActual.PresupuestoOctubre, ctaActual.PresupuestoNoviembre, ctaActual.PresupuestoDiciembre, -1)
		End If
	End Sub
	''' <summary>
	''' Adds each monthly amount multiplied by Factor to the matching month of `cta`. A Factor of 1
	''' adds and -1 subtracts; e.g. with Factor -1, a parent January of 500 and an amount of 120
	''' leaves 380. The change stays on the entity tracked by `bd` until the save.
	''' </summary>
	Private Sub ActualizaCuentaSuperior(cta As cuentas, Presupuesto1 As Double, Presupuesto2 As Double, Presupuesto3 As Double, Presupuesto4 As Double, Presupuesto5 As Double, Presupuesto6 As Double, Presupuesto7 As Double, Presupuesto8 As Double, Presupuesto9 As Double, Presupuesto10 As Double, Presupuesto11 As Double, Presupuesto12 As Double, Factor As Integer)
		cta.PresupuestoEnero += Presupuesto1 * Factor
		cta.PresupuestoFebrero += Presupuesto2 * Factor
		cta.PresupuestoMarzo += Presupuesto3 * Factor
		cta.PresupuestoAbril += Presupuesto4 * Factor
		cta.PresupuestoMayo += Presupuesto5 * Factor
		cta.PresupuestoJunio += Presupuesto6 * Factor
		cta.PresupuestoJulio += Presupuesto7 * Factor
		cta.PresupuestoAgosto += Presupuesto8 * Factor
		cta.PresupuestoSeptiembre += Presupuesto9 * Factor
		cta.PresupuestoOctubre += Presupuesto10 * Factor
		cta.PresupuestoNoviembre += Presupuesto11 * Factor
		cta.PresupuestoDiciembre += Presupuesto12 * Factor
	End Sub

	''' <summary>
	''' Navigation from the entries grid: a link on the idasiento column opens the journal
	''' (ucDiario) for the current row's asiento in a new tab, passing along this control's
	''' OtrosParametros.
	''' </summary>
	Private Sub apCL_Enlazar(ByVal Celda As EditGridCellData, ByVal Defecto As Boolean) Handles Me.Enlazar
		Dim nomColumna = Celda.Column.FieldName.ToLower
		Select Case nomColumna
			Case "idasiento"
				Dim idAp = DirectCast(gcApuntes.CurrentItem, apuntes).idAsiento
				FuncionesDinamicas.AbrirApEnPestaña(New ucDiario(idAp), Me.OtrosParametros)

		End Select
	End Sub

	''' <summary>
	''' Only the first Loaded event is kept, so the alert is set up once with the text block that
	''' raised it.
	''' </summary>
	Private Sub TbAlerta_Loaded(sender As Object, e As RoutedEventArgs)
		If tbAlerta Is Nothing Then
			tbAlerta = sender
			EstableceAlerta()
		End If
	End Sub
End Class
