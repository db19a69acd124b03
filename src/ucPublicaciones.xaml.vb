Imports tsWPF

''' <summary>
''' List of the web publications; the search screen of ucPublicacion.
''' </summary>
Public Class ucPublicaciones
    Inherits tsWPF.tsUserControl

    ''' <summary>
    ''' Set only by ObtieneBD. EstableceDCPrincipal and ObtienePermisos read it, so it must be
    ''' assigned before they run.
    ''' </summary>
    Dim bd As bdCOASVD.COASVDEntities

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Overrides Sub Cargado()

    End Sub

    ''' <summary>
    ''' Loads every publication, newest Fecha first. The parameters are ignored, and this screen
    ''' reports the Busqueda state rather than Explorador.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion
        Me.gcPublicaciones.ItemsSource = (From Data In bd.publicaciones Order By Data.Fecha Descending).ToList

        Return Comun.EstadosAplicacion.Busqueda
    End Function

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Publicaciones"
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "publicaciones"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "publicaciones"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Publicaciones"
        End Get
    End Property

    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        ' The result is returned by assigning to the function name, which gives the same result as
        ' Return bd.
        ObtieneBD = bd
    End Function

    Public Overrides Function ObtienePermisos() As Permisos
        ' The rights come from the AP.GESTIONWEB module for the user in
        ' bdCOASVD.Utilidades.idUsuario. Nuevos and Modificar are left as the module grants them,
        ' so creating publications stays possible.
        ObtienePermisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.GESTIONWEB", bdCOASVD.Utilidades.idUsuario)
    End Function

    Private Sub ap_Enlazar(ByVal Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles MyBase.Enlazar
        ' The id comes from the grid's current row, which must be a publications entity for the
        ' DirectCast to succeed.
        Dim idPublicacion As Integer = DirectCast(gcPublicaciones.CurrentItem, bdCOASVD.publicaciones).idPublicacion

        AbrirApEnPestaña(New ucPublicacion(idPublicacion), OtrosParametros)
    End Sub

    Private Sub ucPublicaciones_BotonNuevoPulsado() Handles Me.BotonNuevoPulsado
        ' Handles the new button by opening ucPublicacion in a tab with Nothing in place of an id.
        AbrirApEnPestaña(New ucPublicacion(Nothing), OtrosParametros)
    End Sub

End Class
