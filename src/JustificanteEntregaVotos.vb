''' <summary>
''' Data of the receipt for votes handed in by one person, printed with the JUSENTVOT template by
''' ucEleccion and dxwRecepcionVotoPorCorreoMultiple.
''' </summary>
Public Class JustificanteEntregaVotos
    Public Property PersonaQueEntrega As String
    Public Property EnCalidadDe As String
    Public Property Colegiados As List(Of bdCOASVD.Colegiados)
    Public Property Fecha As Date
    Public Property FechaElecciones As String
    Public Property NumeroVotos As Integer
End Class
