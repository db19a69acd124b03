' Working replacement of the session part of bdCOASVD's Utilidades, written from its callers in VelreRex:
' the session (dsc) the start window sets, the contexts over a tsl5 database description and the
' serialisation of the change history.
Imports System.Data.SqlClient

Namespace bdCOASVD
    Partial Public Class Utilidades

        Private Shared _dsc As tsl5.Datos.DatosSesionCliente

        ' The session of the program; setting it makes its user the session user.
        Public Shared Property dsc As tsl5.Datos.DatosSesionCliente
            Get
                Return _dsc
            End Get
            Set(value As tsl5.Datos.DatosSesionCliente)
                _dsc = value
                idUsuario = If(value Is Nothing, 0, value.idUsuario)
            End Set
        End Property

        ' A context over one of the session's databases (tsl5.Datos.DatosConexionCliente.BasesDatos).
        Public Shared Function NuevaConexion(BaseDatos As tsl5.Datos.DatosBaseDatos, Optional RegistrarCambios As Boolean = False) As COASVDEntities
            Return NuevaConexion(BaseDatos.CadenaConexion(), RegistrarCambios)
        End Function

        ' tsl5's helpers, as the screens call them through this class.
        Public Shared Function deserializar(Xml As String, Tipo As Type) As Object
            Return tsl5.Utilidades.deserializar(Xml, Tipo)
        End Function
        Public Shared Function CalculoLetraCif(Documento As String) As String
            Return tsl5.Utilidades.CalculoLetraCif(Documento)
        End Function
        Public Shared Function FechaEnCastellano(Fecha As Date?, Optional Formato As tsl5.FormatoFechasEnum = tsl5.FormatoFechasEnum.FechaLarga) As String
            Return tsl5.Utilidades.FechaEnCastellano(Fecha, Formato)
        End Function

        ' The FTP server of the documents and the one of the register (REGES); their data are the
        ' enumerations FTP.* / FTPREGES.* (SERVIDOR, PUERTO, USUARIO, CLAVE, SSL) in ValorAlfabetico1.
        Public Shared Function ConfiguraFTP(bd As COASVDEntities) As tsFluentFTP.ServidorFTP
            Return LeeServidorFTP(bd, "FTP")
        End Function
        Public Shared Function ConfiguraFTPREGES(bd As COASVDEntities) As tsFluentFTP.ServidorFTP
            Return LeeServidorFTP(bd, "FTPREGES")
        End Function

        Private Shared Function LeeServidorFTP(bd As COASVDEntities, Prefijo As String) As tsFluentFTP.ServidorFTP
            Dim raiz = Prefijo & "."
            Dim valores = bd.Enumeraciones.Where(Function(x) x.Codigo.StartsWith(raiz)).Select(Function(x) New With {x.Codigo, x.ValorAlfabetico1}).ToList().
                ToDictionary(Function(x) x.Codigo.Substring(raiz.Length).ToUpperInvariant(), Function(x) x.ValorAlfabetico1)
            Return ServidorFTPDesdeValores(Prefijo, valores)
        End Function

        ' The server described by the values SERVIDOR, PUERTO, USUARIO, CLAVE and SSL; SERVIDOR is required.
        Public Shared Function ServidorFTPDesdeValores(Prefijo As String, Valores As IDictionary(Of String, String)) As tsFluentFTP.ServidorFTP
            Dim v = Function(k As String) If(Valores.ContainsKey(k), Valores(k), Nothing)
            If String.IsNullOrWhiteSpace(v("SERVIDOR")) Then Throw New Exception("No está configurado el servidor FTP (" & Prefijo & ".SERVIDOR)")
            Dim s As New tsFluentFTP.ServidorFTP With {.Servidor = v("SERVIDOR").Trim(), .Usuario = v("USUARIO"), .Contraseña = v("CLAVE"),
                                                      .SSL = {"S", "SI", "1", "TRUE"}.Contains(If(v("SSL"), "").Trim().ToUpperInvariant())}
            Dim puerto As Integer
            If Integer.TryParse(v("PUERTO"), puerto) Then s.Puerto = puerto
            Return s
        End Function

        ' The XML kept in Logs.LogXML (read back with tsl5.Utilidades.deserializar).
        Public Shared Function Serializa(Objeto As Object) As String
            Return tsl5.Utilidades.Serializar(Objeto)
        End Function

    End Class
End Namespace
