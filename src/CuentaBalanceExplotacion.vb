''' <summary>
''' Holds one account line of a balance or income report: group, account, name and amount.
''' </summary>
Public Class CuentaBalanceExplotacion

    Public Property Grupo As String

    Public Property Cuenta As String

    Public Property Denominacion As String

    Public Property Importe As Double

End Class
