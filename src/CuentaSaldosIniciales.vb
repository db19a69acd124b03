''' <summary>
''' Data row holding an account code, group and description with debit, credit and balance amounts.
''' </summary>
Public Class CuentaSaldosIniciales
    Public Property Cuenta As String
    Public Property Grupo1 As String
    Public Property Denominacion As String
    Public Property Debe As Double
    Public Property Haber As Double
    Public Property Saldo As Double
End Class
