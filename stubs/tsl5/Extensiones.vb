' Working replacement of tsl5's Extensiones (string and object helpers the screens call),
' written from its callers in VelreRex.
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions

Namespace tsl5.Extensiones

    Public Module StringExtensions

        ''' <summary>The text, or "" when it is Nothing.</summary>
        <Extension>
        Public Function NothingAVacio(Texto As String) As String
            Return If(Texto, "")
        End Function

        ''' <summary>The text cut to at most Longitud characters ("" for Nothing).</summary>
        <Extension>
        Public Function Acortar(Texto As String, Longitud As Integer) As String
            If Texto Is Nothing Then Return ""
            Return If(Texto.Length > Longitud, Texto.Substring(0, Longitud), Texto)
        End Function

        ''' <summary>
        ''' Replaces each character of Origen by the one at the same place in Destino, then drops
        ''' every character that is not in Permitidos.
        ''' </summary>
        <Extension>
        Public Function ConvierteAAlfanumerico(Texto As String, Origen As String, Destino As String, Permitidos As String) As String
            If Texto Is Nothing Then Return ""
            Dim sb As New Text.StringBuilder
            For Each c In Texto
                Dim i = If(Origen, "").IndexOf(c)
                If i >= 0 AndAlso i < If(Destino, "").Length Then c = Destino(i)
                If Permitidos Is Nothing OrElse Permitidos.IndexOf(c) >= 0 Then sb.Append(c)
            Next
            Return sb.ToString
        End Function

        ''' <summary>The text with its first letter in capitals and the rest in small letters.</summary>
        <Extension>
        Public Function PrimeraLetraMayusculas(Texto As String) As String
            If String.IsNullOrEmpty(Texto) Then Return If(Texto, "")
            Return Char.ToUpper(Texto(0)) & Texto.Substring(1).ToLower
        End Function

        ''' <summary>True for one well-formed e-mail address.</summary>
        <Extension>
        Public Function EsEmailValido(Texto As String) As Boolean
            If String.IsNullOrWhiteSpace(Texto) Then Return False
            Return Regex.IsMatch(Texto.Trim, "^[A-Za-z0-9!#$%&'*+/=?^_`{|}~-]+(\.[A-Za-z0-9!#$%&'*+/=?^_`{|}~-]+)*@([A-Za-z0-9]([A-Za-z0-9-]*[A-Za-z0-9])?\.)+[A-Za-z]{2,}$")
        End Function

        ''' <summary>True when the text holds one or more addresses separated by ";" or ",", all valid.</summary>
        <Extension>
        Public Function EsListaEmailsValida(Texto As String) As Boolean
            If String.IsNullOrWhiteSpace(Texto) Then Return False
            Dim l = Texto.Split({";"c, ","c}).Select(Function(x) x.Trim).Where(Function(x) x <> "").ToList
            Return l.Count > 0 AndAlso l.All(Function(x) x.EsEmailValido)
        End Function

        ''' <summary>
        ''' True for a Spanish phone number: nine digits starting with 6, 7, 8 or 9, optionally after
        ''' +34 or 0034; spaces, dots, dashes and brackets are ignored.
        ''' </summary>
        <Extension>
        Public Function EsNumeroTelefonoEspañolValido(Texto As String) As Boolean
            If String.IsNullOrWhiteSpace(Texto) Then Return False
            Dim t = Regex.Replace(Texto, "[\s.\-()]", "")
            Return Regex.IsMatch(t, "^(\+34|0034)?[6789][0-9]{8}$")
        End Function

        ''' <summary>
        ''' The date in the text (dd/MM/yyyy, dd-MM-yyyy, dd.MM.yyyy, yyyyMMdd, yyyy-MM-dd, with or
        ''' without time). Unreadable text gives Nothing, or an error with ErrorSiIncorrecta.
        ''' </summary>
        <Extension>
        Public Function FechaStringADate(Texto As String, Optional ErrorSiIncorrecta As Boolean = False) As Date?
            Dim Formatos = {"d/M/yyyy", "d-M-yyyy", "d.M.yyyy", "d/M/yy", "yyyyMMdd", "yyyy-M-d", "d/M/yyyy H:mm", "d/M/yyyy H:mm:ss", "yyyy-M-d H:mm:ss", "yyyy-M-dTH:mm:ss"}
            Dim f As Date
            If Texto IsNot Nothing AndAlso Date.TryParseExact(Texto.Trim, Formatos, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, f) Then Return f
            If ErrorSiIncorrecta Then Throw New FormatException("Fecha incorrecta: " & Texto)
            Return Nothing
        End Function

    End Module

    Public Module ObjetExtensions

        ''' <summary>The object as text, or "" when it is Nothing or DBNull.</summary>
        Public Function ObjetoNothingAVacio(Objeto As Object) As String
            If Objeto Is Nothing OrElse TypeOf Objeto Is DBNull Then Return ""
            Return Objeto.ToString
        End Function

    End Module

End Namespace
