' Working replacement of the maker's SelladoPdf (the certified-copy and register stamps put on
' PDFs), written from its callers in VelreRex over the stamping of tsPDFUtilsCore.
Imports tsPDFUtilsCore

Namespace SelladoPdf

    Public NotInheritable Class clSellado
        Private Sub New()
        End Sub

        ''' <summary>The page corner a stamp is put in.</summary>
        Public Enum Esquinas
            TopLeft
            TopRight
            BottomLeft
            BottomRight
            INFERIORDERECHA = BottomRight
        End Enum

        Private Const Linea As Double = 9

        ''' <summary>
        ''' Stamps every page of a certified copy: the seal image (fitted in 170 x 60 points, 20
        ''' points in from the corner) and, beside it towards the page, the copy's number and date,
        ''' who made it, the member it concerns, the signing officer and the thumbprint of the
        ''' certificate that will sign it.
        ''' </summary>
        Public Shared Sub SellaCompulsa(Origen As String, Destino As String, ImagenSello As Byte(), Fecha As Date, idCompulsa As Integer, Esquina As Esquinas,
                                        CompulsadoPor As String, Colegiado As String, Firmante As String, Cargo As String, HuellaCertificado As String)
            Dim lineas As New List(Of String) From {
                "Compulsa nº " & idCompulsa.ToString & " de " & Fecha.ToString("dd/MM/yyyy HH:mm"),
                "Compulsado por: " & CompulsadoPor}
            If Not String.IsNullOrEmpty(Colegiado) Then lineas.Add("Colegiado: " & Colegiado)
            lineas.Add(Cargo & ": " & Firmante)
            lineas.Add("Certificado: " & HuellaCertificado)
            Sella(Origen, Destino, ImagenSello, 170, 60, 20, 20, Esquina, lineas, 0, Nothing)
        End Sub

        ''' <summary>
        ''' Stamps a register document: on the first page, X and Y points in from the corner, the
        ''' register seal (fitted in 170 x 60 points) with the register number and date, the record
        ''' it voids when there is one, and the signature block (TextoFirmado, then one line per
        ''' "Name|Post|Certificate" of Firmas); on every page the legal text, the footer and the
        ''' additional text along the bottom edge.
        ''' </summary>
        Public Shared Sub SellaRegistro(Origen As String, Destino As String, ImagenSello As Byte(), Fecha As Date, NumeroRegistro As String,
                                        FechaRegistroAnulado As Date?, NumeroRegistroAnulado As String, X As Double, Y As Double, Esquina As Esquinas,
                                        TextoLegal As String, TextoFirmado As String, Firmas As String(), TextoPie As String, TextoAdicional As String)
            Dim lineas As New List(Of String) From {"Registro nº " & NumeroRegistro, "Fecha: " & Fecha.ToString("dd/MM/yyyy HH:mm")}
            If FechaRegistroAnulado.HasValue Then lineas.Add("Anula el registro nº " & NumeroRegistroAnulado & " de " & FechaRegistroAnulado.Value.ToString("dd/MM/yyyy"))
            If Firmas IsNot Nothing AndAlso Firmas.Length > 0 Then
                If Not String.IsNullOrEmpty(TextoFirmado) Then lineas.Add(TextoFirmado)
                For Each f In Firmas
                    Dim p = (If(f, "") & "||").Split("|"c)
                    lineas.Add(p(0) & If(p(1) <> "", " (" & p(1) & ")", "") & If(p(2) <> "", " - Certificado " & p(2), ""))
                Next
            End If
            Dim pie = {TextoAdicional, TextoPie, TextoLegal}.Where(Function(t) Not String.IsNullOrEmpty(t)).ToList
            Sella(Origen, Destino, ImagenSello, 170, 60, X, Y, Esquina, lineas, 1, pie)
        End Sub

        ''' <summary>
        ''' The seal image in the corner with its lines next to it (below it in a top corner, above
        ''' it in a bottom one), on page PaginaSello (0 = every page), and the Pie lines centred
        ''' along the bottom of every page.
        ''' </summary>
        Private Shared Sub Sella(Origen As String, Destino As String, ImagenSello As Byte(), Ancho As Double, Alto As Double, X As Double, Y As Double, Esquina As Esquinas,
                                 Lineas As List(Of String), PaginaSello As Integer, Pie As List(Of String))
            Dim esq = If(Esquina = Esquinas.TopLeft, EsquinaEnum.ArribaIzquierda, If(Esquina = Esquinas.TopRight, EsquinaEnum.ArribaDerecha,
                      If(Esquina = Esquinas.BottomLeft, EsquinaEnum.BajoIzquierda, EsquinaEnum.BajoDerecha)))
            Dim derecha = esq = EsquinaEnum.ArribaDerecha OrElse esq = EsquinaEnum.BajoDerecha
            Dim imagenes As New List(Of ImagenEnPdf)
            If ImagenSello IsNot Nothing AndAlso ImagenSello.Length > 0 Then
                imagenes.Add(New ImagenEnPdf With {.Imagen = ImagenSello, .EsquinaReferencia = esq, .CoordenadaX = X, .CoordenadaY = Y,
                    .EscalaHorizontal = Ancho, .EscalaVertical = Alto, .PaginaInicio = Math.Max(1, PaginaSello), .PaginaFin = PaginaSello})
            End If
            ' Lines run away from the corner: line i lies Alto + 2 + i lines in from it.
            Dim textos = Lineas.Select(Function(t, i) New TextoEnPdf With {.Texto = t, .TamañoFuente = 7, .EsquinaReferencia = esq, .CoordenadaX = X,
                .CoordenadaY = Y + Alto + 2 + i * Linea, .anchoTexto = 300, .altoTexto = Linea, .Alineamiento = If(derecha, AlineamientoEnum.Derecha, AlineamientoEnum.Izquierda),
                .PaginaInicio = Math.Max(1, PaginaSello), .PaginaFin = PaginaSello}).ToList
            If Pie IsNot Nothing Then
                textos.AddRange(Pie.Select(Function(t, i) New TextoEnPdf With {.Texto = t, .TipoTexto = TipoTextoEnum.TextoLibre, .TamañoFuente = 6,
                    .EsquinaReferencia = EsquinaEnum.BajoIzquierda, .CoordenadaX = 20, .CoordenadaY = 8 + i * 16, .anchoTexto = 0, .altoTexto = 16,
                    .Alineamiento = AlineamientoEnum.Centro, .PaginaInicio = 1, .PaginaFin = 0}))
            End If
            Sellado.SellaPDF(Origen, Destino, textos, imagenes)
        End Sub

    End Class

End Namespace
