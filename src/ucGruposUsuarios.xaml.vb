' Lists user groups in a lines grid and opens each one, or a new one, in the ucGrupoUsuarios
' header/lines editor. The host supplies ApLineas through EstableceApLin and calls ObtieneContexto
' to create bd before EstableceDataContext queries it. The editor is opened with the host's
' configuration, connection and session objects and with the dxwInicio window's document group.
Imports tsWPF
Imports bdCOASVD
Imports DevExpress.Xpf.Grid
Imports VelreRex.FuncionesDinamicas

Public Class ucGruposUsuarios
    Implements IApLineas
    Dim bd As COASVDEntities

    Public ReadOnly Property Titulo As String Implements IApLineas.Titulo
        Get
            Return "Grupos Usuarios"
        End Get
    End Property

    Private WithEvents ApLineas As tsWPF.ApLineas
    Private Sub ApLineas_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles ApLineas.Enlazar
        Dim idGrupo As Integer = gc.CurrentItem.idGrupo
        Dim ucGrupo As New ucGrupoUsuarios
        ' DirectCast throws if the control is not hosted in a dxwInicio window, and GetWindow
        ' gives Nothing when the control is in no window at all.
        Dim dxw = DirectCast(System.Windows.Window.GetWindow(Me), dxwInicio)
        ' idGrupo is passed as the index value, which the editor's ObtieneDataContext looks up
        ' against gruposusuarios.idGrupo.
        AbrirUcCL(ucGrupo, dxw.grupodoc, Nothing, ApLineas.dcfg, ApLineas.dcn, 0, ApLineas.dsc, ApLineas.OtrosParametros, idGrupo, True)
    End Sub

    Public Sub EstableceDataContext(ByRef DataContext As Object, Optional BackGround As Boolean = False) Implements IApLineas.EstableceDataContext
        Try
            ' The query is not materialized here, so it runs against bd when the grid enumerates
            ' it, outside this Try.
            Dim lst = From g In bd.gruposusuarios
            DataContext = lst
            gc.ItemsSource = lst
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Public ReadOnly Property NombreTablaBase As String Implements IApLineas.NombreTablaBase
        Get
            Return "gruposusuarios"
        End Get
    End Property

    Public Sub Nuevo() Implements IApLineas.Nuevo
        Dim ucGrupo As New ucGrupoUsuarios
        Dim dxw = DirectCast(System.Windows.Window.GetWindow(Me), dxwInicio)
        ' Passing Nothing as the index makes the editor's ObtieneDataContext build a new, unsaved
        ' gruposusuarios.
        AbrirUcCL(ucGrupo, dxw.grupodoc, Nothing, ApLineas.dcfg, ApLineas.dcn, 0, ApLineas.dsc, ApLineas.OtrosParametros, Nothing, True)
    End Sub

    Public Function ObtieneRejilla() As tsWPF.tsGridControl Implements IApLineas.ObtieneRejilla
        Return gc
    End Function

    Public Sub EstableceApLin(ApLin As tsWPF.ApLineas) Implements IApLineas.EstableceApLin
        ApLineas = ApLin
    End Sub

    Public Function ObtieneContexto(dcn As tsl5.Datos.DatosConexionCliente) As Data.Objects.ObjectContext Implements IApLineas.ObtieneContexto
        bd = Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Function ObtienePermisos() As tsWPF.Permisos Implements IApLineas.ObtienePermisos
        Return bdCOASVD.permisos.ObtienePermisos(bd, "AP.ADMINISTRADORES", Utilidades.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\ucGruposUsuarios.xaml.vb")
    End Function

    Public Function ObtieneCampoIndice() As String Implements IApLineas.ObtieneCampoIndice
        Return "idGrupo"
    End Function

End Class
