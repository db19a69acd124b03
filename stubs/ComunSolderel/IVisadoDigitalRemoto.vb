' Working replacement of IVisadoDigitalRemoto, written from its callers in VelreRex: the .NET Remoting contract of
' the remote digital visado server (Comun.ObtieneVdRemoto makes the proxy with Activator.GetObject). The server is
' not part of this repository.
Namespace IVisadoDigitalRemoto
    Public Interface IVisadoDigitalRemoto
        ''' <summary>What the server knows of the certificates of NIF (a message for the user); Preferente comes back set.</summary>
        Function CompruebaCertificados(Autenticador As Byte(), NIF As String, ByRef Preferente As Boolean) As String

        ''' <summary>Makes the certificate contract (PDF) of a member; it comes back in Contrato.</summary>
        Sub GenContrato(Autenticador As Byte(), NumeroColegiado As String, NIF As String, Nombre As String, Apellidos As String, Email As String,
                        Usuario As String, Ip As String, ByRef Contrato As Byte(), Preferente As Boolean)
    End Interface
End Namespace
