' Shows one supplier record from the COASVD entity context inside a base user control that drives
' it through overridden hooks. The constructor stores an optional supplier id. ObtieneBD creates
' the context that EstableceDCPrincipal and ObtienePermisos read, so it must run before either of
' them. EstableceDCPrincipal binds either a fresh supplier in the new state or the stored id in
' the query state. The title, tab tag and instance key are all derived from that state and the
' bound supplier.
Imports tsWPF 'uso de las librerias indicadas en el proyeto
Imports bdCOASVD
Imports tsl5
Imports DevExpress.Xpf.Editors.Validation
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Editors
Imports ComunSolderel
Imports System.Windows
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Docking

Partial Public Class ucProveedor
	Inherits tsWPF.tsUserControl

#Region "Propiedades y atributos"
	Dim bd As bdCOASVD.COASVDEntities
	Private WithEvents apCL As ApCabLin

	''' <summary>
	''' Id of the supplier to load; Nothing means a new record. The constructor sets it, and forcing
	''' a new record clears it.
	''' </summary>
	Friend _idProveedor As Integer?

#End Region

	Overrides Sub Cargado()
		' Tells the base control which type to use as the search control for this record.
		MyBase.Tipo_ucControlBusqueda = GetType(ucProveedores)
	End Sub

	Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
		'en este ejemplo no tenemos data context segundarios
	End Sub


	''' <summary>
	''' Evento llamado desde el formulario del libro para estalecer el datacontext principal
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
		Dim Estado As tsWPF.Comun.EstadosAplicacion
		Dim Emp As bdCOASVD.proveedores

		' A forced new record wins over a stored id. Clearing _idProveedor keeps later calls from
		' reloading the old supplier: id 7 with FuerzaNuevo True gives an empty supplier in the
		' Nuevo state.
		If FuerzaNuevo OrElse _idProveedor Is Nothing Then
			Emp = New bdCOASVD.proveedores
			_idProveedor = Nothing
			Estado = tsWPF.Comun.EstadosAplicacion.Nuevo
		Else
			' First throws if no supplier has this id. This line also fails while bd is still
			' Nothing, before ObtieneBD has run.
			Emp = bd.proveedores.First(Function(x) x.idProveedor = _idProveedor)
			Estado = tsWPF.Comun.EstadosAplicacion.Consulta
		End If

		DataContext = Emp
		Return Estado
	End Function

	''' <summary>
	''' Evento llamado por consciente para obtener el objeto BD
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overrides Function ObtieneBD() As Object
		' Each call replaces bd with a new context, so this call and the other methods then work
		' against the new context.
		bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
		Return bd
	End Function

	Public Overrides ReadOnly Property NombreTablaBase As String
		Get
			Return "proveedores"
		End Get
	End Property


	''' <summary>
	''' Clave con la que se gurada la instancia del formulario
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overrides ReadOnly Property idRegistroAplicacionActual As String
		Get
			' Every state except Nuevo builds the key from the bound supplier, so id 12 gives
			' "Proveedor.12".
			If Estado = tsWPF.Comun.EstadosAplicacion.Nuevo Then

				Return "Proveedor.Nuevo"
			Else
				Dim Emp As bdCOASVD.proveedores = DataContext
				Return "Proveedor." & Emp.idProveedor.ToString
			End If

		End Get
	End Property

	Public Overrides ReadOnly Property DescripcionRegistro As String
		Get
			Return "Proveedor"
		End Get
	End Property

	Public Sub New(Optional idProveedor As Integer? = Nothing)
		InitializeComponent()
		Me._idProveedor = idProveedor
	End Sub

	Public Overrides Sub EstableceTitulo()

		' Only the query state shows the id. Any other state gets the same caption and tag as a
		' new supplier.
		If Estado = tsWPF.Comun.EstadosAplicacion.Consulta Then
			Dim Emp As bdCOASVD.proveedores = DataContext
			docpanel.Caption = "Proveedor " & Emp.idProveedor
			docpanel.Tag = "Proveedor." & Emp.idProveedor
		Else
			docpanel.Caption = "Proveedor Nuevo"
			docpanel.Tag = "Proveedor.Nuevo"
		End If
	End Sub


	Public Overloads Overrides Function ObtienePermisos() As tsWPF.Permisos

		' The function name serves as the result variable, so deletion is switched off on the
		' permissions that are returned.
		ObtienePermisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.ADMINISTRATIVOS", bdCOASVD.Utilidades.idUsuario)
		ObtienePermisos.Eliminar = False
	End Function

	Private Sub ap_ValidarControl(sender As Object, e As ValidationEventArgs, ByRef ev As tsWPF.ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles Me.ValidarControl
	End Sub
	Private Sub ap_DespuesGuardar(sender As Object, e As ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar
	End Sub
	Private Sub ap_Enlazar(ByVal Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
	End Sub
	Private Sub ap_EstadoCambiado(EstadoAnterior As tsWPF.Comun.EstadosAplicacion, EstadoNuevo As tsWPF.Comun.EstadosAplicacion) Handles Me.EstadoCambiado
		Select Case EstadoNuevo
			Case tsWPF.Comun.EstadosAplicacion.Consulta
				Dim bvd As bdCOASVD.proveedores = DataContext
		End Select
	End Sub
	''' <summary>
	''' Evento que salta antes de realizar el proceso de guardado
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	''' <param name="Cancelar"></param>
	''' <remarks></remarks>
	Private Sub ap_AntesGuardar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As System.Collections.Hashtable, OpcionGuardado As Integer) Handles Me.AntesGuardar

	End Sub

	Private Sub BiBuscarProducto_Click(sender As Object, e As RoutedEventArgs)
	End Sub

	Private Sub ap_ImprimirPlantilla(sender As Object, e As ItemClickEventArgs, idPlantilla As Integer) Handles Me.ImprimirPlantilla
		' obtener la plantilla, que tiene el código join
		Dim nPlantilla = bd.plantillas.First(Function(p) p.idPlantilla = idPlantilla).enumeraciones.Codigo
		Dim bvd As bdCOASVD.proveedores = DataContext
		Dim d As New List(Of bdCOASVD.proveedores)
		d.Add(bvd)

	End Sub

End Class
