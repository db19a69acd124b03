' Edits tiposmodificaciones rows in a grid, sorted by Descripcion. ObtieneBD creates the COASVD
' context used for permissions and the OFICINACONCURSOS context used for data, and keeps them in
' bdc and bd. The later calls depend on those fields, so ObtieneBD must come first. Rows added
' through blTiposModificaciones get their entity from the AddingNew handler, which registers it in
' bd.
Imports tsWPF
Imports System.ComponentModel
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Docking
Imports bdCOASVD
Imports bdOficinaConcursos
Imports DevExpress.Xpf.NavBar
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.PropertyGrid

Partial Public Class ucTiposModificaciones
	Inherits tsUserControl

	Sub New()

		InitializeComponent()
	End Sub

	''' <summary>
	''' Read only by ObtienePermisos. It is Nothing until ObtieneBD runs.
	''' </summary>
	Private bdc As COASVDEntities

	''' <summary>
	''' Source of the grid rows and owner of every new entity. It is replaced on each ObtieneBD
	''' call.
	''' </summary>
	Private bd As OFICINACONCURSOSEntities

	Public Overrides Sub Cargado()
		ContenedorAplicacion.btGuardar.IsVisible = True
		ContenedorAplicacion.siEstado.IsVisible = False
		Me.GridBusqueda = Me.gcTiposModificaciones
	End Sub

    Private WithEvents blTiposModificaciones As BindingList(Of tiposmodificaciones)
	Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion
		' The query runs here, and the result is passed to Obtienebl before binding.
		blTiposModificaciones = Obtienebl(Of tiposmodificaciones)((From x In bd.tiposmodificaciones Order By x.Descripcion Select x).ToList)
        gcTiposModificaciones.ItemsSource = blTiposModificaciones
        ' Returns Insertando on every call.
        Return Comun.EstadosAplicacion.Insertando
	End Function

	''' <summary>
	''' Without AddObject, new grid rows would exist only in the list and would not be tracked by
	''' bd.
	''' </summary>
	Private Sub blTiposmodificaciones_AddingNew(ByVal sender As Object, ByVal e As AddingNewEventArgs) Handles blTiposModificaciones.AddingNew
		Dim detalle As New tiposmodificaciones
		e.NewObject = detalle
		bd.tiposmodificaciones.AddObject(detalle)
	End Sub

	Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

	End Sub
	Public Overrides Sub EstableceTitulo()
		docpanel.Caption = ("Tipos Modificaciones")
	End Sub

	''' <summary>
	''' Returns display text, unlike NombreTablaBase.
	''' </summary>
	Public Overrides ReadOnly Property idRegistroAplicacionActual As String
		Get
			Return "Tipos Modificaciones"
		End Get
	End Property

	Public Overrides ReadOnly Property NombreTablaBase As String
		Get
			Return "tiposmodificaciones"
		End Get
	End Property

	Public Overrides ReadOnly Property DescripcionRegistro As String
		Get
			Return "Tipos Modificaciones"
		End Get
	End Property
	Public Overrides Function ObtieneBD() As Object
		bdc = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
		bd = bdOficinaConcursos.Utilidades.NuevaConexion(False, False, Nothing)
		Return bd
	End Function

	Public Overrides Function ObtienePermisos() As tsWPF.Permisos
		Return bdCOASVD.permisos.ObtienePermisos(bdc, "AP.OFICINACONCURSOS", bdCOASVD.Utilidades.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\OficinaConcursos\ucTiposModificaciones.xaml.vb")
	End Function



End Class
