' A WPF form for editing one DevExpress scheduler appointment. ucRegistroAgenda wraps the
' appointment in a CustomAppointmentFormController, which exposes custom fields of the edited copy
' as typed properties. New appointments get default type, person and editability, written to both
' the copy and the original. On accept the form checks the times and applies the controller inside
' a storage update block. It then copies custom fields back, rebuilds the subject, calls the
' optional callback and closes the form.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Scheduler
Imports DevExpress.Xpf.Scheduler.UI
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraScheduler.Native
Imports DevExpress.XtraScheduler.UI
Imports bdCOASVD
Imports DevExpress.Xpf.Core
Imports tsWPF

Public Class ucRegistroAgenda

    ''' <summary>
    ''' Callback passed to the constructor and called after a successful accept with the appointment
    ''' and whether it was new; it may be Nothing.
    ''' </summary>
    Private FuncionDelegadoDespuesEditar As Agenda.DelegadoDespuesEditar

    ''' <summary>
    ''' These fields back the public properties, whose setters are private, so they are assigned
    ''' only in the constructor.
    ''' </summary>
    Private privateController As CustomAppointmentFormController
    Private privateControl As SchedulerControl
    Private privateAppointment As DevExpress.XtraScheduler.Appointment

    Public Property Controller As CustomAppointmentFormController
        Get
            Return privateController
        End Get
        Private Set(ByVal value As CustomAppointmentFormController)
            privateController = value
        End Set
    End Property

    Public Property Control As SchedulerControl
        Get
            Return privateControl
        End Get
        Private Set(ByVal value As SchedulerControl)
            privateControl = value
        End Set
    End Property

    Public Property Appointment As DevExpress.XtraScheduler.Appointment
        Get
            Return privateAppointment
        End Get
        Private Set(ByVal value As DevExpress.XtraScheduler.Appointment)
            privateAppointment = value
        End Set
    End Property

    ''' <summary>
    ''' Follows the current culture's long time pattern, so a culture whose pattern is "H:mm:ss"
    ''' yields that exact string.
    ''' </summary>
    Public ReadOnly Property TimeEditMask As String
        Get
            Return CultureInfo.CurrentCulture.DateTimeFormat.LongTimePattern
        End Get
    End Property

    Public Sub New(ByVal control As SchedulerControl, ByVal apt As DevExpress.XtraScheduler.Appointment, DelegadoDespuesEditar As Agenda.DelegadoDespuesEditar)
        MyBase.New()
        InitializeComponent()
        ' The null checks run after InitializeComponent, so the visual tree is already built when
        ' they throw.
        If control Is Nothing Then Throw New ArgumentNullException("control")
        If apt Is Nothing Then Throw New ArgumentNullException("apt")
        Me.Control = control
        Me.Controller = New CustomAppointmentFormController(control, apt)
        Me.Appointment = apt

        ' For a new appointment the subject is the enum name with underscores turned into spaces,
        ' so Persona gives "Persona".
        If Controller.IsNewAppointment Then
            SchedulerFormBehavior.SetTitle(Me, "Nuevo Registro de Agenda")
            Controller.Subject = Estados.TipoAgenda.Persona.ToString().Replace("_", " ")
            Controller.Modificable = True
            Controller.idTipo = Estados.TipoAgenda.Persona
            ' The database context is only used to resolve the person's name. When
            ' Utilidades.idPersona is Nothing, Utilidades.Usuario is used without a query. First
            ' throws if no person has that id.
            Using contexto As COASVDEntities = Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)

                Controller.Persona = If(Utilidades.idPersona Is Nothing, Utilidades.Usuario, contexto.Personas.First(Function(x) x.idPersona = Utilidades.idPersona.Value).ApellidosNombre)
            End Using
            ' The defaults are also written to the original appointment, because Ok_button_Click
            ' later reads these fields from it rather than from the copy.
            Appointment.CustomFields.Item("Persona") = Controller.Persona
            Appointment.CustomFields.Item("idTipo") = Estados.TipoAgenda.Persona
            Appointment.CustomFields.Item("Modificable") = True
        Else
            SchedulerFormBehavior.SetTitle(Me, "Registro de Agenda - [" + Appointment.Subject + "]")
        End If

        FuncionDelegadoDespuesEditar = DelegadoDespuesEditar

    End Sub

    Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Accept is enabled only when Modificable is True, and Convert.ToBoolean turns a missing
        ' field into False.
        btAceptar.IsEnabled = Controller.Modificable
        teDescripcion.Focus()
    End Sub
    Private Sub Ok_button_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btAceptar.Click
        btAceptar.Focus()

        ' Both checks show a message and keep the form open. The start-after-end check runs first,
        ' then the end-before-now check.
        If Controller.Start > Controller.End Then
            DXMessageBox.Show("La Hora de inicio no puede ser mayor a la de fin", "Atención")
            Exit Sub
        End If

        If Controller.End < Now Then
            DXMessageBox.Show("La Hora de fin no puede ser anterior a la hora actual", "Atención")
            Exit Sub
        End If

        ' Read before ApplyChanges so that the callback learns whether the appointment was new
        ' when editing began.
        Dim EsNuevaCita = Controller.IsNewAppointment

        ' Everything up to EndUpdate is batched in one storage update.
        Controller.Control.Storage.BeginUpdate()
        Controller.ApplyChanges()

        'Forzar el cambio de hora a partir de los valores DisplayStartTime y DisplayEndTime
        Controller.Start = New Date(Appointment.Start.Date.Year, Appointment.Start.Date.Month, Appointment.Start.Date.Day, Controller.DisplayStartTime.Hours, Controller.DisplayStartTime.Minutes, 0)
        ' The date always comes from Appointment.Start, and only hours and minutes come from the
        ' display times, with seconds zeroed. For example, DisplayStartTime 9:30:45 gives that day
        ' at 09:30:00. The end is also placed on the start date.
        Controller.DisplayStart = Controller.Start
        Controller.DisplayStartDate = Controller.Start
        Controller.End = New Date(Appointment.Start.Date.Year, Appointment.Start.Date.Month, Appointment.Start.Date.Day, Controller.DisplayEndTime.Hours, Controller.DisplayEndTime.Minutes, 0)
        Controller.DisplayEnd = Controller.End
        Controller.DisplayEndDate = Controller.End

        ' Custom fields are copied from the original appointment back into the controller's copy.
        ' The Persona read here feeds the subject below.
        Controller.idTipo = Appointment.CustomFields.Item("idTipo")
        Controller.NumeroExpediente = Appointment.CustomFields.Item("NumeroExpediente")
        Controller.CitaTelefonica = Appointment.CustomFields.Item("CitaTelefonica")
        Controller.Persona = Appointment.CustomFields.Item("Persona")

        ' For Persona "X", the subject becomes "RESERVADO POR X PARA EL DEPARTAMENTO".
        Controller.Subject = "RESERVADO POR " + Controller.Persona + " PARA EL DEPARTAMENTO"

        Controller.Description = Appointment.Description
        ' The label key takes the numeric type, so the appointment's label follows idTipo.
        Appointment.LabelKey = Controller.idTipo
        Controller.Control.Storage.EndUpdate()

        ' The callback runs after EndUpdate and before the form closes with a True result.
        If Not FuncionDelegadoDespuesEditar Is Nothing Then FuncionDelegadoDespuesEditar(Appointment, EsNuevaCita)

        SchedulerFormBehavior.Close(Me, True)
    End Sub

    ''' <summary>
    ''' Closes with False without calling ApplyChanges, so none of the edits reach the storage.
    ''' </summary>
    Private Sub Cancel_button_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        SchedulerFormBehavior.Close(Me, False)
    End Sub
End Class

''' <summary>
''' Typed access to the appointment's custom fields. Each property getter reads
''' EditedAppointmentCopy through a protected Get helper, and each setter writes the copy's field
''' under the same key.
''' </summary>
Public Class CustomAppointmentFormController
    Inherits DevExpress.Xpf.Scheduler.UI.AppointmentFormController

    Public Property Modificable As Boolean
        Get
            Return GetModificable(EditedAppointmentCopy)
        End Get
        Set(ByVal value As Boolean)
            EditedAppointmentCopy.CustomFields.Item("Modificable") = value
        End Set
    End Property

    Public Property Modificado As Boolean
        Get
            Return GetModificado(EditedAppointmentCopy)
        End Get
        Set(ByVal value As Boolean)
            EditedAppointmentCopy.CustomFields.Item("Modificado") = value
        End Set
    End Property

    Public Property Persona As String
        Get
            Return GetPersona(EditedAppointmentCopy)
        End Get
        Set(ByVal value As String)
            EditedAppointmentCopy.CustomFields.Item("Persona") = value
        End Set
    End Property

    Public Property Tipo As String
        Get
            Return GetTipo(EditedAppointmentCopy)
        End Get
        Set(ByVal value As String)
            EditedAppointmentCopy.CustomFields.Item("Tipo") = value
        End Set
    End Property

    Public Property idTipo As Integer
        Get
            Return GetidTipo(EditedAppointmentCopy)
        End Get
        Set(ByVal value As Integer)
            EditedAppointmentCopy.CustomFields.Item("idTipo") = value
        End Set
    End Property

    Public Property NumeroExpediente As String
        Get
            Return GetNumeroExpediente(EditedAppointmentCopy)
        End Get
        Set(ByVal value As String)
            EditedAppointmentCopy.CustomFields.Item("NumeroExpediente") = value
        End Set
    End Property

    Public Property CitaTelefonica As Boolean
        Get
            Return GetCitaTelefonica(EditedAppointmentCopy)
        End Get
        Set(ByVal value As Boolean)
            EditedAppointmentCopy.CustomFields.Item("CitaTelefonica") = value
        End Set
    End Property

    Public Sub New(ByVal control As SchedulerControl, ByVal apt As Appointment)
        MyBase.New(control, apt)
    End Sub

    ''' <summary>
    ''' The Get helpers use System.Convert, so a missing field (Nothing) gives False, an empty
    ''' string or 0. A value that cannot be converted throws.
    ''' </summary>
    Protected Function GetModificable(ByVal apt As Appointment) As Boolean
        Return System.Convert.ToBoolean(apt.CustomFields.Item("Modificable"))
    End Function

    Protected Function GetModificado(ByVal apt As Appointment) As Boolean
        Return System.Convert.ToBoolean(apt.CustomFields.Item("Modificado"))
    End Function

    Protected Function GetPersona(ByVal apt As Appointment) As String
        Return System.Convert.ToString(apt.CustomFields.Item("Persona"))
    End Function

    Protected Function GetTipo(ByVal apt As Appointment) As String
        Return System.Convert.ToString(apt.CustomFields.Item("Tipo"))
    End Function

    ''' <summary>
    ''' idTipo is also used as the label key, so the value read here sets the label of a saved
    ''' appointment.
    ''' </summary>
    Protected Function GetidTipo(ByVal apt As Appointment) As Integer
        Return System.Convert.ToInt32(apt.CustomFields.Item("idTipo"))
    End Function

    Protected Function GetNumeroExpediente(ByVal apt As Appointment) As String
        Return System.Convert.ToString(apt.CustomFields.Item("NumeroExpediente"))
    End Function

    Protected Function GetCitaTelefonica(ByVal apt As Appointment) As Boolean
        Return System.Convert.ToBoolean(apt.CustomFields.Item("CitaTelefonica"))
    End Function


End Class
