' Adapts the Progreso base type to a DelegadoProgreso callback supplied at construction, so
' progress set through Valor reaches the delegate's owner. Minimo and Maximo are only stored; only
' Maximo takes part in the report.
Imports PKICOAS
Imports tsWPF
Imports tsl5

''' <summary>
''' Each Valor assignment, while Maximo is nonzero, reports Valor as a percentage of Maximo through the delegate.
''' </summary>
Public Class ProgresoPKICOAS
    Inherits Progreso

    Private DelegadoPrg As ComunVisador.DelegadoProgreso

    Public Sub New(ByVal dlgProgreso As ComunVisador.DelegadoProgreso)
        DelegadoPrg = dlgProgreso
    End Sub

    Private _Minimo As Double
    Public Overrides Property Minimo As Double
        Get
            Return _Minimo
        End Get
        Set(ByVal value As Double)
            _Minimo = value
        End Set
    End Property
    Private _Maximo As Double
    Public Overrides Property Maximo As Double
        Get
            Return _Maximo
        End Get
        Set(ByVal value As Double)
            _Maximo = value
        End Set
    End Property
    Private _Valor As Double
    Public Overrides Property Valor As Double
        Get
            Return _Valor
        End Get
        Set(ByVal value As Double)
            _Valor = value
            If _Maximo <> 0 Then
                ' The Double ratio is converted to Integer for the delegate, e.g. Valor 50 of
                ' Maximo 200 gives 25; the TareaProgreso argument is always Nothing.
                DelegadoPrg.Invoke(_Valor * 100 / _Maximo, Nothing)
            End If
        End Set
    End Property
End Class
