' Working replacement of tsl5's bbdd (the database server's clock), written from its callers in
' VelreRex.
Imports System.Data.Objects

Namespace tsl5

    Public NotInheritable Class bbdd
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The current date and time of the database server behind the context, read with the
        ''' canonical CurrentDateTime() function that every EF provider translates (GETDATE on SQL
        ''' Server, NOW on MySQL).
        ''' </summary>
        Public Shared Function AhoraServidor(Contexto As ObjectContext) As Date
            Return Contexto.CreateQuery(Of Date)("SELECT VALUE CurrentDateTime() FROM {1}").First
        End Function

        Public Shared Function AhoraSqlServer(Contexto As ObjectContext) As Date
            Return AhoraServidor(Contexto)
        End Function

        Public Shared Function AhoraMysql(Contexto As ObjectContext) As Date
            Return AhoraServidor(Contexto)
        End Function
    End Class

End Namespace
