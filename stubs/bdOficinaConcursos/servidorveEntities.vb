' Working replacement of BBDDServidor (the model of the PKI server's database, servidorve), written from its callers
' in VelreRex: the ObjectContext servidorveEntities with the issued certificates, their revocations and the CRLs
' published from them, the connection data tCAD and Utilidades.ObtieneCBD / NuevaConexion.
Imports System.Configuration
Imports System.Data.Common
Imports System.Data.Entity.Infrastructure
Imports System.Data.SqlClient

Namespace BBDDServidor
    ''' <summary>Where the servidorve database is and how to log in.</summary>
    Public Class tCAD
        Inherits tsl5.Datos.DatosBaseDatos
    End Class

    Public Class servidorveEntities
        Inherits bdOficinaConcursos.ContextoEF

        ' Name of the connection string in the program's App.config (database and credentials; the server is chosen by the caller).
        Public Const NombreCadenaConexion As String = "servidorve"

        Private Shared ReadOnly _modelo As New Lazy(Of DbCompiledModel)(
            Function() bdOficinaConcursos.ModeloEF.Compila(bdOficinaConcursos.ModeloEF.Entidades(GetType(servidorveEntities).Assembly, "BBDDServidor"), {}))

        ' DbCompiledModel.CreateObjectContext calls this constructor.
        Public Sub New(Conexion As System.Data.EntityClient.EntityConnection)
            MyBase.New(Conexion)
        End Sub

        Public Shared Function Crea(Conexion As DbConnection) As servidorveEntities
            Return _modelo.Value.CreateObjectContext(Of servidorveEntities)(Conexion)
        End Function

        Public ReadOnly Property certificados As ObjectSet(Of certificados)
            Get
                Return Conjunto(Of certificados)()
            End Get
        End Property
        Public ReadOnly Property revocaciones As ObjectSet(Of revocaciones)
            Get
                Return Conjunto(Of revocaciones)()
            End Get
        End Property
        Public ReadOnly Property crls As ObjectSet(Of crls)
            Get
                Return Conjunto(Of crls)()
            End Get
        End Property
    End Class

    ''' <summary>A certificate issued by the PKI; Contenedor_Claves is its key container (with the private key).</summary>
    Partial Public Class certificados
        <Key>
        Public Property idCertificado As Integer
        Public Property Codigo As String
        Public Property Tipo As String
        Public Property Titulo As String
        Public Property DNI As String
        Public Property Numero_Personal As String
        Public Property CERT_ID As String
        Public Property Tipo_Contenido As Integer
        Public Property Fecha_Creacion As Date?
        Public Property Fecha_Validez As Date
        Public Property Fecha_Caducidad As Date
        Public Property Contenedor_Claves As Byte()
    End Class

    ''' <summary>A revocation of a certificate; Fecha_Publicacion_CRL is set when a CRL lists it.</summary>
    Partial Public Class revocaciones
        <Key>
        Public Property idRevocacion As Integer
        Public Property CERT_ID As String
        Public Property Causa As String
        Public Property Fecha_Revocacion As Date
        Public Property Fecha_Publicacion_CRL As Date?
    End Class

    ''' <summary>A CRL published by one of the PKI's CAs (Codigo is the CA's code); Contenedor_CRL is its CRL container.</summary>
    Partial Public Class crls
        <Key>
        Public Property idCRL As Integer
        Public Property Codigo As String
        Public Property CERT_ID As String
        Public Property Numero_CRL As Long
        Public Property Titulo As String
        Public Property Tipo_Contenido As Integer
        Public Property Fecha_Creacion As Date
        Public Property Fecha_Proxima_Actualizacion As Date
        Public Property Contenedor_CRL As Byte()
    End Class
End Namespace

Namespace BBDDServidor.Utilidades
    Public Module UtilidadesServidor
        ''' <summary>
        ''' The servidorve database on Servidor: database name, user and password from the App.config connection string
        ''' "servidorve" (SeguridadIntegrada: Windows login instead).
        ''' </summary>
        Public Function ObtieneCBD(SeguridadIntegrada As Boolean, Servidor As String) As tCAD
            Dim cs = ConfigurationManager.ConnectionStrings(servidorveEntities.NombreCadenaConexion)
            If cs Is Nothing Then Throw New ConfigurationErrorsException("Falta la cadena de conexión '" & servidorveEntities.NombreCadenaConexion & "' en el fichero de configuración")
            Dim b As New SqlConnectionStringBuilder(cs.ConnectionString)
            Return New tCAD With {.Nombre = servidorveEntities.NombreCadenaConexion, .Servidor = If(String.IsNullOrEmpty(Servidor), b.DataSource, Servidor),
                .BaseDatos = b.InitialCatalog, .SeguridadIntegrada = SeguridadIntegrada OrElse b.IntegratedSecurity,
                .Usuario = b.UserID, .Contraseña = b.Password, .TiempoEspera = b.ConnectTimeout}
        End Function

        ''' <summary>A new context over the database of cbd, on Servidor when one is given.</summary>
        Public Function NuevaConexion(cbd As tCAD, Optional Servidor As String = Nothing) As servidorveEntities
            If Not String.IsNullOrEmpty(Servidor) Then cbd.Servidor = Servidor
            Return servidorveEntities.Crea(New SqlConnection(cbd.CadenaConexion()))
        End Function
    End Module
End Namespace
