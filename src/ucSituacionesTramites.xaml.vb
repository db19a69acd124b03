' Shows the situaciones de trámites table in the gcTipos grid, sorted by Codigo, for editing
' inside the application container. ObtieneBD creates the context held in bd, and
' EstableceDCPrincipal and ObtienePermisos both read that field, so ObtieneBD has to run before
' either of them.
Imports System.Windows.Media.Effects
Imports System.Windows.Media.Animation
Imports bdCOASVD
Imports tsWPF
Imports System.Windows.Threading

Public Class ucSituacionesTramites
    Inherits tsUserControl

    Private bd As COASVDEntities

    Sub New()
        InitializeComponent()
    End Sub

    Public Overrides Sub Cargado()
        ContenedorAplicacion.btGuardar.IsVisible = True
        ContenedorAplicacion.siEstado.IsVisible = False
        ' The grid that is given the list in EstableceDCPrincipal is also the one registered for
        ' searching.
        GridBusqueda = gcTipos
    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional ByVal Background As Boolean = False,
                                                   Optional ByVal FuerzaNuevo As Boolean = False,
                                                   Optional ByVal Refrescar As Boolean = False) As Comun.EstadosAplicacion

        ' ToList runs the query once, so the grid holds a fixed snapshot; rows added elsewhere
        ' appear only when this method runs again.
        gcTipos.ItemsSource = bd.situacionestramites.OrderBy(Function(x) x.Codigo).ToList

        ' The optional flags are ignored, and the screen always starts in edit mode.
        Return Comun.EstadosAplicacion.Edicion
    End Function

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Situaciones Tramites"
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "Situaciones Tramites"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "situacionestramites"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Estados Tramites"
        End Get
    End Property

    Public Overrides Function ObtieneBD() As Object
        ' Each call replaces bd with a new context, so entities loaded through an earlier context
        ' are no longer tracked by this field.
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim p = bdCOASVD.permisos.ObtienePermisos(Me.bd, "AP.CPP", bdCOASVD.Utilidades.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\registro\ucSituacionesTramites.xaml.vb")
        Return p
    End Function

End Class
