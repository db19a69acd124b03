' Loads one colegiado into this control, in one of three ways: as a blank new record, as a past
' snapshot rebuilt from the Logs table, or as the current row from the database. That record, held
' in ra, then drives everything else. Its image files feed the shared FicherosImagenes holder, and
' its expedientes, avisos, logs, certificates and subscriptions fill the grids. The returned state
' tells the caller whether the screen is inserting or editing.
Imports FluentFTP
Imports tsWPF.Comun
Imports System
Imports System.Collections.Generic
Imports tsWPF
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports bdCOASVD
Imports System.Data.Objects
Imports System.Data.OleDb
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Core.FilteringUI
Imports tsl5
Imports DevExpress.Xpf.Editors
Imports System.Linq.Expressions
Imports System.Data
Imports System.Linq.Dynamic
Imports DevExpress.Office.Utils
Imports ComunSolderel
Imports bdOficinaConcursos

Partial Public Class ucColegiado
	Inherits tsWPF.tsUserControl

#Region "FIRMAIMAGEN"

	Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
		Try
			FicherosImagenes = New _FicherosImagenes()
			cbCamposPublicos.ItemsSource = DescripcionValor.EnumADescripcionValor(GetType(Estados.CamposPublicosEnum), Nothing)

			Dim est As tsWPF.Comun.EstadosAplicacion
			' A blank record is created only when no log snapshot is requested and either a new
			' record is forced or no colegiado id is set.
			If _idLog Is Nothing AndAlso (FuerzaNuevo OrElse _idColegiado Is Nothing) Then
				ra = New Colegiados

				Me.DataContext = ra
				_idColegiado = Nothing
				est = 1
				nifA = ""
				NumColAnt = ""
			Else
				If _idLog IsNot Nothing Then
					Try
						Dim ddl = bd.Logs.First(Function(x) x.idLog = _idLog)
						' The snapshot XML holds only the colegiado itself. Its expedientes and
						' avisos are stored in separate log rows whose idRelacionado points back
						' to this log, and they are re-attached below.
						ra = Utilidades.deserializar(ddl.LogXML, GetType(Colegiados))
						'cargo los expedientes
						Dim ElLog = bd.Logs.FirstOrDefault(Function(x) x.idRelacionado = ddl.idLog And x.Aplicacion = "EXPEDIENTESCOLEGIADOS")
						If ElLog IsNot Nothing Then
							Dim expl As List(Of expedientescolegiados) = Utilidades.deserializar(ElLog.LogXML, GetType(List(Of expedientescolegiados)))
							For Each exp In expl
								ra.expedientescolegiados.Add(exp)
							Next
						End If
						'cargo los avisos
						ElLog = bd.Logs.FirstOrDefault(Function(x) x.idRelacionado = ddl.idLog And x.Aplicacion = "AVISOSCOLEGIADOS")
						If ElLog IsNot Nothing Then
							Dim avl As List(Of avisoscolegiados) = Utilidades.deserializar(ElLog.LogXML, GetType(List(Of avisoscolegiados)))
							For Each vis In avl
								ra.avisoscolegiados.Add(vis)
							Next
						End If
					Catch ex As Exception
						' Any failure while reading or deserializing the snapshot becomes this
						' single message carrying the log id, which the outer Catch then shows.
						Throw New Exception("No ha sido posible mostrar el registro del cambio (idlog=" & _idLog.ToString & ")")
					End Try
				Else
					ra = bd.Colegiados.First(Function(x) x.idColegiado = _idColegiado)
					' nifA and NumColAnt are filled only when loading from the database. A
					' snapshot load leaves them as they were.
					nifA = ra.NIF
					NumColAnt = ra.NumeroColegiado
				End If
				est = 2

			End If
			' The shared actions combo is filled only once, while it has no ItemsSource, and its
			' first action (id 1) is preselected. Later loads reuse the same list and keep the
			' current selection.
			If ContenedorAplicacion.cbAcciones.ItemsSource Is Nothing Then
				Dim accionesColegiado = New List(Of tsWPF.Accion)
				accionesColegiado.Add(New Accion With {.idAccion = 1, .Descripcion = "GENERAR CONTRATO DE CERTIFICADO DIGITAL"})
				accionesColegiado.Add(New Accion With {.idAccion = 2, .Descripcion = "REVOCAR ÚLTIMO CERTIFICADO VÁLIDO"})
				accionesColegiado.Add(New Accion With {.idAccion = 3, .Descripcion = "GENERAR DECLARACION RESPONSABLE INCOMPATIBILIDADES"})
				accionesColegiado.Add(New Accion With {.idAccion = 4, .Descripcion = "GENERAR DECLARACION RESPONSABLE SEG. SOCIAL"})
				accionesColegiado.Add(New Accion With {.idAccion = 5, .Descripcion = "GENERAR CERTIFICADO DE COLEGIACIÓN"})
				accionesColegiado.Add(New Accion With {.idAccion = 11, .Descripcion = "ELIMINA DATOS DE DOMICILIO 1"})
				accionesColegiado.Add(New Accion With {.idAccion = 12, .Descripcion = "ELIMINA DATOS DE DOMICILIO 2"})
				accionesColegiado.Add(New Accion With {.idAccion = 13, .Descripcion = "ELIMINA DATOS DE DOMICILIO 3"})
				accionesColegiado.Add(New Accion With {.idAccion = 14, .Descripcion = "ELIMINA DATOS DE DOMICILIO 4"})
				accionesColegiado.Add(New Accion With {.idAccion = 15, .Descripcion = "INSCRIBIR COLEGIADO A LISTADO DE PERITOS Y FORENSES"})
				ContenedorAplicacion.cbAcciones.ItemsSource = accionesColegiado
				If accionesColegiado.Count > 0 Then ContenedorAplicacion.beAcciones.EditValue = accionesColegiado.First.idAccion
			End If
			'Comprobamos si el colegiado tiene una imagen ficha o firma asociada...
			If ra.idFicheroFirma IsNot Nothing Then
				FicherosImagenes.FicheroFirma = ra.FicheroFirmaA.Fichero
			End If
			If ra.idFicheroFirmaC IsNot Nothing Then
				FicherosImagenes.FicheroFirmaCompleta = ra.FicheroFirmaC.Fichero
			End If
			If ra.idFicheroFoto IsNot Nothing Then
				FicherosImagenes.FicheroFoto = ra.FicheroFoto.Fichero
			End If
			Foto.DataContext = FicherosImagenes
			Firma.DataContext = FicherosImagenes
			FirmaCompleta.DataContext = FicherosImagenes

			gcExpediente.ItemsSource = ra.expedientescolegiados
			gcAvisos.ItemsSource = ra.avisoscolegiados
			' Change history is matched on the colegiado id with Aplicacion "COLEGIADOS", the same
			' Aplicacion filter used for the log snapshots of the record.
			gcLogs.ItemsSource = bd.Logs.Where(Function(x) x.id = ra.idColegiado And x.Aplicacion = "COLEGIADOS").ToList

			'TIMELINE
			ra.EstableceCamposPublicosTMP()
			cbCamposPublicos.EditValue = ra.CamposPublicosTMP

			' The certificate lookup runs only when there is a NIF. A failure here is reported but
			' is caught locally, so the rest of the load still completes.
			If ra.NIF.NothingAVacio <> "" Then
				Try
					Dim brineTor = ComunSolderel.WCFInterno.ObtieneBrineTor
					Dim autCert = ComunSolderel.WCFInterno.ObtieneAutenticador(brineTor, 1)

					gcCertificados.ItemsSource = brineTor.ObtieneListaCertificadosPersonal(autCert, ra.NIF)

				Catch ex As Exception
					If DXSplashScreen.IsActive Then DXSplashScreen.Close()
					ErrorNoControladoAp(Me, ex)
					DXMessageBox.Show(ex.Message & vbCrLf & ex.StackTrace, "Error")
				End Try
			End If


			'Si existe alguna circunstancia del colegiado que requiera una revisión manual, lo mostramos...
			If ra.avisoscolegiados.Count > 0 And Background = False Then
				Dim win As New dxwAvisosColegiado(ra.avisoscolegiados.ToList, "Avisos del Colegiado " & ra.ApellidosNombreNumeroColegiado)
				win.ShowDialog()
			End If


			'Gestión de suscripciones
			' Cargo todos los tipos de publicaciones web visibles...
			Dim suscripciones = (From x In bd.TiposCategoriasPublicacionesWeb Where x.visibleWeb
											Select New Suscripcion With {.idTipoCategoria = x.idTipoCategoria, .Descripcion = x.Descripcion}).ToList
			gcSuscripciones.ItemsSource = suscripciones


			' The branch depends on the state chosen above. A new record starts subscribed to
			' every visible category. Otherwise only the categories already in ra.suscripciones
			' are selected.
			If est = EstadosAplicacion.Insertando Then
				gcSuscripciones.SelectAll()
			Else
				' Genero lista con todas las suscripciones del colegiado
				Dim todas = ra.suscripciones.Where(Function(x) x.TiposCategoriasPublicacionesWeb.visibleWeb).ToList
				Dim fila As Integer = 0
				For Each itm In suscripciones
					If todas.Any(Function(x) x.idTipoCategoria = itm.idTipoCategoria) Then
						' fila is the position in the suscripciones list. It is turned into a grid
						' row handle because, under sorting or grouping, the grid's row handles
						' need not match list positions.
						Dim handle As Integer = gcSuscripciones.GetRowHandleByListIndex(fila)

						gcSuscripciones.SelectItem(handle)
					End If
					fila += 1
				Next
			End If


			EstableceItemssourcePYF()
			EstableceItemsSourceFras()

			' The DataContext is set again at the end so that bindings point at the ra finally
			' loaded by whichever branch ran.
			Me.DataContext = ra

			Return est
		Catch ex As Exception
			' On an error, the function shows the message and then ends without a Return, so the
			' caller receives the enum's default value instead of a state.
			If DXSplashScreen.IsActive Then DXSplashScreen.Close()
			ErrorNoControladoAp(Me, ex)
			DXMessageBox.Show(ex.Message, "Error")
		End Try
	End Function

#End Region

End Class
