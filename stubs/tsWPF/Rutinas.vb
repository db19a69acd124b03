' Working replacement of tsWPF's Rutinas, written from its callers in VelreRex: reads a value out of
' the parameter text a menu entry hands to a screen ("IDAP=...|OPAR=...").
Namespace tsWPF

    ''' <summary>A module, so that screens importing tsWPF call Ttagi unqualified.</summary>
    Public Module Rutinas

        ''' <summary>
        ''' Value of the tag Tag in Texto, whose entries are "TAG=value" joined by Separador (read
        ''' as tsl5 reads the menu's tags).
        ''' </summary>
        Public Function Ttagi(Texto As String, Tag As String, Optional Separador As String = "|") As String
            Return tsl5.Utilidades.Ttagi(Texto, Tag, Separador)
        End Function

    End Module

End Namespace
