' Working replacement of the maker's TSpdf (forms: the AcroForm of a PDF and its fields' values),
' written from its callers in VelreRex over PDFsharp.
Imports PdfSharp.Pdf

Namespace TSpdf.forms

    ''' <summary>The interactive form of a PDF.</summary>
    Public Class PdfAcroForm
        Private ReadOnly _campos As Dictionary(Of String, PdfDictionary)

        Private Sub New(Campos As Dictionary(Of String, PdfDictionary))
            _campos = Campos
        End Sub

        ''' <summary>
        ''' The form of the document. Without one: Nothing, or an empty form when Crear (the
        ''' document read is not changed).
        ''' </summary>
        Public Shared Function GetAcroForm(Documento As TSpdf.kernel.pdf.PdfDocument, Crear As Boolean) As PdfAcroForm
            Dim campos = Documento.Campos()
            If campos Is Nothing Then
                If Not Crear Then Return Nothing
                campos = New Dictionary(Of String, PdfDictionary)
            End If
            Return New PdfAcroForm(campos)
        End Function

        ''' <summary>Every field of the form (parents and their kids) by fully qualified name.</summary>
        Public Function GetAllFormFields() As IDictionary(Of String, TSpdf.forms.fields.PdfFormField)
            Return _campos.ToDictionary(Function(c) c.Key, Function(c) New TSpdf.forms.fields.PdfFormField(c.Value))
        End Function
    End Class

End Namespace

Namespace TSpdf.forms.fields

    ''' <summary>A field of a PDF form.</summary>
    Public Class PdfFormField
        Private ReadOnly _campo As PdfDictionary

        Friend Sub New(Campo As PdfDictionary)
            _campo = Campo
        End Sub

        ''' <summary>
        ''' The field's value (/V, inherited from its parent when it has none) as text: a text
        ''' field's text, the state name of a check box or radio group ("Si" for /Si); "" when empty.
        ''' </summary>
        Public Function GetValueAsString() As String
            Return TSpdf.kernel.pdf.PdfDocument.Texto(TSpdf.kernel.pdf.PdfDocument.Heredado(_campo, "/V"))
        End Function
    End Class

End Namespace
