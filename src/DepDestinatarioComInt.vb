' Entity object holding a department id, a nullable idCorreo, a Nombre and a nullable FechaEnvio.
Imports System
Imports System.Data.Objects
Imports System.Data.Objects.DataClasses


Public Class DepDestinatarioComInt
    Inherits EntityObject
#Region "Primitive Properties"

    Public Property idDepartamento As Int32
    Public Property idCorreo As Int32?
    Public Property Nombre As String
    Public Property FechaEnvio As Date?

#End Region

End Class
