''' <summary>
''' Holds an integer id, an optional integer id, a name, a flag, an email string and an optional
''' date on an Entity Framework EntityObject subclass, each getter returning and each setter storing
''' its private field with no validation.
''' </summary>
Public Class DestinatarioRE
    Inherits Global.System.Data.Objects.DataClasses.EntityObject

    ''' <summary>
    ''' Reads 0 until assigned, since Integer fields start at zero.
    ''' </summary>
    Public Property idPersona() As Integer
        Get
            Return Me._idPersona
        End Get
        Set
            Me._idPersona = value
        End Set
    End Property
    Private _idPersona As Integer

    ''' <summary>
    ''' Nothing means no value, so callers should check HasValue before reading Value.
    ''' </summary>
    Public Property idCorreo() As Global.System.Nullable(Of Integer)
        Get
            Return Me._idCorreo
        End Get
        Set
            Me._idCorreo = value
        End Set
    End Property
    Private _idCorreo As Global.System.Nullable(Of Integer)

    Public Property ApellidosNombre() As String
        Get
            Return Me._ApellidosNombre
        End Get
        Set
            Me._ApellidosNombre = value
        End Set
    End Property
    Private _ApellidosNombre As String

    ''' <summary>
    ''' Starts as False until set.
    ''' </summary>
    Public Property EnviarACorreoDirecto() As Boolean
        Get
            Return Me._EnviarACorreoDirecto
        End Get
        Set
            Me._EnviarACorreoDirecto = value
        End Set
    End Property
    Private _EnviarACorreoDirecto As Boolean

    ''' <summary>
    ''' Stored exactly as given, with no trimming or format check; Nothing until assigned.
    ''' </summary>
    Public Property CorreoElectronico() As String
        Get
            Return Me._CorreoElectronico
        End Get
        Set
            Me._CorreoElectronico = value
        End Set
    End Property
    Private _CorreoElectronico As String

    ''' <summary>
    ''' Nothing until assigned.
    ''' </summary>
    Public Property FechaEnvio() As Global.System.Nullable(Of Date)
        Get
            Return Me._FechaEnvio
        End Get
        Set
            Me._FechaEnvio = value
        End Set
    End Property
    Private _FechaEnvio As Global.System.Nullable(Of Date)

End Class
