' Working replacement of bdOficinaConcursos (the model of the competitions office database, OFICINACONCURSOS),
' written from its callers in VelreRex: the ObjectContext OFICINACONCURSOSEntities, its entities and
' Utilidades.NuevaConexion. Publications and files are bdCOASVD's classes (the screens import both namespaces and
' name them unqualified), mapped here to this database's tables of the same name.
Imports System.Configuration
Imports System.Data.Common
Imports System.Data.Entity.Infrastructure
Imports System.Data.SqlClient

Namespace bdOficinaConcursos
    Public Class OFICINACONCURSOSEntities
        Inherits ContextoEF

        ' Name of the connection string in the program's App.config.
        Public Const NombreCadenaConexion As String = "OFICINACONCURSOS"

        Private Shared ReadOnly _modelo As New Lazy(Of DbCompiledModel)(
            Function()
                Dim compartidos = {GetType(bdCOASVD.publicaciones), GetType(bdCOASVD.Ficheros)}
                Dim propios = Entidades(GetType(OFICINACONCURSOSEntities).Assembly, "bdOficinaConcursos")
                Dim otros = Entidades(GetType(bdCOASVD.COASVDEntities).Assembly, "bdCOASVD").Except(compartidos)
                Return Compila(propios.Concat(compartidos), otros)
            End Function)

        ' DbCompiledModel.CreateObjectContext calls this constructor.
        Public Sub New(Conexion As System.Data.EntityClient.EntityConnection)
            MyBase.New(Conexion)
        End Sub

        Public Shared Function Crea(Conexion As DbConnection) As OFICINACONCURSOSEntities
            Return _modelo.Value.CreateObjectContext(Of OFICINACONCURSOSEntities)(Conexion)
        End Function

        Public ReadOnly Property ambitos As ObjectSet(Of ambitos)
            Get
                Return Conjunto(Of ambitos)()
            End Get
        End Property
        Public ReadOnly Property descriptores As ObjectSet(Of descriptores)
            Get
                Return Conjunto(Of descriptores)()
            End Get
        End Property
        Public ReadOnly Property etiquetas As ObjectSet(Of etiquetas)
            Get
                Return Conjunto(Of etiquetas)()
            End Get
        End Property
        Public ReadOnly Property ficheros As ObjectSet(Of bdCOASVD.Ficheros)
            Get
                Return Conjunto(Of bdCOASVD.Ficheros)()
            End Get
        End Property
        Public ReadOnly Property modificaciones As ObjectSet(Of modificaciones)
            Get
                Return Conjunto(Of modificaciones)()
            End Get
        End Property
        Public ReadOnly Property publicaciones As ObjectSet(Of bdCOASVD.publicaciones)
            Get
                Return Conjunto(Of bdCOASVD.publicaciones)()
            End Get
        End Property
        Public ReadOnly Property tiposavisos As ObjectSet(Of tiposavisos)
            Get
                Return Conjunto(Of tiposavisos)()
            End Get
        End Property
        Public ReadOnly Property tiposmodificaciones As ObjectSet(Of tiposmodificaciones)
            Get
                Return Conjunto(Of tiposmodificaciones)()
            End Get
        End Property
        Public ReadOnly Property tiposrecursos As ObjectSet(Of tiposrecursos)
            Get
                Return Conjunto(Of tiposrecursos)()
            End Get
        End Property
    End Class

    Partial Public Class ambitos
        <Key>
        Public Property idAmbito As Integer
        Public Property Descripcion As String
        Public Property idAmbitoPadre As Integer?
    End Class

    Partial Public Class descriptores
        <Key>
        Public Property idDescriptor As Integer
        Public Property Descripcion As String
    End Class

    Partial Public Class etiquetas
        <Key>
        Public Property idEtiqueta As Integer
        Public Property Descripcion As String
        Public Property Descriptor As String
    End Class

    Partial Public Class tiposavisos
        <Key>
        Public Property idAviso As Integer
        Public Property Aviso As String
        Public Property Descripcion As String
    End Class

    Partial Public Class tiposmodificaciones
        <Key>
        Public Property idTipo As Integer
        Public Property Descripcion As String
    End Class

    Partial Public Class tiposrecursos
        <Key>
        Public Property idTipoRecurso As Integer
        Public Property Descripcion As String
    End Class

    ''' <summary>A change (modification) published about a competition's publication.</summary>
    Partial Public Class modificaciones
        Public Enum EstadoEnum
            Pendiente = 0
            Publicada = 1
            Anulada = 2
        End Enum

        <Key>
        Public Property idModificacion As Integer
        Public Property idPublicacion As Integer?
        <ForeignKey("idPublicacion")>
        Public Overridable Property publicaciones As bdCOASVD.publicaciones
        Public Property Estado As Integer
        Public Property TipoPublicacion As Integer?
        Public Property FechaAparicionNoticia As Date?
        Public Property VisibleEnWeb As Boolean
        Public Property Organismo As String
        Public Property Fuente As String
        Public Property NumeroCircular As String
        Public Property idUsuario As Integer?
        Public Property idTipoModificacion As Integer
        <ForeignKey("idTipoModificacion")>
        Public Overridable Property tiposmodificaciones As tiposmodificaciones
        Public Property idTipoRecurso As Integer
        <ForeignKey("idTipoRecurso")>
        Public Overridable Property tiposrecursos As tiposrecursos
        Public Property idAviso As Integer?
        <ForeignKey("idAviso")>
        Public Overridable Property tiposavisos As tiposavisos
        Public Property idAmbito As Integer?
        <ForeignKey("idAmbito")>
        Public Overridable Property ambitos As ambitos
        Public Property idDescriptor As Integer?
        <ForeignKey("idDescriptor")>
        Public Overridable Property descriptores As descriptores
        ''' <summary>The HTML of the change.</summary>
        Public Property idFicheroHTML As Integer?
        <ForeignKey("idFicheroHTML")>
        Public Overridable Property ficheros As bdCOASVD.Ficheros
    End Class
End Namespace

Namespace bdOficinaConcursos.Utilidades
    Public Module UtilidadesOficinaConcursos
        ''' <summary>
        ''' A new context over OFICINACONCURSOS (App.config connection string of that name, or CadenaConexion).
        ''' SinCargaDiferida turns lazy loading off; SinProxies makes plain entities instead of change-tracking proxies.
        ''' </summary>
        Public Function NuevaConexion(Optional SinCargaDiferida As Boolean = False, Optional SinProxies As Boolean = False, Optional CadenaConexion As String = Nothing) As OFICINACONCURSOSEntities
            If String.IsNullOrEmpty(CadenaConexion) Then
                Dim cs = ConfigurationManager.ConnectionStrings(OFICINACONCURSOSEntities.NombreCadenaConexion)
                If cs Is Nothing Then Throw New ConfigurationErrorsException("Falta la cadena de conexión '" & OFICINACONCURSOSEntities.NombreCadenaConexion & "' en el fichero de configuración")
                CadenaConexion = cs.ConnectionString
            End If
            Dim bd = OFICINACONCURSOSEntities.Crea(New SqlConnection(CadenaConexion))
            bd.ContextOptions.LazyLoadingEnabled = Not SinCargaDiferida
            bd.ContextOptions.ProxyCreationEnabled = Not SinProxies
            Return bd
        End Function
    End Module
End Namespace
