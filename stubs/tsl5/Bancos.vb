' Working replacement of tsl5's Bancos.Genericas (Spanish bank-account control digits and IBAN),
' written from its callers in VelreRex.
Namespace tsl5.Bancos

    Public NotInheritable Class Genericas
        Private Sub New()
        End Sub

        Private Shared ReadOnly Pesos As Integer() = {1, 2, 4, 8, 5, 10, 9, 7, 3, 6}

        ''' <summary>The two control digits of a Spanish account (bank, branch, 10-digit account).</summary>
        Public Shared Function CalcularDigitoControlBancario(Entidad As Integer, Oficina As Integer, Cuenta As Long) As String
            Return Digito("00" & Entidad.ToString("0000") & Oficina.ToString("0000")).ToString & Digito(Cuenta.ToString("0000000000")).ToString
        End Function

        Private Shared Function Digito(Diez As String) As Integer
            Dim s = 0
            For i = 0 To 9
                s += (AscW(Diez(i)) - 48) * Pesos(i)
            Next
            Dim d = 11 - s Mod 11
            If d = 11 Then Return 0
            If d = 10 Then Return 1
            Return d
        End Function

        ''' <summary>The IBAN (no spaces) of a Spanish account: country, check digits and the 20 digits.</summary>
        Public Shared Function CalcularIBAN(Pais As String, Entidad As String, Oficina As String, DigitoControl As String, Cuenta As String) As String
            Dim Bban = Entidad & Oficina & DigitoControl & Cuenta
            Dim Control = 98 - Modulo97(Bban & Pais.ToUpperInvariant & "00")
            Return Pais.ToUpperInvariant & Control.ToString("00") & Bban
        End Function

        ''' <summary>
        ''' True for a well-formed IBAN (spaces allowed) whose check digits are right; a Spanish one
        ''' must have 24 characters.
        ''' </summary>
        Public Shared Function IBANCorrecto(Iban As String) As Boolean
            If Iban Is Nothing Then Return False
            Dim s = Iban.Replace(" ", "").ToUpperInvariant
            If Not Text.RegularExpressions.Regex.IsMatch(s, "^[A-Z]{2}[0-9]{2}[A-Z0-9]{11,30}$") Then Return False
            If s.StartsWith("ES") AndAlso s.Length <> 24 Then Return False
            Return Modulo97(s.Substring(4) & s.Substring(0, 4)) = 1
        End Function

        ''' <summary>Remainder by 97 of the number the text stands for (letters are 10 to 35).</summary>
        Private Shared Function Modulo97(Texto As String) As Integer
            Dim r = 0
            For Each c In Texto
                Dim v = If(Char.IsDigit(c), AscW(c) - 48, AscW(c) - 55)
                r = If(v > 9, (r * 100 + v) Mod 97, (r * 10 + v) Mod 97)
            Next
            Return r
        End Function
    End Class

End Namespace
