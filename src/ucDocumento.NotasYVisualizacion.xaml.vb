' Builds visa notes and opens the sealed visa document and its notes for a record of this user
' control. GeneraNota chooses note types by action and record state, joins their template files
' with the note and signature templates, fills merge fields with the record's data and opens an
' editor. The editor's save callback, GuardarNota, creates or updates the note and then calls
' Guardar. The two share the fields nt and TipoNota, so GeneraNota must reset them before the
' editor opens. The viewing methods show a splash screen, download or copy the file into the
' temporary folder and open it with the system's default application.
Imports System.IO
Imports bdCOASVD.Utilidades
Imports bdCOASVD
Imports DevExpress.XtraEditors
Imports System.Windows
Imports tsWPF
Imports DevExpress.Xpf.DocumentViewer
Imports DevExpress.Xpf.Bars
Imports DevExpress.XtraPdfViewer
Imports DevExpress.Xpf.Grid
Imports tsl5.Extensiones
Imports InformesSOLDEREL
Imports DevExpress.Xpf.Core
Imports DevExpress.Spreadsheet
Imports System.Data.Objects.DataClasses
Imports tsl5
Imports PKICOAS
Imports ComunSolderel.CombinarDocSellador
Imports DevExpress.Mvvm.UI.Interactivity
Imports tsFluentFTP
Imports bdOficinaConcursos
Imports DevExpress.Xpf.Editors
Imports System.ServiceModel.Security
Imports System.Linq
Imports System.Data.Objects
Imports System.Data.Entity
Imports DevExpress.Xpf.Docking
Imports System.Windows.Controls
Imports IVisadoDigitalRemoto
Imports DevExpress.XtraRichEdit
Imports NotasVisado.tsNVOtros
Imports SolderelCrypt
Imports DevExpress.Pdf
Imports DevExpress.Office.Crypto
Imports System.Net.Mail
Imports DevExpress.Data.Filtering

Partial Public Class ucDocumento
    Inherits tsWPF.tsUserControl


#Region "Variables"

#End Region


#Region "Notas"


    ''' <summary>
    ''' idAccion 1 and 2 draw note types for the visa itself, and 3 or more draw the "I" group. When
    ''' the user declines the action-2 question, no template is used and a blank note is saved
    ''' directly.
    ''' </summary>
    Private Sub GeneraNota(idAccion As Integer)

        ' Only actions 1 and 2 are blocked once the record is in the chained register, so action 3
        ' notes can still be generated.
        If ra.registroencadenado.Any AndAlso idAccion < 3 Then
            DXMessageBox.Show("No se puede generar una nota de visado de un documento que ya está en el Registro de Encadenado.", "Atención")
            Return
        End If


        Dim abre As Boolean = True

        If idAccion = 2 Then
            ' Answering No leaves abre False, which sends control to the Else branch that saves a
            ' note without a document.
            abre = DXMessageBox.Show("¿Desea incluir un nota a la resolución?", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.Yes

        End If

        If abre = True Then

            Dim tp As List(Of bdCOASVD.tiposnotasvisado)
            ' First throws if no enumeration has the code TIPTRA.VISADO.
            Dim tn As Integer = bd.Enumeraciones.First(Function(x) x.Codigo = "TIPTRA.VISADO").idEnumeracion



            If idAccion < 3 Then

                ' Visa work gets every group except "I" and "REG", while any other work type gets
                ' only "REG".
                If ra.Trabajos.idTipoActuacion = tn Then

                    tp = (From x In bd.tiposnotasvisado Where x.gruposnotasvisado.Grupo <> "I" And x.gruposnotasvisado.Grupo <> "REG").Include(Function(X) X.gruposnotasvisado).ToList

                Else
                    tp = (From x In bd.tiposnotasvisado Where x.gruposnotasvisado.Grupo = "REG").Include(Function(X) X.gruposnotasvisado).ToList

                End If

            Else
                tp = (From x In bd.tiposnotasvisado Where x.gruposnotasvisado.Grupo = "I").Include(Function(X) X.gruposnotasvisado).ToList

            End If

            Dim sel As New dxwSeleccionTiposIncidenciasNV(tp)
            ' A cancelled selection ends here, with no note and no change to nt or TipoNota.
            If sel.ShowDialog = True Then


                ' TipoNota is kept for GuardarNota's type mapping, and nt is cleared so that the
                ' first save creates a new note instead of overwriting a previous one.
                TipoNota = idAccion
                nt = Nothing

                Dim docsuma As List(Of Byte()) = sel.TiposSeleccionados.Select(Function(x) x.Ficheros.Fichero).ToList

                Dim cc As Byte() = bd.plantillas.First(Function(x) x.Codigo = "PLANTILLA.NV").Ficheros.Fichero
                Dim ccF As Byte() = bd.plantillas.First(Function(x) x.Codigo = "PLANTILLA.FIRMANV").Ficheros.Fichero

                ' The signature template is added last so it closes the merged document after
                ' every selected note type.
                docsuma.Add(ccF)

                ' cc is the base document, and each file in docsuma is appended to it starting on
                ' a new page.
                Dim mss As MemoryStream = tsWPF.Utilidades.Docx.UneDocx(cc, docsuma, DevExpress.XtraRichEdit.DocumentFormat.OpenXml, tsWPF.Utilidades.Docx.ModoUnion.Pagina)

                If mss.CanSeek Then
                    mss.Seek(0, SeekOrigin.Begin)
                End If

                Dim docu As Byte() = mss.ToArray

                ' Merge fields in the joined document are replaced with the data that
                ' ObtieneCCDocumento gathers for ra.
                Dim eds As List(Of InformesSOLDEREL.CombinacionCorrespondencia.CombinacionCorrespondenciaDocumento) = InformesSOLDEREL.CombinacionCorrespondencia.CombinacionCorrespondenciaDocumento.ObtieneCCDocumento(bd, ra)
                mss = InformesSOLDEREL.CombinacionCorrespondencia.FusionaPlantillaConDatos(docu, eds)
                ' The merged stream is rewound so the editor reads it from the start.
                If mss.CanSeek Then
                    mss.Seek(0, SeekOrigin.Begin)
                End If

                ' The editor loads and saves OpenXml, and each save passes the edited stream to
                ' GuardarNota.
                Dim ed As New dxwEditor(mss, DevExpress.XtraRichEdit.DocumentFormat.OpenXml, DevExpress.XtraRichEdit.DocumentFormat.OpenXml, AddressOf GuardarNota)


                ed.ShowDialog()

            End If




        Else


            ' A blank note has no file and uses Tipo 2, the same type GuardarNota gives to action
            ' 2.
            nt = New bdCOASVD.notasvisado

            ra.notasvisado.Add(nt)

            nt.Fecha = Now
            ' nt is already in the collection, so the highest number in it is used and one is
            ' added. For example, existing notes 1, 2 and 3 give 4. When nt is the only note, the
            ' result is its own initial number plus one.
            nt.NumeroNota = ra.notasvisado.OrderByDescending(Function(x) x.NumeroNota).First.NumeroNota + 1
            nt.Descripcion = ""
            nt.EsNotaVisadoHP = False
            nt.idUsuario = bdCOASVD.Utilidades.dsc.idUsuario
            nt.Tipo = 2

            Guardar()

        End If

    End Sub


    ''' <summary>
    ''' The callback can run several times in one editor session. Only the first save creates the
    ''' note, and later saves reuse nt and replace its file.
    ''' </summary>
    Private Sub GuardarNota(ms As MemoryStream)
        If nt Is Nothing Then
            nt = New bdCOASVD.notasvisado

            ra.notasvisado.Add(nt)

            nt.Fecha = Now
            nt.NumeroNota = ra.notasvisado.OrderByDescending(Function(x) x.NumeroNota).First.NumeroNota + 1
            nt.Descripcion = ""
            nt.EsNotaVisadoHP = False
            nt.idUsuario = bdCOASVD.Utilidades.dsc.idUsuario

            ' Action 1 maps to Tipo 0, action 2 to Tipo 2 and action 3 to Tipo 1. Any other value
            ' leaves Tipo unset.
            Select Case TipoNota
                Case 1
                    nt.Tipo = 0
                Case 2
                    nt.Tipo = 2
                Case 3
                    nt.Tipo = 1
            End Select

        End If

        ' The edited document is held in FicheroTMP until Guardar persists the note.
        nt.FicheroTMP = ms

        Guardar()

    End Sub



    ''' <summary>
    ''' Progress may be reported from a worker thread, so the control updates are marshalled
    ''' synchronously onto the UI dispatcher.
    ''' </summary>
    Private Sub ProgresoSF(ProgresoTotal As Integer, tp As tsWPF.TareaProgreso)

        Application.Current.Dispatcher.Invoke(
             New Action(
             Sub()
                 ProgresoGeneral.EditValue = ProgresoTotal
                 lbProgreso.Content = tp.Descripcion
             End Sub))

    End Sub


#End Region

    ''' <summary>
    ''' Calls Cancelar on each of sd and fd that is not Nothing.
    ''' </summary>
    Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)
        If sd IsNot Nothing Then
            sd.Cancelar()
        End If

        If fd IsNot Nothing Then
            fd.Cancelar()
        End If
    End Sub

    ''' <summary>
    ''' Copies the PDF currently loaded in VisualizadorPDF and opens the copy externally.
    ''' </summary>
    Private Sub btVisualizarExt_Click(sender As Object, e As RoutedEventArgs)

        Try


            Dim Fichero As String = VisualizadorPDF.DocumentSource

            If Fichero.NothingAVacio = "" Then
                Exit Sub
            End If


            If DXSplashScreen.IsActive = False Then
                DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen)

            End If

            DXSplashScreen.SetState("Descargando fichero ...")

            ' A directory from ObtieneDirectorioAleatorioInicial is used because File.Copy without
            ' overwrite throws when the target file already exists.
            Dim archivoTemp As String = tsl5.Utilidades.ObtieneDirectorioAleatorioInicial(Comun.RutaTemporal) & "\" & ra.NRL & ".pdf"


            File.Copy(Fichero, archivoTemp)

            DXSplashScreen.Close()
            System.Diagnostics.Process.Start(archivoTemp)

        Catch ex As Exception
            ' On error, the splash is closed and errors outside ERROR_COMUN.* are also passed to
            ' ErrorNoControladoAp. The message is shown in every case.
            If DXSplashScreen.IsActive = True Then
                DXSplashScreen.Close()
            End If
            If Not TSException.Es(ex, "ERROR_COMUN.*") Then
                Comun.ErrorNoControladoAp(Me, ex)
            End If
            DXMessageBox.Show(ex.Message, "Atención")
        End Try


    End Sub

    Private Sub VisualizaDocumentoVisado()
        Dim Fichero As String
        Try

            ' Only records in these five states have a sealed PDF to download.
            If (ra.estadoscolegio.Codigo = "REGISTRO" OrElse ra.estadoscolegio.Codigo = "SELLADO" OrElse ra.estadoscolegio.Codigo = "ARCHIVO" OrElse ra.estadoscolegio.Codigo = "COBRADO") OrElse ra.estadoscolegio.Codigo = "CAJA" Then
                If DXSplashScreen.IsActive = False Then
                    DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen)

                End If

                DXSplashScreen.SetState("Descargando fichero ...")


                ' The remote folder is the part of the NRL before its first hyphen. For example,
                ' "AB-123" gives PDF_VISADOS/AB/AB-123.pdf.
                Fichero = "PDF_VISADOS/" & ra.NRL.Split("-"c)(0) & "/" & ra.NRL & ".pdf"
                Dim archivoTemp As String = Comun.RutaTemporal & ra.NRL & ".pdf"
                ' A stale local copy is deleted first. If the delete fails, the file is treated as
                ' open and the error is rethrown with an ERROR_COMUN code, so it is shown without
                ' being reported as unhandled.
                If File.Exists(archivoTemp) Then
                    Try
                        File.Delete(archivoTemp)
                    Catch ex As Exception
                        Throw New TSException("El fichero que quiere visualizar ya está abierto. Ciérrelo e inténtelo de nuevo", "ERROR_COMUN.FICHERO_ABIERTO")

                    End Try
                End If

                Dim sp As ServidorFTP = bdCOASVD.Utilidades.ConfiguraFTP(bd)
                If ftp.ExisteFichero(Fichero, sp) Then
                    ftp.DescargaFichero(archivoTemp, Fichero, sp)

                Else
                    ' This code is not under ERROR_COMUN, so a missing document is also reported
                    ' through ErrorNoControladoAp.
                    Throw New TSException("El Documento Visado con NRL" & ra.NRL & " no existe", "DOCUMENTO_VISADO_INEXISTENTE")

                End If


                DXSplashScreen.Close()
                System.Diagnostics.Process.Start(archivoTemp)
            Else
                DXMessageBox.Show("Atención el documento no está sellado", "Atención")

            End If

        Catch ex As Exception
            If DXSplashScreen.IsActive = True Then
                DXSplashScreen.Close()
            End If

            If Not TSException.Es(ex, "ERROR_COMUN.*") Then
                Comun.ErrorNoControladoAp(Me, ex)
            End If
            DXMessageBox.Show(ex.Message, "Atención")
        End Try

    End Sub




    ''' <summary>
    ''' Follows the same download pattern as VisualizaDocumentoVisado, but the remote .nvf file is
    ''' signed, and its content is extracted to a PDF before it is opened.
    ''' </summary>
    Private Sub VisualizaNotaVisado(Fichero As String)

        Try


            If DXSplashScreen.IsActive = False Then
                DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen)

            End If

            DXSplashScreen.SetState("Descargando fichero ...")


            ' The path uses the same folder scheme as the visa documents: NOTASVISADO/<text before
            ' the first hyphen>/<Fichero>.nvf.
            Dim archivoOrigen As String = "NOTASVISADO/" & Fichero.Split("-"c)(0) & "/" & Fichero & ".nvf"

            Dim archivoTemp As String = Comun.RutaTemporal & Fichero & ".nvf"
            If File.Exists(archivoTemp) Then
                Try
                    File.Delete(archivoTemp)
                Catch ex As Exception
                    Throw New TSException("El fichero que quiere visualizar ya está abierto. Ciérrelo e inténtelo de nuevo", "ERROR_COMUN.FICHERO_ABIERTO")

                End Try
            End If
            ' NVFD is the PDF path that receives the extracted content, and it is the file that is
            ' opened.
            Dim NVFD As String = Comun.RutaTemporal & Fichero & ".pdf"
            Dim sp As ServidorFTP = bdCOASVD.Utilidades.ConfiguraFTP(bd)

            If ftp.ExisteFichero(archivoOrigen, sp) Then
                ftp.DescargaFichero(archivoTemp, archivoOrigen, sp)
            Else
                Throw New TSException("La Nota de visado " & Fichero & " no existe", "NOTA_VISADO_INEXISTENTE")

            End If

            ' The content is read without validating the signatures and written to NVFD.
            PKI_SOLDEREL.LeerFichFirmadoSinValidarFirmas(archivoTemp, NVFD, Nothing, Nothing, True)

            DXSplashScreen.Close()
            System.Diagnostics.Process.Start(NVFD)

        Catch ex As Exception
            If DXSplashScreen.IsActive = True Then
                DXSplashScreen.Close()
            End If
            If Not TSException.Es(ex, "ERROR_COMUN.*") Then
                Comun.ErrorNoControladoAp(Me, ex)
            End If
            DXMessageBox.Show(ex.Message, "Atención")
        End Try

    End Sub




End Class
