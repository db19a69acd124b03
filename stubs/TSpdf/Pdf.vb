' Working replacement of the maker's TSpdf (kernel.pdf: opening a PDF to read it), written from its
' callers in VelreRex over PDFsharp.
Imports System.IO
Imports PdfSharp.Pdf

Namespace TSpdf.kernel.pdf

    ''' <summary>Reads a PDF file: its bytes (signatures are checked over them) and its objects.</summary>
    Public Class PdfReader
        Friend Bytes As Byte()
        Friend Documento As PdfSharp.Pdf.PdfDocument

        Public Sub New(Fichero As String)
            Bytes = File.ReadAllBytes(Fichero)
            Documento = PdfSharp.Pdf.IO.PdfReader.Open(New MemoryStream(Bytes, False), PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
        End Sub

        ''' <summary>Releases the document read.</summary>
        Public Sub Close()
            If Documento IsNot Nothing Then Documento.Dispose()
            Documento = Nothing
            Bytes = Nothing
        End Sub
    End Class

    ''' <summary>The PDF read by a PdfReader.</summary>
    Public Class PdfDocument
        Friend ReadOnly Lector As PdfReader

        Public Sub New(Lector As PdfReader)
            Me.Lector = Lector
        End Sub

        ''' <summary>
        ''' The fields of the document's form by fully qualified name (names of the ancestors and
        ''' the field joined by "."), in the order of the form's /Fields tree; Nothing without form.
        ''' </summary>
        Friend Function Campos() As Dictionary(Of String, PdfDictionary)
            Dim acro = Lector.Documento.Internals.Catalog.Elements.GetDictionary("/AcroForm")
            If acro Is Nothing Then Return Nothing
            Dim res As New Dictionary(Of String, PdfDictionary)
            AñadeCampos(acro.Elements.GetArray("/Fields"), "", res)
            Return res
        End Function

        Private Shared Sub AñadeCampos(Lista As PdfArray, Padre As String, Res As Dictionary(Of String, PdfDictionary))
            If Lista Is Nothing Then Return
            For i = 0 To Lista.Elements.Count - 1
                Dim campo = Lista.Elements.GetDictionary(i)
                If campo Is Nothing OrElse Not campo.Elements.ContainsKey("/T") Then Continue For
                Dim nombre = Texto(campo.Elements("/T"))
                If Padre <> "" Then nombre = Padre & "." & nombre
                If Not Res.ContainsKey(nombre) Then Res.Add(nombre, campo)
                AñadeCampos(campo.Elements.GetArray("/Kids"), nombre, Res)
            Next
        End Sub

        ''' <summary>The entry of the field or, when it lacks it, of its nearest ancestor (/FT, /V are inherited).</summary>
        Friend Shared Function Heredado(Campo As PdfDictionary, Clave As String) As PdfItem
            Do While Campo IsNot Nothing
                If Campo.Elements.ContainsKey(Clave) Then
                    Dim item = Campo.Elements(Clave)
                    If TypeOf item Is PdfSharp.Pdf.Advanced.PdfReference Then Return CType(item, PdfSharp.Pdf.Advanced.PdfReference).Value
                    Return item
                End If
                Campo = Campo.Elements.GetDictionary("/Parent")
            Loop
            Return Nothing
        End Function

        ''' <summary>A value as text: a string's text, a name without its slash, a number's digits; "" for none.</summary>
        Friend Shared Function Texto(Valor As PdfItem) As String
            If TypeOf Valor Is PdfSharp.Pdf.Advanced.PdfReference Then Valor = CType(Valor, PdfSharp.Pdf.Advanced.PdfReference).Value
            If TypeOf Valor Is PdfString Then Return CType(Valor, PdfString).Value
            If TypeOf Valor Is PdfStringObject Then Return CType(Valor, PdfStringObject).Value
            If TypeOf Valor Is PdfName Then Return CType(Valor, PdfName).Value.Substring(1)
            If TypeOf Valor Is PdfInteger OrElse TypeOf Valor Is PdfReal OrElse TypeOf Valor Is PdfLongInteger Then Return Valor.ToString
            Return ""
        End Function
    End Class

End Namespace
