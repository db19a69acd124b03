' A dialog for choosing a document type and, depending on its calculation formula, a price use,
' square metres and a complexity grade. The constructor reads document types, price entries and
' grade lists from the entities context. The Loaded handler binds the work-group and price-group
' grids. Selection changes then cascade: work group to document types, document type to editors
' and price groups, price group to uses. Accept, also reached by Enter or a double click on
' tvPrecios, checks the inputs per formula, fills the Friend fields and closes with DialogResult
' True.
Imports System.Windows
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Editors

Public Class dxwAgregarTdoUso

	Private _bd As bdCOASVD.COASVDEntities
	Private _cc As bdCOASVD.calculoscostesvisado
	Private TiposDocumentos As List(Of bdCOASVD.TiposDocumentos)
	Private Precios As List(Of bdCOASVD.preciosreferencia)
	Private GruposPrecio As List(Of bdCOASVD.preciosreferencia)
	Private GradosReforma As List(Of tsl5.DescripcionValor)
	Private GradosComplejidad As List(Of tsl5.DescripcionValor)
	Private GradosComplejidadAnexos As List(Of tsl5.DescripcionValor)

	' parametros de retorno
	Friend idPrecio As Integer?
	''' <summary>
	''' These Friend fields are written by btAceptar_Click, even when validation then fails. The
	''' dialog only closes with DialogResult True after the checks pass.
	''' </summary>
	Friend idTipoDoc As Integer
	Friend Metros As Double
	Friend GradoComplejidad As Integer
	Friend GradoReforma As Integer

	Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
		If gcUsos.CurrentItem IsNot Nothing Then
			Dim precio As bdCOASVD.preciosreferencia = DirectCast(gcUsos.CurrentItem, bdCOASVD.preciosreferencia)
			idPrecio = precio.idPrecio
		Else
			idPrecio = Nothing
		End If
		If gcDocumentos.CurrentItem IsNot Nothing Then
			Dim tdo As bdCOASVD.TiposDocumentos = DirectCast(gcDocumentos.CurrentItem, bdCOASVD.TiposDocumentos)
			idTipoDoc = tdo.idTipoDocumento
			' EditValue is assigned straight into Integer and Double fields, so the values rely on
			' implicit conversion.
			GradoComplejidad = cbGradoComplejidad.EditValue
			GradoReforma = cbGradoReforma.EditValue
			Metros = teMetros.EditValue

			' Only PV1 and PV5 have checks here; PV2 is accepted as soon as a document type is
			' selected.
			Select Case tdo.FormulaCalculo
				Case "PV1"
					If Metros <= 0 OrElse Not idPrecio.HasValue Then
						DXMessageBox.Show("Debe introducir los metros y el uso", "Atención")
						Exit Sub
					End If
				Case "PV5"
					' GradoComplejidad is an Integer, so comparing it with Nothing tests for zero.
					If GradoComplejidad = Nothing Then
						DXMessageBox.Show("Debe introducir el grado de complejidad", "Atención")
						Exit Sub
					End If
			End Select

			Me.DialogResult = True
			Me.Close()
		Else
			DXMessageBox.Show("Debe seleccionar un tipo de documento", "Atención")
		End If
	End Sub


	Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)
		Me.DialogResult = False
		Me.Close()
	End Sub

	Private Sub dxwPrecios_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
		Try
			' grupos de trabajo (primer tipo de actuacion)
			gcTrabajos.ItemsSource = _bd.GruposTrabajo.Where(Function(x) x.idTipoActuacion = 1).OrderBy(Function(x) x.Codigo).ToList

			' grupos de precios
			gcGruposUsos.ItemsSource = GruposPrecio

			' grado de reforma
			cbGradoReforma.ItemsSource = GradosReforma
		Catch ex As Exception
			DXMessageBox.Show(ex.Message, "Error")
		Finally
			' The splash screen is closed in Finally, so it goes away whether or not loading the
			' grids failed.
			If DXSplashScreen.IsActive Then
				DXSplashScreen.Close()
			End If
		End Try
	End Sub

	Public Sub New(bd As bdCOASVD.COASVDEntities, cc As bdCOASVD.calculoscostesvisado)

		' Llamada necesaria para el diseñador.
		InitializeComponent()

		' Agregue cualquier inicialización después de la llamada a InitializeComponent().
		_bd = bd
		_cc = cc
		' Types with an empty FormulaCalculo or no Orden are excluded, and the rest keep their
		' Orden sequence.
		TiposDocumentos = bd.TiposDocumentos.Where(Function(x) x.FormulaCalculo <> Nothing AndAlso x.FormulaCalculo <> "" AndAlso x.Orden IsNot Nothing).OrderBy(Function(x) x.Orden).ToList
		' Precios holds the non-group entries; gcGruposUsos_CurrentItemChanged filters them per
		' selected group.
		Precios = bd.preciosreferencia.Where(Function(x) x.EsGrupo = False).OrderBy(Function(x) x.Codigo).ToList
		GruposPrecio = bd.preciosreferencia.Where(Function(x) x.idPadre = Nothing).OrderBy(Function(x) x.Descripcion).ToList

		GradosReforma = bdCOASVD.desgloseusos.ListadoGradosReforma
		GradosComplejidad = bdCOASVD.desgloseusos.ListadoGradosComplejidad
		GradosComplejidadAnexos = bdCOASVD.desgloseusos.ListadoGradosComplejidadAnexos
	End Sub


	Private Sub dxw_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.PreviewKeyDown
		If e.Key = Input.Key.Enter Then
			' Passing Nothing as arguments is enough because btAceptar_Click does not read sender
			' or e.
			btAceptar_Click(Nothing, Nothing)
		End If
	End Sub

	Private Sub tv_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles tvPrecios.MouseDoubleClick
		btAceptar_Click(Nothing, Nothing)
	End Sub


	Private Sub gcTrabajos_CurrentItemChanged(sender As Object, e As CurrentItemChangedEventArgs) Handles gcTrabajos.CurrentItemChanged
		Dim grupotrabajo As bdCOASVD.GruposTrabajo = gcTrabajos.CurrentItem
		' Only PV1, PV2 and PV5 types of the selected work group are listed.
		gcDocumentos.ItemsSource = TiposDocumentos.Where(Function(x) x.idGrupoTrabajo = grupotrabajo.idGrupoTrabajo _
																		   AndAlso (x.FormulaCalculo = "PV1" _
																		   OrElse x.FormulaCalculo = "PV2" OrElse x.FormulaCalculo = "PV5")).ToList
	End Sub


	Private Sub gcGruposUsos_CurrentItemChanged(sender As Object, e As CurrentItemChangedEventArgs) Handles gcGruposUsos.CurrentItemChanged
		' ItemsSource is set to Nothing when a non-PV1 type is chosen, and that can raise this
		' event; the check keeps the filter from running then.
		If gcGruposUsos.ItemsSource IsNot Nothing Then
			Dim grupoUso As bdCOASVD.preciosreferencia = gcGruposUsos.CurrentItem
			' A use is included if its idPadre is the group, or if the preciosreferencia2 entry it
			' references has that group as idPadre. For example, with group 10, a use with idPadre
			' 10 is included directly. A use with idPadre 25 is included when that entry's idPadre
			' is 10.
			Dim usos = Precios.Where(Function(x) x.idPadre.HasValue AndAlso (x.idPadre = grupoUso.idPrecio OrElse (x.preciosreferencia2 IsNot Nothing AndAlso x.preciosreferencia2.idPadre.HasValue AndAlso x.preciosreferencia2.idPadre = grupoUso.idPrecio))).ToList
			gcUsos.ItemsSource = usos
			' Grouping by gcGrupoUso is switched on only when some use hangs from an intermediate
			' entry, as with idPadre 25 in the example above.
			If usos.Any(Function(x) x.idPadre.HasValue AndAlso x.idPadre <> grupoUso.idPrecio) Then
				gcGrupoUso.Visible = True
				gcUsos.GroupBy(gcGrupoUso)
			Else
				gcUsos.UngroupBy(gcGrupoUso)
				gcGrupoUso.Visible = False
			End If
		End If
	End Sub


	Private Sub gcDocumentos_CurrentItemChanged(sender As Object, e As CurrentItemChangedEventArgs) Handles gcDocumentos.CurrentItemChanged
		Dim tdo As bdCOASVD.TiposDocumentos = gcDocumentos.CurrentItem
		If tdo IsNot Nothing Then
			Select Case tdo.FormulaCalculo
				Case "PV1"
					' metros cuadrados
					teMetros.IsReadOnly = False
					liGradoComplejidad.Visibility = Visibility.Hidden
				Case "PV5"
					' modificaciones en planos - anexo -con precios de referencia
					teMetros.IsReadOnly = True
					' Formulas other than PV1 do not use metres, so the value is forced to zero
					' and locked.
					teMetros.EditValue = 0
					liGradoComplejidad.Visibility = Visibility.Visible
					cbGradoComplejidad.ItemsSource = GradosComplejidadAnexos
				Case Else
					teMetros.IsReadOnly = True
					teMetros.EditValue = 0
					liGradoComplejidad.Visibility = Visibility.Hidden
			End Select

			If tdo.FormulaCalculo = "PV1" Then
				gcGruposUsos.ItemsSource = GruposPrecio
			Else
				' Clearing both use grids makes accept leave idPrecio as Nothing for non-PV1
				' types.
				gcUsos.ItemsSource = Nothing
				gcGruposUsos.ItemsSource = Nothing
			End If
		Else
			teMetros.EditValue = 0
			teMetros.IsReadOnly = True
			liGradoComplejidad.Visibility = Visibility.Hidden
		End If
	End Sub

	Private Sub cbGradoComplejidad_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles cbGradoComplejidad.EditValueChanged
		Dim gradoComplejidad = CInt(e.NewValue)
		If gradoComplejidad = 4 Then
			' si es otros no se requieren metros
			teMetros.EditValue = 0
			teMetros.IsReadOnly = True
		Else
			' Any grade other than 4 reopens the metres editor without restoring a value.
			teMetros.IsReadOnly = False
		End If
	End Sub
End Class
