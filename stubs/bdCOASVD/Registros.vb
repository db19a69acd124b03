' Working replacement of bdCOASVD's record helpers, written from their callers in VelreRex: change logs,
' queued e-mails, the HP update queue, procedure notifications, payment requests and process lists.
Namespace bdCOASVD

    Partial Public Class Logs
        ' A parent log not saved yet when this log was made: the context's save relates this log to
        ' the parent's idLog once the parent has one.
        Friend PadrePendiente As Logs

        ' Adds a log of Aplicacion/id (related to Padre when given) with its serialised content; saves
        ' at once when Guardar. A procedure's own log is also related to the procedure (ucTramite
        ' lists a procedure's history by idRelacionado, a plain column that holds a log's or a
        ' procedure's id).
        Public Shared Function GeneraLog(bd As COASVDEntities, Aplicacion As String, id As Integer?, Padre As Logs, Accion As String, LogXML As String, Guardar As Boolean) As Logs
            Dim l As New Logs With {.Aplicacion = Aplicacion, .id = id, .Accion = Accion, .LogXML = LogXML, .Fecha = Now, .idUsuario = Utilidades.idUsuario}
            If Padre IsNot Nothing Then
                If Padre.idLog > 0 Then l.idRelacionado = Padre.idLog Else l.PadrePendiente = Padre
            ElseIf Aplicacion = "TRAMITES" Then
                l.idRelacionado = id
            End If
            bd.Logs.AddObject(l)
            If Guardar Then bd.SaveChanges()
            Return l
        End Function
    End Class

    Partial Public Class Correos
        ' Queues an e-mail from Cuenta (it is sent later by the mail service); saves at once unless
        ' SinGuardar, so the new idCorreo can be used.
        Public Shared Function CreaRegistroEmail(bd As COASVDEntities, Cuenta As cuentascorreo, Destinatario As String, Asunto As String, Cuerpo As String,
                                                 Optional DestinatarioCC As String = "", Optional DestinatarioCCO As String = "", Optional DireccionRespuesta As String = "",
                                                 Optional idAplicacion As Integer? = Nothing, Optional Tipo As String = Nothing, Optional Adjunto As Ficheros = Nothing,
                                                 Optional FechaProgramada As Date? = Nothing, Optional idColegiado As Integer? = Nothing, Optional Prioridad As Integer? = Nothing,
                                                 Optional Estado As EstadoCorreoEnum = EstadoCorreoEnum.Pendiente, Optional SinGuardar As Boolean = False) As Correos
            Dim c = Nuevo(Cuenta, Destinatario, Asunto, Cuerpo, DestinatarioCC, DestinatarioCCO, DireccionRespuesta, Estado)
            c.idAplicacion = idAplicacion
            c.Tipo = Tipo
            c.Ficheros = Adjunto
            c.FechaProgramada = FechaProgramada
            c.idColegiado = idColegiado
            c.Prioridad = Prioridad
            c.FechaCreacion = Now
            bd.Correos.AddObject(c)
            If Not SinGuardar Then bd.SaveChanges()
            Return c
        End Function

        ' Same, with a file attached from its bytes (no file when Fichero is Nothing or empty).
        Public Shared Function CreaRegistroEmailAdjuntoByteArray(bd As COASVDEntities, Cuenta As cuentascorreo, Destinatario As String, Asunto As String, Cuerpo As String,
                                                                 Fichero As Byte(), NombreFichero As String, DescripcionFichero As String) As Correos
            Dim adjunto As Ficheros = Nothing
            If Fichero IsNot Nothing AndAlso Fichero.Length > 0 Then
                adjunto = New Ficheros With {.Fichero = Fichero, .NombreFichero = NombreFichero, .Descripcion = DescripcionFichero, .FechaCreacion = Now}
            End If
            Return CreaRegistroEmail(bd, Cuenta, Destinatario, Asunto, Cuerpo, Adjunto:=adjunto)
        End Function

        ' The message as queued: sender and account from Cuenta; a destination is required.
        Public Shared Function Nuevo(Cuenta As cuentascorreo, Destinatario As String, Asunto As String, Cuerpo As String, DestinatarioCC As String,
                                     DestinatarioCCO As String, DireccionRespuesta As String, Estado As EstadoCorreoEnum) As Correos
            If Cuenta Is Nothing Then Throw New ArgumentNullException(NameOf(Cuenta), "No hay cuenta de correo para el envío")
            If String.IsNullOrWhiteSpace(Destinatario) AndAlso String.IsNullOrWhiteSpace(DestinatarioCC) AndAlso String.IsNullOrWhiteSpace(DestinatarioCCO) Then
                Throw New ArgumentException("El correo no tiene destinatario")
            End If
            Return New Correos With {.idcuenta = Cuenta.idCuenta, .Remitente = If(String.IsNullOrEmpty(Cuenta.Remitente), Cuenta.CuentaCorreo, Cuenta.Remitente),
                                     .Destinatario = If(Destinatario, ""), .DestinatarioCC = If(DestinatarioCC, ""), .DestinatarioCCO = If(DestinatarioCCO, ""),
                                     .DireccionRespuesta = If(String.IsNullOrEmpty(DireccionRespuesta), Nothing, DireccionRespuesta),
                                     .Asunto = Asunto, .Cuerpo = Cuerpo, .Estado = Estado}
        End Function
    End Class

    Partial Public Class actualizacioneshp
        ' Queues a change of a record (Aplicacion/idAplicacion, shown as Codigo) for the HP link; saves
        ' at once unless SinGuardar (its callers call it after their own save and pass False).
        Public Shared Function GeneraActualizacionHP(bd As COASVDEntities, Aplicacion As String, idAplicacion As Integer, Codigo As String, SinGuardar As Boolean, Tipo As TipoActualizacionEnum) As actualizacioneshp
            Dim a As New actualizacioneshp With {.Aplicacion = Aplicacion, .idAplicacion = idAplicacion, .Codigo = Codigo, .Tipo = Tipo, .FechaActualizacion = Now, .Procesado = False}
            bd.actualizacioneshp.AddObject(a)
            If Not SinGuardar Then bd.SaveChanges()
            Return a
        End Function
    End Class

    ' Requests of a service the association charges for (the invoice and payment are made later).
    Partial Public Class servicioscoas
        Public Shared Function GeneraServicioPagoTramite(idTramite As Integer, TipoPago As Integer, FechaPago As Date?) As servicioscoas
            Using bd = Utilidades.NuevoContextoCOASVD()
                Dim s As New servicioscoas With {.idTramite = idTramite, .TipoPago = TipoPago, .FechaPago = FechaPago, .FechaSolicitud = Now, .idUsuario = Utilidades.idUsuario}
                bd.servicioscoas.AddObject(s)
                bd.SaveChanges()
                Return s
            End Using
        End Function
    End Class

    Partial Public Class procesos
        ' Processes of the type idTipo that the session user may run (a process without a permission
        ' is open to everyone), by description.
        Public Shared Function ObtieneProcesos(bd As COASVDEntities, idTipo As Integer) As List(Of procesos)
            Dim l = bd.procesos.Where(Function(x) x.idTipo = idTipo).OrderBy(Function(x) x.Descripcion).ToList()
            Return l.Where(Function(x) x.permisos Is Nothing OrElse permisos.ObtienePermisos(bd, x.permisos.CodigoPermiso, Utilidades.idUsuario).Consultar).ToList()
        End Function
    End Class

End Namespace
