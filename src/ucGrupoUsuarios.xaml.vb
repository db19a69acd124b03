' Edits a single user group in a header/lines host. The host hands itself over through
' EstableceApCabLin, and ObtieneContexto creates the entity context kept in bd, which the other
' members then read through. ObtieneDataContext loads the group by its idGrupo, or builds a new
' one when no key is given, and binds the users grid to that group's usuarios collection.
' EstableceOrigenDatosAuxiliares fills the leGrupo lookup with every gruposmenus row.
' ObtienePermisos and both data loaders use bd, so ObtieneContexto must run before them.
Imports System.Windows.Controls
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports tsWPF
Imports bdCOASVD

Public Class ucGrupoUsuarios
    Implements IApCabLin
    Dim bd As COASVDEntities

    Private WithEvents apCL As ApCabLin
    ''' <summary>
    ''' sender is typed Object, so parent and propiedadests are resolved late-bound at run time; a
    ''' control whose parent has no PropiedadesTS skips the field check.
    ''' </summary>
    Private Sub ucgruposusuarios_ValidarControl(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.ValidationEventArgs, ByRef ev As ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles apCL.ValidarControl
        Dim pts As PropiedadesTS = sender.parent.propiedadests
        If Not pts Is Nothing Then
            Dim t = CType(apCL.DataContext, bdCOASVD.gruposusuarios)
            Select Case pts.NombreCampo.ToLower
            End Select
        End If
    End Sub

    Public ReadOnly Property Titulo As String Implements IApCabLin.Titulo
        Get
            Return "GrupoUsuarios"
        End Get
    End Property

    Public ReadOnly Property CampoIndice As String Implements IApCabLin.CampoIndice
        Get
            Return "idGrupo"
        End Get
    End Property

    Public ReadOnly Property NombreTablaBase As String Implements IApCabLin.NombreTablaBase
        Get
            Return "gruposusuarios"
        End Get
    End Property

    Public Sub EstableceApCabLin(ApCabLin As tsWPF.ApCabLin) Implements IApCabLin.EstableceApCabLin
        apCL = ApCabLin
    End Sub

    Public Function ObtieneContexto(dcn As tsl5.Datos.DatosConexionCliente) As Data.Objects.ObjectContext Implements IApCabLin.ObtieneContexto
        bd = Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Function ObtienePermisos() As tsWPF.Permisos Implements IApCabLin.ObtienePermisos
        Return bdCOASVD.permisos.ObtienePermisos(bd, "AP.ADMINISTRADORES", Utilidades.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\ucGrupoUsuarios.xaml.vb")
    End Function

    Public Function ObtieneTituloPestaña() As String Implements IApCabLin.ObtieneTituloPestaña
        ' CType throws InvalidCastException if the host's DataContext is not a gruposusuarios, so
        ' this only works once ObtieneDataContext has supplied it.
        Dim t = CType(apCL.DataContext, bdCOASVD.gruposusuarios)
        Return t.Descripcion
    End Function

    Public Sub EstableceOrigenDatosAuxiliares(Optional BackGround As Boolean = False) Implements IApCabLin.EstableceOrigenDatosAuxiliares
        'Origen de datos para las tablas relacionadas
        Dim gru = (From grp In bd.gruposmenus).ToList
        leGrupo.ItemsSource = gru
    End Sub

    Public Function ObtieneDataContext(ValorCampoIndice As Object, Optional BackGround As Boolean = False) As Object Implements IApCabLin.ObtieneDataContext
        Dim Context As bdCOASVD.gruposusuarios
        If ValorCampoIndice Is Nothing Then
            Context = New bdCOASVD.gruposusuarios
        Else
            Dim dsn As Integer = CType(ValorCampoIndice, Integer)
            ' First throws when no row has this idGrupo, so the key must exist; a key that cannot
            ' convert to Integer already fails in the CType above.
            Context = (From g In bd.gruposusuarios Where g.idGrupo = dsn).First
        End If
        UsuariosGridControl.ItemsSource = Context.usuarios

        Return Context
    End Function

End Class
