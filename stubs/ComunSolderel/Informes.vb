' Working replacement of InformesSOLDEREL's Informes, written from its callers in VelreRex: a PDF made from a report
' template (a DevExpress report layout from plantillas, as Comun.ImprimirPlantilla reads them) and its data, through
' the report suite.
Imports System.IO

Namespace InformesSOLDEREL
    Public NotInheritable Class Informes
        ''' <summary>Fills the report template Plantilla (UTF-8 layout) with Datos and exports it to the PDF file Fichero.</summary>
        Public Shared Sub GeneraPDF(Plantilla As Byte(), Datos As Object, Fichero As String)
            If Plantilla Is Nothing OrElse Plantilla.Length = 0 Then Throw New PKICOAS.TSException("La plantilla del informe está vacía", "INFORMES.PLANTILLA_VACIA")
            Dim xr As DevExpress.XtraReports.UI.XtraReport
            Using ms As New MemoryStream(Plantilla)
                xr = DevExpress.XtraReports.UI.XtraReport.FromStream(ms, True)
            End Using
            xr.DataSource = Datos
            xr.ExportToPdf(Fichero)
        End Sub
    End Class
End Namespace
