' Working replacement of bdCOASVD's Sesiones, written from its callers in VelreRex (FuncionBloqueo) and
' tsWPF's record screens: one row per record being edited (table and key of the screen's record), with
' the user holding it and a version that every save moves on, so a screen can tell that the record was
' changed elsewhere since it locked it.
Namespace bdCOASVD
    Partial Public Class Sesiones

        ' A lock older than this is taken as abandoned (the program that held it closed without unlocking).
        Public Shared ReadOnly Caducidad As TimeSpan = TimeSpan.FromHours(12)

        ' Locks the screen's record for the session user. Throws when another user holds it.
        Public Shared Function BloqueaRegistro(Aplicacion As tsWPF.tsUserControl, bd As COASVDEntities) As tsl5.tsBloqueo
            Dim propio = bd Is Nothing
            If propio Then bd = Utilidades.NuevoContextoCOASVD()
            Try
                Dim ahora = Utilidades.AhoraSqlServer(bd)
                Dim s = Busca(bd, Aplicacion)
                If s Is Nothing Then
                    s = New Sesiones With {.Tabla = Aplicacion.NombreTablaBase, .idRegistro = Aplicacion.idRegistroAplicacionActual, .Version = 1}
                    bd.CreateObjectSet(Of Sesiones)().AddObject(s)
                ElseIf Not PuedeBloquear(s, Utilidades.idUsuario, ahora) Then
                    Dim idQuien = s.idUsuario
                    Dim quien = bd.usuarios.Where(Function(x) x.idUsuario = idQuien).Select(Function(x) x.Nombre).FirstOrDefault()
                    Throw New Exception(MensajeBloqueado(quien, s.FechaBloqueo))
                End If
                s.idUsuario = Utilidades.idUsuario
                s.Equipo = Environment.MachineName
                s.FechaBloqueo = ahora
                s.DescripcionRegistro = Aplicacion.DescripcionRegistro
                bd.SaveChanges()
                Return Estado(s, s.Version, Utilidades.Usuario?.Nombre)
            Finally
                If propio Then bd.Dispose()
            End Try
        End Function

        ' Whether the version saved differs from the one the screen locked.
        Public Shared Function CompruebaVersionBloqueada(Aplicacion As tsWPF.tsUserControl) As tsl5.tsBloqueo
            Using bd = Utilidades.NuevoContextoCOASVD()
                Dim s = Busca(bd, Aplicacion)
                Dim versionPantalla = If(Aplicacion.Bloqueo Is Nothing, 0L, Aplicacion.Bloqueo.VersionBloqueada)
                If s Is Nothing Then Return New tsl5.tsBloqueo With {.Tabla = Aplicacion.NombreTablaBase, .idRegistro = Aplicacion.idRegistroAplicacionActual,
                                                                      .VersionBloqueada = versionPantalla, .VersionActual = versionPantalla}
                Return Estado(s, versionPantalla, Nothing)
            End Using
        End Function

        ' After a save: the record's version moves on and the screen keeps the new one.
        Public Shared Function ActualizaVersionBloqueada(Aplicacion As tsWPF.tsUserControl) As tsl5.tsBloqueo
            Using bd = Utilidades.NuevoContextoCOASVD()
                Dim s = Busca(bd, Aplicacion)
                If s Is Nothing Then Return BloqueaRegistro(Aplicacion, bd)
                s.Version += 1
                bd.SaveChanges()
                Return Estado(s, s.Version, Utilidades.Usuario?.Nombre)
            End Using
        End Function

        ' Frees the screen's record when the session user holds it.
        Public Shared Sub DesbloBloqueaRegistro(Aplicacion As tsWPF.tsUserControl)
            Using bd = Utilidades.NuevoContextoCOASVD()
                Dim s = Busca(bd, Aplicacion)
                If s IsNot Nothing AndAlso s.idUsuario = Utilidades.idUsuario Then
                    bd.DeleteObject(s)
                    bd.SaveChanges()
                End If
            End Using
        End Sub

        ' A record can be locked when nobody holds it, the user already holds it, or the lock expired.
        Public Shared Function PuedeBloquear(Existente As Sesiones, idUsuario As Integer, Ahora As Date) As Boolean
            Return Existente Is Nothing OrElse Existente.idUsuario = idUsuario OrElse Ahora - Existente.FechaBloqueo > Caducidad
        End Function

        ' The lock as the screen keeps it: who holds it and the version it locked against the current one.
        Public Shared Function Estado(s As Sesiones, VersionBloqueada As Long, NombreUsuario As String) As tsl5.tsBloqueo
            Return New tsl5.tsBloqueo With {.Tabla = s.Tabla, .idRegistro = s.idRegistro, .Bloqueado = (s.idUsuario = Utilidades.idUsuario),
                                            .idUsuarioBloqueo = s.idUsuario, .UsuarioBloqueo = NombreUsuario, .FechaBloqueo = s.FechaBloqueo,
                                            .VersionBloqueada = VersionBloqueada, .VersionActual = s.Version,
                                            .Mensaje = If(VersionBloqueada <> s.Version, "Otro usuario ha modificado el registro desde que se abrió", Nothing)}
        End Function

        Public Shared Function MensajeBloqueado(NombreUsuario As String, Desde As Date) As String
            Return "El registro está bloqueado por " & If(NombreUsuario, "otro usuario") & " desde " & Desde.ToString("dd/MM/yyyy HH:mm")
        End Function

        Private Shared Function Busca(bd As COASVDEntities, Aplicacion As tsWPF.tsUserControl) As Sesiones
            Dim tabla = Aplicacion.NombreTablaBase, id = Aplicacion.idRegistroAplicacionActual
            Return bd.CreateObjectSet(Of Sesiones)().FirstOrDefault(Function(x) x.Tabla = tabla AndAlso x.idRegistro = id)
        End Function
    End Class
End Namespace
