Imports DevExpress.XtraReports.UI

''' <summary>
''' List of the correct vote delegations of an assembly (ucCompruebaFirmasDelegacionDeVotos, PDF
''' export). DataSource is a list of delegacionesvotos; Rotulo heads the list.
''' </summary>
Public Class xrDelegacionesVoto
    Inherits XtraReport

    ''' <summary>
    ''' Hidden so the report never prompts for it; Name must stay Rotulo, since the header's
    ''' expression [Parameters.Rotulo] reads it.
    ''' </summary>
    Public ReadOnly Rotulo As New DevExpress.XtraReports.Parameters.Parameter With {.Name = "Rotulo", .Visible = False}

    Public Sub New()
        Parameters.Add(Rotulo)

        Dim Cabecera As New ReportHeaderBand With {.HeightF = 40}
        ' The header spans 650 units, the sum of the four detail columns: 60 + 265 + 60 + 265.
        Cabecera.Controls.Add(Etiqueta("[Parameters.Rotulo]", 0, 650))
        Dim Detalle As New DetailBand With {.HeightF = 20}
        ' Each DataSource row prints one line, with the represented member at 0 and 60 and the
        ' representative at 325 and 385.
        Detalle.Controls.Add(Etiqueta("[NumeroColegiadoRepresentadoSOLDEREL]", 0, 60))
        Detalle.Controls.Add(Etiqueta("[NombreColegiadoRepresentadoSOLDEREL]", 60, 265))
        Detalle.Controls.Add(Etiqueta("[NumeroColegiadoRepresentanteSOLDEREL]", 325, 60))
        Detalle.Controls.Add(Etiqueta("[NombreColegiadoRepresentanteSOLDEREL]", 385, 265))
        Bands.AddRange(New Band() {Cabecera, Detalle})
    End Sub

    ''' <summary>
    ''' Returns a label at X on the band's top edge whose Text is evaluated from Expresion for each
    ''' row before it prints.
    ''' </summary>
    Private Shared Function Etiqueta(Expresion As String, X As Single, Ancho As Single) As XRLabel
        Dim l As New XRLabel With {.LocationF = New System.Drawing.PointF(X, 0), .WidthF = Ancho}
        l.ExpressionBindings.Add(New ExpressionBinding("BeforePrint", "Text", Expresion))
        Return l
    End Function

End Class
