''' <summary>
''' Callback signature for reporting an overall progress value together with a TareaProgreso.
''' </summary>
Public Class ComunVisador
    Delegate Sub DelegadoProgreso(ByVal ProgresoTotal As Integer, ByVal tp As tsWPF.TareaProgreso)
End Class
