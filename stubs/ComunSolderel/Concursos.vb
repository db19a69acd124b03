' Plain stand-in for the competitions office's server library (the contest a screen works on and the
' tables of its incoming messages), which ucDireccionEspecialCorreo reads. That server is not rebuilt:
' it lists no recipients.
Namespace ComunSolderel
    ''' <summary>A contest of the competitions office.</summary>
    Public Interface iConcursos
        ReadOnly Property IdConcurso As Integer
    End Interface
End Namespace

Namespace servidor
    ''' <summary>The recipients the office's server keeps for the internal mail of a contest.</summary>
    Public Class BBDD_tbMensajeEntrante
        Public Shared Function ObtenerDestinatariosComunicacionInterna(IdConcurso As Integer) As IList
            Return New List(Of Object)
        End Function
        Public Shared Function ObtenerDestinatariosDepComunicacionInterna(IdConcurso As Integer) As IList
            Return New List(Of Object)
        End Function
    End Class
End Namespace
