' Fills the third and fourth postal-code slots from a dialog. Each handler runs only while the
' container's save button is enabled, then shows dxwAgregarNuevoMunicipio. If the dialog is
' confirmed, the handler looks up the chosen municipality in bd.Municipios by the code the dialog
' returns. It then writes the dialog's postal code, that municipality's name and its province's
' name into the matching CodigoPostal, Poblacion and Provincia properties of ra.
Imports VelreRex.bdCOASVD
Imports DevExpress.Xpf.Grid
Imports System.Data.Objects.SqlClient
Imports System.Data.Objects
Imports System.Xml.Serialization
Imports System.IO.Compression
Imports DevExpress.Xpf.Grid.Native
Imports DevExpress.Spreadsheet
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Entity.Infrastructure
Imports tsWPF
Imports DevExpress.Xpf.Printing
Imports DevExpress.Xpf.DocumentViewer
Imports DevExpress.XtraReports.UI
Imports DevExpress.DataAccess.ObjectBinding
Imports DevExpress.DataAccess.Sql
Imports DevExpress.XtraPrinting
Imports DevExpress.ClipboardSource.SpreadsheetML
Imports DevExpress.Data
Imports System.Web.UI.WebControls
Imports System.Data.Entity
Imports System.Data.SqlClient
Imports DevExpress.Utils.Serializing
Imports System.Data.Objects.DataClasses
Imports DevExpress.Serialization
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports Microsoft.Web.WebView2.Wpf
Imports DevExpress.XtraPrinting.Native
Imports VelreRex.ComunSolderel
Imports System.Windows
Partial Public Class ucSociedad
	Inherits tsWPF.tsUserControl


	Private Sub BtAñadirCodigoPostal3_Click(sender As Object, e As RoutedEventArgs)
		Dim Codigo As String
		' When saving is disabled the click does nothing, so these fields change only while saving
		' is possible.
		If Not ContenedorAplicacion.btGuardar.IsEnabled Then Return
		Dim d = New dxwAgregarNuevoMunicipio("")
		If d.ShowDialog Then
			Codigo = d._CodigoMunicipio
			' First throws if no municipality has the returned code, and at that point nothing on
			' ra has been changed yet.
			Dim curMunicipio = bd.Municipios.First(Function(x) x.CodigoMunicipio = Codigo)
			ra.CodigoPostal3 = d._CodigoPostal
			ra.Poblacion3 = curMunicipio.Nombre
			ra.Provincia3 = curMunicipio.Provincias.Nombre
		End If

	End Sub
	Private Sub BtAñadirCodigoPostal4_Click(sender As Object, e As RoutedEventArgs)
		Dim Codigo As String
		If Not ContenedorAplicacion.btGuardar.IsEnabled Then Return
		Dim d = New dxwAgregarNuevoMunicipio("")
		If d.ShowDialog Then
			Codigo = d._CodigoMunicipio
			Dim curMunicipio = bd.Municipios.First(Function(x) x.CodigoMunicipio = Codigo)
			' Same steps as the handler above, but the values go into slot 4 instead of slot 3.
			ra.CodigoPostal4 = d._CodigoPostal
			ra.Poblacion4 = curMunicipio.Nombre
			ra.Provincia4 = curMunicipio.Provincias.Nombre
		End If

	End Sub
End Class
