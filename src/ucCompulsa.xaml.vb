' Edits one certified-copy record and, after it is saved, turns a PDF chosen by the user into a
' stamped and digitally signed copy stored over FTP. ObtieneBD creates the data context in bd, and
' that context must exist before EstableceDCPrincipal or EstableceDataContextSecundarios query it.
' EstableceDCPrincipal loads or creates the record in ra, which every later member reads. The
' DespuesGuardar handler certifies the file while the record has no FechaCompulsa, and the
' RE-COMPULSAR action reruns the same handler with _reCompulsando set. The view actions call
' VisualizaDocumento, which downloads a stored file and checks its SHA-256 against the record
' before opening it.
Imports tsWPF
Imports bdCOASVD
Imports System.IO
Imports System.Windows
Imports PKICOAS
Imports DevExpress.Xpf.Core

Public Class ucCompulsa
    Inherits tsUserControl

    ''' <summary>
    ''' Shadows hides the base members of the same names, so every query and save in this class goes
    ''' through this context rather than the base one.
    ''' </summary>
    Private Shadows bd As bdCOASVD.COASVDEntities
    Private Shadows ra As bdCOASVD.compulsas
    ''' <summary>
    ''' Set from the constructor and overwritten after each save, so a later EstableceDCPrincipal
    ''' call reloads the saved row instead of starting a new one.
    ''' </summary>
    Friend _idCompulsa As Integer?
    ''' <summary>
    ''' True only while action 3 runs the save handler directly, which forces certification even
    ''' though FechaCompulsa already has a value.
    ''' </summary>
    Private _reCompulsando As Boolean

    Public Sub New(Optional idCompulsa As Integer? = Nothing)
        MyBase.New()
        InitializeComponent()
        _idCompulsa = idCompulsa
    End Sub

#Region "Propiedades para interconexión con el contenedor de aplicaciones"
    ''' <summary>
    ''' The key is "Compulsa.Nueva" for an unsaved record and "Compulsa.&lt;id&gt;" otherwise, so
    ''' each saved record gets its own key.
    ''' </summary>
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Me.Estado = tsWPF.Comun.EstadosAplicacion.NUEVO Then Return "Compulsa.Nueva"
            Return "Compulsa." & Me.ra.idCompulsa.ToString
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Compulsa"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "compulsas"
        End Get
    End Property
#End Region

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
        ' The type list is built from the TipoCompulsa enum. ra.Tipo is later tested against 1 to
        ' choose the stamp and signing reason.
        cbTipo.ItemsSource = tsl5.DescripcionValor.EnumADescripcionValor(GetType(bdCOASVD.Estados.TipoCompulsa), Nothing).ToList

        ' All colegiados are materialised first, and the ordering is then done in memory on the
        ' loaded list.
        Dim lc = bd.Colegiados.ToList
        Dim l = (From x In lc Order By x.ApellidosNombreNumeroColegiado).ToList
        cbColegiado.ItemsSource = l
    End Sub

    Private Sub ucCompulsa_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion
        Select Case idAccion
            Case 1
                ' Actions 1 and 2 differ only in the Original flag. Both need a certification
                ' date, because the stored file paths are built from its year.
                If Me.ra.FechaCompulsa.HasValue Then
                    ucCompulsa.VisualizaDocumento(Me.bd, Me.ra, False)
                Else
                    DXMessageBox.Show("Todavía no se ha compulsado", "Atención")
                End If
            Case 2
                If Me.ra.FechaCompulsa.HasValue Then
                    ucCompulsa.VisualizaDocumento(Me.bd, Me.ra, True)
                Else
                    DXMessageBox.Show("Todavía no se ha compulsado", "Atención")
                End If
            Case 3
                If Me.ra.FechaCompulsa.HasValue Then
                    Dim AhoraSql = tsl5.bbdd.AhoraSqlServer(bd)
                    Dim Dif = AhoraSql.Subtract(ra.FechaCompulsa.Value)
                    ' Server time is used rather than local time. For example, a copy certified at
                    ' 09:00 can be redone at 19:30 (10.5 hours), but not at 20:30 (11.5 hours).
                    If Dif.TotalHours > 11 Then
                        DXMessageBox.Show("No se puede volver a compulsar pasadas 12 horas desde la primera vez")
                    Else
                        If DXMessageBox.Show("¿Está seguro de querer sobreescribir la compulsa anterior?", "Atención",
                                         MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                            _reCompulsando = True
                            ' The sender and event arguments are ignored by the handler, so
                            ' passing Nothing is enough.
                            ucCompulsa_DespuesGuardar(Nothing, Nothing, 2)
                            ' The handler catches exceptions raised in its body, so control
                            ' returns here and the flag is cleared after a failed attempt too.
                            _reCompulsando = False
                        End If
                    End If
                Else
                    DXMessageBox.Show("Todavía no se ha compulsado", "Atención")
                End If
        End Select
    End Sub

    Public Overrides Sub EstableceTitulo()
        If Me.Estado = tsWPF.Comun.EstadosAplicacion.NUEVO Then
            Me.docpanel.Caption = "Compulsa. Nueva"
        Else
            Me.docpanel.Caption = "Compulsa " & Me.ra.idCompulsa.ToString
        End If
    End Sub

    Public Overrides Sub Cargado()
        Me.Tipo_ucControlBusqueda = GetType(ucCompulsas)
    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        Dim Retorno As tsWPF.Comun.EstadosAplicacion
        ' A record is created when the caller forces it or no id was given. Otherwise First throws
        ' if the id no longer exists.
        If FuerzaNuevo OrElse Not _idCompulsa.HasValue Then
            ra = New bdCOASVD.compulsas
            Retorno = tsWPF.Comun.EstadosAplicacion.NUEVO
            ra.FechaCreacion = Now
        Else
            Dim cgg = _idCompulsa.Value
            ra = (From x In bd.compulsas Where x.idCompulsa = cgg).First
            Retorno = tsWPF.Comun.EstadosAplicacion.EDICION
        End If

        ' The action list is filled only once per container. Its ids 1 to 3 must match the cases
        ' in ucCompulsa_EjecutarAccion.
        If Me.ContenedorAplicacion.cbAcciones.ItemsSource Is Nothing Then
            Dim l As New List(Of Accion)
            l.Add(New Accion With {.idAccion = 1, .Descripcion = "VISUALIZA DOCUMENTO COMPULSADO"})
            l.Add(New Accion With {.idAccion = 2, .Descripcion = "VISUALIZA DOCUMENTO ORIGINAL"})
            l.Add(New Accion With {.idAccion = 3, .Descripcion = "RE-COMPULSAR"})
            Me.ContenedorAplicacion.cbAcciones.ItemsSource = l
            If l.Count > 0 Then
                Me.ContenedorAplicacion.beAcciones.EditValue = l.First.idAccion
            End If
        End If

        Me.DataContext = ra

        Return Retorno
    End Function

    Public Overrides Function ObtieneBD() As Object
        ' Each control gets its own new context, and all reads and the SaveChanges in this class
        ' use it.
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim Retorno = bdCOASVD.permisos.ObtienePermisos(bd, "AP.COMPULSAS", bdCOASVD.Utilidades.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\Secretaria\ucCompulsa.xaml.vb")
        ' Deletion is switched off whatever the stored permissions allow.
        Retorno.Eliminar = False
        Return Retorno
    End Function

    Private Sub ucCompulsa_DespuesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar
        ' Runs after the base save, so ra.idCompulsa already holds the key used in the FTP paths
        ' and the stamp.
        Me._idCompulsa = ra.idCompulsa
        ' Kept so the catch block can put the date back when certification fails.
        Dim FechaCompulsaAnterior = ra.FechaCompulsa
        Try
            ' The file is only chosen and certified while FechaCompulsa is empty, or when the
            ' re-certify action is run. Saving a record that is already certified does nothing here.
            If Not ra.FechaCompulsa.HasValue OrElse _reCompulsando Then
                DXMessageBox.Show("Seleccione ahora el fichero pdf para registrar", "Atención")
                Dim openfiledialog1 As New Microsoft.Win32.OpenFileDialog
                openfiledialog1.CheckPathExists = True
                openfiledialog1.Filter = "Documento pdf|*.pdf"
                If openfiledialog1.ShowDialog Then
                    DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
                    DXSplashScreen.SetState("Compulsando Fichero, por favor espere...")
                    ' On re-certification the old date is kept, so the stamp shows the first
                    ' certification time.
                    If Not ra.FechaCompulsa.HasValue Then
                        ra.FechaCompulsa = tsl5.bbdd.AhoraSqlServer(bd)
                    End If
                    Dim RutaFicheroOriginal As String = openfiledialog1.FileName
                    Dim RutaFicheroCompulsado As String = tsl5.Utilidades.ObtieneFicheroAleatorio(Comun.RutaTemporal, "pdf")
                    Dim Razon As String
                    ' Tipo 1 picks the "cotejada" reason and stamp image, and any other value
                    ' picks the exact-copy ones.
                    If ra.Tipo = 1 Then
                        Razon = "Compulsa cotejada con documento original"
                    Else
                        Razon = "Compulsa de copia exacta de documento obrante en el archivo del SOLDEREL"
                    End If
                    Dim ImagenSelloOriginal() As Byte
                    If ra.Tipo = 1 Then
                        ImagenSelloOriginal = My.Resources.Resources.Cotejada
                    Else
                        ImagenSelloOriginal = My.Resources.Resources.copiaExacta
                    End If
                    ' Takes the name of the current user. First throws if that user row is
                    ' missing.
                    Dim CompulsadoPor As String = (From x In bd.usuarios Where x.idUsuario = bdCOASVD.Utilidades.idUsuario Select x.Nombre).First
                    Dim NumColegiado As String
                    ' When no colegiado is linked, an empty string goes into the stamp.
                    If ra.idColegiado.HasValue Then
                        NumColegiado = ra.Colegiados.ApellidosNombreNumeroColegiado
                    Else
                        NumColegiado = ""
                    End If

                    'Datos de la cerificación
                    Dim SecretarioGeneral = (From x In bd.FirmantesRegistro Where x.Cargo = "SECRETARIO").First.Personas
                    ' Taken from the first signer row whose Cargo is SECRETARIO. That person's
                    ' name is printed in the stamp.
                    Dim NombreSecretarioGeneral As String = SecretarioGeneral.Nombre & " " & SecretarioGeneral.Apellidos
                    Dim HashFicheroOriginal = PKI_SOLDEREL.CalcularHashSHA256(RutaFicheroOriginal)

                    'Cargar el certificado del Secretario General
                    Dim Contrasena As String = ""
                    Dim BytesFichero As Byte() = Enlace_PKI.ObtienePfx("SECRETARIO", Contrasena)

                    ' The same PFX bytes are used below to sign the PDF, and the certificate's
                    ' thumbprint is printed in the stamp.
                    Dim CertX509 = New Security.Cryptography.X509Certificates.X509Certificate2(BytesFichero, Contrasena, Security.Cryptography.X509Certificates.X509KeyStorageFlags.Exportable)

                    ' Compared with local time. An expired certificate aborts the work before any
                    ' file is stamped or uploaded.
                    If CertX509.NotAfter < Now Then
                        Throw New Exception("El certificado está caducado")
                    End If
                    'Fín datos de la certificación

                    SelladoPdf.clSellado.SellaCompulsa(RutaFicheroOriginal, RutaFicheroCompulsado, ImagenSelloOriginal, ra.FechaCompulsa.Value, ra.idCompulsa, SelladoPdf.clSellado.Esquinas.INFERIORDERECHA, CompulsadoPor, NumColegiado, NombreSecretarioGeneral, "SECRETARIO", CertX509.Thumbprint)

                    Dim Dest = "secretaria@colegio.example"
                    Dim DestNom = "Departamento de secretaría del SOLDEREL"
                    ' The name combines a timestamp with the record id, and the helper picks a
                    ' file name not already present in the temporary folder.
                    Dim RutaFichFirm As String = tsl5.Utilidades.ObtieneFicheroNoExistente(Comun.RutaTemporal, "Compulsa" & "-" & Now.ToString("yyyyMMddhhmmss") & "-" & ra.idCompulsa.ToString, "pdf")
                    ' The stamped temporary PDF is read into memory and signed, and the signed
                    ' result is written to RutaFichFirm.
                    Enlace_PKI.FirmaPDFPFX(BytesFichero, Contrasena, File.ReadAllBytes(RutaFicheroCompulsado), Razon, Dest, DestNom, RutaFichFirm, Comun.RutaTemporal, True, True)
                    ' For id 57 certified in year Y, the files become
                    ' COMPULSAS/Y/Y-57_ORIGINAL.pdf and COMPULSAS/Y/Y-57.pdf. VisualizaDocumento
                    ' rebuilds the same paths.
                    Dim RutaFTPOriginal As String = "COMPULSAS/" & ra.FechaCompulsa.Value.Year & "/" & ra.FechaCompulsa.Value.Year & "-" & ra.idCompulsa.ToString & "_ORIGINAL.pdf"
                    Dim RutaFTPCompulsado As String = "COMPULSAS/" & ra.FechaCompulsa.Value.Year & "/" & ra.FechaCompulsa.Value.Year & "-" & ra.idCompulsa.ToString & ".pdf"
                    ' The value returned by each upload is stored as the file hash.
                    ' VisualizaDocumento later compares it with CalcularHashSHA256 of the
                    ' downloaded copy.
                    ra.SHA256FicheroOriginal = Comun.EnviaFicheroFTP(bd, RutaFicheroOriginal, RutaFTPOriginal)
                    ra.SHA256FicheroFirmado = Comun.EnviaFicheroFTP(bd, RutaFichFirm, RutaFTPCompulsado)
                    ra.FechaError = Nothing
                    ra.MotivoError = ""

                    ' The record's date is replaced with the time after the upload, which can
                    ' differ from the time printed in the stamp.
                    ra.FechaCompulsa = bdCOASVD.Utilidades.AhoraSqlServer(bd)
                    Try
                        bd.SaveChanges()
                    Catch ex As Exception
                        ' Wrapping the error with the GUARDANDO_COMPULSA code lets the outer catch
                        ' tell a failed save apart from a failed certification.
                        Throw New PKICOAS.TSException(ex.Message, ex, "GUARDANDO_COMPULSA.DESCONOCIDO", Nothing)
                    End Try

                    If DXSplashScreen.IsActive Then DXSplashScreen.Close()
                    Process.Start(RutaFichFirm)
                End If
            End If
        Catch ex As Exception
            Comun.ErrorNoControladoAp(Me, ex)
            ' For any failure other than the save, the error is noted on the entity in memory and
            ' the old date is restored. If the date was empty before, the next save enters the
            ' certification branch again.
            If Not PKICOAS.TSException.Es(ex, "GUARDANDO_COMPULSA.*") Then
                ra.FechaError = Now
                ra.MotivoError = ex.Message
                ra.FechaCompulsa = FechaCompulsaAnterior
            End If
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ' The splash may still be open if an exception was raised after it appeared, so it is
            ' closed here too, guarded by IsActive.
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try
    End Sub

    Private Sub ucCompulsa_AntesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, EliminacionManual As Integer) Handles Me.AntesGuardar

    End Sub

    ''' <summary>
    ''' Shared so it can be called with any context and record, not only this control's own.
    ''' </summary>
    Friend Shared Sub VisualizaDocumento(bd As bdCOASVD.COASVDEntities, ra As bdCOASVD.compulsas, Original As Boolean)
        Try
            Dim RutaFicheroLocal As String
            Dim RutaFicheroFtp As String
            If Original Then
                ' The local copy mirrors the FTP layout under the temporary folder, with one
                ' subfolder per year.
                RutaFicheroLocal = Comun.RutaTemporal & ra.FechaCompulsa.Value.Year & "/" & ra.FechaCompulsa.Value.Year & "-" & ra.idCompulsa.ToString & "_ORIGINAL.pdf"
                RutaFicheroFtp = "COMPULSAS/" & ra.FechaCompulsa.Value.Year & "/" & ra.FechaCompulsa.Value.Year & "-" & ra.idCompulsa.ToString & "_ORIGINAL.pdf"
            Else
                If Not ra.FechaCompulsa.HasValue Then
                    Throw New Exception("El registro aún no se ha preparado")
                Else
                    RutaFicheroLocal = Comun.RutaTemporal & ra.FechaCompulsa.Value.Year & "/" & ra.FechaCompulsa.Value.Year & "-" & ra.idCompulsa.ToString & ".pdf"
                    RutaFicheroFtp = "COMPULSAS/" & ra.FechaCompulsa.Value.Year & "/" & ra.FechaCompulsa.Value.Year & "-" & ra.idCompulsa.ToString & ".pdf"
                End If
            End If
            ' A previous download is deleted first. If the delete fails, it is reported as the
            ' file being open in another program.
            If File.Exists(RutaFicheroLocal) Then
                Try
                    File.Delete(RutaFicheroLocal)
                Catch ex As Exception
                    Throw New PKICOAS.TSException("El fichero que quiere visualizar ya está abierto. Ciérrelo e inténtelo de nuevo", "FICHERO_ABIERTO", Nothing)
                End Try
            End If
            Dim mgr = bdCOASVD.Utilidades.ConfiguraFTP(bd)
            ' The download runs without FTP-level verification. The hash check below is the
            ' integrity test.
            tsFluentFTP.ftp.DescargaFichero(RutaFicheroLocal, RutaFicheroFtp, mgr, Nothing, FluentFTP.FtpVerify.None)
            If Original Then
                If ra.SHA256FicheroOriginal <> PKI_SOLDEREL.CalcularHashSHA256(RutaFicheroLocal) Then
                    Throw New Exception("El fichero descargado no coincide con el guardado")
                End If
            Else
                If ra.SHA256FicheroFirmado <> PKI_SOLDEREL.CalcularHashSHA256(RutaFicheroLocal) Then
                    Throw New Exception("El fichero descargado no coincide con el guardado")
                End If
            End If
            Process.Start(RutaFicheroLocal)
        Catch ex As PKICOAS.TSException
            DXMessageBox.Show(ex.Message, "Atención")
        Catch ex As Exception
            ' Records that already have FechaError get a fixed notice and no error-mail record.
            ' All other failures are logged and shown.
            If Not ra.FechaError.HasValue Then
                Comun.GeneraRegistroCorreoExcepcion(Nothing, ex, "ucCompulsa", Nothing)
                DXMessageBox.Show(ex.Message, "Atención")
            Else
                DXMessageBox.Show("La compulsa tiene errores y no se ha guardado correctamente", "Atención")
            End If

        End Try
    End Sub

End Class
