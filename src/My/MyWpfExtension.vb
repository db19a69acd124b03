' Supplies the My.Application, My.Computer, My.User, My.Windows and My.Log shortcuts for this WPF
' project whenever _MyType is not "Empty". Computer, User, Log and the MyWindows container each
' come from a ThreadSafeObjectProvider, which hands out one instance per thread. A worker thread
' therefore gets its own MyWindows and its own default windows. MyWindows keeps one lazily created
' default instance of each of four window classes. Reading a property builds the window on first
' use through Create__Instance__, and assigning Nothing drops the reference so the next read
' builds a fresh one.
#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for WPF projects.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyWpfExtension
        ''' <summary>
        ''' HideModuleName on the module lets code write My.Computer instead of
        ''' My.MyWpfExtension.Computer. Each provider below is created once with the module, but
        ''' every GetInstance call returns the instance belonging to the calling thread.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)()
        Private s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)()
        Private s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)()

#Region "My.Application"
        ''' <summary>
        ''' Returns the Application object for the current WPF application.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Application() As Global.VelreRex.Application
            Get
                ' Returns Nothing when there is no current WPF Application, and throws
                ' InvalidCastException if the current one is not VelreRex.Application.
                Return CType(Global.System.Windows.Application.Current, Global.VelreRex.Application)
            End Get
        End Property

#End Region

#Region "My.Computer"
        ''' <summary>
        ''' A helper type that can be used to access various functions that pertain to the current operating system and hardware.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return s_Computer.GetInstance()
            End Get
        End Property

#End Region

#Region "My.User"
        ''' <summary>
        ''' Returns information about the current user.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                Return s_User.GetInstance()
            End Get
        End Property
#End Region

#Region "My.Windows"
        ''' <summary>
        ''' Contains the Windows for this Application.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Windows() As MyWindows
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                ' Because s_Windows is per thread, a default window created on one thread is not
                ' reachable through My.Windows on another thread.
                Return s_Windows.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' Declared after the Windows property that reads it. Module fields are all initialised
        ''' before any member runs, so this order has no effect.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Private s_Windows As New ThreadSafeObjectProvider(Of MyWindows)()

        ''' <summary>
        ''' Provides strongly-typed access to all Windows.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        Friend NotInheritable Class MyWindows
            ''' <summary>
            ''' Used to prevent infinite recursion when instantiating the default instance of a singleton form.
            ''' </summary>
            <Global.System.ThreadStatic()> _
            Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable
            ''' <summary>
            ''' These are the backing fields for the four default windows. Nothing means the window
            ''' has not been created yet or has been reset, and the matching property creates it on
            ''' demand. The fields are Public but hidden from IntelliSense, so reads normally go
            ''' through the properties.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_dxwClaseRegistroEntrada As dxwClaseRegistroEntrada
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_dxwContrasenna As dxwContrasenna
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_dxwEstadoTramite As dxwEstadoTramite
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_dxwInicio As dxwInicio
            ''' <summary>
            ''' Returns instance unchanged when it already exists. Otherwise it records T in the
            ''' thread's s_WindowBeingCreated table, builds the window with New T, and removes T
            ''' again in Finally. The table is created here, lazily, because an initialiser on a
            ''' ThreadStatic field would run only for the first thread. Example: reading
            ''' My.Windows.dxwInicio inside dxwInicio's constructor finds the field still Nothing,
            ''' since New has not returned. It then sees dxwInicio already in the table and throws
            ''' instead of recursing forever.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Overloads Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(instance As T) As T
                If instance Is Nothing Then
                    If s_WindowBeingCreated IsNot Nothing Then
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                            Throw New InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        s_WindowBeingCreated = New Global.System.Collections.Hashtable()
                    End If
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    Try
                        Return New T()
                    Finally
                        ' Removing T in Finally means a constructor that throws does not leave T
                        ' marked. Otherwise every later read of that property would throw the
                        ' recursion error.
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                Else
                    Return instance
                End If
            End Function
            ''' <summary>
            ''' Only clears the caller's field through ByRef. The window is not closed or disposed
            ''' here, so an open window stays open after its property is set to Nothing.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Overloads Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                instance = Nothing
            End Sub
            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Sub New()
                MyBase.New()
            End Sub
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function Equals(o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode
            End Function
            ''' <summary>
            ''' Shadows GetType so that MyWindows reports its own type. Together with the hidden
            ''' Equals, GetHashCode and ToString overrides, this keeps these object members out of
            ''' IntelliSense for My.Windows.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Friend Overloads Function [GetType]() As Global.System.Type
                Return GetType(MyWindows)
            End Function
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function ToString() As String
                Return MyBase.ToString
            End Function

            ''' <summary>
            ''' The getter stores the result back, so the instance created on the first read is
            ''' reused afterwards. The setter accepts only Nothing: assigning the current value
            ''' returns at once, any other non-Nothing window throws ArgumentException, and Nothing
            ''' clears the field. The other three window properties follow the same pattern.
            ''' </summary>
            Public Property dxwClaseRegistroEntrada() As dxwClaseRegistroEntrada
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    m_dxwClaseRegistroEntrada = Create__Instance__(m_dxwClaseRegistroEntrada)
                    Return m_dxwClaseRegistroEntrada
                End Get
                <Global.System.Diagnostics.DebuggerHidden()> _
                Set(value As dxwClaseRegistroEntrada)
                    ' Checked first, so assigning Nothing when the field is already Nothing, or
                    ' reassigning the same window, does nothing.
                    If value Is m_dxwClaseRegistroEntrada Then Return
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_dxwClaseRegistroEntrada)
                End Set
            End Property

            Public Property dxwContrasenna() As dxwContrasenna
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    m_dxwContrasenna = Create__Instance__(m_dxwContrasenna)
                    Return m_dxwContrasenna
                End Get
                <Global.System.Diagnostics.DebuggerHidden()> _
                Set(value As dxwContrasenna)
                    If value Is m_dxwContrasenna Then Return
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_dxwContrasenna)
                End Set
            End Property

            Public Property dxwEstadoTramite() As dxwEstadoTramite
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    m_dxwEstadoTramite = Create__Instance__(m_dxwEstadoTramite)
                    Return m_dxwEstadoTramite
                End Get
                <Global.System.Diagnostics.DebuggerHidden()> _
                Set(value As dxwEstadoTramite)
                    If value Is m_dxwEstadoTramite Then Return
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_dxwEstadoTramite)
                End Set
            End Property

            Public Property dxwInicio() As dxwInicio
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    m_dxwInicio = Create__Instance__(m_dxwInicio)
                    Return m_dxwInicio
                End Get
                <Global.System.Diagnostics.DebuggerHidden()> _
                Set(value As dxwInicio)
                    If value Is m_dxwInicio Then Return
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_dxwInicio)
                End Set
            End Property
        End Class
#End Region

#Region "My.Log"
        ''' <summary>
        ''' Provides access to the Application's log.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                ' Each thread gets its own Log object from s_Log, so settings changed on one
                ' thread's log do not show on another thread.
                Return s_Log.GetInstance()
            End Get
        End Property
#End Region
    End Module
End Namespace

#End If
