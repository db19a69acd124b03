''' <summary>
''' Declared by ucClavesCaja.xaml as the resource ColorSemaforoConcepto_converter; no binding of the
''' screen uses it, so it holds nothing more.
''' </summary>
Public Class ColorSemaforoConcepto
End Class
