' Edits tiposrecursos rows in a grid, sorted by Descripcion. ObtieneBD opens the two contexts.
' EstableceDCPrincipal queries bd and binds the result to gcTiposRecursos, and ObtienePermisos
' checks rights through bdc, so both rely on ObtieneBD having run. Each AddNew on the list raises
' AddingNew, which makes the entity and attaches it to bd, keeping inserts in the context that
' loaded the grid.
Imports tsWPF
Imports System.ComponentModel
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Docking
Imports bdCOASVD
Imports bdOficinaConcursos
Imports DevExpress.Xpf.NavBar
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.PropertyGrid

Partial Public Class ucTiposRecursos
	Inherits tsUserControl

	Sub New()

		InitializeComponent()
	End Sub

    Private bdc As COASVDEntities

    Private bd As OFICINACONCURSOSEntities

	Public Overrides Sub Cargado()
		ContenedorAplicacion.btGuardar.IsVisible = True
		ContenedorAplicacion.siEstado.IsVisible = False
		Me.GridBusqueda = Me.gcTiposRecursos
	End Sub

    ''' <summary>
    ''' WithEvents re-hooks AddingNew whenever EstableceDCPrincipal assigns a new list.
    ''' </summary>
    Private WithEvents blTiposrecursos As BindingList(Of tiposrecursos)
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion
        ' Sorted once by ToList. New rows are appended at the end rather than placed in order.
        blTiposrecursos = Obtienebl(Of tiposrecursos)((From x In bd.tiposrecursos Order By x.Descripcion Select x).ToList)
        gcTiposRecursos.ItemsSource = blTiposrecursos
        ' Returns Insertando on every call.
        Return Comun.EstadosAplicacion.Insertando
    End Function

    ''' <summary>
    ''' Both steps are needed: NewObject supplies the row to the list, and AddObject makes bd track
    ''' it as Added.
    ''' </summary>
    Private Sub blTiposrecursos_AddingNew(ByVal sender As Object, ByVal e As AddingNewEventArgs) Handles blTiposrecursos.AddingNew
        Dim detalle As New tiposrecursos
        e.NewObject = detalle
        bd.tiposrecursos.AddObject(detalle)
    End Sub
    ''' <summary>
    ''' This control has no secondary data to set.
    ''' </summary>
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
	End Sub
	Public Overrides Sub EstableceTitulo()
		docpanel.Caption = ("Tipos Recursos")
	End Sub

	Public Overrides ReadOnly Property idRegistroAplicacionActual As String
		Get
			Return "Tipos Recursos"
		End Get
	End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "tiposrecursos"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Tipos Recursos"
        End Get
    End Property
    Public Overrides Function ObtieneBD() As Object
        bdc = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        bd = bdOficinaConcursos.Utilidades.NuevaConexion(False, False, Nothing)
        Return bd
    End Function

	''' <summary>
	''' Uses bdc, so it needs a prior ObtieneBD call, with the application code and the current
	''' idUsuario.
	''' </summary>
	Public Overrides Function ObtienePermisos() As tsWPF.Permisos
		Return bdCOASVD.permisos.ObtienePermisos(bdc, "AP.OFICINACONCURSOS", bdCOASVD.Utilidades.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\OficinaConcursos\ucTiposRecursos.xaml.vb")
	End Function



End Class
