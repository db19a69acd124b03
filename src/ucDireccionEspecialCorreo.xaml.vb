' Code-behind for a view that shows two recipient lists for one concurso. The constructor keeps
' the iConcursos, builds the XAML, then CargarDirecciones asks servidor.BBDD_tbMensajeEntrante for
' both lists by IdConcurso and sets each as the DataContext of its own control.
' AuxDestinatariosCorreo is a separate bindable row with a name, an email and a selection flag,
' and each setter raises a change notice.
Imports ComunSolderel
Imports DevExpress.Xpf.Grid

Public Class ucDireccionEspecialCorreo

#Region " PROPIEDADES "
    Public oConcurso As iConcursos
#End Region

#Region " METODOS "
    Public Sub New(ByVal oConcurso As iConcursos)
        MyBase.New()
        Me.oConcurso = oConcurso
        ' InitializeComponent must run before CargarDirecciones, because the controls it fills are
        ' created here.
        Me.InitializeComponent()

        CargarDirecciones()
    End Sub
    Private Sub CargarDirecciones()
        Dim DestinatarioPersonas = servidor.BBDD_tbMensajeEntrante.ObtenerDestinatariosComunicacionInterna(oConcurso.IdConcurso)
        dcDestinatariosComunicacion.DataContext = DestinatarioPersonas

        Dim DestinatariosDep = servidor.BBDD_tbMensajeEntrante.ObtenerDestinatariosDepComunicacionInterna(oConcurso.IdConcurso)
        dcDestinatariosDepComunicacion.DataContext = DestinatariosDep

    End Sub
#End Region

#Region " EVENTOS "

#End Region

End Class
Public Class AuxDestinatariosCorreo
    Inherits ComunSolderel.bNotificador

    Private _Nombre As String
    Public Property Nombre As String
        Get
            Return _Nombre
        End Get
        Set(value As String)
            _Nombre = value
            RaisePropertyChanged(NameOf(Nombre))
        End Set
    End Property

    Private _Email As String
    Public Property Email As String
        Get
            Return _Email
        End Get
        Set(value As String)
            _Email = value
            RaisePropertyChanged(NameOf(Email))
        End Set
    End Property

    Private _AñadirSeleccion As Boolean
    Public Property AñadirSeleccion As Boolean
        Get
            Return _AñadirSeleccion
        End Get
        Set(value As Boolean)
            ' The value is stored before RaisePropertyChanged, so listeners that read the property
            ' see the new state.
            _AñadirSeleccion = value
            RaisePropertyChanged(NameOf(AñadirSeleccion))
        End Set
    End Property
End Class
