Imports System.Windows
Imports bdCOASVD.Entidades
Imports DevExpress.Xpf.Core
Imports tsl5.Extensiones

Public Class dxwAgregarPublicacionesMultiplesFicheros
    ''' <summary>
    ''' Context supplied by the caller; the combo source, duplicate checks, inserts and saves all go
    ''' through it.
    ''' </summary>
    Private _bd As bdCOASVD.COASVDEntities

    Public Sub New(bd As bdCOASVD.COASVDEntities)

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        _bd = bd
    End Sub

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' With no parent selected the button does nothing and shows no message.
            If cbPadre.EditValue IsNot Nothing Then
                Dim openFileDlg As New Microsoft.Win32.OpenFileDialog
                openFileDlg.Multiselect = True
                Dim result? As Boolean = openFileDlg.ShowDialog()

                If result = True Then
                    Dim idPadre = CInt(cbPadre.EditValue)
                    Dim mensaje As String = ""
                    For Each fic In openFileDlg.FileNames
                        Dim nfic As String = System.IO.Path.GetFileName(fic)
                        ' A duplicate means the same file name under the same parent; the same
                        ' name under another parent becomes a new record.
                        If _bd.publicaciones.Any(Function(x) x.NombreFichero = nfic AndAlso x.idPublicacionPadre = idPadre) Then
                            mensaje += System.IO.Path.GetFileName(fic) & vbCrLf
                        End If
                    Next
                    ' Defaults to Yes so that, when no duplicates were found, the upload goes
                    ' ahead without asking.
                    Dim respuesta As MsgBoxResult = MsgBoxResult.Yes
                    If mensaje <> "" Then
                        respuesta = DXMessageBox.Show("Atención, los ficheros detallados a continuación ya están publicados debajo de este padre. ¿Desea continuar y sobreescribirlos?" & mensaje, "Atención", MessageBoxButton.YesNo)
                    End If

                    If respuesta = MsgBoxResult.Yes Then
                        For Each fic In openFileDlg.FileNames
                            Dim nfic As String = System.IO.Path.GetFileName(fic)
                            Dim existente = _bd.publicaciones.FirstOrDefault(Function(x) x.NombreFichero = nfic AndAlso x.idPublicacionPadre = idPadre)
                            If existente IsNot Nothing Then
                                ' The existing file is overwritten at its remote path and only its
                                ' Fecha changes; it is saved file by file, so earlier files stay
                                ' committed if a later one fails.
                                Comun.EnviaFicheroFTP(_bd, fic, "WEBCOAS/" & idPadre.ToString & "/" & existente.NombreFichero)
                                existente.Fecha = Now()
                                _bd.SaveChanges()
                                Continue For
                            End If
                            ' Codigo is checked for uniqueness across all publications, not just
                            ' this parent.
                            Dim codigo As String = System.IO.Path.GetFileNameWithoutExtension(fic).Acortar(100).ToUpper
                            Dim i As Integer = 0
                            ' Example: for "informe.pdf" with INFORME taken, the code tries
                            ' 1_INFORME, then 2_INFORME, and so on.
                            Do While _bd.publicaciones.Any(Function(x) x.Codigo = codigo)
                                i += 1
                                ' The numeric prefix is added before shortening, so the result
                                ' stays within 100 characters.
                                codigo = (i.ToString & "_" & System.IO.Path.GetFileNameWithoutExtension(fic)).Acortar(100).ToUpper
                            Loop
                            Dim publicacion As New bdCOASVD.publicaciones With {.Titulo = System.IO.Path.GetFileNameWithoutExtension(fic), .NombreFichero = System.IO.Path.GetFileName(fic), .FechaCreacion = Now(), .Fecha = Now(), .FechaInicio = Now(), .idUsuario = bdCOASVD.Utilidades.idUsuario, .idPublicacionPadre = idPadre, .EsPrivada = False, .Tipo = 1, .Orden = 0, .ContieneHijos = False, .Codigo = codigo, .Descripcion = ""}
                            _bd.publicaciones.AddObject(publicacion)
                            Try
                                Dim rut As String = "WEBCOAS/" & publicacion.idPublicacionPadre.ToString & "/" & publicacion.NombreFichero
                                Comun.EnviaFicheroFTP(_bd, fic, rut)
                                _bd.SaveChanges()
                            Catch
                                ' Detaching the new record keeps a failed insert out of later
                                ' SaveChanges calls; rethrowing sends the error to the outer
                                ' handler.
                                _bd.publicaciones.Detach(publicacion)
                                Throw
                            End Try
                        Next
                        ' Reached only when every file has been processed.
                        Me.DialogResult = True
                        Me.Close()
                    End If
                End If
            End If
        Catch ex As Exception
            ' The error is logged and shown, and the dialog stays open.
            Call Comun.ErrorNoControlado("Aceptar_dxwAgregarPublicacionesMultiplesFicheros", ex)
            Call DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub dxwAgregarDelegacionVotoManual_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' ToList runs the query before the projection, so APublicacionesReducidas works on loaded
        ' objects; only publications with ContieneHijos set can be chosen as parent.
        cbPadre.ItemsSource = _bd.publicaciones.Where(Function(x) x.ContieneHijos).ToList.Select(Function(x) x.APublicacionesReducidas).OrderBy(Function(x) x.DescripcionDetallada).ToList
    End Sub


End Class
