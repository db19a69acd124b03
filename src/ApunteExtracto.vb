''' <summary>
''' Holds one statement row in auto-implemented properties with no logic, so Saldo, Orden and Tipo
''' keep whatever values callers assign.
''' </summary>
Public Class ApunteExtracto
    Public Enum ApunteExtractoTipoEnum
        SALDO_ANTERIOR
        APUNTE
    End Enum
    Public Property Orden As Integer
    Public Property Tipo As ApunteExtractoTipoEnum
    Public Property Cuenta As String
    Public Property idAsiento As Integer
    Public Property NumeroAsiento As String
    Public Property Concepto As String
    ''' <summary>
    ''' Nullable, so a row can lack a date; check HasValue before reading Value.
    ''' </summary>
    Public Property Fecha As Nullable(Of Date)
    Public Property Debe As Double
    Public Property Haber As Double
    Public Property Saldo As Double
End Class
