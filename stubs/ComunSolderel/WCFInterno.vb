' Working replacement of ComunSolderel's WCFInterno, written from its callers in VelreRex: the client of the internal
' WCF service (endpoint "WCFInterno" of App.config) and the authenticators that its operations take.
' An authenticator is: version (1), kind of service, the UTC time of the time source (8 bytes), a random nonce (16)
' and the HMAC-SHA256 of those 26 bytes under the key of the appSetting "ComunSolderel.ClaveAutenticador".
Imports System.Configuration
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports ComunSolderel.ServicioWCFInterno
Imports PKICOAS

Namespace ComunSolderel
    Public NotInheritable Class WCFInterno
        ''' <summary>Name of the client endpoint of the internal service in App.config.</summary>
        Public Const NombreEndpoint As String = "WCFInterno"
        ''' <summary>appSettings key of the secret shared with the service.</summary>
        Public Const ClaveConfiguracion As String = "ComunSolderel.ClaveAutenticador"

        ''' <summary>Kind of service for the association's applications' calls.</summary>
        Public Enum TipoACSolderelEnum
            MTVSVC = 1
        End Enum

        ''' <summary>A new client of the internal service, on the endpoint of App.config.</summary>
        Public Shared Function ObtieneBrineTor() As BrineTorClient
            Return New BrineTorClient(NombreEndpoint)
        End Function

        ''' <summary>An authenticator for the kind of service Tipo, dated with the service's own clock.</summary>
        Public Shared Function ObtieneAutenticador(Cliente As BrineTorClient, Tipo As Integer) As Byte()
            Dim clave = ClaveCompartida()
            Return Autenticador(Tipo, Cliente.ObtieneHora().ToUniversalTime, clave)
        End Function

        ''' <summary>An authenticator for the kind of service Tipo, dated by the (S)NTP time server ServidorTiempo.</summary>
        Public Shared Function CreaAutenticador(Tipo As Integer, ServidorTiempo As String) As Byte()
            Dim clave = ClaveCompartida()
            Return Autenticador(Tipo, HoraSNTP(ServidorTiempo), clave)
        End Function

        ''' <summary>The authenticator of Tipo at HoraUtc sealed with Clave (the SHA-256 of the shared secret).</summary>
        Public Shared Function Autenticador(Tipo As Integer, HoraUtc As Date, Clave As Byte()) As Byte()
            If Tipo < 0 OrElse Tipo > 255 Then Throw New ArgumentOutOfRangeException(NameOf(Tipo))
            Dim a(57) As Byte
            a(0) = 1
            a(1) = CByte(Tipo)
            BitConverter.GetBytes(DateTime.SpecifyKind(HoraUtc, DateTimeKind.Utc).Ticks).CopyTo(a, 2)
            Dim nonce(15) As Byte
            Using rng = RandomNumberGenerator.Create()
                rng.GetBytes(nonce)
            End Using
            nonce.CopyTo(a, 10)
            Using h As New HMACSHA256(Clave)
                h.ComputeHash(a, 0, 26).CopyTo(a, 26)
            End Using
            Return a
        End Function

        Private Shared Function ClaveCompartida() As Byte()
            Dim c = ConfigurationManager.AppSettings(ClaveConfiguracion)
            If String.IsNullOrEmpty(c) Then Throw New TSException("Falta el ajuste '" & ClaveConfiguracion & "' en el fichero de configuración", "WCF.SIN_CLAVE")
            Using sha = SHA256.Create()
                Return sha.ComputeHash(Encoding.UTF8.GetBytes(c))
            End Using
        End Function

        ''' <summary>The UTC time of an (S)NTP server (port 123).</summary>
        Private Shared Function HoraSNTP(Servidor As String) As Date
            If String.IsNullOrWhiteSpace(Servidor) Then Throw New TSException("No se ha indicado el servidor de tiempo", "WCF.SIN_SERVIDOR_TIEMPO")
            Dim peticion(47) As Byte
            peticion(0) = &H1B ' LI 0, version 3, client mode
            Try
                Using udp As New UdpClient()
                    udp.Client.ReceiveTimeout = 3000
                    udp.Connect(Servidor, 123)
                    udp.Send(peticion, peticion.Length)
                    Dim remoto As IPEndPoint = Nothing
                    Dim r = udp.Receive(remoto)
                    If r.Length < 48 Then Throw New TSException("Respuesta de hora incorrecta de " & Servidor, "WCF.HORA_INCORRECTA")
                    Dim segundos As ULong = 0, fraccion As ULong = 0
                    For i = 40 To 43
                        segundos = (segundos << 8) Or r(i)
                        fraccion = (fraccion << 8) Or r(i + 4)
                    Next
                    Return New Date(1900, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddSeconds(segundos + fraccion / 4294967296.0)
                End Using
            Catch ex As SocketException
                Throw New TSException("No se puede obtener la hora de " & Servidor & ": " & ex.Message, ex, "WCF.SIN_HORA")
            End Try
        End Function
    End Class
End Namespace
