' Working replacement of bdCOASVD's COASVDEntities (an EF ObjectContext), written from its callers in VelreRex.
' The model is built once with EF 5's DbModelBuilder for SQL Server from the entity classes of this assembly
' (each class mapped to the table or view of its own name), compiled, and every context is made from it.
Imports System.Data.Common
Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure
Imports System.Data.Entity.ModelConfiguration.Conventions
Imports System.Data.EntityClient
Imports System.Reflection

Namespace bdCOASVD
    Partial Public Class COASVDEntities
        Inherits ObjectContext

        Private Shared _modelo As DbCompiledModel
        Private Shared ReadOnly _bloqueoModelo As New Object
        Private ReadOnly _conjuntos As New Dictionary(Of Type, Object)

        ' DbCompiledModel.CreateObjectContext calls this constructor.
        Public Sub New(conexion As EntityConnection)
            MyBase.New(conexion)
            ContextOptions.LazyLoadingEnabled = True
        End Sub

        ' The entity classes: every class of this assembly with a <Key> property.
        Public Shared Function TiposEntidad() As List(Of Type)
            Return GetType(COASVDEntities).Assembly.GetTypes().Where(Function(t) t.IsClass AndAlso
                t.GetProperties().Any(Function(p) p.IsDefined(GetType(KeyAttribute), False))).ToList()
        End Function

        ' The model, built and compiled once for SQL Server (tables named as the classes, as they are).
        Public Shared ReadOnly Property Modelo As DbCompiledModel
            Get
                SyncLock _bloqueoModelo
                    If _modelo Is Nothing Then
                        Dim mb As New DbModelBuilder()
                        mb.Conventions.Remove(Of PluralizingTableNameConvention)()
                        mb.Conventions.Remove(Of PluralizingEntitySetNameConvention)()
                        mb.Conventions.Remove(Of OneToManyCascadeDeleteConvention)()
                        mb.Conventions.Remove(Of ManyToManyCascadeDeleteConvention)()
                        Dim entidad = GetType(DbModelBuilder).GetMethod("Entity")
                        For Each t In TiposEntidad()
                            entidad.MakeGenericMethod(t).Invoke(mb, Nothing)
                        Next
                        _modelo = mb.Build(New DbProviderInfo("System.Data.SqlClient", "2008")).Compile()
                    End If
                    Return _modelo
                End SyncLock
            End Get
        End Property

        ' A new context over a store connection (System.Data.SqlClient).
        Public Shared Function Crea(conexion As DbConnection) As COASVDEntities
            Return Modelo.CreateObjectContext(Of COASVDEntities)(conexion)
        End Function

        Private Function Conjunto(Of T As Class)() As ObjectSet(Of T)
            Dim c As Object = Nothing
            If Not _conjuntos.TryGetValue(GetType(T), c) Then
                c = CreateObjectSet(Of T)()
                _conjuntos(GetType(T)) = c
            End If
            Return DirectCast(c, ObjectSet(Of T))
        End Function
    End Class
End Namespace
