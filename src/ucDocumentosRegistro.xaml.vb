' Searches registry documents by date range, member, two state filters and free text, and shows
' them grouped into works in a master-detail grid. The field bd is set only by ObtieneBD, so that
' method must have run before ObtienePermisos, EstableceDCPrincipal or any search uses the
' context. EstableceDCPrincipal fills the filter lists and may start a search. Both that method
' and the search button go through ObtieneDocumentosAsync. It reads the filters, queries through
' ObtieneDocumentos, puts the grouped works in gcTrabs and keeps the flat list as DataContext.
Imports DevExpress.Data.Linq.Helpers
Imports System.Linq.Dynamic
Imports DevExpress.Xpf.Editors
Imports Microsoft.Win32
Imports bdCOASVD
Imports tsl5
Imports tsWPF
Imports DevExpress.XtraScheduler
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Core
Imports System.Windows

Public Class ucDocumentosRegistro
	Inherits tsUserControl

	Private bd As bdCOASVD.COASVDEntities
	''' <summary>
	''' Set only by the parameterised constructor. When True, Cargado leaves the dates empty and
	''' EstableceDCPrincipal always starts a search.
	''' </summary>
	Private _IniciarBuscando As Boolean

#Region "Constructor"
	Public Sub New(IniciarBusando As Boolean)
		' Llamada necesaria para diseñador.
		_IniciarBuscando = IniciarBusando
		InitializeComponent()
		' Add cualquier inicialización después de la llamada a InitializeComponent().
	End Sub
	Public Sub New()
		InitializeComponent()

	End Sub
	Public Overrides ReadOnly Property idRegistroAplicacionActual As String
		Get

			Return "DocumentosRegistro"
		End Get
	End Property


	Public Overrides ReadOnly Property DescripcionRegistro As String
		Get
			Return "Documentos de Registro"
		End Get
	End Property
	Public Overrides ReadOnly Property NombreTablaBase As String
		Get
			Return "Documentos"
		End Get
	End Property

	Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
	End Sub

	Public Overrides Sub EstableceTitulo()
		DirectCast(Me.docpanel, DevExpress.Xpf.Docking.BaseLayoutItem).Caption = "Documentos de Registro"
	End Sub

	''' <summary>
	''' Outside search mode, the range defaults to the two months up to today, so the first search
	''' is bounded.
	''' </summary>
	Public Overrides Sub Cargado()
		If Not _IniciarBuscando Then

			Dim hoy As Date = Date.Today
			teFechaFin.EditValue = hoy
			teFechaInicio.EditValue = hoy.AddMonths(-2)
		End If


	End Sub
	Public Function ObtieneDocumentos(FechaInicio As Date?, FechaFin As Date?, Incluirtodos As Boolean, idColegiado As Integer?, EstadosSOLDEREL As List(Of Object), EstadosColegiado As List(Of Object), TextoBusqueda As String) As List(Of v_documentos_completos)

		' Incluirtodos receives the only-pending checkbox value passed in by
		' ObtieneDocumentosAsync.
		Return bdCOASVD.v_documentos_completos.ObtieneDocumentos(bd, 3, Incluirtodos, FechaInicio, FechaFin, True, idColegiado, EstadosSOLDEREL, EstadosColegiado, TextoBusqueda)

	End Function
#End Region

	Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion

		cbEstadoColegiado.ItemsSource = tsl5.DescripcionValor.EnumADescripcionValor(GetType(Estados.EstadosDocumento))
		cbEstadoSOLDEREL.ItemsSource = bd.estadoscolegio.OrderBy(Function(x) x.Descripcion).ToList
		cbColegiado.ItemsSource = bdCOASVD.ColegiadoReducido.ListadoColegiadoReducido(bd.Colegiados.OrderBy(Function(x) x.Apellidos).ThenBy(Function(x) x.Nombre).ThenBy(Function(x) x.NumeroColegiado))


		' A search starts when Refrescar is True, when a background load finds gcTrabs already
		' filled, or in search mode. A plain first load without search mode leaves the grid empty
		' until the user searches.
		If Not ((Not Background OrElse gcTrabs.ItemsSource Is Nothing) AndAlso Not Refrescar) OrElse _IniciarBuscando Then
			ObtieneDocumentosAsync(Background)
		End If

		Return EstadosAplicacion.Cargado

	End Function

	Public Overrides Function ObtieneBD() As Object
		bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False)
		Return bd
	End Function
	Public Overrides Function ObtienePermisos() As tsWPF.Permisos

		Dim p As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.VISADO", dsc.idUsuario)
		' New and delete are always denied here, whatever the stored permissions grant.
		p.Eliminar = False
		p.Nuevos = False
		Return p
	End Function

	Private Sub BtBuscar_Click(sender As Object, e As RoutedEventArgs)
		' The search is refused only when every filter is empty. A Nothing text value compares
		' equal to "" in VB, so it also counts as empty.
		If Not cbSoloPendientes.IsChecked AndAlso teFechaInicio.EditValue Is Nothing AndAlso teFechaFin.EditValue Is Nothing _
			AndAlso teBusqueda.EditValue?.ToString = "" AndAlso cbColegiado.EditValue Is Nothing AndAlso cbEstadoSOLDEREL.EditValue Is Nothing AndAlso cbEstadoColegiado.EditValue Is Nothing Then

			DXMessageBox.Show("Especifique algún parámetro de búsqueda", "Atención")

		Else
			ObtieneDocumentosAsync(False)
		End If
	End Sub

	Private Sub ucDocumentos_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

		teBusqueda.SelectAll()
		HabilitarRefresco = True
	End Sub

	Private Sub biBuscarColegiado_Click(sender As Object, e As RoutedEventArgs)
		Dim winp As New dxwColegiados(bd)
		' ShowDialog returns a nullable Boolean, so only a confirmed dialog replaces the selected
		' member.
		If winp.ShowDialog Then
			cbColegiado.EditValue = winp.idColegiado
		End If
	End Sub

	Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)
		cbColegiado.EditValue = Nothing
	End Sub

	Private Sub ucDocumentos_Enlazar(celda As EditGridCellData, defecto As Boolean) Handles Me.Enlazar
		Dim dc As v_documentos_completos = gcDocs.CurrentItem

		' Field names are lowercased, so the match ignores the column's casing.
		Select Case celda.Column.FieldName.ToLower
			Case "numeroexpedientedocumento", "nrl"
				FuncionesDinamicas.AbrirApEnPestaña(New ucDocumento(dc.idTrabajo, dc.idDocumento), OtrosParametros)
		End Select
	End Sub

	''' <summary>
	''' Async Sub, so callers do not wait for it. Errors are shown in a message box instead of
	''' reaching the caller.
	''' </summary>
	Public Async Sub ObtieneDocumentosAsync(Background As Boolean)

		Try

			'Si no se carga en HebraSegundoPlano, hay que obtenerlo en el hilo principal
			Dim Documentos As New List(Of v_documentos_completos)
			Dim FechaInicio As Date?
			Dim FechaFin As Date?
			' All filter values are read here on the UI thread, because the background task must
			' not touch the controls.
			Dim SoloPendientes As Boolean = cbSoloPendientes.IsChecked

			If teFechaInicio.EditValue IsNot Nothing Then FechaInicio = teFechaInicio.EditValue
			If teFechaFin.EditValue IsNot Nothing Then FechaFin = teFechaFin.EditValue
			Dim idColegiado As Integer? = cbColegiado.EditValue

			Dim EstadosSOLDEREL As List(Of Object) = cbEstadoSOLDEREL.EditValue
			Dim EstadosColegiado As List(Of Object) = cbEstadoColegiado.EditValue
			Dim TextoBusqueda As String = teBusqueda.Text.Trim

			' The background path locks the container while the query runs on a pool thread. The
			' foreground path runs the query synchronously under a splash screen.
			If Background Then

				ContenedorAplicacion.IsEnabled = False
				Await Task.Run(Sub() Documentos = ObtieneDocumentos(FechaInicio, FechaFin, SoloPendientes, idColegiado, EstadosSOLDEREL, EstadosColegiado, TextoBusqueda))

			Else

				If Not DXSplashScreen.IsActive Then
					DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(owner:=Nothing)
				End If

				DXSplashScreen.SetState("Buscando Documentos ...")
				Documentos = ObtieneDocumentos(FechaInicio, FechaFin, SoloPendientes, idColegiado, EstadosSOLDEREL, EstadosColegiado, TextoBusqueda)

			End If
			Dim trabajos = v_documentos_completos.AgrupacionDocumentosCompletos.GeneraListaTrabajos(Documentos)
			' Works containing paralysed documents come first, then works by ascending entry date.
			gcTrabs.ItemsSource = trabajos.OrderByDescending(Function(x) x.ContieneDocumentosParalizados).ThenBy(Function(x) x.FechaEntrada).ToList
			' Every visible master row is expanded, so the documents show without clicking.
			For Cont As Integer = 0 To gcTrabs.VisibleRowCount - 1
				gcTrabs.ExpandMasterRow(gcTrabs.GetRowHandleByVisibleIndex(Cont))
			Next
			Me.DataContext = Documentos

		Catch ex As Exception

			' The splash is closed before the message box so that it does not cover the error.
			If DXSplashScreen.IsActive Then
				DXSplashScreen.Close()
			End If

			DXMessageBox.Show(ex.Message, "Error")

		Finally
			' Re-enabled on every path, including the foreground one, where it was never disabled.
			ContenedorAplicacion.IsEnabled = True
			If DXSplashScreen.IsActive Then
				DXSplashScreen.Close()
			End If
		End Try

	End Sub

End Class
