' A read-only WPF screen that lists VERIFACTU communications from the view
' vf_peticionesverifactureducidas, filtered by the two date editors. It can also save and open the
' request or response XML of the current row. ObtieneBD creates the context kept in bd, and the
' queries, the permissions check and the cell handler all depend on it. EstableceDCPrincipal and
' the search button both go through ObtienePeticionesAsync, which reads the dates, calls
' ObtienePeticiones and binds the result to the grid.
Option Strict Off
Imports System.Windows
Imports System.Data.Entity
Imports System.Windows.Controls
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports System.Windows.Documents
Imports DevExpress.Xpf.Bars
Imports tsWPF.Comun.FuncionesComunes
Imports bdCOASVD
Imports tsWPF
Imports ComunSolderel
Imports DevExpress.Xpf.Core


Public Class ucPeticionesVerifactu
	Inherits tsUserControl

	''' <summary>
	''' Stays Nothing until ObtieneBD runs, so that call must come before any query or cell action.
	''' </summary>
	Dim bd As COASVDEntities

	Public Sub New()
		Me.InitializeComponent()
	End Sub

	Public Overrides Sub Cargado()
		' The container's save button and state item are hidden, and AntesGuardar below does
		' nothing.
		ContenedorAplicacion.btGuardar.IsVisible = False
		ContenedorAplicacion.siEstado.IsVisible = False
	End Sub

	Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion
		Try
			' Nothing is queried unless a background load or a refresh is asked for.
			' ObtienePeticionesAsync is an Async Sub that is not awaited, so Leido comes back
			' before loading ends, and its errors are handled inside it rather than by this Catch.
			If Background Or Refrescar Then
				ObtienePeticionesAsync(bd, Background)
			End If

			Return Comun.EstadosAplicacion.Leido
		Catch ex As Exception
			Throw New Exception(ex.Message, ex)
		End Try
	End Function

	Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
	End Sub

	Public Overrides Sub EstableceTitulo()
		docpanel.Caption = "Comunicaciones con VERIFACTU"
	End Sub

	Public Overrides ReadOnly Property idRegistroAplicacionActual As String
		Get
			Return "vf_peticionesverifactureducidas"
		End Get
	End Property

	Public Overrides ReadOnly Property NombreTablaBase As String
		Get
			Return "vf_peticionesverifactureducidas"
		End Get
	End Property

	Public Overrides ReadOnly Property DescripcionRegistro As String
		Get
			Return "Comunicaciones con VERIFACTU"
		End Get
	End Property

	Public Overrides Function ObtieneBD() As Object
		bd = NuevoContextoCOASVD(False, Nothing, Nothing)
		Return bd
	End Function

	Public Overrides Function ObtienePermisos() As tsWPF.Permisos
		Return bdCOASVD.permisos.ObtienePermisos(bd, "AP.CONTABILIDAD", dsc.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\Contabilidad\ucPeticionesVerifactu.xaml.vb")
	End Function

	Private Sub ap_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles MyBase.Enlazar
		Try
			' The XML bytes are read from peticionesverifactu by the idPeticion of gc.CurrentItem.
			' First throws when no row matches, and the Catch below shows that as a message.
			Dim fila As vf_peticionesverifactureducidas = gc.CurrentItem
			Select Case Celda.Column.FieldName.ToLower
				Case "verpeticion"
					Dim peticion = (From X In bd.peticionesverifactu Where X.idPeticion = fila.idPeticion).First

					If peticion.Peticion IsNot Nothing Then
						Dim sfd As New Microsoft.Win32.SaveFileDialog
						' The suggested name uses the request timestamp in yyyyMMddHHmmss form, so
						' names sort by time.
						sfd.FileName = "Petición Verifactu " & peticion.FechaHoraPeticion.ToString("yyyyMMddHHmmss") & ".xml"
						sfd.Filter = "Fichero XML|*.xml"
						sfd.DefaultExt = ".xml"
						If sfd.ShowDialog Then
							IO.File.WriteAllBytes(sfd.FileName, peticion.Peticion)
							' Opens the saved file with whatever program the shell associates with
							' .xml.
							Process.Start(sfd.FileName)
						End If
					Else
						DXMessageBox.Show("No existe petición para este registro.", "Atención", MessageBoxButton.OK, MessageBoxImage.Warning)
					End If

				Case "verrespuesta"
					Dim respuesta = (From X In bd.peticionesverifactu Where X.idPeticion = fila.idPeticion).First

					If respuesta.Respuesta IsNot Nothing Then
						Dim sfd As New Microsoft.Win32.SaveFileDialog
						' FechaHoraRespuesta is nullable, and .Value throws when it is empty,
						' which the Catch below reports as a message.
						sfd.FileName = "Respuesta Verifactu " & respuesta.FechaHoraRespuesta.Value.ToString("yyyyMMddHHmmss") & ".xml"
						sfd.Filter = "Fichero XML|*.xml"
						sfd.DefaultExt = ".xml"
						If sfd.ShowDialog Then
							IO.File.WriteAllBytes(sfd.FileName, respuesta.Respuesta)
							Process.Start(sfd.FileName)
						End If
					Else
						DXMessageBox.Show("No existe respuesta para este registro.", "Atención", MessageBoxButton.OK, MessageBoxImage.Warning)
					End If
			End Select
		Catch ex As Exception
			DXMessageBox.Show(ex.Message, "Error", MessageBoxButton.OK)
		End Try
	End Sub

	Private Sub ap_AntesGuardar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, OpcionGuardado As Integer) Handles MyBase.AntesGuardar
	End Sub

	''' <summary>
	''' Builds an untracked query on the bd field. The start date is inclusive and the end date
	''' covers its whole day. The result is ordered by idPeticion, newest first, or is Nothing once
	''' the retry limit is passed.
	''' </summary>
	Function ObtienePeticiones(ByRef DataContext As Object, FechaInicio As Date?, FechaFin As Date?) As List(Of vf_peticionesverifactureducidas)
		Dim qx = bd.vf_peticionesverifactureducidas.AsNoTracking.AsQueryable
		Dim intentos As Integer = 0

		While True
			Try
				If FechaInicio IsNot Nothing Then
					qx = qx.Where(Function(x) x.FechaHoraPeticion >= FechaInicio.Value)
				End If
				If FechaFin IsNot Nothing Then
					' One day is added and compared with <, so an end date of the 10th keeps rows
					' before 00:00 on the 11th.
					FechaFin = FechaFin.Value.AddDays(1)
					qx = qx.Where(Function(x) x.FechaHoraPeticion < FechaFin.Value)
				End If

				Exit While
			Catch ex As Exception
				intentos += 1
				' After the fourth failure it stops retrying and returns Nothing.
				If intentos > 3 Then
					qx = Nothing
					Exit While
				End If
			End Try
		End While

		If qx IsNot Nothing Then
			' The query runs against the database only here, at ToList.
			Return qx.OrderByDescending(Function(x) x.idPeticion).ToList
		Else
			Return Nothing
		End If
	End Function

	Private Sub btBuscar_Click(sender As Object, e As RoutedEventArgs)
		ObtienePeticionesAsync(bd, False)
	End Sub

	Async Sub ObtienePeticionesAsync(bd As COASVDEntities, Background As Boolean)

		Dim dcCalculo As Object

		Try
			Dim dc As New List(Of vf_peticionesverifactureducidas)
			Dim FechaInicio As Date? = CType(teFechaInicio.EditValue, Date?)
			Dim FechaFin As Date? = CType(teFechaFin.EditValue, Date?)

			' A background load disables the container and queries on the thread pool. A
			' foreground load shows the splash and queries on the UI thread.
			If Background Then
				ContenedorAplicacion.IsEnabled = False
				Await Task.Run(Sub() dc = ObtienePeticiones(bd, FechaInicio, FechaFin))
			Else
				If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)()
				DXSplashScreen.SetState("Buscando comunicaciones con VERIFACTU ...")

				' ObtienePeticiones takes its context ByRef As Object, so the context goes through
				' an Object variable and is cast back after the call.
				dcCalculo = bd
				dc = ObtienePeticiones(dcCalculo, FechaInicio, FechaFin)

				bd = DirectCast(dcCalculo, COASVDEntities)
			End If

			gc.ItemsSource = dc

			' Both the grid and the control get the same list. A Nothing result leaves the grid
			' empty.
			Me.DataContext = dc
		Catch ex As Exception
			If DXSplashScreen.IsActive Then DXSplashScreen.Close()
			DXMessageBox.Show(ex.Message, "Error")
		Finally
			' Both paths end here, so the container is always re-enabled and any splash is closed.
			ContenedorAplicacion.IsEnabled = True
			If DXSplashScreen.IsActive Then DXSplashScreen.Close()
		End Try
	End Sub
End Class
