' Edits one tablas record and its valorestablas rows in a grid, within the tsWPF user-control
' framework. ObtieneBD creates the data context that EstableceDCPrincipal and ObtienePermisos then
' read, so it has to run before them. EstableceDCPrincipal either starts a new record or loads the
' one matching the stored id, then binds it to the control and the grid. After a save, the stored
' id is refreshed from the bound record.
Imports System.ComponentModel
Imports Devexpress.Data.Filtering
Imports tsWPF
Imports DevExpress.Xpf.Grid
Imports System.Windows.Forms.ControlBindingsCollection
Imports System.Windows.Controls
Imports System.Linq.Expressions
Imports System.Data.Entity
Imports DevExpress.Xpf.Editors
Imports System.Windows

Partial Public Class ucTabla
	Inherits tsWPF.tsUserControl
	Private bd As bdCOASVD.COASVDEntities
	Private _idTabla As Integer?
	Private ra As bdCOASVD.tablas

	''' <summary>
	''' The optional id picks the record EstableceDCPrincipal loads; Nothing makes it start a new
	''' one.
	''' </summary>
	Public Sub New(Optional idGrupo As Integer? = Nothing)
		_idTabla = idGrupo
		InitializeComponent()
	End Sub

	Public Overrides ReadOnly Property idRegistroAplicacionActual As String
		Get
			If Estado = tsWPF.Comun.EstadosAplicacion.Nuevo Then
				Return "Tabla. Nueva"
			Else
				' Casts the DataContext, so it only works once EstableceDCPrincipal has bound a
				' tablas record.
				Return "Tabla." & DirectCast(Me.DataContext, bdCOASVD.tablas).Codigo.ToString
			End If
		End Get
	End Property

	Public Overrides ReadOnly Property DescripcionRegistro As String
		Get
			Return "Tabla"
		End Get
	End Property

	Public Overrides ReadOnly Property NombreTablaBase As String
		Get
			Return "tablas"
		End Get
	End Property

	Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
	End Sub

	Public Overrides Sub EstableceTitulo()
		If Estado = Comun.EstadosAplicacion.Nuevo Then
			docpanel.Caption = "Tabla. Nueva"
		Else
			' Reads the record set by EstableceDCPrincipal; calling this earlier would hit
			' Nothing.
			docpanel.Caption = "Tabla " & ra.Codigo
		End If
	End Sub

	Public Overrides Sub Cargado()
	End Sub

	Private Sub ucGrupoEnumeraciones_DespuesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar
		' Keeping the saved id means a later reload without FuerzaNuevo reads this record instead
		' of creating another new one.
		_idTabla = DirectCast(Me.DataContext, bdCOASVD.tablas).idTabla
	End Sub

	Private Sub ucGrupoEnumeraciones_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
	End Sub

	Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion
		Dim est As Comun.EstadosAplicacion
		If FuerzaNuevo OrElse _idTabla Is Nothing Then
			ra = New bdCOASVD.tablas
			est = Comun.EstadosAplicacion.Nuevo
		Else
			' First throws when no row has this id, for example if the record was deleted.
			ra = bd.tablas.First(Function(X) X.idTabla = _idTabla)
			est = Comun.EstadosAplicacion.Lectura
		End If
		DataContext = ra
		gcValores.ItemsSource = ra.valorestablas
		Return est
	End Function

	Public Overrides Function ObtieneBD() As Object
		bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
		Return bd
	End Function

	Public Overrides Function ObtienePermisos() As Permisos
		Return bdCOASVD.permisos.ObtienePermisos(bd, "AP.ENUMERACIONES", bdCOASVD.Utilidades.dsc.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\Visado\ucTabla.xaml.vb")
	End Function

End Class
