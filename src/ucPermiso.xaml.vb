' A WPF user control edits one permission record for an ApCabLin host, supplying its title, key
' field and table name and building a COASVD entity context. The host passes itself in through
' EstableceApCabLin. The context from ObtieneContexto then backs the rest: ObtieneDataContext
' loads or creates the record and binds its group and user authorizations to two grids, and
' EstableceOrigenDatosAuxiliares fills the group, user and type combo boxes. New authorization
' rows start with every permission flag set to False.
Imports tsWPF
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Settings
''' <summary>
''' Interaction logic for ucPermiso.xaml 
''' </summary>
Public Class ucPermiso : Implements IApCabLin
    ''' <summary>
    ''' Is Nothing until ObtieneContexto assigns it, so the loading, lookup and permission methods
    ''' depend on that call coming first.
    ''' </summary>
    Private bd As bdCOASVD.COASVDEntities

    ''' <summary>
    ''' Declared WithEvents so the ValidarControl handler below attaches whenever EstableceApCabLin
    ''' assigns the host.
    ''' </summary>
    Private WithEvents apCL As ApCabLin

    Private Sub ucpersona_ValidarControl(sender As Object, e As DevExpress.Xpf.Editors.ValidationEventArgs, ByRef ev As tsWPF.ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles apCL.ValidarControl
        ' Resolved late-bound through the sender's parent; when no PropiedadesTS is found,
        ' validation is skipped.
        Dim tsCmp As PropiedadesTS = sender.parent.propiedadests
        If tsCmp IsNot Nothing Then
            Dim r As bdCOASVD.permisos = apCL.DataContext
            Select Case tsCmp.NombreCampo.ToLower
                Case Else
            End Select
        End If
    End Sub


    Public ReadOnly Property Titulo As String Implements IApCabLin.Titulo
        Get
            Return "Permiso"
        End Get
    End Property

    Public ReadOnly Property CampoIndice As String Implements IApCabLin.CampoIndice
        Get
            Return "idPermiso"
        End Get
    End Property

    Public ReadOnly Property NombreTablaBase As String Implements IApCabLin.NombreTablaBase
        Get
            Return "permisos"
        End Get
    End Property

    Public Sub EstableceApCabLin(ApCabLin As ApCabLin) Implements IApCabLin.EstableceApCabLin
        apCL = ApCabLin
    End Sub

    Public Function ObtieneContexto(dcn As tsl5.Datos.DatosConexionCliente) As Data.Objects.ObjectContext Implements IApCabLin.ObtieneContexto
        ' Each call replaces bd with a new context, so entities loaded earlier stay attached to
        ' the previous one.
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)

        Return bd
    End Function

    ''' <summary>
    ''' A new group authorization row gets all six permission flags set to False before the user
    ''' edits it.
    ''' </summary>
    Private Sub tvAutorizacionesGrupos_InitNewRow(sender As Object, e As DevExpress.Xpf.Grid.InitNewRowEventArgs) Handles tvAutorizacionesGrupos.InitNewRow
        AutorizacionesGruposGridControl.SetCellValue(e.RowHandle, "PermitirConsultas", False)
        AutorizacionesGruposGridControl.SetCellValue(e.RowHandle, "PermitirNuevos", False)
        AutorizacionesGruposGridControl.SetCellValue(e.RowHandle, "PermitirModificaciones", False)
        AutorizacionesGruposGridControl.SetCellValue(e.RowHandle, "PermitirEliminaciones", False)
        AutorizacionesGruposGridControl.SetCellValue(e.RowHandle, "PermitirImpresiones", False)
        AutorizacionesGruposGridControl.SetCellValue(e.RowHandle, "OtrosPermisos", False)
    End Sub

    ''' <summary>
    ''' Gives new user authorization rows the same all-False defaults as group rows.
    ''' </summary>
    Private Sub tvAutorizacionesUsuarios_InitNewRow(sender As Object, e As DevExpress.Xpf.Grid.InitNewRowEventArgs) Handles tvAutorizacionesUsuarios.InitNewRow
        AutorizacionesUsuariosGridControl.SetCellValue(e.RowHandle, "PermitirConsultas", False)
        AutorizacionesUsuariosGridControl.SetCellValue(e.RowHandle, "PermitirNuevos", False)
        AutorizacionesUsuariosGridControl.SetCellValue(e.RowHandle, "PermitirModificaciones", False)
        AutorizacionesUsuariosGridControl.SetCellValue(e.RowHandle, "PermitirEliminaciones", False)
        AutorizacionesUsuariosGridControl.SetCellValue(e.RowHandle, "PermitirImpresiones", False)
        AutorizacionesUsuariosGridControl.SetCellValue(e.RowHandle, "OtrosPermisos", False)
    End Sub

    Public Function ObtienePermisos() As Permisos Implements IApCabLin.ObtienePermisos
        ' Screen rights are looked up under the "AP.ADMINISTRADORES" entry for the current user
        ' id.
        Return bdCOASVD.permisos.ObtienePermisos(bd, "AP.ADMINISTRADORES", bdCOASVD.Utilidades.idUsuario)
    End Function

    Public Function ObtieneTituloPestaña() As String Implements IApCabLin.ObtieneTituloPestaña
        ' The tab title comes from CodigoPermiso, so the host's DataContext must already be a
        ' permisos entity.
        Dim r As bdCOASVD.permisos = apCL.DataContext

        Return r.CodigoPermiso
    End Function

    Public Sub EstableceOrigenDatosAuxiliares(Optional BackGround As Boolean = False) Implements IApCabLin.EstableceOrigenDatosAuxiliares
        ' ToList runs the query at once, giving each combo box a sorted in-memory list.
        Dim lGruposUsuarios = bd.gruposusuarios.OrderBy(Function(x) x.Descripcion).ToList
        cbGrupo.ItemsSource = lGruposUsuarios

        Dim lUsuarios = bd.usuarios.OrderBy(Function(x) x.Nombre).ToList
        cbUsuario.ItemsSource = lUsuarios

        ' Only enumerations whose group is "TIPPER" are offered as permission types.
        Dim lTipos = (From e In bd.Enumeraciones
                        Where e.GruposEnumeraciones.Grupo = "TIPPER"
                        Order By e.Descripcion).ToList
        cbTipo.ItemsSource = lTipos

    End Sub

    Public Function ObtieneDataContext(ValorCampoIndice As Object, Optional BackGround As Boolean = False) As Object Implements IApCabLin.ObtieneDataContext
        Dim r As bdCOASVD.permisos
        ' A Nothing key means a new, unsaved record. Any other key is converted to Integer, and
        ' First throws when no row has that id.
        If ValorCampoIndice Is Nothing Then
            r = New bdCOASVD.permisos
        Else
            Dim dsp As Integer = ValorCampoIndice
            r = (From c As bdCOASVD.permisos In bd.permisos
                 Where c.idPermiso = dsp
                 Select c).First
        End If
        ' The grids edit the entity's navigation collections directly, so added or changed rows go
        ' into the same context as the record.
        AutorizacionesGruposGridControl.ItemsSource = r.autorizacionesgrupos
        AutorizacionesUsuariosGridControl.ItemsSource = r.autorizacionesusuarios

        Return r
    End Function

End Class
