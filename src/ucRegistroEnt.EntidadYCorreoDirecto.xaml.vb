' Lets the user pick the communicating entity for the record and switches each recipient's address
' between the person's direct and regular email when its grid checkbox is toggled.
Imports System.Data.SqlClient
Imports bdCOASVD
Imports ProcSOLDEREL.MovimientoAD
Imports tsl5
Imports tsl5.Extensiones
Imports tsWPF.MsgTS
Imports tsWPF.ProcFTPs
Imports tsWPF
Imports TSpdfUtils
Imports ProcSOLDEREL.EnvioAltaIXRITIX
Imports DevExpress.Utils.Menu
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Scheduler
Imports DevExpress.Xpf.Core
Imports bdOficinaConcursos
Imports DevExpress.Xpf.Spreadsheet
Imports DevExpress.XtraSpreadsheet.Utils
Imports InformesSOLDEREL
Imports tsWPF.Informes
Imports DevExpress.Printing
Imports SolderelCrypt.Functions
Imports FluentFTP
Imports DevExpress.Xpf.DocumentViewer
Imports EncajadosTS
Imports tsPDFUtilsCore
Imports SelladoPdf.ProcSellado
Imports DevExpress.Xpf.RichEdit

Partial Public Class ucRegistroEnt
	Inherits tsWPF.tsUserControl

	Private Sub btBuscarEntidad_Click(sender As Object, e As RoutedEventArgs)
		Dim fr As New dxwSeleccionaEntidad(bd, Ents)
		If fr.ShowDialog Then
			ra.idComunicante = fr.Ent.idEntidad
			' The navigation property is reloaded from bd by the chosen id so it matches
			' idComunicante; First throws if the entity is missing.
			ra.Entidades = bd.Entidades.First(Function(x) x.idEntidad = fr.Ent.idEntidad)
		End If

	End Sub
	Private Sub tvDestinatarios_CellValueChanging(sender As Object, e As CellValueChangedEventArgs) Handles tvDestinatarios.CellValueChanging

		Select Case e.Column.FieldName.ToLower
			Case "enviaracorreodirecto"

				' Posting the editor commits the checkbox edit, so GetCellValue below reads the
				' new tick state.
				tvDestinatarios.PostEditor

				Dim des As DestinatarioRegEnt = e.Row
				Dim p = bd.Personas.First(Function(x) x.idPersona = des.idPersona)


				Dim av As Boolean = tvDestinatarios.Grid.GetCellValue(e.RowHandle, gcEnvD)
				If av Then

					' An empty or Nothing direct address leaves the current address unchanged.
					If p.CorreoElectronicoDirecto.NothingAVacio <> "" Then
						des.CorreoElectronico = p.CorreoElectronicoDirecto
					End If

				Else
					' Unticking always restores the person's regular address.
					des.CorreoElectronico = p.CorreoElectronico
				End If


				' The row is redrawn so the new address shows at once.
				gcDestinatarios.RefreshRow(e.RowHandle)
		End Select
	End Sub
End Class
