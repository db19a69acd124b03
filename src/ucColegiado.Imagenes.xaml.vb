' Feeds the colegiado screen's grids, data context, permissions, log links and image rotation.
' ObtieneBD stores the context in the shared field bd, which the invoice query and the permission
' lookup then read, so it must run before them. The grid methods read the current record ra and
' hand materialised lists to the grids. Each rotate handler works on a byte array held in
' FicherosImagenes: it decodes it, shrinks it to a 300x300 target if needed, turns it a quarter
' turn clockwise and writes it back as JPEG.
Imports bdCOASVD
Imports ComunSOLDEREL
Imports DevExpress.Xpf.Grid
Imports tsl5

Partial Public Class ucColegiado
    Inherits tsWPF.tsUserControl

#Region "variables privadas"

#End Region

#Region "Controles"

#End Region

#Region "Items sources"

    ''' <summary>
    ''' Both branches keep only invoices for ra.NIF that have a FechaFactura, newest first, with
    ''' ties ordered by NumeroFactura. A checked cbPendientesPago also drops invoices that have a
    ''' FechaPago. An unset (Nothing) IsChecked takes the Else branch.
    ''' </summary>
    Private Sub EstableceItemsSourceFras()
        If Me.cbPendientesPago.IsChecked Then
            ' ToList runs the query now, so the grid holds a snapshot that only changes when this
            ' method is called again.
            Me.gcFacturasEmitidas.ItemsSource = (From x In bd.facturasemitidas Where x.NIF = Me.ra.NIF AndAlso x.FechaFactura.HasValue AndAlso x.FechaPago Is Nothing Order By x.FechaFactura Descending, x.NumeroFactura).ToList
        Else
            Me.gcFacturasEmitidas.ItemsSource = (From x In bd.facturasemitidas Where x.NIF = Me.ra.NIF AndAlso x.FechaFactura.HasValue Order By x.FechaFactura Descending, x.NumeroFactura).ToList
        End If
    End Sub

    ''' <summary>
    ''' Splits ra.datosperitos by the Tipo of each linked inscription: 0, 1 and 2 go to separate
    ''' grids. Rows with any other Tipo are shown in none of them.
    ''' </summary>
    Private Sub EstableceItemssourcePYF()
        Me.gcDPJudiciales.ItemsSource = Me.ra.datosperitos.Where(Function(x) x.inscripcionesperitosyforenses.Tipo = 0).ToList
        Me.gcDPTasadores.ItemsSource = Me.ra.datosperitos.Where(Function(x) x.inscripcionesperitosyforenses.Tipo = 1).ToList
        Me.gcDPTerceros.ItemsSource = Me.ra.datosperitos.Where(Function(x) x.inscripcionesperitosyforenses.Tipo = 2).ToList
    End Sub

#End Region

#Region "Obtiene BD y Permisos"

    ''' <summary>
    ''' Crea el contexto de datos
    ''' </summary>
    Public Overrides Function ObtieneBD() As Object
        ' Keeps the context in bd as well as returning it, because the other members read that
        ' field.
        bd = Utilidades.NuevoContextoCOASVD(True, Me, Nothing)
        Return bd
    End Function

    ''' <summary>
    ''' Obtiene los permisos para el control o AP
    ''' </summary>
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Permissions are looked up by the key "AP.COLEGIADOS" for the current user, through the
        ' context in bd.
        Dim PermisosAP = permisos.ObtienePermisos(bd, "AP.COLEGIADOS", Utilidades.idUsuario)
        Return PermisosAP
    End Function

#End Region

#Region "Enlazar LOG"


    ''' <summary>
    ''' Only the idlog column reacts. The log id comes from gcLogs' current row, not from the
    ''' clicked cell, and opens in a new ucColegiado tab.
    ''' </summary>
    Private Sub ucColegiado_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        Dim Campo = Celda.Column.FieldName.ToLower
        Select Case Campo
            Case "idlog"
                Dim log As Logs = CType(Me.gcLogs.CurrentItem, Logs)
                Dim uc As New ucColegiado(Nothing, log.idLog)
                FuncionesDinamicas.AbrirApEnPestaña(uc, "")
        End Select
    End Sub


#End Region

#Region "Rotar Foto"

    ''' <summary>
    ''' Does nothing when there is no photo. For example, a 600x400 photo exceeds 300 in width, so
    ''' it is first resized with a 300x300 target. A 300x250 photo skips that step and is only
    ''' rotated.
    ''' </summary>
    Private Sub btRotarFoto_Click(sender As Object, e As Windows.RoutedEventArgs)
        If FicherosImagenes.FicheroFoto IsNot Nothing Then
            Try
                Dim imagen As Drawing.Image
                imagen = Drawing.Image.FromStream(New IO.MemoryStream(FicherosImagenes.FicheroFoto))
                ' A single side over 300, such as 301x100, is enough to trigger the resize.
                If imagen.Width > 300 Or imagen.Height > 300 Then
                    Dim imagen2 As Drawing.Image
                    imagen2 = tsl5.Imagen.ResizeImage(imagen, New Drawing.Size(300, 300), True)
                    Dim ms As New IO.MemoryStream
                    imagen2.Save(ms, Drawing.Imaging.ImageFormat.Jpeg)
                    ' The resized bytes are stored before rotating. If a later step throws, the
                    ' photo stays resized but unrotated.
                    FicherosImagenes.FicheroFoto = ms.ToArray
                    imagen2.Dispose()
                    imagen.Dispose()
                    ' Decodes the stored JPEG again, so the rotation works on the resized image.
                    imagen = Drawing.Image.FromStream(New IO.MemoryStream(FicherosImagenes.FicheroFoto))
                End If
                imagen.RotateFlip(Drawing.RotateFlipType.Rotate90FlipNone)
                Dim ms1 As New IO.MemoryStream
                imagen.Save(ms1, Drawing.Imaging.ImageFormat.Jpeg)
                ' Every click re-encodes as JPEG, so repeated rotations compress the image again
                ' each time.
                FicherosImagenes.FicheroFoto = ms1.ToArray
                imagen.Dispose()
            Catch ex As Exception
                ' Any decode or save error is only shown to the user. The stored array keeps its
                ' last assigned value.
                DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same steps as the photo handler, applied to FicheroFirma.
    ''' </summary>
    Private Sub btRotarFirma_Click(sender As Object, e As Windows.RoutedEventArgs)
        If FicherosImagenes.FicheroFirma IsNot Nothing Then
            Try
                Dim imagen As Drawing.Image
                imagen = Drawing.Image.FromStream(New IO.MemoryStream(FicherosImagenes.FicheroFirma))
                If imagen.Width > 300 Or imagen.Height > 300 Then
                    Dim imagen2 As Drawing.Image
                    imagen2 = tsl5.Imagen.ResizeImage(imagen, New Drawing.Size(300, 300), True)
                    Dim ms As New IO.MemoryStream
                    imagen2.Save(ms, Drawing.Imaging.ImageFormat.Jpeg)
                    FicherosImagenes.FicheroFirma = ms.ToArray
                    imagen2.Dispose()
                    imagen.Dispose()
                    imagen = Drawing.Image.FromStream(New IO.MemoryStream(FicherosImagenes.FicheroFirma))
                End If
                imagen.RotateFlip(Drawing.RotateFlipType.Rotate90FlipNone)
                Dim ms1 As New IO.MemoryStream
                imagen.Save(ms1, Drawing.Imaging.ImageFormat.Jpeg)
                FicherosImagenes.FicheroFirma = ms1.ToArray
                imagen.Dispose()
            Catch ex As Exception
                DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same steps as the photo handler, applied to FicheroFirmaCompleta.
    ''' </summary>
    Private Sub btRotarFirmaCompleta_Click(sender As Object, e As Windows.RoutedEventArgs)
        If FicherosImagenes.FicheroFirmaCompleta IsNot Nothing Then
            Try
                Dim imagen As Drawing.Image
                imagen = Drawing.Image.FromStream(New IO.MemoryStream(FicherosImagenes.FicheroFirmaCompleta))
                If imagen.Width > 300 Or imagen.Height > 300 Then
                    Dim imagen2 As Drawing.Image
                    imagen2 = tsl5.Imagen.ResizeImage(imagen, New Drawing.Size(300, 300), True)
                    Dim ms As New IO.MemoryStream
                    imagen2.Save(ms, Drawing.Imaging.ImageFormat.Jpeg)
                    FicherosImagenes.FicheroFirmaCompleta = ms.ToArray
                    imagen2.Dispose()
                    imagen.Dispose()
                    imagen = Drawing.Image.FromStream(New IO.MemoryStream(FicherosImagenes.FicheroFirmaCompleta))
                End If
                imagen.RotateFlip(Drawing.RotateFlipType.Rotate90FlipNone)
                Dim ms1 As New IO.MemoryStream
                imagen.Save(ms1, Drawing.Imaging.ImageFormat.Jpeg)
                FicherosImagenes.FicheroFirmaCompleta = ms1.ToArray
                imagen.Dispose()
            Catch ex As Exception
                DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
            End Try
        End If
    End Sub


#End Region

End Class
