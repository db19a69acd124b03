' Provides an editable grid of tiposgestionestramites for a tsUserControl host. ObtieneBD creates
' the COASVD context kept in bd, which EstableceDCPrincipal and ObtienePermisos then use, so it
' has to run before them. EstableceDCPrincipal loads the records into a BindingList bound to the
' grid and fills the state, application and action combos from enums. New grid rows are created
' through AddingNew and attached to bd so they are part of the same context as the loaded rows.
Imports tsWPF, bdCOASVD, DevExpress.Xpf.Grid, System.ComponentModel
Imports DevExpress.Xpf.Bars
Imports tsl5
Public Class ucTiposGestionesTramites
	Inherits tsUserControl
	Dim bd As COASVDEntities

	Private WithEvents blTiposGestionesTramites As BindingList(Of tiposgestionestramites)

	Public Overrides Sub Cargado()
		Me.ContenedorAplicacion.btGuardar.IsVisible = True
		Me.ContenedorAplicacion.siEstado.IsVisible = False
		Me.GridBusqueda = Me.gcTipos
	End Sub

	Public Overrides Function EstableceDCPrincipal(Optional ByVal Background As Boolean = False, Optional ByVal FuerzaNuevo As Boolean = False, Optional ByVal Refrescar As Boolean = False) As Comun.EstadosAplicacion
		' Rows are sorted by Descripcion. If ObtieneBD has not set bd yet, the query fails with a
		' null reference.
		blTiposGestionesTramites = Obtienebl(Of tiposgestionestramites)((From x In bd.tiposgestionestramites Order By x.Descripcion).ToList())

		Dim DV = DescripcionValor.EnumADescripcionValor(GetType(tramites.EstadoTramiteEnum), Nothing)
		' Excludes the state whose value is 100 from both the start and end state choices. The two
		' combos share this one list instance.
		Dim dv2 = (From x In DV Where x.Valor <> 100).ToList()

		Me.cbEstadoI.ItemsSource = dv2
		Me.cbEstadoF.ItemsSource = dv2
		Me.cbAplicacion.ItemsSource = DescripcionValor.EnumADescripcionValor(GetType(tiposgestionestramites.AplicacionGestionesTramitesEnum), Nothing).ToList()
		Me.cbAccion.ItemsSource = DescripcionValor.EnumADescripcionValor(GetType(tiposgestionestramites.AccionAlFinalizarEnum), Nothing).ToList()

		Me.gcTipos.ItemsSource = blTiposGestionesTramites
		Return Comun.EstadosAplicacion.Ok

	End Function

	Private Sub blTiposrecursos_AddingNew(sender As Object, e As System.ComponentModel.AddingNewEventArgs) Handles blTiposGestionesTramites.AddingNew
		Dim r = New tiposgestionestramites()
		e.NewObject = r
		' Adding the object to the context registers the new grid row with bd, not only with the
		' grid's list.
		bd.tiposgestionestramites.AddObject(r)
	End Sub
	Public Overrides Sub EstableceDataContextSecundarios(Optional ByVal Background As Boolean = False)

	End Sub

	Public Overrides Sub EstableceTitulo()
		Me.docpanel.Caption = "Tipos Gestiones Trámites"
	End Sub

	Public Overrides ReadOnly Property idRegistroAplicacionActual As String
		Get
			Return "Tipos Gestiones Trámites"
		End Get
	End Property

	Public Overrides ReadOnly Property NombreTablaBase As String
		Get
			Return "tiposgestionestramites"
		End Get
	End Property

	Public Overrides ReadOnly Property DescripcionRegistro As String
		Get
			Return "Tipos Gestiones Trámites"
		End Get
	End Property

	Public Overrides Function ObtieneBD() As Object
		bd = Utilidades.NuevoContextoCOASVD(False, Nothing)
		Return bd
	End Function

	Public Overrides Function ObtienePermisos() As tsWPF.Permisos
		Dim p As tsWPF.Permisos = Nothing
		' Access is checked against the "AP.ADMINISTRADOR" permission for the current user, using
		' the same bd context.
		p = bdCOASVD.permisos.ObtienePermisos(bd, "AP.ADMINISTRADOR", Utilidades.idUsuario)
		Return p

	End Function
End Class
