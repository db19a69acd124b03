' Lists every holiday in the grid gcFiestas, newest date first. It opens a ucFiesta tab with the
' current row's id on Enlazar, or with no id for a new record. The bd field is assigned only in
' ObtieneBD, and both EstableceDCPrincipal and ObtienePermisos read it, so ObtieneBD has to run
' first.
Imports tsWPF

Public Class ucFiestas
    Inherits tsWPF.tsUserControl

    Dim bd As bdCOASVD.COASVDEntities

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Overrides Sub Cargado()

    End Sub


    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion
        ' Sorting by Fecha descending puts the latest holiday at the top. ToList fixes the result
        ' at load time.
        Me.gcFiestas.ItemsSource = (From Data In bd.Fiestas Order By Data.Fecha Descending).ToList

        Return Comun.EstadosAplicacion.Busqueda
    End Function


    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Fiestas"
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "Fiestas"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "Fiestas"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Fiestas"
        End Get
    End Property

    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        ObtieneBD = bd
    End Function


    Public Overrides Function ObtienePermisos() As Permisos
        ' The key "AP.FIESTAS" is the same one ucFiesta uses, so the list and the detail screen
        ' get the same permissions.
        Dim PermisosAp = bdCOASVD.permisos.ObtienePermisos(bd, "AP.FIESTAS", bdCOASVD.Utilidades.idUsuario)
        ObtienePermisos = PermisosAp
    End Function


    Private Sub ap_Enlazar(ByVal Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles MyBase.Enlazar

        ' Only the id of the current row is passed on. With no current row, CurrentItem is Nothing
        ' and the access throws.
        Dim idFiesta As Integer = DirectCast(gcFiestas.CurrentItem, bdCOASVD.Fiestas).idFiesta

        AbrirApEnPestaña(New ucFiesta(idFiesta), OtrosParametros)
    End Sub

    Private Sub ucFiestas_BotonNuevoPulsado() Handles Me.BotonNuevoPulsado
        ' Passing Nothing makes ucFiesta create a new record dated today.
        AbrirApEnPestaña(New ucFiesta(Nothing), OtrosParametros)
    End Sub

End Class
