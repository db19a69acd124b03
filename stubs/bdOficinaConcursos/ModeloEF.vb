' Part of the working replacements of bdOficinaConcursos and BBDDServidor (written from their callers in VelreRex):
' how their EF 5 models are built once with DbModelBuilder for SQL Server and how each context keeps its sets.
Imports System.Data.Common
Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure
Imports System.Data.Entity.ModelConfiguration.Conventions

Namespace bdOficinaConcursos
    Friend Module ModeloEF
        ''' <summary>
        ''' The compiled model of Tipos (each class mapped to the table of its own name); the Ignorados types and the
        ''' navigation properties that lead to them stay out of it.
        ''' </summary>
        Friend Function Compila(Tipos As IEnumerable(Of Type), Ignorados As IEnumerable(Of Type)) As DbCompiledModel
            Dim mb As New DbModelBuilder()
            mb.Conventions.Remove(Of PluralizingTableNameConvention)()
            mb.Conventions.Remove(Of PluralizingEntitySetNameConvention)()
            mb.Conventions.Remove(Of OneToManyCascadeDeleteConvention)()
            If Ignorados.Any Then mb.Ignore(Ignorados)
            Dim entidad = GetType(DbModelBuilder).GetMethod("Entity")
            For Each t In Tipos
                entidad.MakeGenericMethod(t).Invoke(mb, Nothing)
            Next
            Return mb.Build(New DbProviderInfo("System.Data.SqlClient", "2008")).Compile()
        End Function

        ''' <summary>The entity classes of an assembly: those with a Key property.</summary>
        Friend Function Entidades(Ensamblado As Reflection.Assembly, Espacio As String) As List(Of Type)
            Return Ensamblado.GetTypes().Where(Function(t) t.IsClass AndAlso t.Namespace = Espacio AndAlso
                t.GetProperties().Any(Function(p) p.IsDefined(GetType(KeyAttribute), False))).ToList()
        End Function
    End Module

    ''' <summary>An ObjectContext whose ObjectSets are made once per context.</summary>
    Public MustInherit Class ContextoEF
        Inherits ObjectContext

        Private ReadOnly _conjuntos As New Dictionary(Of Type, Object)

        Protected Sub New(Conexion As System.Data.EntityClient.EntityConnection)
            MyBase.New(Conexion)
            ContextOptions.LazyLoadingEnabled = True
        End Sub

        Protected Function Conjunto(Of T As Class)() As ObjectSet(Of T)
            Dim c As Object = Nothing
            If Not _conjuntos.TryGetValue(GetType(T), c) Then
                c = CreateObjectSet(Of T)()
                _conjuntos(GetType(T)) = c
            End If
            Return DirectCast(c, ObjectSet(Of T))
        End Function
    End Class
End Namespace
