' Working replacement of tsl5's Datos (client configuration, database connections and the user's
' session, read from the program's App.config), written from its callers in VelreRex.
Imports System.Configuration
Imports System.Data.SqlClient

Namespace tsl5.Datos

    ''' <summary>The client's settings: the appSettings of App.config.</summary>
    Public Class DatosConfiguracionCliente
        Public Property Aplicacion As String
        Public Property Equipo As String = Environment.MachineName
        Public Property Parametros As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Fills the settings from appSettings; the key "Aplicacion" names the application.</summary>
        Public Sub Carga()
            Parametros.Clear()
            For Each k As String In ConfigurationManager.AppSettings.AllKeys
                Parametros(k) = ConfigurationManager.AppSettings(k)
            Next
            Aplicacion = Valor("Aplicacion", Reflection.Assembly.GetEntryAssembly()?.GetName.Name)
        End Sub

        ''' <summary>The setting's value, or PorDefecto when it is missing or empty.</summary>
        Public Function Valor(Clave As String, Optional PorDefecto As String = "") As String
            Dim v As String = Nothing
            If Parametros.TryGetValue(Clave, v) AndAlso Not String.IsNullOrEmpty(v) Then Return v
            Return PorDefecto
        End Function
    End Class

    ''' <summary>One SQL Server database that the client connects to.</summary>
    Public Class DatosBaseDatos
        Public Property Nombre As String
        Public Property Servidor As String
        Public Property BaseDatos As String
        Public Property Usuario As String
        Public Property Contraseña As String
        Public Property SeguridadIntegrada As Boolean
        Public Property TiempoEspera As Integer = 30

        ''' <summary>The SqlClient connection string of this database.</summary>
        Public Function CadenaConexion() As String
            Dim b As New SqlConnectionStringBuilder With {
                .DataSource = Servidor, .InitialCatalog = BaseDatos, .IntegratedSecurity = SeguridadIntegrada,
                .ConnectTimeout = TiempoEspera, .MultipleActiveResultSets = True}
            If Not SeguridadIntegrada Then
                b.UserID = If(Usuario, "")
                b.Password = If(Contraseña, "")
            End If
            Return b.ConnectionString
        End Function

        Public Shared Function DesdeCadena(Nombre As String, Cadena As String) As DatosBaseDatos
            Dim b As New SqlConnectionStringBuilder(Cadena)
            Return New DatosBaseDatos With {.Nombre = Nombre, .Servidor = b.DataSource, .BaseDatos = b.InitialCatalog,
                .Usuario = b.UserID, .Contraseña = b.Password, .SeguridadIntegrada = b.IntegratedSecurity, .TiempoEspera = b.ConnectTimeout}
        End Function
    End Class

    ''' <summary>The databases the client works with; the first is the main one.</summary>
    Public Class DatosConexionCliente
        Public Property BasesDatos As New List(Of DatosBaseDatos)

        ''' <summary>
        ''' Fills BasesDatos with the SqlClient connection strings of App.config, in file order
        ''' (those inherited from machine.config are left out).
        ''' </summary>
        Public Sub Carga()
            BasesDatos.Clear()
            For Each c As ConnectionStringSettings In ConfigurationManager.ConnectionStrings
                If c.ElementInformation.Source Is Nothing OrElse c.ElementInformation.Source.EndsWith("machine.config", StringComparison.OrdinalIgnoreCase) Then Continue For
                If c.ProviderName <> "" AndAlso c.ProviderName <> "System.Data.SqlClient" Then Continue For
                BasesDatos.Add(DatosBaseDatos.DesdeCadena(c.Name, c.ConnectionString))
            Next
        End Sub
    End Class

    ''' <summary>The session of the user who started the program.</summary>
    Public Class DatosSesionCliente
        Public Property idUsuario As Integer
        Public Property Usuario As String
        Public Property idSesion As Integer?
        Public Property Equipo As String = Environment.MachineName
        Public Property FechaInicio As Date = Now
    End Class

End Namespace
