' Edits tiposavisos rows in a grid, sorted by Aviso. ObtieneBD fills bdc and bd.
' EstableceDCPrincipal and ObtienePermisos both use these fields, so ObtieneBD has to be called
' first. Any AddNew on blTiposavisos gets its entity from the AddingNew handler, which attaches
' the entity to bd. No handler in this class calls AddNew itself.
Imports tsWPF
Imports System.ComponentModel
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Docking
Imports bdCOASVD
Imports bdOficinaConcursos
Imports DevExpress.Xpf.NavBar
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.PropertyGrid

Partial Public Class ucTiposAvisos
	Inherits tsUserControl

	Sub New()

		InitializeComponent()
	End Sub

	Private bdc As COASVDEntities

	Private bd As OFICINACONCURSOSEntities

	Public Overrides Sub Cargado()
		ContenedorAplicacion.btGuardar.IsVisible = True
		ContenedorAplicacion.siEstado.IsVisible = False
		Me.GridBusqueda = Me.gcTiposAvisos
	End Sub

	''' <summary>
	''' WithEvents lets the AddingNew handler below follow whichever list EstableceDCPrincipal last
	''' assigned.
	''' </summary>
	Private WithEvents blTiposavisos As BindingList(Of tiposavisos)
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion
        ' Takes a sorted snapshot of the table. Each call builds a new list from bd.
        blTiposavisos = Obtienebl(Of tiposavisos)((From x In bd.tiposavisos Order By x.Aviso Select x).ToList)
        gcTiposAvisos.ItemsSource = blTiposavisos
        ' Returns Insertando on every call.
        Return Comun.EstadosAplicacion.Insertando
    End Function

	''' <summary>
	''' The entity placed in e.NewObject is the same one added to bd.tiposavisos, so the grid row
	''' and the tracked entity stay one object.
	''' </summary>
	Private Sub blTiposavisos_AddingNew(ByVal sender As Object, ByVal e As AddingNewEventArgs) Handles blTiposavisos.AddingNew
		Dim detalle As New tiposavisos
		e.NewObject = detalle
		bd.tiposavisos.AddObject(detalle)
	End Sub

	Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

	End Sub
	Public Overrides Sub EstableceTitulo()
		docpanel.Caption = ("Tipos Avisos")
	End Sub

	''' <summary>
	''' Returns the display text with a space, while NombreTablaBase returns the table name.
	''' </summary>
	Public Overrides ReadOnly Property idRegistroAplicacionActual As String
		Get
			Return "Tipos Avisos"
		End Get
	End Property

	Public Overrides ReadOnly Property NombreTablaBase As String
		Get
			Return "tiposavisos"
		End Get
	End Property

	Public Overrides ReadOnly Property DescripcionRegistro As String
		Get
			Return "Tipos Avisos"
		End Get
	End Property
	Public Overrides Function ObtieneBD() As Object
		bdc = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
		bd = bdOficinaConcursos.Utilidades.NuevaConexion(False, False, Nothing)
		Return bd
	End Function

	Public Overrides Function ObtienePermisos() As tsWPF.Permisos
		Return bdCOASVD.permisos.ObtienePermisos(bdc, "AP.OFICINACONCURSOS", bdCOASVD.Utilidades.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\OficinaConcursos\ucTiposAvisos.xaml.vb")
	End Function



End Class
