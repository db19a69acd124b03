' Lists the stored VERIFACTU responsible-declaration PDFs in a grid, lets the user save and open
' one, and creates a new signed one through the container's action list. EstableceDCPrincipal
' starts ObtieneDeclaracionesAsync, which calls ObtieneDeclaraciones (with retries) and binds the
' result to gc and to the DataContext. The single action reads a version from an executable's
' version info and refuses to proceed if a file with that version already exists. Otherwise it
' signs the stored template with a user-chosen certificate and password, adds it to Ficheros,
' saves and refreshes. Every query and the save go through the shared context bd, which ObtieneBD
' creates.
Imports System.Windows
Imports bdCOASVD

Partial Class ucDeclaracionesResponsables


    Inherits tsWPF.tsUserControl


    ''' <summary>
    ''' Shared entity context, assigned only in ObtieneBD; it is also read from the thread-pool task
    ''' when loading in background.
    ''' </summary>
    Private bd As COASVDEntities
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Hides the container's save button and state indicator; records here are created only by the
    ''' action in EjecutarAccion, and AntesGuardar does nothing.
    ''' </summary>
    Public Overrides Sub Cargado()
        Me.ContenedorAplicacion.btGuardar.IsVisible = False
        Me.ContenedorAplicacion.siEstado.IsVisible = False
    End Sub


    ''' <summary>
    ''' The Async Sub is started without being awaited, so this returns Edicion_Nuevo before the
    ''' grid is filled. The action list is built only while ItemsSource is still Nothing, so later
    ''' refreshes keep the current selection.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        ObtieneDeclaracionesAsync(bd, Background)
        If Me.ContenedorAplicacion.cbAcciones.ItemsSource Is Nothing Then
            Dim acciones As New List(Of tsWPF.Accion)
            acciones.Add(New tsWPF.Accion With {.idAccion = 1, .Descripcion = "GENERA NUEVA DECLARACIÓN RESPONSABLE"})
            Me.ContenedorAplicacion.cbAcciones.ItemsSource = acciones
            Me.ContenedorAplicacion.beAcciones.EditValue = acciones.First.idAccion
        End If
        Return tsWPF.Comun.EstadosAplicacion.Edicion_Nuevo
    End Function


    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
    End Sub

    Public Overrides Sub EstableceTitulo()
        Me.docpanel.Caption = "Declaraciones Responsables VERIFACTU"
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "ficheros"
        End Get
    End Property


    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "ficheros"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Declaraciones Responsables VERIFACTU"
        End Get
    End Property

    ''' <summary>
    ''' Each call builds a new context and replaces the one held in bd, so later queries use the
    ''' newest context.
    ''' </summary>
    Public Overrides Function ObtieneBD() As Object
        bd = Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Return permisos.ObtienePermisos(bd, "AP.ADMINISTRATIVOS", Utilidades.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\Contabilidad\ucDeclaracionesResponsables.xaml.vb")
    End Function

    ''' <summary>
    ''' Only the "descripcion" column reacts, compared in lower case. Grid rows are
    ''' v_ficherosreducidos, so the bytes to save are read again from Ficheros by idFichero; First
    ''' throws if that row no longer exists. Example: Descripcion "001.002.015" suggests
    ''' "Declaración Responsable VERIFACTU Versión 001.002.015.pdf".
    ''' </summary>
    Private Sub ap_Enlazar(ByVal Celda As DevExpress.Xpf.Grid.EditGridCellData, ByVal Defecto As Boolean) Handles Me.Enlazar
        Dim dcDeclaracion = CType(gc.CurrentItem, v_ficherosreducidos)
        Select Case Celda.Column.FieldName.ToLower
            Case "descripcion"
                Dim idFichero = dcDeclaracion.idFichero
                Dim sfd As New Microsoft.Win32.SaveFileDialog With {.FileName = $"Declaración Responsable VERIFACTU Versión {dcDeclaracion.Descripcion}.pdf", .Filter = "Fichero PDF|*.pdf", .DefaultExt = ".pdf"}
                ' ShowDialog returns a nullable Boolean; a cancelled dialog gives False and
                ' nothing is written.
                If sfd.ShowDialog() Then
                    Dim fichero = (From x In bd.Ficheros Where x.idFichero = idFichero).First
                    System.IO.File.WriteAllBytes(sfd.FileName, fichero.Fichero)
                    ' Opens the saved file with whatever program the system associates with .pdf.
                    System.Diagnostics.Process.Start(sfd.FileName)
                End If
        End Select
    End Sub

    Private Sub ap_AntesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As System.Collections.Hashtable, OpcionGuardado As Integer) Handles Me.AntesGuardar
    End Sub

    ''' <summary>
    ''' Resolves the enumeration id for code "TIPFIC.DR", then returns every v_ficherosreducidos row
    ''' of that type, newest FechaCreacion first. Any exception, including First finding no
    ''' enumeration, sends control back to the label.
    ''' </summary>
    Function ObtieneDeclaraciones(ByRef DataContext As Object) As List(Of v_ficherosreducidos)
        Dim dcDeclaraciones As New List(Of v_ficherosreducidos)
        Dim dcReintentos As Integer = 0
' A retry repeats both queries from the start; the list stays empty until a query succeeds.
reintento:
        Try
            Dim tipoDeclaracionResponsableVerifactu = (From x In bd.Enumeraciones Where x.Codigo = "TIPFIC.DR").First.idEnumeracion
            dcDeclaraciones = (From x In bd.v_ficherosreducidos Where x.idTipo = tipoDeclaracionResponsableVerifactu Order By x.FechaCreacion Descending).ToList()
        Catch ex As Exception
            ' Four attempts in total: the counter exceeds 3 only on the fourth failure, and the
            ' error is then passed on to the caller.
            dcReintentos += 1
            If dcReintentos > 3 Then 'lo dejamos en el 3 porque a veces falla en arranque problemas en red, arranque del dominio........
                Throw
            Else
                GoTo reintento
            End If
        End Try
        Return dcDeclaraciones
    End Function

    ''' <summary>
    ''' As an Async Sub its exceptions cannot reach the caller, so they are shown here. With
    ''' Background the container is disabled and the query runs on the thread pool; otherwise a
    ''' splash screen is shown and the query runs on the UI thread.
    ''' </summary>
    Public Async Sub ObtieneDeclaracionesAsync(bd As COASVDEntities, Background As Boolean)
        Try
            Dim dcDeclaraciones As New List(Of v_ficherosreducidos)
            If Background Then
                Me.ContenedorAplicacion.IsEnabled = False
                ' The lambda assigns the captured local; after Await the code resumes on the UI
                ' thread, where the grid is bound.
                Await Task.Run(Sub() dcDeclaraciones = ObtieneDeclaraciones(bd))
            Else
                If Not DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation.CenterScreen, Nothing, DevExpress.Xpf.Core.SplashScreenClosingMode.Default)
                DevExpress.Xpf.Core.DXSplashScreen.SetState("Buscando Declaraciones Responsables VERIFACTU ...")
                dcDeclaraciones = ObtieneDeclaraciones(bd)
            End If
            gc.ItemsSource = dcDeclaraciones
            Me.DataContext = dcDeclaraciones
        Catch ex As Exception
            ' The splash is closed before the message box so the error is not hidden behind it;
            ' the IsActive checks here and in Finally prevent a second Close.
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        Finally
            ' Runs on both paths, so the container is enabled again even when it was never
            ' disabled.
            Me.ContenedorAplicacion.IsEnabled = True
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
        End Try
    End Sub

    Private Sub ucDeclaracionesResponsables_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion
        Try
            Select Case idAccion
                Case 1
                    Dim nuevaVersion As String
                    Dim nuevoIdTipo As Integer
                    Dim pfxPDF = "C:\jalberen.git\Clientes\SOLDEREL\ServicioSOLDEREL\bin\Debug\net8.0\ServicioSOLDEREL.exe"
                    nuevoIdTipo = (From x In bd.Enumeraciones Where x.Codigo = "TIPFIC.DR").First.idEnumeracion
                    Dim versionInfo As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(pfxPDF)
                    ' Each version part is padded to three digits: 1.2.15 gives "001.002.015".
                    ' This string becomes Descripcion and is the key for the duplicate check
                    ' below.
                    nuevaVersion = versionInfo.ProductMajorPart.ToString.PadLeft(3, "0"c) & "." & versionInfo.ProductMinorPart.ToString.PadLeft(3, "0"c) & "." & versionInfo.ProductBuildPart.ToString.PadLeft(3, "0"c)
                    ' A file counts as a duplicate only when both its version text and its type
                    ' match.
                    Dim dcDeclaracionVerifactu = (From x In bd.Ficheros
                                                  Where x.Descripcion = nuevaVersion AndAlso x.idTipo = nuevoIdTipo).FirstOrDefault
                    If dcDeclaracionVerifactu IsNot Nothing Then
                        DevExpress.Xpf.Core.DXMessageBox.Show($"Ya existe una declaración responsable VERIFACTU generada con la versión {nuevaVersion}", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Else
                        ' Template bytes come from the Ficheros record related to the
                        ' "DRVERIFACTU" plantilla; First throws if that plantilla is missing.
                        Dim PlantillaPrincipal = (From x In bd.plantillas Where x.Codigo = "DRVERIFACTU").First.Ficheros.Fichero
                        Dim ofd As New Microsoft.Win32.OpenFileDialog With {.CheckPathExists = True, .Filter = "Certificados|*.pfx;*.p12"}
                        If ofd.ShowDialog Then
                            Dim pfx() As Byte = IO.File.ReadAllBytes(ofd.FileName)
                            Dim dlg As New dxwContrasenna
                            If dlg.ShowDialog Then
                                ' An empty password editor yields "" rather than Nothing.
                                Dim password As String = If(dlg.pbeContrasenna.EditValue Is Nothing, "", dlg.pbeContrasenna.EditValue.ToString)
                                Dim os As New System.IO.MemoryStream
                                ' The signed PDF is written into os, and os.ToArray becomes the
                                ' stored file content.
                                TSpdfUtils.Firmas.FirmaPDF(pfx, password, "", PlantillaPrincipal, os, "Declaración Responsable VERIFACTU", "firma@empresa.example", "LOCALIDAD (PROVINCIA)", False, True, "Firma1", False, False)
                                dcDeclaracionVerifactu = New Ficheros With {.Descripcion = nuevaVersion,
                                                                            .FechaCreacion = Now,
                                                                            .Fichero = os.ToArray,
                                                                            .idTipo = nuevoIdTipo,
                                                                            .NombreFichero = $"Declaración Responsable VERIFACTU Versión {nuevaVersion}.pdf"
                                                                           }
                                bd.Ficheros.AddObject(dcDeclaracionVerifactu)
                                bd.SaveChanges()
                                ' Reloads the grid so the new version appears at the top, since
                                ' the list is ordered newest first.
                                RefrescaUC(False, False)
                            End If
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Any exception from the queries, the file reads or the signing is shown here and the
            ' handler ends.
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End Try
    End Sub

End Class
