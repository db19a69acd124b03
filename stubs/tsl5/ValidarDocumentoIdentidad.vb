' Working replacement of tsl5's ValidarDocumentoIdentidad (Spanish NIF, NIE and CIF checks),
' written from its callers in VelreRex.
Namespace tsl5

    Public Class ValidarDocumentoIdentidad

        Public Enum TiposDocumentosEnum
            Desconocido = 0
            NIF = 1
            NIE = 2
            CIF = 3
            ''' <summary>Same as CIF.</summary>
            eCif = 3
            ''' <summary>Not a Spanish document (it cannot be checked, so it is never correct).</summary>
            Pasaporte = 4
        End Enum

        Friend Const LetrasDni As String = "TRWAGMYFPDXBNJZSQVHLCKE"
        Friend Const LetrasCif As String = "ABCDEFGHJNPQRSUVW"

        Public ReadOnly Property Documento As String
        Public ReadOnly Property TipoDocumento As TiposDocumentosEnum
        Public ReadOnly Property EsCorrecto As Boolean

        ''' <summary>Classifies and checks the document as given (capitals and separators aside).</summary>
        Public Sub New(Documento As String)
            Me.Documento = Normaliza(Documento)
            Dim d = Me.Documento
            If d = "" Then
                TipoDocumento = TiposDocumentosEnum.Desconocido
            ElseIf Text.RegularExpressions.Regex.IsMatch(d, "^[0-9]{8}[A-Z]$") OrElse Text.RegularExpressions.Regex.IsMatch(d, "^[KLM][0-9]{7}[A-Z]$") Then
                TipoDocumento = TiposDocumentosEnum.NIF
            ElseIf Text.RegularExpressions.Regex.IsMatch(d, "^[XYZ][0-9]{7}[A-Z]$") Then
                TipoDocumento = TiposDocumentosEnum.NIE
            ElseIf Text.RegularExpressions.Regex.IsMatch(d, "^[" & LetrasCif & "][0-9]{7}[0-9A-J]$") Then
                TipoDocumento = TiposDocumentosEnum.CIF
            Else
                TipoDocumento = TiposDocumentosEnum.Pasaporte
            End If
            EsCorrecto = TipoDocumento <> TiposDocumentosEnum.Desconocido AndAlso TipoDocumento <> TiposDocumentosEnum.Pasaporte AndAlso
                tsl5.Utilidades.CalculoLetraCif(d) = d
        End Sub

        Public Shared Function CompruebaNif(Documento As String) As ValidarDocumentoIdentidad
            Return New ValidarDocumentoIdentidad(Documento)
        End Function

        Friend Shared Function Normaliza(Documento As String) As String
            If Documento Is Nothing Then Return ""
            Return New String(Documento.ToUpperInvariant.Where(Function(c) Not " -./".Contains(c)).ToArray)
        End Function

        ''' <summary>DNI letter of a number (up to 8 digits).</summary>
        Friend Shared Function LetraDni(Numero As String) As Char
            Return LetrasDni(CInt(Long.Parse(Numero) Mod 23))
        End Function

        ''' <summary>CIF control digit of the 7 digits after the letter.</summary>
        Friend Shared Function DigitoCif(Digitos As String) As Integer
            Dim Suma = 0
            For i = 0 To 6
                Dim n = AscW(Digitos(i)) - 48
                If i Mod 2 = 0 Then
                    n *= 2
                    Suma += n \ 10 + n Mod 10
                Else
                    Suma += n
                End If
            Next
            Return (10 - Suma Mod 10) Mod 10
        End Function

    End Class

End Namespace
