Imports tsWPF
Imports DevExpress.Xpf.Grid
Imports bdCOASVD
Imports DevExpress.Xpf.Docking
Imports VelreRex.FuncionesDinamicas


Partial Public Class ucPermisos
    ''' <summary>
    ''' Implementamos esta interfase para quer nos lancen los eventos de enlazar EditGridCellData 
    ''' </summary>
    ''' <remarks></remarks>
    Implements IApLineas
    ''' <summary>
    ''' Referencia al contexto de datos de entidades
    ''' </summary>
    ''' <remarks></remarks>
    Dim bd As COASVDEntities
    ''' <summary>
    ''' Creamos esta propiedad para poder hacer referencia al ApLin usando la palabra reservada WithEvents
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents ApLineas As ApLineas

    ''' <summary>
    ''' Titulo que se visualizara en ventana principal
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Titulo As String Implements IApLineas.Titulo
        Get
            Return "Permisos"
        End Get
    End Property

    ''' <summary>
    ''' Se lanza este evento al hacer doble click en el grid
    ''' </summary>
    ''' <param name="Celda"></param>
    ''' <remarks></remarks>
    Private Sub ApLineas_Enlazar(ByVal Celda As EditGridCellData, Defecto As Boolean) Handles ApLineas.Enlazar
        ' A row must be current here; idPermiso is resolved late-bound from the grid's current
        ' item at run time.
        Dim idPermiso As Integer = gc.CurrentItem.idPermiso
        Dim uc As New ucPermiso
        ' The host window must be a dxwInicio, because its grupodoc is where the editor gets
        ' docked.
        Dim dxw As dxwInicio = Window.GetWindow(Me)
        ' This passes the selected idPermiso, so the editor opens on that existing permission.
        AbrirUcCL(uc, dxw.grupodoc, Nothing, ApLineas.dcfg, ApLineas.dcn, 0, ApLineas.dsc, ApLineas.OtrosParametros, idPermiso, True)
    End Sub


    ''' <summary>
    ''' Enlaza el contexto de datos con el control que lo llama
    ''' </summary>
    ''' <param name="DataContext"></param>
    ''' <remarks></remarks>
    Public Sub EstableceDataContext(ByRef DataContext As Object, Optional ByVal BackGround As Boolean = False) Implements IApLineas.EstableceDataContext
        Try
            ' This needs bd from ObtieneContexto. ToList loads the rows, so the grid binds to an
            ' in-memory list sorted by Descripcion.
            Dim lst = bd.permisos.OrderBy(Function(x) x.Descripcion).ToList
            ' DataContext is ByRef, so the caller receives the same list the grid shows.
            DataContext = lst
            gc.ItemsSource = lst
        Catch ex As Exception
            ' The error is shown and then dropped, so the grid keeps its previous ItemsSource.
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Nos debe devolver el nombre de la tabla origen
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property NombreTablaBase As String Implements IApLineas.NombreTablaBase
        Get
            Return "permisos"
        End Get
    End Property

    ''' <summary>
    ''' Crear una nueva linea
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Nuevo() Implements IApLineas.Nuevo
        Dim uc As New ucPermiso
        Dim dxw As dxwInicio = Window.GetWindow(Me)
        ' This is the same call as when editing, but the record argument is Nothing, so the editor
        ' starts a new permission.
        AbrirUcCL(uc, dxw.grupodoc, Nothing, ApLineas.dcfg, ApLineas.dcn, 0, ApLineas.dsc, ApLineas.OtrosParametros, Nothing, True)
    End Sub
    ''' <summary>
    ''' Devuelve el gc asociado a este ApLin
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ObtieneRejilla() As tsGridControl Implements IApLineas.ObtieneRejilla
        Return gc
    End Function


    ''' <summary>
    ''' Establece la apLin que utilizara este control
    ''' </summary>
    ''' <param name="ApLin"></param>
    ''' <remarks></remarks>
    Public Sub EstableceApLin(ApLin As ApLineas) Implements IApLineas.EstableceApLin
        ApLineas = ApLin
    End Sub

    Public Function ObtieneContexto(ByVal dcn As tsl5.Datos.DatosConexionCliente) As Data.Objects.ObjectContext Implements tsWPF.IApLineas.ObtieneContexto
        ' Every call builds a new context and replaces bd, so later lists and permission checks
        ' use the newest one.
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    ''' <summary>
    ''' Devuelve los permisos del control
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ObtienePermisos() As tsWPF.Permisos Implements IApLineas.ObtienePermisos
        ' This reads the current user's rights for "AP.ADMINISTRADORES" through bd, so
        ' ObtieneContexto must have run first.
        Return bdCOASVD.permisos.ObtienePermisos(bd, "AP.ADMINISTRADORES", bdCOASVD.Utilidades.idUsuario)
    End Function

    Public Function ObtieneCampoIndice() As String Implements tsWPF.IApLineas.ObtieneCampoIndice
        ' This must name the same key property that Enlazar reads from the current row.
        Return "idPermiso"
    End Function
End Class
