' Working replacement of bdCOASVD's Utilidades, written from its callers in VelreRex: the contexts over
' the COASVD database, the session user's data (person, departments, confidential right), the server
' clock and the report of unexpected errors. The session itself (dsc) is in Utilidades.Sesion.vb.
Imports System.Configuration
Imports System.Data.Common
Imports System.Data.SqlClient

Namespace bdCOASVD
    Partial Public Class Utilidades

        ' Name of the connection string in the program's App.config.
        Public Const NombreCadenaConexion As String = "COASVD"
        ' Code of the permission that lets a user see confidential records.
        Public Const PermisoRegistrosConfidenciales As String = "AP.CONFIDENCIALES"

        Private Shared _cadenaConexion As String
        Private Shared _idUsuario As Integer
        Private Shared _idPersona As Integer?
        Private Shared _idDepartamentos As List(Of Integer)
        Private Shared _usuario As usuarios
        Private Shared _permisoConfidenciales As Boolean?

        ' The SQL Server connection string: set by the start window, else read from App.config.
        Public Shared Property CadenaConexion As String
            Get
                If String.IsNullOrEmpty(_cadenaConexion) Then
                    Dim cs = ConfigurationManager.ConnectionStrings(NombreCadenaConexion)
                    If cs Is Nothing Then Throw New ConfigurationErrorsException("Falta la cadena de conexión '" & NombreCadenaConexion & "' en el fichero de configuración")
                    _cadenaConexion = cs.ConnectionString
                End If
                Return _cadenaConexion
            End Get
            Set(value As String)
                _cadenaConexion = value
            End Set
        End Property

        ' The session user; changing it forgets the data read for the previous one.
        Public Shared Property idUsuario As Integer
            Get
                Return _idUsuario
            End Get
            Set(value As Integer)
                If value <> _idUsuario Then
                    _idUsuario = value
                    _idPersona = Nothing
                    _idDepartamentos = Nothing
                    _usuario = Nothing
                    _permisoConfidenciales = Nothing
                End If
            End Set
        End Property

        ' The session user's row in usuarios (read once).
        Public Shared ReadOnly Property Usuario As usuarios
            Get
                If _usuario Is Nothing Then
                    Using bd = NuevoContextoCOASVD()
                        Dim id = idUsuario
                        _usuario = bd.usuarios.FirstOrDefault(Function(x) x.idUsuario = id)
                    End Using
                End If
                Return _usuario
            End Get
        End Property

        Public Shared ReadOnly Property UserActual As usuarios
            Get
                Return Usuario
            End Get
        End Property

        ' The person linked to the session user, if any.
        Public Shared ReadOnly Property idPersona As Integer?
            Get
                If Not _idPersona.HasValue Then
                    Using bd = NuevoContextoCOASVD()
                        Dim id = idUsuario
                        _idPersona = bd.Personas.Where(Function(x) x.idUsuario = id AndAlso x.FechaBaja Is Nothing).Select(Function(x) CType(x.idPersona, Integer?)).FirstOrDefault()
                    End Using
                End If
                Return _idPersona
            End Get
        End Property

        ' The departments the session user's person belongs to.
        Public Shared ReadOnly Property idDepartamentos As List(Of Integer)
            Get
                If _idDepartamentos Is Nothing Then
                    Dim per = idPersona
                    If Not per.HasValue Then
                        _idDepartamentos = New List(Of Integer)
                    Else
                        Using bd = NuevoContextoCOASVD()
                            _idDepartamentos = bd.PersonasDepartamento.Where(Function(x) x.idPersona = per.Value AndAlso x.idDepartamento.HasValue).
                                Select(Function(x) x.idDepartamento.Value).Distinct().ToList()
                        End Using
                    End If
                End If
                Return _idDepartamentos
            End Get
        End Property

        ' Whether the session user may see records marked confidential (Consultar on AP.CONFIDENCIALES).
        Public Shared ReadOnly Property PermisoConfidenciales As Boolean
            Get
                If Not _permisoConfidenciales.HasValue Then
                    Using bd = NuevoContextoCOASVD()
                        _permisoConfidenciales = permisos.ObtienePermisos(bd, PermisoRegistrosConfidenciales, idUsuario).Consultar
                    End Using
                End If
                Return _permisoConfidenciales.Value
            End Get
        End Property

        ' A new context over the COASVD database. With RegistrarCambios every save also writes the
        ' change history (Logs) of the records saved. Propietario is the screen that owns the context;
        ' Conexion, when given, is the open store connection to use.
        Public Shared Function NuevoContextoCOASVD(Optional RegistrarCambios As Boolean = False, Optional Propietario As Object = Nothing, Optional Conexion As DbConnection = Nothing) As COASVDEntities
            Dim bd = COASVDEntities.Crea(If(Conexion, New SqlConnection(CadenaConexion)))
            bd.RegistrarCambios = RegistrarCambios
            bd.Propietario = Propietario
            Return bd
        End Function

        ' A context over the database named by a connection string (the session's one when none is given).
        Public Shared Function NuevaConexion(Optional CadenaConexionBD As String = Nothing, Optional RegistrarCambios As Boolean = False) As COASVDEntities
            Dim bd = COASVDEntities.Crea(New SqlConnection(If(String.IsNullOrEmpty(CadenaConexionBD), CadenaConexion, CadenaConexionBD)))
            bd.RegistrarCambios = RegistrarCambios
            Return bd
        End Function

        ' The database server's clock (a new context is used when bd is Nothing).
        Public Shared Function AhoraSqlServer(bd As COASVDEntities) As Date
            If bd Is Nothing Then
                Using bdn = NuevoContextoCOASVD()
                    Return AhoraSqlServer(bdn)
                End Using
            End If
            Return bd.ExecuteStoreQuery(Of Date)("SELECT GETDATE()").First()
        End Function

        ' Reports an unexpected error by e-mail (account DEFECTO, to its own address), with an optional
        ' screen capture; a failure while reporting is written to the trace and never thrown.
        Public Shared Sub ErrorNoControlado(Rutina As String, ex As Exception, Optional Imagen As Byte() = Nothing)
            Try
                Using bd = NuevoContextoCOASVD()
                    Dim cuenta = bd.cuentascorreo.First(Function(x) x.Codigo = "DEFECTO")
                    Correos.CreaRegistroEmailAdjuntoByteArray(bd, cuenta, cuenta.CuentaCorreo, "Mensaje Automático. Error en " & Rutina,
                                                              DescripcionError(ex, Usuario?.Nombre), Imagen, "CapturaError-" & Now.ToString("yyyyMMddHHmmss") & ".jpg", "Error en " & Rutina)
                End Using
            Catch ex2 As Exception
                Trace.TraceError("Error en " & Rutina & ": " & ex.ToString() & vbCrLf & "No se pudo notificar: " & ex2.Message)
            End Try
        End Sub

        ' Text of an error report: the user and every exception of the chain with its stack.
        Public Shared Function DescripcionError(ex As Exception, NombreUsuario As String) As String
            Dim sb As New Text.StringBuilder
            sb.AppendLine("Usuario: " & NombreUsuario)
            Dim e = ex
            While e IsNot Nothing
                sb.AppendLine(e.GetType().FullName & ": " & e.Message)
                If e.StackTrace IsNot Nothing Then sb.AppendLine(e.StackTrace)
                e = e.InnerException
            End While
            Return sb.ToString()
        End Function

    End Class
End Namespace
