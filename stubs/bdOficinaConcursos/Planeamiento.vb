' Working replacement of bdPlaneamiento (the model of the planning office's database, PLANEAMIENTO), written from
' its callers in VelreRex: the ObjectContext PLANEAMIENTOEntities with its NuevaConexion and the users of the
' planning portal (usuariospap), whose passwords are stored as the program stores its own.
Imports System.Configuration
Imports System.Data.Common
Imports System.Data.Entity.Infrastructure
Imports System.Data.SqlClient

Namespace bdPlaneamiento
    Public Class PLANEAMIENTOEntities
        Inherits bdOficinaConcursos.ContextoEF

        ' Name of the connection string in the program's App.config.
        Public Const NombreCadenaConexion As String = "PLANEAMIENTO"

        Private Shared ReadOnly _modelo As New Lazy(Of DbCompiledModel)(
            Function() bdOficinaConcursos.ModeloEF.Compila(bdOficinaConcursos.ModeloEF.Entidades(GetType(PLANEAMIENTOEntities).Assembly, "bdPlaneamiento"), {}))

        ' DbCompiledModel.CreateObjectContext calls this constructor.
        Public Sub New(Conexion As System.Data.EntityClient.EntityConnection)
            MyBase.New(Conexion)
        End Sub

        ''' <summary>A new context over PLANEAMIENTO (App.config connection string of that name).</summary>
        Public Shared Function NuevaConexion() As PLANEAMIENTOEntities
            Dim cs = ConfigurationManager.ConnectionStrings(NombreCadenaConexion)
            If cs Is Nothing Then Throw New ConfigurationErrorsException("Falta la cadena de conexión '" & NombreCadenaConexion & "' en el fichero de configuración")
            Return _modelo.Value.CreateObjectContext(Of PLANEAMIENTOEntities)(New SqlConnection(cs.ConnectionString))
        End Function

        Public ReadOnly Property usuariospap As ObjectSet(Of usuariospap)
            Get
                Return Conjunto(Of usuariospap)()
            End Get
        End Property
    End Class

    ''' <summary>A user of the planning portal (Urbanismo Abierto).</summary>
    Partial Public Class usuariospap
        <Key>
        Public Property idUsuario As Integer
        Public Property Usuario As String
        Public Property DNI As String
        Public Property Nombre As String
        Public Property Email As String
        Public Property Cargo As String
        Public Property Organismo As String
        Public Property SHA1Passwd As String

        ''' <summary>What SHA1Passwd keeps for Contraseña: the salted SHA-1 the program keeps for its own users.</summary>
        Public Function ObtieneSHA1Passwd(Contraseña As String) As String
            Return tsl5.crypt.SHA1("GarsaNor." & Contraseña)
        End Function
    End Class
End Namespace
