' Compile-level stand-in for DevExpress scheduler (DevExpress.Xpf.Scheduler, DevExpress.XtraScheduler): only the types and members that VelreRex
' and its libraries use; members keep state, events can be raised, nothing else.

Namespace DevExpress.XtraScheduler
    Public Interface IIdProvider
        Sub SetId(id As Object)
    End Interface
    Public Class Appointment
        Implements IIdProvider
        Public Property Subject As String
        Public Property Description As String
        Public Property Location As String
        Public Property Start As DateTime
        Public Property [End] As DateTime
        Public Property AllDay As Boolean
        Public Property LabelKey As Object
        Public ReadOnly Property CustomFields As CustomFieldCollection = New CustomFieldCollection()
        Private _id As Object
        Public ReadOnly Property Id As Object
            Get
                Return _id
            End Get
        End Property
        Public Sub SetId(id As Object) Implements IIdProvider.SetId
            _id = id
        End Sub
        Public ReadOnly Property Duration As TimeSpan
            Get
                Return [End] - Start
            End Get
        End Property
    End Class
    Public Class CustomFieldCollection
        Private ReadOnly _values As New Dictionary(Of String, Object)
        Default Public Property Item(name As String) As Object
            Get
                Dim v As Object = Nothing
                _values.TryGetValue(name, v)
                Return v
            End Get
            Set(value As Object)
                _values(name) = value
            End Set
        End Property
    End Class
    Public Class AppointmentLabel
        Public Property Id As Object
        Public Property DisplayName As String
        Public Property MenuCaption As String
        Public Property Color As Color
    End Class
    Public Class AppointmentStatus
        Public Property Id As Object
        Public Property DisplayName As String
        Public Property MenuCaption As String
    End Class
    Public Class AppointmentLabelCollection
        Inherits List(Of AppointmentLabel)
        Public Function CreateNewLabel(id As Object, displayName As String, menuCaption As String, color As Color) As AppointmentLabel
            Return New AppointmentLabel() With {.Id = id, .DisplayName = displayName, .MenuCaption = menuCaption, .Color = color}
        End Function
    End Class
    Public Class AppointmentStatusCollection
        Inherits List(Of AppointmentStatus)
    End Class
    Public Class AppointmentEventArgs
        Inherits EventArgs
        Public Property Appointment As Appointment
    End Class
    Public Class AppointmentOperationEventArgs
        Inherits AppointmentEventArgs
        Public Property Allow As Boolean = True
    End Class
    Public Class AppointmentResizeEventArgs
        Inherits EventArgs
        Public Property Allow As Boolean = True
        Public Property Handled As Boolean
        Public Property EditedAppointment As Appointment
    End Class
    Public Class AppointmentDragEventArgs
        Inherits EventArgs
        Public Property Allow As Boolean = True
        Public Property Handled As Boolean
        Public Property EditedAppointment As Appointment
    End Class
    Public Delegate Sub AppointmentOperationEventHandler(sender As Object, e As AppointmentOperationEventArgs)
    Public Delegate Sub AppointmentResizeEventHandler(sender As Object, e As AppointmentResizeEventArgs)
    Public Delegate Sub AppointmentDragEventHandler(sender As Object, e As AppointmentDragEventArgs)
    Public Class PersistentObjectEventArgs
        Inherits EventArgs
        Public Property [Object] As Object
    End Class
    Public Class PersistentObjectCancelEventArgs
        Inherits PersistentObjectEventArgs
        Public Property Cancel As Boolean
    End Class
    Public Delegate Sub PersistentObjectCancelEventHandler(sender As Object, e As PersistentObjectCancelEventArgs)
    Public Enum SchedulerViewType
        Day
        WorkWeek
        Week
        Month
        Timeline
        FullWeek
        Gantt
        Agenda
    End Enum
End Namespace

Namespace DevExpress.Xpf.Scheduler
    Public Class SchedulerControl
        Inherits Control
        Public ReadOnly Property Storage As SchedulerStorage = New SchedulerStorage()
        Public Property ActiveViewType As DevExpress.XtraScheduler.SchedulerViewType
        Public Property Start As DateTime
        Public Event AppointmentResizing As DevExpress.XtraScheduler.AppointmentResizeEventHandler
        Public Event AppointmentResized As DevExpress.XtraScheduler.AppointmentResizeEventHandler
        Public Event AppointmentDrag As DevExpress.XtraScheduler.AppointmentDragEventHandler
        Public Event AppointmentDrop As DevExpress.XtraScheduler.AppointmentDragEventHandler
        Public Event AllowAppointmentDelete As DevExpress.XtraScheduler.AppointmentOperationEventHandler
        Public Event PopupMenuShowing As SchedulerMenuEventHandler
        Public Event EditAppointmentFormShowing As EditAppointmentFormEventHandler
    End Class
    Public Class SchedulerStorage
        Public ReadOnly Property AppointmentStorage As AppointmentStorage = New AppointmentStorage()
        Public Event AppointmentDeleting As DevExpress.XtraScheduler.PersistentObjectCancelEventHandler
        ''' <summary>
        ''' BeginUpdate and EndUpdate do nothing in this stub, so there is no batching of changes.
        ''' </summary>
        Public Sub BeginUpdate()
        End Sub
        Public Sub EndUpdate()
        End Sub
    End Class
    Public Class AppointmentStorage
        Public Property DataSource As Object
        Public ReadOnly Property Labels As DevExpress.XtraScheduler.AppointmentLabelCollection = New DevExpress.XtraScheduler.AppointmentLabelCollection()
        Public ReadOnly Property Statuses As DevExpress.XtraScheduler.AppointmentStatusCollection = New DevExpress.XtraScheduler.AppointmentStatusCollection()
    End Class
    Public Class SchedulerUICommand
    End Class
    Public Class SchedulerPopupMenu
        Inherits DevExpress.Xpf.Bars.PopupMenu
    End Class
    Public Class SchedulerMenuEventArgs
        Inherits EventArgs
        Public Property Menu As SchedulerPopupMenu
    End Class
    Public Class EditAppointmentFormEventArgs
        Inherits EventArgs
        Public Property Appointment As DevExpress.XtraScheduler.Appointment
        Public Property Form As FrameworkElement
        Public Property Cancel As Boolean
    End Class
    Public Delegate Sub SchedulerMenuEventHandler(sender As Object, e As SchedulerMenuEventArgs)
    Public Delegate Sub EditAppointmentFormEventHandler(sender As Object, e As EditAppointmentFormEventArgs)
End Namespace

Namespace DevExpress.Xpf.Scheduler.UI
    Public Class AppointmentFormController
        Public Property Control As SchedulerControl
        Public Property Subject As String
        Public Property Description As String
        Public Property Start As DateTime
        Public Property [End] As DateTime
        Public Property DisplayStart As DateTime
        Public Property DisplayEnd As DateTime
        Public Property DisplayStartDate As DateTime
        Public Property DisplayEndDate As DateTime
        Public Property DisplayStartTime As TimeSpan
        Public Property DisplayEndTime As TimeSpan
        ''' <summary>
        ''' EditedAppointmentCopy is a new blank appointment, and the constructor uses apt only to
        ''' set IsNewAppointment. Subject, Start, End and the other properties are not filled from
        ''' it. In DevExpress, the controller starts from a copy of the edited appointment's values.
        ''' </summary>
        Public ReadOnly Property EditedAppointmentCopy As DevExpress.XtraScheduler.Appointment = New DevExpress.XtraScheduler.Appointment()
        Public ReadOnly Property IsNewAppointment As Boolean
        Public Sub New(control As SchedulerControl, apt As DevExpress.XtraScheduler.Appointment)
            Me.Control = control
            _IsNewAppointment = apt Is Nothing OrElse apt.Id Is Nothing
        End Sub
        ''' <summary>
        ''' ApplyChanges writes nothing back to any appointment in this stub. In DevExpress, it
        ''' applies the form's edits to the appointment in storage.
        ''' </summary>
        Public Sub ApplyChanges()
        End Sub
    End Class
    Public Class SchedulerFormBehavior
        Public Shared ReadOnly TitleProperty As DependencyProperty = DependencyProperty.RegisterAttached("Title", GetType(String), GetType(SchedulerFormBehavior))
        Public Shared Function GetTitle(element As DependencyObject) As String
            Return CType(element.GetValue(TitleProperty), String)
        End Function
        Public Shared Sub SetTitle(element As DependencyObject, value As String)
            element.SetValue(TitleProperty, value)
        End Sub
        ''' <summary>
        ''' Close does nothing here, where DevExpress closes the form hosting the element.
        ''' </summary>
        Public Shared Sub Close(element As DependencyObject, dialogResult As Boolean)
        End Sub
    End Class
End Namespace
