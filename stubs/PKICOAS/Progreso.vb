' Working replacement of PKICOAS's Progreso (how long PKI operations report their progress), written from its
' callers in VelreRex (ProgresoPKICOAS overrides the three properties and reports Valor against Maximo).
Namespace PKICOAS
    Public MustInherit Class Progreso
        Public MustOverride Property Minimo As Double
        Public MustOverride Property Maximo As Double
        Public MustOverride Property Valor As Double

        ''' <summary>Starts a run of Pasos steps: Minimo and Maximo are set before the first Valor.</summary>
        Friend Shared Sub Inicia(p As Progreso, Pasos As Integer)
            If p Is Nothing Then Return
            p.Minimo = 0
            p.Maximo = Math.Max(1, Pasos)
            p.Valor = 0
        End Sub

        Friend Shared Sub Avanza(p As Progreso, Paso As Integer)
            If p IsNot Nothing Then p.Valor = Math.Min(Paso, p.Maximo)
        End Sub
    End Class
End Namespace
