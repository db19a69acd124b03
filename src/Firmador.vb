Imports System.IO
Imports System.Threading

''' <summary>
''' Second step of the endorsement in ucDocumento, after Sellador: signs the stamped PDF with the
''' college certificate and uploads it to PDF_VISADOS, where VisualizaDocumentoVisado reads it.
''' </summary>
Public Class Firmador
    Dim _bd As bdCOASVD.COASVDEntities
    Dim _Documento As bdCOASVD.Documentos
    Dim _dlgProgreso As ComunVisador.DelegadoProgreso
    Dim _FicheroPDFSellado As String
    Dim cts As CancellationTokenSource

    Public Sub New(bd As bdCOASVD.COASVDEntities, Documento As bdCOASVD.Documentos, dlgProgreso As ComunVisador.DelegadoProgreso, FicheroPDFSellado As String)
        _bd = bd
        _Documento = Documento
        _dlgProgreso = dlgProgreso
        _FicheroPDFSellado = FicheroPDFSellado
    End Sub

    ''' <summary>
    ''' Stops the run before its next step; a step already started finishes.
    ''' </summary>
    Public Sub Cancelar()
        If cts IsNot Nothing Then cts.Cancel()
    End Sub

    Private Sub Progreso(Total As Integer, Descripcion As String)
        _dlgProgreso(Total, New tsWPF.TareaProgreso With {.id = 3, .Progreso = Total, .Tipo = 1, .Descripcion = Descripcion, .FechaInicio = Now})
    End Sub

    ''' <summary>
    ''' Returns False when the run was cancelled. The upload runs on the calling thread because it
    ''' reads the FTP settings through the caller's context.
    ''' </summary>
    Public Async Function FirmarDocumentoAsync() As Task(Of Boolean)
        cts = New CancellationTokenSource
        Dim FicheroPDFFirmado As String = tsl5.Utilidades.ObtieneFicheroAleatorio(Comun.RutaTemporal, "pdf")
        Progreso(0, "Firmando Documento")
        Dim Pdf As Byte() = File.ReadAllBytes(_FicheroPDFSellado)
        Await Task.Run(Sub() Enlace_PKI.FirmaPDFPFX("SECRETARIO", Pdf, "Visado", "secretaria@colegio.example", "Departamento de secretaría del SOLDEREL", FicheroPDFFirmado, Comun.RutaTemporal, True))
        If cts.IsCancellationRequested Then Return False
        Progreso(50, "Enviando Documento")
        Comun.EnviaFicheroFTP(_bd, FicheroPDFFirmado, "PDF_VISADOS/" & _Documento.NRL.Split("-"c)(0) & "/" & _Documento.NRL & ".pdf")
        Progreso(100, "Documento firmado y enviado")
        Return True
    End Function

End Class
