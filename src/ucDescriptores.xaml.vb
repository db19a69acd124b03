' Edits the descriptores rows of the OFICINACONCURSOS model in a grid, by overriding tsUserControl
' members. ObtieneBD creates both contexts and stores them in bdc and bd. EstableceDCPrincipal
' reads bd and ObtienePermisos reads bdc, so ObtieneBD has to run before either of them. The New
' button calls AddNew on the bound list. The AddingNew handler then creates the entity and
' registers it with bd, so new rows are tracked by the same context that loaded the existing ones.
Imports tsWPF
Imports System.ComponentModel
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Docking
Imports bdCOASVD
Imports bdOficinaConcursos
Imports DevExpress.Xpf.NavBar
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.PropertyGrid

Partial Public Class ucDescriptores
	Inherits tsUserControl

	Sub New()

		InitializeComponent()
	End Sub

    ''' <summary>
    ''' COASVD context, which this class uses only for the permission lookup. It stays Nothing until
    ''' ObtieneBD runs.
    ''' </summary>
    Private bdc As COASVDEntities

    Private bd As OFICINACONCURSOSEntities

	Public Overrides Sub Cargado()
		ContenedorAplicacion.btGuardar.IsVisible = True
		ContenedorAplicacion.siEstado.IsVisible = False
		Me.GridBusqueda = Me.gcDescriptores

	End Sub

    ''' <summary>
    ''' Declared WithEvents so that Handles wires AddingNew. If EstableceDCPrincipal assigns a new
    ''' list, the handler moves to that new instance.
    ''' </summary>
    Private WithEvents bldescriptores As BindingList(Of descriptores)
	Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion
		' ToList runs the query at once, sorted by Descripcion. Rows added later go at the end and
		' are not re-sorted.
		Me.bldescriptores = Obtienebl(Of descriptores)((From x In bd.descriptores Order By x.Descripcion Select x).ToList)
        gcDescriptores.ItemsSource = bldescriptores
        ' Returns Insertando on every call, whatever the optional arguments are.
        Return Comun.EstadosAplicacion.Insertando
	End Function

	Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

	End Sub
    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = ("Descriptores")
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "descriptores"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "descriptores"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Descriptores"
        End Get
    End Property
    Public Overrides Function ObtieneBD() As Object
		bdc = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        bd = bdOficinaConcursos.Utilidades.NuevaConexion(False, False, Nothing)
        Return bd
    End Function

	Public Overrides Function ObtienePermisos() As tsWPF.Permisos
		Return bdCOASVD.permisos.ObtienePermisos(bdc, "AP.OFICINACONCURSOS", bdCOASVD.Utilidades.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\OficinaConcursos\ucDescriptores.xaml.vb")
	End Function

    ''' <summary>
    ''' The New button adds a row to bldescriptores here. Rows on this grid come only through
    ''' AddingNew.
    ''' </summary>
    Private Sub ucFiestas_BotonNuevoPulsado() Handles MyBase.BotonNuevoPulsado
        bldescriptores.AddNew()
    End Sub
    ''' <summary>
    ''' Setting e.NewObject makes the list use this instance. AddObject marks the entity as Added in
    ''' bd, so a SaveChanges on that context would insert it.
    ''' </summary>
    Private Sub bldescriptores_AddingNew(ByVal sender As Object, ByVal e As AddingNewEventArgs) Handles bldescriptores.AddingNew
        Dim detalle As New descriptores
        e.NewObject = detalle
        bd.descriptores.AddObject(detalle)
    End Sub
End Class
