' Lists the Entidades rows marked as communicants, sorted by RazonSocial, in the grid gc, and
' plugs into a host ApLineas through the IApLineas members. The host must pass itself through
' EstableceApLin and call ObtieneContexto before loading, because both the query and the
' permission lookup read the context stored in bd. EstableceDataContext starts the load. The load
' either runs on a worker thread while the host container is disabled, or runs inline under a
' splash screen. Nuevo and the Enlazar handler both open a ucEntidad editor, for a new row or for
' the grid's current row.
Imports bdCOASVD
Imports tsWPF
Imports DevExpress.Xpf.Core
Imports System.Windows
Imports System.Data.Objects

Public Class ucEntidades
    Implements IApLineas

    ''' <summary>
    ''' Set only by ObtieneContexto, and Nothing until that call.
    ''' </summary>
    Private bd As COASVDEntities

    Public ReadOnly Property Titulo() As String Implements IApLineas.Titulo
        Get
            Return "Comunicantes"
        End Get
    End Property

    Private WithEvents ApLineas As ApLineas

    Public Sub EstableceDataContext(ByRef DataContext As Object, Optional BackGround As Boolean = False) Implements IApLineas.EstableceDataContext
        Try
            ' The call is not awaited, so it returns at its first Await; load errors are caught
            ' inside ObtieneRegistrosAsync rather than here.
            ObtieneRegistrosAsync(BackGround)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Function ObtieneRegistros() As List(Of Entidades)
        ' Yields an empty list when no row has EsComunicante set.
        ObtieneRegistros = CType(bd.Entidades, IQueryable(Of Entidades)).Where(Function(e) e.EsComunicante = True).OrderBy(Function(x) x.RazonSocial).ToList
    End Function

    Public ReadOnly Property NombreTablaBase As String Implements IApLineas.NombreTablaBase
        Get
            Return "Entidades"
        End Get
    End Property

    Public Sub Nuevo() Implements IApLineas.Nuevo
        Dim ucRv = New ucEntidad(ApLineas.OtrosParametros)
        Dim dxF As dxwInicio = DirectCast(dxwInicio.GetWindow(Me), dxwInicio)
        ' Passing Nothing as the id opens the editor without an existing row, unlike Enlazar,
        ' which passes the selected id.
        ApCabLin.AbrirUcCL(ucRv, dxF.grupodoc, Nothing, ApLineas.dcfg, ApLineas.dcn, 0, ApLineas.dsc, ApLineas.OtrosParametros, Nothing, True, Nothing, Nothing, Nothing)
    End Sub

    Public Sub EstableceApLin(ApLin As ApLineas) Implements IApLineas.EstableceApLin
        ApLineas = ApLin
    End Sub

    Public Function ObtieneContexto(dcn As tsl5.Datos.DatosConexionCliente) As ObjectContext _
        Implements IApLineas.ObtieneContexto
        bd = Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Function ObtienePermisos() As tsWPF.Permisos Implements IApLineas.ObtienePermisos
        Return bdCOASVD.permisos.ObtienePermisos(bd, "AP.ADMINISTRATIVOS", Utilidades.idUsuario)
    End Function

    Public Function ObtieneRejilla() As tsGridControl Implements IApLineas.ObtieneRejilla
        Return gc
    End Function

    Public Function ObtieneCampoIndice() As String Implements IApLineas.ObtieneCampoIndice
        Return "idEntidad"
    End Function

    Private Sub ApLineas_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles ApLineas.Enlazar
        ' The key is read late-bound from the grid's current row and passed as the id so the
        ' editor loads that entity.
        Dim Id As Integer = gc.CurrentItem.idEntidad

        Dim ucV = New ucEntidad(ApLineas.OtrosParametros)
        Dim dxF As dxwInicio = DirectCast(dxwInicio.GetWindow(Me), dxwInicio)
        tsWPF.ApCabLin.AbrirUcCL(ucV, dxF.grupodoc, Nothing, ApLineas.dcfg, ApLineas.dcn, 0, ApLineas.dsc, ApLineas.OtrosParametros, Id, True, Nothing, Nothing, Nothing)
    End Sub

    Private Async Sub ObtieneRegistrosAsync(Background As Boolean)
        Try
            Dim lista As New List(Of Entidades)
            If Background Then
                ApLineas.ContenedorL.IsEnabled = False
                ' The query runs on a thread-pool thread; lista is assigned inside the lambda and
                ' read after the Await resumes on the calling context.
                Await Task.Run(Sub() lista = ObtieneRegistros())
            Else
                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
                DXSplashScreen.SetState("Obteniendo registros...")
                lista = ObtieneRegistros()
            End If
            DataContext = lista
            gc.ItemsSource = lista
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            ' Runs on both paths, so the container is re-enabled even after a failed load.
            ApLineas.ContenedorL.IsEnabled = True
        End Try
    End Sub

End Class
