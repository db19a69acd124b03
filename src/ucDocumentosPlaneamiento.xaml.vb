' A WPF user control that lists planning documents within a date range and filtered by movement
' type, binds them to a grid, and acts on clicked cells. Cargado sets the default dates, ObtieneBD
' creates the entity context that the queries and FTP configuration use, and EstableceDCPrincipal
' ticks both filters and may trigger a load. ObtieneDocumentosAsync reads the filters from the
' controls, runs ObtieneDocumentos either on a worker thread or behind a splash screen, and binds
' the result. Clicking a cell either opens the document in a new tab or downloads its PDF over FTP
' and opens it.
Imports bdCOASVD
Imports DevExpress.Xpf.Grid
Imports System.Collections.Generic
Imports tsWPF
Imports tsWPF.Comun
Imports PKICOAS
Imports tsFluentFTP
Imports DevExpress.Xpf.Core
Imports System.Windows
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Editors
Imports System.Windows.Controls
Imports System.Threading.Tasks
Imports System.Linq.Dynamic
Public Class ucDocumentosPlaneamiento
    Inherits tsUserControl

    Dim bd As bdCOASVD.COASVDEntities
    Friend SoloConUsos As Boolean
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "Documentos"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Documentos"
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
        docpanel.Caption = "Documentos"
    End Sub

    Public Overrides Sub Cargado()
        Dim Hoy As Date = Date.Today
        teFechaFin.EditValue = Hoy
        ' The default window covers the two months up to and including today.
        teFechaInicio.EditValue = Hoy.AddMonths(-2)
    End Sub

    ''' <summary>
    ''' Both unchecked is rejected. One box checked gives a single movement type: Visado only gives
    ''' 1 and Registro only gives 3. Both checked leaves TiposMovimiento as Nothing, and that
    ''' Nothing is passed to the query.
    ''' </summary>
    Public Function ObtieneDocumentos(FechaInicio As Date?, FechaFin As Date?, Visado As Boolean, Registro As Boolean) As List(Of DocumentosExtendidos)
        Dim TiposMovimiento As Integer? = Nothing
        If Visado = False And Registro = False Then
            Throw New Exception("Debe seleccionar al menos uno entre Visado y Registro")
        ElseIf Not (Visado And Registro) Then ' Comprueba si se han seleccionado ambos 
            If Visado Then
                TiposMovimiento = 1
            End If
            If Registro Then
                TiposMovimiento = 3
            End If
        End If

        Return DocumentosExtendidos.ObtieneDocumentosPlaneamientoExtendidos(bd, TiposMovimiento, FechaInicio, FechaFin)
    End Function

    Public Async Sub ObtieneDocumentosAsync(Background As Boolean)

        Dim FechaInicio As Date? = Nothing
        Dim FechaFin As Date? = Nothing
        Dim ListaDocumentosExtendidos As New List(Of DocumentosExtendidos)
        ' Checkbox and date values are read here on the UI thread, because the Task.Run lambda
        ' below cannot read WPF controls from a worker thread.
        Dim Visado As Boolean = cbDocsVisado.IsChecked
        Dim Registro As Boolean = cbDocsRegistro.IsChecked
        If teFechaInicio.EditValue IsNot Nothing Then
            FechaInicio = teFechaInicio.EditValue
        End If

        If teFechaFin.EditValue IsNot Nothing Then
            FechaFin = teFechaFin.EditValue
        End If

        Try
            If Background Then
                ' The application container is disabled while the background query runs, and the
                ' Finally block re-enables it whether the query succeeds or fails.
                ContenedorAplicacion.IsEnabled = False

                Await Task.Run(Sub()
                                   ListaDocumentosExtendidos = ObtieneDocumentos(FechaInicio, FechaFin, Visado, Registro)
                               End Sub)

            Else
                If Not DXSplashScreen.IsActive Then
                    DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
                End If

                DXSplashScreen.SetState("Buscando Documentos ...")

                ListaDocumentosExtendidos = ObtieneDocumentos(FechaInicio, FechaFin, Visado, Registro)
            End If
            ' After the Await, execution resumes on the UI thread, so binding the grid here is
            ' allowed. An exception from the query, including the missing-filter error, skips the
            ' binding and is shown in a message box.
            gc.ItemsSource = ListaDocumentosExtendidos
            DataContext = ListaDocumentosExtendidos
        Catch ex As Exception
            If DXSplashScreen.IsActive Then
                DXSplashScreen.Close()
            End If
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            If ContenedorAplicacion IsNot Nothing Then
                ContenedorAplicacion.IsEnabled = True
            End If
            If DXSplashScreen.IsActive Then
                DXSplashScreen.Close()
            End If
        End Try
    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As EstadosAplicacion
        cbDocsVisado.IsChecked = True
        cbDocsRegistro.IsChecked = True
        ' A background load happens only when the grid already holds data. A forced refresh always
        ' loads. The return value is DesActivo in every case.
        If (Background AndAlso gc.ItemsSource IsNot Nothing) Or Refrescar Then
            ObtieneDocumentosAsync(Background)
        End If
        Return EstadosAplicacion.DesActivo
    End Function

    Public Overrides Function ObtieneBD() As Object
        bd = Utilidades.NuevoContextoCOASVD()


        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim ps As tsWPF.Permisos

        ps = bdCOASVD.permisos.ObtienePermisos(bd, "AP.VISADO", Utilidades.dsc.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\Planeamiento\ucDocumentosPlaneamiento.xaml.vb")
        ' Deleting and creating are turned off whatever the permission lookup returned, so the
        ' grid is effectively read-only apart from edits.
        ps.Eliminar = False
        ps.Nuevos = False
        Return ps
    End Function


    Private Sub BtBuscar_Click(sender As Object, e As RoutedEventArgs)
        ObtieneDocumentosAsync(False)
    End Sub

    Private Sub ucDocumentos_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        HabilitarRefresco = True
    End Sub


    Private Sub ucDocumentos_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        Dim doc As DocumentosExtendidos = CType(gc.CurrentItem, DocumentosExtendidos)

        ' Field names are compared in lower case, so the column's casing does not matter. Columns
        ' other than these two are ignored.
        Select Case Celda.Column.FieldName.ToLower
            Case "numeroexpedientedocumento"
                FuncionesDinamicas.AbrirApEnPestaña(New ucDocumento(doc.idTrabajo, doc.idDocumento), OtrosParametros)
            Case "visualizar"
                If Not DXSplashScreen.IsActive Then
                    DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
                End If

                DXSplashScreen.SetState("Descargando fichero ...")

                ' The first dash-separated segment of NRL names the remote folder. For example,
                ' NRL "A-123" gives "PDF_VISADOS/A/A-123.pdf" remotely and RutaTemporal plus
                ' "A-123.pdf" locally.
                Dim FicheroPDF As String = "PDF_VISADOS/" + doc.NRL.Split("-")(0) + "/" + doc.NRL + ".pdf"
                Dim RutaTemporalPDF As String = RutaTemporal + doc.NRL + ".pdf"

                ' A leftover local copy is deleted before downloading. If the delete fails,
                ' usually because a viewer still holds the file, the user is asked to close it.
                If System.IO.File.Exists(RutaTemporalPDF) Then

                    Try
                        IO.File.Delete(RutaTemporalPDF)

                    Catch ex1 As Exception
                        Throw New TSException("El fichero que quiere visualizar ya está abierto. Ciérrelo e inténtelo de nuevo", "ERROR_COMUN.FICHERO_ABIERTO")
                    End Try
                End If

                Dim ConfiguracionFTP As ServidorFTP = Utilidades.ConfiguraFTP(bd)

                ' The file's existence on the FTP server is checked first, so a missing document
                ' raises a specific error instead of failing inside the download.
                If ftp.ExisteFichero(FicheroPDF, ConfiguracionFTP) Then
                    ftp.DescargaFichero(RutaTemporalPDF, FicheroPDF, ConfiguracionFTP)

                Else
                    Throw New TSException("El Documento Visado con NRL" + doc.NRL + " no existe", "DOCUMENTO_VISADO_INEXISTENTE")
                End If
                DXSplashScreen.Close()
                ' The downloaded PDF is opened with the application associated with its file type.
                Process.Start(RutaTemporalPDF)

                Return
        End Select
    End Sub

End Class
