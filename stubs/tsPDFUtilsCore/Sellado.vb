' Working replacement of the maker's tsPDFUtilsCore (stamping texts and images on the pages of a
' PDF), written from its callers in VelreRex over the PDFsharp package.
Imports System.IO
Imports System.Threading
Imports PdfSharp.Drawing
Imports PdfSharp.Drawing.Layout
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO

Namespace tsPDFUtilsCore

    ''' <summary>The page corner that an element's position is measured from.</summary>
    Public Enum EsquinaEnum
        ArribaIzquierda
        ArribaDerecha
        BajoIzquierda
        BajoDerecha
    End Enum

    Public Enum TipoTextoEnum
        ''' <summary>One line in the element's box.</summary>
        Texto
        ''' <summary>Text that wraps over lines inside the element's box.</summary>
        TextoLibre
    End Enum

    Public Enum FuenteEnum
        Helvetica
        HelveticaNegrita
        HelveticaOblicua
    End Enum

    Public Enum AlineamientoEnum
        Izquierda
        Centro
        Derecha
    End Enum

    ''' <summary>
    ''' Where an element goes. The point P lies CoordenadaX and CoordenadaY points in from the
    ''' reference corner; the element's own corner of the same name sits at P, and the element is
    ''' turned AnguloRotacion degrees anticlockwise about P. Pages PaginaInicio to PaginaFin
    ''' (1-based; 0 = the last page) get it. Transparencia 0 is opaque, 1 invisible.
    ''' </summary>
    Public MustInherit Class ElementoEnPdf
        Public Property EsquinaReferencia As EsquinaEnum = EsquinaEnum.BajoIzquierda
        Public Property CoordenadaX As Double
        Public Property CoordenadaY As Double
        Public Property AnguloRotacion As Double
        Public Property PaginaInicio As Integer = 1
        Public Property PaginaFin As Integer
        Public Property Transparencia As Double
    End Class

    Public Class TextoEnPdf
        Inherits ElementoEnPdf
        Public Property Texto As String
        Public Property TipoTexto As TipoTextoEnum
        Public Property Fuente As FuenteEnum
        Public Property TamañoFuente As Double = 10
        Public Property Color As Drawing.Color = Drawing.Color.Black
        Public Property Alineamiento As AlineamientoEnum
        ''' <summary>
        ''' The element's box in points (0: the size of the text; for TextoLibre the width is then
        ''' the page's less CoordenadaX on each side).
        ''' </summary>
        Public Property anchoTexto As Double
        Public Property altoTexto As Double
    End Class

    Public Class ImagenEnPdf
        Inherits ElementoEnPdf
        ''' <summary>The image file (PNG, JPEG, BMP...).</summary>
        Public Property Imagen As Byte()
        ''' <summary>The box in points that the image is fitted into keeping its shape (0: natural size).</summary>
        Public Property EscalaHorizontal As Double
        Public Property EscalaVertical As Double
    End Class

    Public Class Sellado

        ''' <summary>How far the stamping has got.</summary>
        Public Class Progreso
            Public Property NumeroPaginaActual As Integer
            Public Property NumeroPaginasTotal As Integer
            Public Property Estado As String
        End Class

        Public Delegate Sub DelegadoProgreso(Progreso As Progreso)

        ''' <summary>
        ''' Writes to Destino a copy of Origen with the texts and images stamped on their pages.
        ''' Destino must not exist unless Sobrescribir; with BorrarOrigen the original is deleted
        ''' afterwards. Returns False, writing nothing, when cancelled.
        ''' </summary>
        Public Shared Function SellaPDF(Origen As String, Destino As String, Textos As IEnumerable(Of TextoEnPdf), Imagenes As IEnumerable(Of ImagenEnPdf),
                                        Optional Avance As DelegadoProgreso = Nothing, Optional Cancelacion As CancellationTokenSource = Nothing,
                                        Optional Sobrescribir As Boolean = True, Optional BorrarOrigen As Boolean = False) As Boolean
            If File.Exists(Destino) AndAlso Not Sobrescribir Then Throw New IOException("El fichero " & Destino & " ya existe")
            Dim Token = If(Cancelacion IsNot Nothing, Cancelacion.Token, CancellationToken.None)
            Using doc = ProcPdf.AbrePdf(File.ReadAllBytes(Origen), False)
                Dim Total = doc.PageCount
                For n = 1 To Total
                    If Token.IsCancellationRequested Then Return False
                    Avance?.Invoke(New Progreso With {.NumeroPaginaActual = n - 1, .NumeroPaginasTotal = Total, .Estado = "Página " & n.ToString & " de " & Total.ToString})
                    ProcPdf.SellaPagina(doc.Pages(n - 1), n, Total, Textos, Imagenes)
                Next
                If Token.IsCancellationRequested Then Return False
                doc.Save(Destino)
                Avance?.Invoke(New Progreso With {.NumeroPaginaActual = Total, .NumeroPaginasTotal = Total, .Estado = "Documento sellado"})
            End Using
            If BorrarOrigen Then File.Delete(Origen)
            Return True
        End Function

        ''' <summary>SellaPDF on a worker thread.</summary>
        Public Shared Function SellaPDFAsync(Origen As String, Destino As String, Textos As IEnumerable(Of TextoEnPdf), Imagenes As IEnumerable(Of ImagenEnPdf),
                                             Avance As DelegadoProgreso, Cancelacion As CancellationTokenSource, Sobrescribir As Boolean, BorrarOrigen As Boolean) As Task(Of Boolean)
            Return Task.Run(Function() SellaPDF(Origen, Destino, Textos, Imagenes, Avance, Cancelacion, Sobrescribir, BorrarOrigen))
        End Function

    End Class

    ''' <summary>The stamping and opening procedures shared by the PDF helpers.</summary>
    Public Module ProcPdf

        ''' <summary>
        ''' Opens a PDF to change it. A protected one that cannot be opened that way is, with
        ''' ObviarSeguridad, rebuilt without its protection from its pages (its form is lost).
        ''' </summary>
        Public Function AbrePdf(Pdf As Byte(), ObviarSeguridad As Boolean) As PdfDocument
            Fuentes.Registra()
            Try
                Return PdfReader.Open(New MemoryStream(Pdf), PdfDocumentOpenMode.Modify)
            Catch ex As Exception When ObviarSeguridad
                Dim origen = PdfReader.Open(New MemoryStream(Pdf), PdfDocumentOpenMode.Import)
                Dim nuevo As New PdfDocument
                For Each p As PdfPage In origen.Pages
                    nuevo.AddPage(p)
                Next
                Return nuevo
            End Try
        End Function

        Public Sub SellaPagina(Pagina As PdfPage, Numero As Integer, Total As Integer, Textos As IEnumerable(Of TextoEnPdf), Imagenes As IEnumerable(Of ImagenEnPdf))
            Dim Aplica = Function(e As ElementoEnPdf) Numero >= Math.Max(1, e.PaginaInicio) AndAlso Numero <= If(e.PaginaFin <= 0, Total, e.PaginaFin)
            Using gfx = XGraphics.FromPdfPage(Pagina, XGraphicsPdfPageOptions.Append)
                For Each im In If(Imagenes, Enumerable.Empty(Of ImagenEnPdf)).Where(Aplica)
                    Using ximg = XImage.FromStream(New MemoryStream(ConTransparencia(im.Imagen, im.Transparencia)))
                        Dim w = ximg.PointWidth, h = ximg.PointHeight
                        If im.EscalaHorizontal > 0 AndAlso im.EscalaVertical > 0 Then
                            Dim f = Math.Min(im.EscalaHorizontal / w, im.EscalaVertical / h)
                            w *= f : h *= f
                        End If
                        Dibuja(gfx, Pagina, im, w, h, Sub(r) gfx.DrawImage(ximg, r))
                    End Using
                Next
                For Each t In If(Textos, Enumerable.Empty(Of TextoEnPdf)).Where(Aplica)
                    If String.IsNullOrEmpty(t.Texto) Then Continue For
                    Dim fuente As New XFont("Arial", t.TamañoFuente, If(t.Fuente = FuenteEnum.HelveticaNegrita, XFontStyleEx.Bold, If(t.Fuente = FuenteEnum.HelveticaOblicua, XFontStyleEx.Italic, XFontStyleEx.Regular)))
                    Dim a = CInt(Math.Round(255 * (1 - Math.Max(0, Math.Min(1, t.Transparencia)))))
                    Dim pincel As New XSolidBrush(XColor.FromArgb(a, t.Color.R, t.Color.G, t.Color.B))
                    Dim medida = gfx.MeasureString(t.Texto, fuente)
                    Dim w = If(t.anchoTexto > 0, t.anchoTexto, If(t.TipoTexto = TipoTextoEnum.TextoLibre, Pagina.Width.Point - 2 * t.CoordenadaX, medida.Width))
                    Dim h = If(t.altoTexto > 0, t.altoTexto, medida.Height)
                    Dibuja(gfx, Pagina, t, w, h,
                        Sub(r)
                            If t.TipoTexto = TipoTextoEnum.TextoLibre Then
                                Dim tf As New XTextFormatter(gfx) With {.Alignment = If(t.Alineamiento = AlineamientoEnum.Derecha, XParagraphAlignment.Right, If(t.Alineamiento = AlineamientoEnum.Centro, XParagraphAlignment.Center, XParagraphAlignment.Left))}
                                tf.DrawString(t.Texto, fuente, pincel, r, XStringFormats.TopLeft)
                            Else
                                Dim fmt As New XStringFormat With {.LineAlignment = XLineAlignment.Center,
                                    .Alignment = If(t.Alineamiento = AlineamientoEnum.Derecha, XStringAlignment.Far, If(t.Alineamiento = AlineamientoEnum.Centro, XStringAlignment.Center, XStringAlignment.Near))}
                                gfx.DrawString(t.Texto, fuente, pincel, r, fmt)
                            End If
                        End Sub)
                Next
            End Using
        End Sub

        ''' <summary>Places a w x h box as ElementoEnPdf says and lets Pinta draw in it.</summary>
        Private Sub Dibuja(gfx As XGraphics, Pagina As PdfPage, e As ElementoEnPdf, w As Double, h As Double, Pinta As Action(Of XRect))
            Dim W0 = Pagina.Width.Point, H0 = Pagina.Height.Point
            Dim Derecha = e.EsquinaReferencia = EsquinaEnum.ArribaDerecha OrElse e.EsquinaReferencia = EsquinaEnum.BajoDerecha
            Dim Arriba = e.EsquinaReferencia = EsquinaEnum.ArribaIzquierda OrElse e.EsquinaReferencia = EsquinaEnum.ArribaDerecha
            ' P in XGraphics coordinates (origin top left, y down).
            Dim P As New XPoint(If(Derecha, W0 - e.CoordenadaX, e.CoordenadaX), If(Arriba, e.CoordenadaY, H0 - e.CoordenadaY))
            Dim estado = gfx.Save
            If e.AnguloRotacion <> 0 Then gfx.RotateAtTransform(-e.AnguloRotacion, P)
            Pinta(New XRect(If(Derecha, P.X - w, P.X), If(Arriba, P.Y, P.Y - h), w, h))
            gfx.Restore(estado)
        End Sub

        ''' <summary>The image as PNG with its opacity lowered by Transparencia (unchanged when 0).</summary>
        Private Function ConTransparencia(Imagen As Byte(), Transparencia As Double) As Byte()
            If Transparencia <= 0 Then Return Imagen
            Using original = Drawing.Image.FromStream(New MemoryStream(Imagen)), b As New Drawing.Bitmap(original.Width, original.Height)
                Using g = Drawing.Graphics.FromImage(b), atr As New Drawing.Imaging.ImageAttributes
                    atr.SetColorMatrix(New Drawing.Imaging.ColorMatrix With {.Matrix33 = CSng(1 - Math.Min(1, Transparencia))})
                    g.DrawImage(original, New Drawing.Rectangle(0, 0, b.Width, b.Height), 0, 0, b.Width, b.Height, Drawing.GraphicsUnit.Pixel, atr)
                End Using
                Using ms As New MemoryStream
                    b.Save(ms, Drawing.Imaging.ImageFormat.Png)
                    Return ms.ToArray
                End Using
            End Using
        End Function

    End Module

    ''' <summary>
    ''' Fonts for the stamps: on Windows its own fonts (Arial for Helvetica); elsewhere, or for a
    ''' font Windows lacks, the Segoe WP fonts that PDFsharp ships.
    ''' </summary>
    Friend Class Fuentes
        Implements IFontResolver

        Private Shared Registrado As Boolean

        Friend Shared Sub Registra()
            SyncLock GetType(Fuentes)
                If Registrado Then Return
                GlobalFontSettings.UseWindowsFontsUnderWindows = True
                If GlobalFontSettings.FallbackFontResolver Is Nothing Then GlobalFontSettings.FallbackFontResolver = New Fuentes
                Registrado = True
            End SyncLock
        End Sub

        Public Function ResolveTypeface(familyName As String, bold As Boolean, italic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
            Return New FontResolverInfo(If(bold, "SegoeWPBold", "SegoeWP"), False, italic)
        End Function

        Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
            Return If(faceName = "SegoeWPBold", PdfSharp.WPFonts.FontDataHelper.SegoeWPBold, PdfSharp.WPFonts.FontDataHelper.SegoeWP)
        End Function
    End Class

End Namespace
