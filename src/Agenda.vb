' Loads a department's appointments and all holidays from the bdCOASVD entity context into a
' BindingList of CustomEvent objects for a DevExpress WPF scheduler, and sets up that scheduler's
' appointment labels. EstableceTiposRegistroAgenda registers labels 1 to 3. ObtieneAgenda turns
' each citasprevias row into a CustomEvent through CreaEvento, then appends one all-day event per
' Fiestas row with idTipo 3, the same number as the holiday label. CustomEvent only holds values,
' and its Tipo property turns idTipo back into readable text.
Imports System.Data.Entity
Public Class Agenda
    Public Delegate Sub DelegadoDespuesEditar(ByVal Ap As DevExpress.XtraScheduler.Appointment, ByVal EsNuevo As Boolean)
    ''' <summary>
    ''' Leaves the storage with exactly three labels, ids 1 to 3, and no statuses. Because both
    ''' collections are cleared first, a second call does not add duplicate labels.
    ''' </summary>
    Friend Shared Sub EstableceTiposRegistroAgenda(schctrl As DevExpress.Xpf.Scheduler.SchedulerControl, ByVal DescripcionRegistroActual As String)
        schctrl.Storage.AppointmentStorage.Statuses.Clear()   ' Borramos por si el colegiado estuviese ya habilitado.
        schctrl.Storage.AppointmentStorage.Labels.Clear()   ' Borramos por si el colegiado estuviese ya habilitado.

        ' A label made by CreateNewLabel belongs to the storage only once it is passed to
        ' Labels.Add below.
        Dim c1 = schctrl.Storage.AppointmentStorage.Labels.CreateNewLabel(1, "Cita Reservada por Colegiado", "Cita Colegiado",
        System.Windows.Media.Colors.LightBlue)
        Dim c2 = schctrl.Storage.AppointmentStorage.Labels.CreateNewLabel(2, "Horario Reservado por el Dpto.", "Horario Reservado por el Dpto.",
        System.Windows.Media.Colors.LightGreen)
        Dim c3 = schctrl.Storage.AppointmentStorage.Labels.CreateNewLabel(3, "Día Festivo", "Día festivo",
            System.Windows.Media.Colors.LightPink)
        schctrl.Storage.AppointmentStorage.Labels.Add(c1)
        schctrl.Storage.AppointmentStorage.Labels.Add(c2)
        schctrl.Storage.AppointmentStorage.Labels.Add(c3)
    End Sub

    ''' <summary>
    ''' Appends to RegistrosAgenda without clearing it, so reloading into the same list repeats
    ''' every event unless the caller empties it first. Appointments are not limited by date, only
    ''' by department and, unless IncluirCanceladas is True, by not being cancelled. Holidays are
    ''' added afterwards and are the same for every department.
    ''' </summary>
    Friend Shared Sub ObtieneAgenda(bd As bdCOASVD.COASVDEntities, ByVal idDepartamento As Integer?, ByVal IncluirCanceladas As Boolean, RegistrosAgenda As ComponentModel.BindingList(Of CustomEvent), schctrl As DevExpress.Xpf.Scheduler.SchedulerControl)
        Try
            ' Citas. Primero hay que pasar los registros actuales a los históricos.
            Dim BindingAnterior As List(Of VelreRex.CustomEvent) = RegistrosAgenda.ToList
            Dim fhactual As Date = Now.Date
            Dim fhDesde = fhactual.AddMonths(-1)
            Dim appointments As List(Of bdCOASVD.citasprevias)
            Dim cp As bdCOASVD.citasprevias
            If IncluirCanceladas Then
                ' The filter reads idDepartamento.Value, so the caller has to pass a department id
                ' rather than Nothing.
                appointments = bd.citasprevias.Where(Function(x) x.idDepartamento = idDepartamento.Value).ToList
            Else
                ' Any FechaCancelacion value, whatever its date, marks a row as cancelled.
                appointments = bd.citasprevias.Where(Function(x) x.idDepartamento = idDepartamento.Value AndAlso x.FechaCancelacion.HasValue = False).ToList
            End If
            For Each cp In appointments
                fhactual = cp.FechaHoraInicio
                ' Tipo 1 rows take the person from the linked Colegiados record's RazonSocial and
                ' are not Modificable. Any other Tipo uses the Persona column and is Modificable.
                ' All of them pass Status 1 and the department name as Location, so a Tipo 2 row
                ' becomes an editable event with idTipo 2 and Persona from cp.Persona.
                Select Case cp.Tipo
                    Case 1
                        RegistrosAgenda.Add(CreaEvento(cp.Titulo, cp.Asunto, cp.Departamentos.Nombre, cp.Colegiados.RazonSocial, 1, cp.Tipo, cp.FechaHoraInicio, cp.FechaHoraFin, cp.FechaCancelacion, cp.idCita, False, cp.CitaTelefonica, cp.NumeroExpediente))
                    Case Else
                        RegistrosAgenda.Add(CreaEvento(cp.Titulo, cp.Asunto, cp.Departamentos.Nombre, cp.Persona, 1, cp.Tipo, cp.FechaHoraInicio, cp.FechaHoraFin, cp.FechaCancelacion, cp.idCita, True, cp.CitaTelefonica, cp.NumeroExpediente))
                End Select
            Next

            ' Festivos.
            Dim fiestas As List(Of bdCOASVD.Fiestas) = bd.Fiestas.ToList
            ' Holiday events are built directly rather than through CreaEvento, so id stays 0,
            ' Status stays 0 and Modificable stays False.
            For Each f In fiestas
                Dim ev = New CustomEvent
                With ev
                    .StartTime = f.Fecha
                    ' Ends at 23:59:59 of the holiday's own day, whatever time f.Fecha carries,
                    ' which keeps the entry within that single day.
                    .EndTime = New Date(f.Fecha.Year, f.Fecha.Month, f.Fecha.Day, 23, 59, 59)
                    .AllDay = True
                    .idTipo = 3
                    ' If replaces only Nothing, so an empty Descripcion gives an empty subject.
                    ' Description then copies whichever subject results.
                    .Subject = If(f.Descripcion, "DÍA FESTIVO")
                    .Description = .Subject
                End With
                RegistrosAgenda.Add(ev)
            Next
        Catch ex As Exception
            ' Wraps the error with the same message and keeps the original as InnerException.
            ' Callers therefore receive a plain Exception and must look at InnerException for the
            ' underlying data error.
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies its arguments straight into a new CustomEvent: Asunto to Subject, Descripcion to
    ''' Description, Lugar to Location, Estado to Status, and the TipoAgenda value to the integer
    ''' idTipo. Modificado is always set False, so a newly built event counts as unedited. Omitted
    ''' optional arguments give a non-Modificable, non-telephone event with an empty
    ''' NumeroExpediente.
    ''' </summary>
    Friend Shared Function CreaEvento(ByVal Asunto As String, ByVal Descripcion As String, ByVal Lugar As String, ByVal Persona As String, ByVal Estado As Integer, ByVal idTipo As bdCOASVD.Estados.TipoAgenda, ByVal HoraInicio As Date, ByVal HoraFin As Date, ByVal HoraCancelacion As Date?, ByVal id As Integer, Optional ByVal Modificable As Boolean = False, Optional CitaTelefonica As Boolean = False, Optional NumeroExpediente As String = "") As CustomEvent
        Try
            Dim cev = New CustomEvent
            cev.Subject = Asunto
            cev.StartTime = HoraInicio
            cev.EndTime = HoraFin
            cev.CancelTime = HoraCancelacion
            cev.Status = Estado
            cev.idTipo = idTipo
            cev.Description = Descripcion
            cev.Location = Lugar
            cev.Modificable = Modificable
            cev.Persona = Persona
            cev.NumeroExpediente = NumeroExpediente
            cev.CitaTelefonica = CitaTelefonica
            cev.id = id
            cev.Modificado = False
            Return cev
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function

End Class
''' <summary>
''' Holds one agenda entry. Every property reads and writes its own field with no checks, so an
''' EndTime before StartTime, Nothing strings or an idTipo outside TipoAgenda are all kept as given.
''' CancelTime is Nothing for an event with no cancellation.
''' </summary>
Friend Class CustomEvent
    Private start As DateTime
    Private [end] As DateTime
    Private Cancel As Date?
    Private subject_Renamed As String
    Private status_Renamed As Integer
    Private description_Renamed As String
    Private idTipo_Renamed As Integer
    Private location_Renamed As String
    Private allday_Renamed As Boolean
    Private eventType_Renamed As Integer
    Private recurrenceInfo_Renamed As String
    Private reminderInfo_Renamed As String
    Private Modificable_Renamed As Boolean
    Private id_Renamed As Integer
    Private Persona_Renamed As String
    Private CitaTelefonica_Renamed As Boolean
    Private NumeroExpediente_Renamed As String
    Private Modificado_Renamed As Boolean
    Public Property CancelTime() As Date?
        Get
            Return Cancel
        End Get
        Set(ByVal value As Date?)
            Cancel = value
        End Set
    End Property
    Public Property StartTime() As DateTime
        Get
            Return start
        End Get
        Set(ByVal value As DateTime)
            start = value
        End Set
    End Property

    Public Property EndTime() As DateTime
        Get
            Return [end]
        End Get
        Set(ByVal value As DateTime)
            [end] = value
        End Set
    End Property

    Public Property Subject() As String
        Get
            Return subject_Renamed
        End Get
        Set(ByVal value As String)
            subject_Renamed = value
        End Set
    End Property

    Public Property Status() As Integer
        Get
            Return status_Renamed
        End Get
        Set(ByVal value As Integer)
            status_Renamed = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return description_Renamed
        End Get
        Set(ByVal value As String)
            description_Renamed = value
        End Set
    End Property

    Public Property idTipo() As Integer
        Get
            Return idTipo_Renamed
        End Get
        Set(ByVal value As Integer)
            idTipo_Renamed = value
        End Set
    End Property

    Public Property Location() As String
        Get
            Return location_Renamed
        End Get
        Set(ByVal value As String)
            location_Renamed = value
        End Set
    End Property

    Public Property AllDay() As Boolean
        Get
            Return allday_Renamed
        End Get
        Set(ByVal value As Boolean)
            allday_Renamed = value
        End Set
    End Property

    Public Property EventType() As Integer
        Get
            Return eventType_Renamed
        End Get
        Set(ByVal value As Integer)
            eventType_Renamed = value
        End Set
    End Property

    Public Property RecurrenceInfo() As String
        Get
            Return recurrenceInfo_Renamed
        End Get
        Set(ByVal value As String)
            recurrenceInfo_Renamed = value
        End Set
    End Property

    Public Property ReminderInfo() As String
        Get
            Return reminderInfo_Renamed
        End Get
        Set(ByVal value As String)
            reminderInfo_Renamed = value
        End Set
    End Property

    Public Property Modificable() As Boolean
        Get
            Return Modificable_Renamed
        End Get
        Set(ByVal value As Boolean)
            Modificable_Renamed = value
        End Set
    End Property

    ''' <summary>
    ''' Starts False and is also set False explicitly by CreaEvento. No setter in this class changes
    ''' it, so it becomes True only when other code assigns it.
    ''' </summary>
    Public Property Modificado() As Boolean
        Get
            Return Modificado_Renamed
        End Get
        Set(ByVal value As Boolean)
            Modificado_Renamed = value
        End Set
    End Property

    Public Property id() As Integer
        Get
            Return id_Renamed
        End Get
        Set(ByVal value As Integer)
            id_Renamed = value
        End Set
    End Property
    Public Property Persona() As String
        Get
            Return Persona_Renamed
        End Get
        Set(ByVal value As String)
            Persona_Renamed = value
        End Set
    End Property

    Public Property CitaTelefonica() As Boolean
        Get
            Return CitaTelefonica_Renamed
        End Get
        Set(ByVal value As Boolean)
            CitaTelefonica_Renamed = value
        End Set
    End Property

    Public Property NumeroExpediente() As String
        Get
            Return NumeroExpediente_Renamed
        End Get
        Set(ByVal value As String)
            NumeroExpediente_Renamed = value
        End Set
    End Property
    ''' <summary>
    ''' Casts idTipo to TipoAgenda and replaces underscores with spaces, so a member named A_B reads
    ''' "A B". An idTipo with no matching member comes out as its digits, for example "7".
    ''' </summary>
    Public ReadOnly Property Tipo() As String
        Get
            Return CType(idTipo, bdCOASVD.Estados.TipoAgenda).ToString.Replace("_", " ")
        End Get
    End Property
End Class
