' Working replacement of tsWPF's Rutinas, written from its callers in VelreRex: reads a value out of
' the parameter text a menu entry hands to a screen ("IDAP=...|OPAR=...").
Namespace tsWPF

    ''' <summary>A module, so that screens importing tsWPF call Ttagi unqualified.</summary>
    Public Module Rutinas

        ''' <summary>
        ''' Value of the tag Tag in Texto, whose entries are "TAG=value" joined by Separador. The tag
        ''' name is matched ignoring case; an absent tag or an empty Texto gives "".
        ''' </summary>
        Public Function Ttagi(Texto As String, Tag As String, Optional Separador As String = "|") As String
            If String.IsNullOrEmpty(Texto) OrElse String.IsNullOrEmpty(Tag) Then Return ""
            For Each Entrada In Texto.Split(New String() {Separador}, StringSplitOptions.None)
                Dim i = Entrada.IndexOf("="c)
                If i > 0 AndAlso String.Equals(Entrada.Substring(0, i).Trim, Tag, StringComparison.OrdinalIgnoreCase) Then
                    Return Entrada.Substring(i + 1)
                End If
            Next
            Return ""
        End Function

    End Module

End Namespace
