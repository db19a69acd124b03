' Lists enumeration groups in a lines grid and opens the ucGrupoEnumeraciones editor in a tab,
' either for the current row's group or for a new one. The host sets ApLineas through
' EstableceApLin and calls ObtieneContexto to create bd. EstableceDataContext and ObtienePermisos
' both read bd and ApLineas.dsc.idUsuario, so both must be set first.
Imports System.Windows.Controls
Imports tsWPF
Imports bdCOASVD
Imports DevExpress.Xpf.Grid

Public Class ucGruposEnumeraciones
    Implements IApLineas
    Dim bd As COASVDEntities

    Public ReadOnly Property Titulo As String Implements IApLineas.Titulo
        Get
            Return "Grupos de Enumeraciones"
        End Get
    End Property

    Private WithEvents ApLineas As tsWPF.ApLineas
    Private Sub ApLineas_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles ApLineas.Enlazar
        Dim idGrupoEnumeracion As Integer = gc.CurrentItem.idGrupoEnumeracion
        AbrirApEnPestaña(New ucGrupoEnumeraciones(idGrupoEnumeracion), "")
    End Sub

    Public Sub EstableceDataContext(ByRef DataContext As Object, Optional BackGround As Boolean = False) Implements IApLineas.EstableceDataContext
        Try
            ' Hidden groups are dropped in the query, with a null Oculto counted as visible.
            ' ToList materializes them so that the permission check below, a method call LINQ to
            ' Entities cannot translate, runs in memory.
            Dim lst = (From g In bd.GruposEnumeraciones Where If(g.Oculto, False) = False).ToList
            lst = lst.Where(
                Function(x)
                    ' A group with no idPermiso stays visible to every user; otherwise it stays
                    ' only when the user's permission for that idPermiso allows Modificar.
                    Return x.idPermiso Is Nothing OrElse bdCOASVD.permisos.ObtienePermisos(bd, x.idPermiso, ApLineas.dsc.idUsuario).Modificar
                End Function
            ).ToList
            DataContext = lst
            gc.ItemsSource = lst
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Public ReadOnly Property NombreTablaBase As String Implements IApLineas.NombreTablaBase
        Get
            Return "gruposenumeraciones"
        End Get
    End Property

    Public Sub Nuevo() Implements IApLineas.Nuevo
        AbrirApEnPestaña(New ucGrupoEnumeraciones(Nothing), "")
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
        Return bdCOASVD.permisos.ObtienePermisos(bd, "AP.ENUMERACIONES", ApLineas.dsc.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\ucGruposEnumeraciones.xaml.vb")
    End Function

    Public Function ObtieneCampoIndice() As String Implements IApLineas.ObtieneCampoIndice
        Return "idGrupoEnumeracion"
    End Function

End Class
