''' <summary>
''' Holds one account's debit and credit totals, for the period and cumulatively, and derives each
''' balance as debit minus credit, rounded to two decimals with midpoints away from zero.
''' </summary>
Public Class CuentaBalanceSumasYSaldos

    Property Cuenta As String
    Property Denominacion As String

    Property Debe As Double
    Property Haber As Double
    ReadOnly Property Saldo As Double
        Get
            ' Example: Debe 0 and Haber 100.125 give -100.13, since the midpoint is rounded away
            ' from zero.
            Return Math.Round(Debe - Haber, 2, MidpointRounding.AwayFromZero)
        End Get
    End Property

    Property DebeAcumulado As Double
    Property HaberAcumulado As Double
    ReadOnly Property SaldoAcumulado As Double
        Get
            Return Math.Round(DebeAcumulado - HaberAcumulado, 2, MidpointRounding.AwayFromZero)
        End Get
    End Property

End Class
