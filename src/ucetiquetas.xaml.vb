' Maintenance screen for tag records, hosted by the tsUserControl base. ObtieneBD opens both
' contexts, and the other members depend on them. ObtienePermisos reads permissions through bdc.
' EstableceDCPrincipal loads the tags from bd, ordered by Descripcion, into a BindingList that
' feeds the grid. The New button calls AddNew, and the AddingNew handler creates the entity and
' registers it in bd.
Imports System.ComponentModel
Imports System.Windows.Controls
Imports tsWPF
Imports tsWPF.Comun


Public Class ucEtiquetas
    Inherits tsUserControl
    ''' <summary>
    ''' WithEvents is needed for the AddingNew handler to be attached to this list.
    ''' </summary>
    Private WithEvents blEtiquetas As BindingList(Of bdOficinaConcursos.etiquetas)
    Private bdc As bdCOASVD.COASVDEntities
    Private bd As bdOficinaConcursos.OFICINACONCURSOSEntities
    Public Overrides Sub Cargado()
        ContenedorAplicacion.btGuardar.IsVisible = True
        ContenedorAplicacion.siEstado.IsVisible = False
        GridBusqueda = gcEtiquetas
    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        ' Needs bd, so ObtieneBD must already have run; the list is rebuilt from the database on
        ' each call.
        blEtiquetas = Obtienebl(Of bdOficinaConcursos.etiquetas)((From x In bd.etiquetas Order By x.Descripcion).ToList)
        gcEtiquetas.ItemsSource = blEtiquetas
        Return EstadosAplicacion.Correcto
    End Function
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
    End Sub
    Public Overrides Sub EstableceTitulo()
        ''Estableceremos el título de nuestra ventana
        Me.docpanel.Caption = "Etiquetas"
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual() As String
        Get
            Return "Etiquetas"
        End Get

    End Property

    Public Overrides ReadOnly Property NombreTablaBase() As String
        Get
            Return "etiquetas"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Etiquetas"
        End Get
    End Property

    Public Overrides Function ObtieneBD() As Object
        Me.bdc = bdCOASVD.Utilidades.NuevaConexion()
        Me.bd = bdOficinaConcursos.Utilidades.NuevaConexion()
        Return Me.bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Uses bdc from ObtieneBD, checking the current user against the "AP.OFICINACONCURSOS"
        ' key.
        Dim permisos = bdCOASVD.permisos.ObtienePermisos(Me.bdc, "AP.OFICINACONCURSOS", bdCOASVD.Utilidades.idUsuario)
        Return permisos
    End Function

    Private Sub ucFiestas_BotonNuevoPulsado() Handles Me.BotonNuevoPulsado
        ' AddNew raises AddingNew, which supplies the object to add.
        blEtiquetas.AddNew()
    End Sub

    Private Sub blEtiquetas_AddingNew(ByVal sender As System.Object, ByVal e As System.ComponentModel.AddingNewEventArgs) Handles blEtiquetas.AddingNew

        Dim etiq As New bdOficinaConcursos.etiquetas()
        ' Setting NewObject makes the list add this instance, and AddObject puts the same instance
        ' into the context's etiquetas set, so the grid row and the context hold one entity.
        e.NewObject = etiq
        bd.etiquetas.AddObject(etiq)
    End Sub

End Class
