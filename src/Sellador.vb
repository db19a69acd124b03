' Downloads a member's latest sent, non-rejected signed file for a document over FTP, extracts a
' ZIP from it, takes the PDF out of that ZIP and stamps texts and an image on it, reporting
' progress through a caller-supplied delegate. SellarDocumentoAsync runs these four steps in a
' fixed order, and each step reads the temporary file the previous one wrote, using paths fixed in
' the constructor. All steps share PasoActual and tpActual, and each step gets a band of
' 100/TotalPasos = 25 points of overall progress. Cancelar stops a run through the shared
' CancellationTokenSource, the SolicitudCancelacion flag and, for the extraction steps, the
' recorded worker thread.
Imports PKICOAS.PKI_SOLDEREL
Imports FluentFTP
Imports System.Windows
Imports tsFluentFTP
Imports ComponentAce.Compression.Archiver
Imports System.Threading
Imports tsPDFUtilsCore
Imports System.IO

''' <summary>
''' PasoActual is only ever incremented, so the progress bands assume one run per instance.
''' </summary>
Public Class Sellador
    Dim _bd As bdCOASVD.COASVDEntities
    Dim _Documento As bdCOASVD.Documentos
    Dim _dlgProgreso As ComunVisador.DelegadoProgreso
    ''' <summary>
    ''' Used only for the date text stamped on registry documents.
    ''' </summary>
    Private _FechaVisado As Date

    ''' <summary>
    ''' File name of the form NRL_NNN.fir; the PDF entry name inside the ZIP is derived from it.
    ''' </summary>
    Dim DocumentoADescargar As String
    Dim FicheroColegiado As bdCOASVD.FicherosColegiados
    Dim RutaDocumentoADescargar As String
    Dim FicheroFIRTemporal As String
    Dim FicheroZIPTemporal As String
    Dim FicheroPDFTemporal As String
    ''' <summary>
    ''' Friend so callers can pick up the stamped PDF once SellarDocumentoAsync returns True.
    ''' </summary>
    Friend FicheroPDFTemporalSellado As String


    ''' <summary>
    ''' Set by LeerFichFirmado in FExtraerZIP, so it is Nothing until the second step has run.
    ''' </summary>
    Friend ifOriginal As InfoFichFirmado

    Dim tpActual As tsWPF.TareaProgreso
    Dim PasoActual As Integer
    ''' <summary>
    ''' Step n starts at 25*(n-1) and spans 25 points, so the third step covers 50 to 75.
    ''' </summary>
    Dim TotalPasos As Integer = 4
    ''' <summary>
    ''' Created anew by SellarDocumentoAsync; Cancelar and the progress callbacks assume it exists.
    ''' </summary>
    Dim cts As CancellationTokenSource
    ''' <summary>
    ''' Holds the thread of the running extraction step; the download and stamping steps set it to
    ''' Nothing so Cancelar does not abort them.
    ''' </summary>
    Dim TareaAcancelar As Thread

    Public Sub New(bd As bdCOASVD.COASVDEntities, Documento As bdCOASVD.Documentos, dlgProgreso As ComunVisador.DelegadoProgreso, FechaVisado As Date)
        _dlgProgreso = dlgProgreso
        _Documento = Documento
        _bd = bd
        _FechaVisado = FechaVisado
        ' Takes the highest NumeroFichero among files sent and not rejected; First throws when
        ' there is none, so construction fails for such documents.
        FicheroColegiado = (From x In Documento.FicherosColegiados Where x.FechaEnvio IsNot Nothing AndAlso x.FechaRechazo Is Nothing Order By x.NumeroFichero Descending).First
        ' For a NumeroFichero of 7 the suffix is "_007.fir"; PadLeft does not truncate numbers of
        ' four or more digits.
        DocumentoADescargar = Documento.NRL & "_" & FicheroColegiado.NumeroFichero.ToString.PadLeft(3, "0"c) & ".fir"
        ' The folder is the part of the file name before its first hyphen; with no hyphen it is
        ' the whole file name.
        RutaDocumentoADescargar = "FIRMADOS_COLEGIADOS/" & DocumentoADescargar.Split("-"c)(0) & "/" & DocumentoADescargar
        ' Four distinct temporary paths form the chain FIR, then ZIP, then PDF, then stamped PDF.
        FicheroFIRTemporal = tsl5.Utilidades.ObtieneFicheroAleatorio(Comun.RutaTemporal, "fir")
        FicheroZIPTemporal = tsl5.Utilidades.ObtieneFicheroAleatorio(Comun.RutaTemporal, "zip")
        FicheroPDFTemporal = tsl5.Utilidades.ObtieneFicheroAleatorio(Comun.RutaTemporal, "pdf")
        FicheroPDFTemporalSellado = tsl5.Utilidades.ObtieneFicheroAleatorio(Comun.RutaTemporal, "pdf")
    End Sub

    ''' <summary>
    ''' Maps archiver progress into the current step's band: on step 3 with progress 40, start 50
    ''' plus 25*40/100 gives 60. Setting cancel lets the archiver stop once the token is cancelled.
    ''' </summary>
    Private Sub ProgresoZip(ByVal sender As Object, ByVal progress As Double, ByVal timeElapsed As TimeSpan, ByVal timeLeft As TimeSpan, ByVal operation As ComponentAce.Compression.Archiver.ProcessOperation, ByVal progressPhase As ComponentAce.Compression.Archiver.ProgressPhase, ByRef cancel As Boolean)
        tpActual.Progreso = CInt(Int(progress))
        Dim ProgresoInicio = (100 / TotalPasos * (PasoActual - 1))
        Dim AmbitoTarea = 100 / TotalPasos
        ' Math.Max keeps the total from falling below the step's start; assigning the Double to
        ' Integer rounds it.
        Dim ProgresoTotal As Integer = Math.Max(ProgresoInicio, ProgresoInicio + (AmbitoTarea * tpActual.Progreso) / 100)
        tpActual.Descripcion = "Descomprimiendo Fichero " & tpActual.Progreso.ToString & " % (Progreso Total: " & ProgresoTotal.ToString & " %)"
        _dlgProgreso(ProgresoTotal, tpActual)
        If cts.IsCancellationRequested Then
            cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Receives progress from ProgresoPKICOAS while the signed file is read; its first argument is
    ''' treated as a percentage of the step, and tp is ignored in favour of tpActual.
    ''' </summary>
    Private Sub DelegadoProgresoExtraccionZIP(ProgresoTotal As Integer, tp As tsWPF.TareaProgreso)
        tpActual.Progreso = ProgresoTotal
        Dim ProgresoInicio = (100 / TotalPasos * (PasoActual - 1))
        Dim AmbitoTarea = 100 / TotalPasos
        Dim Total As Integer = Math.Max(ProgresoInicio, ProgresoInicio + (AmbitoTarea * tpActual.Progreso) / 100)

        tpActual.Descripcion = "Extrayendo ZIP de Fichero Firmado " & tpActual.Progreso.ToString & " % (Progreso Total: " & Total.ToString & " %)"
        _dlgProgreso(Total, tpActual)
    End Sub

    ''' <summary>
    ''' Must run before any progress callback of a step, because they all read tpActual and
    ''' PasoActual; the third call reports 50.
    ''' </summary>
    Public Sub CreaPasoActual(Descripcion As String)
        PasoActual += 1
        Dim ProgresoInicio = (100 / TotalPasos * (PasoActual - 1))
        tpActual = New tsWPF.TareaProgreso With {.id = 2, .Progreso = ProgresoInicio, .Tipo = 1, .Descripcion = Descripcion, .FechaInicio = Now}
        _dlgProgreso(ProgresoInicio, tpActual)
    End Sub


    ''' <summary>
    ''' Only non-request registry documents (idTipoActuacion 3) get an image; every other case
    ''' returns Nothing.
    ''' </summary>
    Private Function ObtieneImagenesSello() As List(Of tsPDFUtilsCore.ImagenEnPdf)
        If _Documento.Trabajos.idTipoActuacion = 3 Then 'Registro
            If _Documento.TiposDocumentos.Codigo = "SOLICITUD DE REGISTRO" Then
                Return Nothing
            Else
                Dim lListaImagenes As New List(Of tsPDFUtilsCore.ImagenEnPdf)
                Dim ImagenEnPdf As New tsPDFUtilsCore.ImagenEnPdf
                lListaImagenes.Add(ImagenEnPdf)
                With ImagenEnPdf
                    .EsquinaReferencia = tsPDFUtilsCore.EsquinaEnum.BajoIzquierda
                    Dim EscalaInicial = 550
                    .EscalaHorizontal = EscalaInicial
                    .EscalaVertical = EscalaInicial
                    .CoordenadaX = 105
                    .CoordenadaY = 105
                    .PaginaInicio = 1
                    .PaginaFin = 0
                    .Transparencia = 0.25
                    .AnguloRotacion = 90
                    Dim ic As New Drawing.ImageConverter
                    ' The resource image is turned into a byte array through ImageConverter.
                    .Imagen = DirectCast(ic.ConvertTo(My.Resources.sello_0(), GetType(Byte())), Byte())
                End With
                Return lListaImagenes
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Uses the same branching as ObtieneImagenesSello, so a registry request gets texts but no
    ''' image.
    ''' </summary>
    Private Function ObtieneTextosSello() As List(Of tsPDFUtilsCore.TextoEnPdf)
        Dim lListaTextos As List(Of tsPDFUtilsCore.TextoEnPdf) = Nothing
        If _Documento.Trabajos.idTipoActuacion = 3 Then
            If _Documento.TiposDocumentos.Codigo = "SOLICITUD DE REGISTRO" Then
                lListaTextos = ObtieneTextosSelloSolicitudRegistro()
            Else
                lListaTextos = ObtieneTextosSelloDocumentoRegistro()
            End If
        Else
            Return Nothing
        End If
        Return lListaTextos
    End Function

    ''' <summary>
    ''' Two texts anchored bottom-right at X 440, one at Y 303 with the file number and one at Y 360
    ''' with the entry date.
    ''' </summary>
    Private Function ObtieneTextosSelloSolicitudRegistro() As List(Of tsPDFUtilsCore.TextoEnPdf)
        Dim lListaTextos As New List(Of TextoEnPdf)

        Dim TextoEnPdfNumerExpediente As New TextoEnPdf With {.Texto = _Documento.NumeroExpedienteDocumento, .TipoTexto = tsPDFUtilsCore.TipoTextoEnum.Texto, .Fuente = FuenteEnum.HelveticaOblicua, .TamañoFuente = 10, .Color = Drawing.Color.Red, .Transparencia = 0.25, .EsquinaReferencia = tsPDFUtilsCore.EsquinaEnum.BajoDerecha, .AnguloRotacion = 0, .Alineamiento = AlineamientoEnum.Izquierda, .CoordenadaX = 440, .CoordenadaY = 303, .PaginaInicio = 1, .altoTexto = 20, .anchoTexto = 120, .PaginaFin = 0}
        lListaTextos.Add(TextoEnPdfNumerExpediente)

        ' FechaEntrada.Value throws if the document has no entry date.
        Dim FechaEntrada As String = _Documento.FechaEntrada.Value.ToString("dd/MM/yyyy")
        Dim TextoEnPdfFechaEntrada As New TextoEnPdf With {.Texto = FechaEntrada, .TipoTexto = tsPDFUtilsCore.TipoTextoEnum.Texto, .Fuente = FuenteEnum.HelveticaOblicua, .TamañoFuente = 10, .Color = Drawing.Color.Red, .Transparencia = 0.25, .EsquinaReferencia = tsPDFUtilsCore.EsquinaEnum.BajoDerecha, .AnguloRotacion = 0, .Alineamiento = AlineamientoEnum.Izquierda, .CoordenadaX = 440, .CoordenadaY = 360, .PaginaInicio = 1, .altoTexto = 20, .anchoTexto = 120, .PaginaFin = 0}
        lListaTextos.Add(TextoEnPdfFechaEntrada)

        Return lListaTextos
    End Function
    ''' <summary>
    ''' Builds four texts; the three rotated by 90 degrees share Y 750 and sit at X 260, 225 and
    ''' 190, forming parallel columns 35 points apart.
    ''' </summary>
    Private Function ObtieneTextosSelloDocumentoRegistro() As List(Of tsPDFUtilsCore.TextoEnPdf)
        Dim lListaTextos As New List(Of TextoEnPdf)

        Dim TextoEnPdfNovaColeccion_1 As New TextoEnPdf With {.Texto = "", .TipoTexto = tsPDFUtilsCore.TipoTextoEnum.TextoLibre, .Fuente = FuenteEnum.Helvetica, .TamañoFuente = 7, .Color = Drawing.Color.Red, .Transparencia = 0.25, .EsquinaReferencia = tsPDFUtilsCore.EsquinaEnum.BajoIzquierda, .AnguloRotacion = 0, .Alineamiento = AlineamientoEnum.Izquierda, .CoordenadaX = 262, .CoordenadaY = 1080, .PaginaInicio = 1, .altoTexto = 20, .anchoTexto = 50, .PaginaFin = 0}
        lListaTextos.Add(TextoEnPdfNovaColeccion_1)

        Dim FechaEntrada = "Recibido " & _Documento.FechaEntrada.Value.ToString("dd-MM-yyyy/HH:mm") & " h."
        Dim TextoEnPdfFechaEntrada As New TextoEnPdf With {.Texto = FechaEntrada, .TipoTexto = tsPDFUtilsCore.TipoTextoEnum.Texto, .Fuente = FuenteEnum.Helvetica, .TamañoFuente = 9, .Color = Drawing.Color.Red, .Transparencia = 0.25, .EsquinaReferencia = tsPDFUtilsCore.EsquinaEnum.BajoIzquierda, .AnguloRotacion = 90, .Alineamiento = AlineamientoEnum.Izquierda, .CoordenadaX = 260, .CoordenadaY = 750, .PaginaInicio = 1, .altoTexto = 50, .anchoTexto = 120, .PaginaFin = 0}
        lListaTextos.Add(TextoEnPdfFechaEntrada)
        Dim TextoEnPdfNovaColeccion_0 As New TextoEnPdf With {.Texto = "Nº registro " & _Documento.Trabajos.NumeroExpediente, .TipoTexto = tsPDFUtilsCore.TipoTextoEnum.Texto, .Fuente = FuenteEnum.HelveticaOblicua, .TamañoFuente = 11, .Color = Drawing.Color.Red, .Transparencia = 0.25, .EsquinaReferencia = tsPDFUtilsCore.EsquinaEnum.BajoIzquierda, .AnguloRotacion = 90, .Alineamiento = AlineamientoEnum.Derecha, .CoordenadaX = 225, .CoordenadaY = 750, .PaginaInicio = 1, .altoTexto = 50, .anchoTexto = 120, .PaginaFin = 0}
        lListaTextos.Add(TextoEnPdfNovaColeccion_0)

        ' Formatted with the es-ES culture, so the month is written out in Spanish and then
        ' uppercased.
        Dim Texto As String = _FechaVisado.ToString("dd MMMM yyyy", New System.Globalization.CultureInfo("es-ES", False)).ToUpper
        Dim TextoEnPdfFecha As New TextoEnPdf With {.Texto = Texto, .TipoTexto = tsPDFUtilsCore.TipoTextoEnum.Texto, .Fuente = FuenteEnum.HelveticaOblicua, .TamañoFuente = 11, .Color = Drawing.Color.Red, .Transparencia = 0.25, .EsquinaReferencia = tsPDFUtilsCore.EsquinaEnum.BajoIzquierda, .AnguloRotacion = 90, .Alineamiento = AlineamientoEnum.Izquierda, .CoordenadaX = 190, .CoordenadaY = 750, .PaginaInicio = 1, .altoTexto = 50, .anchoTexto = 120, .PaginaFin = 0}
        lListaTextos.Add(TextoEnPdfFecha)

        Return lListaTextos
    End Function

    ''' <summary>
    ''' Page-based progress: page 3 of 12 gives 25, and on step 4 that is 75 + 25*25/100 = 81.25,
    ''' stored as 81.
    ''' </summary>
    Private Sub ProgresoSellado(progreso As tsPDFUtilsCore.Sellado.Progreso)
        ' With zero total pages the previous progress value is kept rather than dividing by zero.
        If progreso.NumeroPaginasTotal > 0 Then
            tpActual.Progreso = CInt(Int(progreso.NumeroPaginaActual / progreso.NumeroPaginasTotal * 100))
        End If
        Dim ProgresoInicio = (100 / TotalPasos * (PasoActual - 1))
        Dim AmbitoTarea = 100 / TotalPasos
        Dim ProgresoTotal As Integer = Math.Max(ProgresoInicio, ProgresoInicio + (AmbitoTarea * tpActual.Progreso) / 100)
        tpActual.Descripcion = "Sellando Documento. " & progreso.Estado & " (Progreso Total: " & ProgresoTotal.ToString & " %)"
        _dlgProgreso(ProgresoTotal, tpActual)
    End Sub


    ''' <summary>
    ''' Sets the flag first so the extraction wrappers return False instead of rethrowing the
    ''' exception raised by the abort.
    ''' </summary>
    Public Sub Cancelar()
        SolicitudCancelacion = True
        If cts IsNot Nothing Then cts.Cancel()
        If TareaAcancelar IsNot Nothing Then
            TareaAcancelar.Abort()
        End If
    End Sub
    ''' <summary>
    ''' Reset to False at the start of each SellarDocumentoAsync run.
    ''' </summary>
    Private SolicitudCancelacion As Boolean
    ''' <summary>
    ''' Test routine started by EsperaAsync; its total goes from 0.25 to 25, within the first band
    ''' regardless of PasoActual.
    ''' </summary>
    Private Sub FAsincronaPrueba()
        Try
            TareaAcancelar = Thread.CurrentThread
            CreaPasoActual("Experando")
            For i As Integer = 1 To 100
                Dim AmbitoTarea = 100 / TotalPasos
                Dim ProgresoTotal = AmbitoTarea * i / 100
                tpActual.Progreso = i
                tpActual.Descripcion = "Esperando " & i.ToString & " (" & ProgresoTotal.ToString & " %)"
                _dlgProgreso(ProgresoTotal, tpActual)
                Thread.Sleep(20)
            Next
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' The entry name is DocumentoADescargar with a .pdf extension, extracted into
    ''' FicheroPDFTemporal.
    ''' </summary>
    Private Sub FExtraerPDFdeZIP()
        TareaAcancelar = Thread.CurrentThread
        CreaPasoActual("Extrayendo PDF de ZIP")
        Dim DelegadoProgreso As BaseArchiver.OnOverallProgressDelegate = AddressOf ProgresoZip

        tsZIP.zip.ExtraeDeZip(FicheroZIPTemporal, Path.ChangeExtension(DocumentoADescargar, ".pdf"), FicheroPDFTemporal, DelegadoProgreso)
    End Sub
    ''' <summary>
    ''' Reads the signed file with the validation settings for the QSCD policy at the file's send
    ''' date and writes the contained ZIP to FicheroZIPTemporal. FechaEnvio.Value cannot be null
    ''' here because of the constructor's filter, and failures surface only as exceptions.
    ''' </summary>
    Private Function FExtraerZIP() As Boolean
        TareaAcancelar = Thread.CurrentThread
        CreaPasoActual("Extrayendo ZIP de Fichero Firmado")
        Dim progreso As New ProgresoPKICOAS(AddressOf DelegadoProgresoExtraccionZIP)
        ifOriginal = LeerFichFirmado(FicheroFIRTemporal, Enlace_PKI.dv(PoliticasCertEnum.QSCD, FicheroColegiado.FechaEnvio.Value, _bd, True), FicheroZIPTemporal, progreso, Nothing, False, True)
        Return True
    End Function


    ''' <summary>
    ''' Keeps the same TareaProgreso reference, so its reports update the object that CreaPasoActual
    ''' placed in tpActual. With Inicio 0 and Total 25, 60% becomes 15.
    ''' </summary>
    Public Class PrgFtp
        Implements IProgress(Of FtpProgress)
        Dim _tp As tsWPF.TareaProgreso
        Dim _dlgp As ComunVisador.DelegadoProgreso
        Dim _Total As Integer
        Dim _Inicio As Integer
        Public Sub New(tp As tsWPF.TareaProgreso, dlgp As ComunVisador.DelegadoProgreso, Total As Integer, Inicio As Integer)
            _tp = tp
            _dlgp = dlgp
            _Inicio = Inicio
            _Total = Total
        End Sub
        Public Sub Report(value As FtpProgress) Implements IProgress(Of FtpProgress).Report
            _tp.Progreso = CInt(Int(value.Progress))
            Dim Total As Integer = Math.Max(_Inicio, _Inicio + ((_Total * _tp.Progreso)) / 100)
            _tp.Descripcion = "Descargando Documento " & _tp.Progreso.ToString & " % (Progreso Total: " & Total.ToString & " %)"
            _dlgp(Total, _tp)
        End Sub
    End Class


    ''' <summary>
    ''' Runs the test routine on a thread-pool thread.
    ''' </summary>
    Public Async Function EsperaAsync() As Task(Of Boolean)
        Await Task.Factory.StartNew(Sub() FAsincronaPrueba())
        Return True
    End Function

    ''' <summary>
    ''' Each step returns False only when cancelled, which ends the run early. Other errors are
    ''' rethrown as a new Exception with the same message and the original as inner exception.
    ''' </summary>
    Public Async Function SellarDocumentoAsync() As Task(Of Boolean)
        Try
            SolicitudCancelacion = False
            cts = New CancellationTokenSource
            If Not Await DescargarOriginalColegiadoAsync() Then Return False
            If Not Await ExtraerZIPdeFIR() Then Return False
            If Not Await ExtraerPDFdeZIP() Then Return False
            If Not Await SellarPDFAsync() Then Return False
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function

    Private Async Function ExtraerPDFdeZIP() As Task(Of Boolean)
        Dim ex As Exception
        Try
            ' Only a cancellation ends the run with False and no exception. Other failures propagate.
            Dim tskZIP = Task.Run(Sub() FExtraerPDFdeZIP())
            Await tskZIP
        Catch ex
            If SolicitudCancelacion Then Return False
            Throw New Exception(ex.Message, ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Same pattern as ExtraerPDFdeZIP, for the step that produces the ZIP.
    ''' </summary>
    Private Async Function ExtraerZIPdeFIR() As Task(Of Boolean)
        Try
            Dim tskZIP = Task.Run(Function() FExtraerZIP())
            Await tskZIP
        Catch ex As Exception
            If SolicitudCancelacion Then Return False
            Throw New Exception(ex.Message, ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The download is awaited rather than run on a dedicated thread, so cancellation relies only
    ''' on cts. As step 1 it covers 0 to 25.
    ''' </summary>
    Public Async Function DescargarOriginalColegiadoAsync() As Task(Of Boolean)
        Try
            TareaAcancelar = Nothing
            CreaPasoActual("Descargando Archivo")

            Dim InicioDescarga As Double = 100 / TotalPasos * (PasoActual - 1)
            Dim AmbitoDescarga As Double = 100 / TotalPasos
            Dim prg As New PrgFtp(tpActual, _dlgProgreso, AmbitoDescarga, InicioDescarga)
            Dim svdFTP = bdCOASVD.Utilidades.ConfiguraFTP(_bd)
            Dim res = Await ftp.DescargaFicheroAsync(FicheroFIRTemporal, RutaDocumentoADescargar, svdFTP, prg, FtpVerify.None, cts)
            ' Success and Skipped are accepted; any other status throws.
            Select Case res
                Case FtpStatus.Success, FtpStatus.Skipped
                Case Else
                    Throw New Exception("Fichero no descargado " & res.ToString)
            End Select
            ' The token may be cancelled even after a successful status, and the run still stops.
            If cts.IsCancellationRequested Then Return False
            Return True
        Catch ex As Exception
            ' Any failure while cancellation is pending is treated as a cancellation.
            If (cts.IsCancellationRequested) Then
                Return False
            End If
            Throw New Exception(ex.Message, ex)
        End Try
    End Function

    Public Async Function SellarPDFAsync() As Task(Of Boolean)
        Try
            TareaAcancelar = Nothing
            CreaPasoActual("Sellando PDF")
            ' Replaces the object CreaPasoActual created, so page progress restarts at 0 while
            ' ProgresoSellado still places it in the fourth band.
            tpActual = New tsWPF.TareaProgreso With {.id = 2, .Progreso = 0, .Tipo = 1, .Descripcion = "Sellando Documento " & DocumentoADescargar, .FechaInicio = Now}
            Dim _ProgresoSellado As New tsPDFUtilsCore.Sellado.DelegadoProgreso(AddressOf ProgresoSellado)
            Dim tsk As Task(Of Boolean) = Nothing
            ' The texts and images may be Nothing for documents that are not registry documents.
            tsk = tsPDFUtilsCore.Sellado.SellaPDFAsync(FicheroPDFTemporal, FicheroPDFTemporalSellado, ObtieneTextosSello(), ObtieneImagenesSello(), _ProgresoSellado, cts, True, False)
            Await tsk
            If cts.IsCancellationRequested Then Return False
            ' Returns the stamping task's own result unless the run was cancelled.
            Return tsk.Result
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function


End Class
