' Working replacement of tsl5's tsBloqueo (the state of a record lock that a screen holds while
' it edits), written from its callers in VelreRex.
Namespace tsl5

    Public Class tsBloqueo

        ''' <summary>What a screen asks its lock function to do.</summary>
        Public Enum AccionBloqueEnum
            Bloquear
            Desbloquear
            ComprobarVersiones
            AceptarCambios
        End Enum

        ''' <summary>The table and the record the lock is on.</summary>
        Public Property Tabla As String
        Public Property idRegistro As String
        ''' <summary>True when this session holds the lock; False when another session does.</summary>
        Public Property Bloqueado As Boolean
        ''' <summary>The user and time of the session that holds the lock.</summary>
        Public Property idUsuarioBloqueo As Integer?
        Public Property UsuarioBloqueo As String
        Public Property FechaBloqueo As Date?
        ''' <summary>The record's version when it was locked and its version now.</summary>
        Public Property VersionBloqueada As Long
        Public Property VersionActual As Long
        ''' <summary>The screen may save even though the record changed since it was locked.</summary>
        Public Property PermitirGuardarConCambios As Boolean
        ''' <summary>Text for the user.</summary>
        Public Property Mensaje As String

        ''' <summary>The record changed elsewhere since it was locked.</summary>
        Public ReadOnly Property HayCambios As Boolean
            Get
                Return VersionActual <> VersionBloqueada
            End Get
        End Property
    End Class

End Namespace
