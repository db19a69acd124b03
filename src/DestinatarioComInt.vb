' Entity object holding a person id, a nullable idCorreo, ApellidosNombre and a nullable
' FechaEnvio.
Imports System
Imports System.Data.Objects
Imports System.Data.Objects.DataClasses


Public Class DestinatarioComInt
    Inherits EntityObject
#Region "Primitive Properties"

    Public Property idPersona As Int32
    Public Property idCorreo As Int32?
    Public Property ApellidosNombre As String
    Public Property FechaEnvio As Date?

#End Region

End Class
