' Working replacement of tsl5's Imagen (image resizing), written from its callers in VelreRex.
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace tsl5

    Public NotInheritable Class Imagen
        Private Sub New()
        End Sub

        ''' <summary>
        ''' A new image of the given size; with MantenerProporcion the image keeps its shape and is
        ''' made as large as fits in that size.
        ''' </summary>
        Public Shared Function ResizeImage(Original As Image, Tamaño As Size, Optional MantenerProporcion As Boolean = True) As Image
            Dim w = Tamaño.Width, h = Tamaño.Height
            If MantenerProporcion Then
                Dim f = Math.Min(Tamaño.Width / Original.Width, Tamaño.Height / Original.Height)
                w = Math.Max(1, CInt(Math.Round(Original.Width * f)))
                h = Math.Max(1, CInt(Math.Round(Original.Height * f)))
            End If
            Dim b As New Bitmap(w, h)
            Using g = Graphics.FromImage(b)
                g.InterpolationMode = InterpolationMode.HighQualityBicubic
                g.DrawImage(Original, 0, 0, w, h)
            End Using
            Return b
        End Function
    End Class

End Namespace
