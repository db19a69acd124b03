' Lists every mail account in the grid of the host held in ApLineas, and opens ucCuentaCorreo for
' new or existing rows. ObtieneContexto creates bd, which EstableceDataContext and ObtienePermisos
' both read, so it must run first. EstableceDataContext loads the accounts, ordered by address,
' into one list that becomes both the caller's data context and the grid source. Nuevo and the
' Enlazar handler open the editor in the main window's document group, and the handler also passes
' the current row's id.
Imports tsWPF

Imports bdCOASVD
Imports bdCOASVD.Utilidades
Imports tsl5.cDirectivas
Imports tsl5.Textos
Imports tsl5.Archivos
Imports tsl5.Diccionario
Imports System.Data.Objects
Imports System.Data.Objects.DataClasses
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports bdCOASVD.AccesosWebSolderel
Imports System.ComponentModel

Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Data.Filtering
Imports DevExpress.Export

Public Class ucCuentasCorreo
    Implements IApLineas

    Dim bd As COASVDEntities

    WithEvents ApLineas As ApLineas

    Public ReadOnly Property Titulo As String Implements tsWPF.IApLineas.Titulo
        Get
            Return "Cuentas De Correo"
        End Get
    End Property

    Public Sub EstableceDataContext(ByRef DataContext As Object, Optional BackGround As Boolean = False) Implements tsWPF.IApLineas.EstableceDataContext

        Try
            ' ToList runs the query once, so the caller and the grid share the same list instance.
            ' On failure both are left unchanged.
            Dim l = (From c In bd.cuentascorreo Select c Order By c.CuentaCorreo).ToList
            DataContext = l
            gc.ItemsSource = l

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    Public ReadOnly Property NombreTablaBase As String Implements tsWPF.IApLineas.NombreTablaBase
        Get
            Return "cuentascorreo"
        End Get
    End Property

    Public Sub Nuevo() Implements tsWPF.IApLineas.Nuevo
        Dim ucCuentaCorreo = New ucCuentaCorreo(ApLineas.OtrosParametros)
        ' This cast throws unless the control sits inside a dxwInicio window.
        Dim dxwInicio = DirectCast(Window.GetWindow(Me), dxwInicio)
        ' No id is passed at the end, unlike in ApLineas_Enlazar.
        ApCabLin.AbrirUcCL(ucCuentaCorreo, dxwInicio.grupodoc, , ApLineas.dcfg, ApLineas.dcn, , ApLineas.dsc, ApLineas.OtrosParametros)

    End Sub

    Public Sub EstableceApLin(ApLin As tsWPF.ApLineas) Implements tsWPF.IApLineas.EstableceApLin
        ApLineas = ApLin
    End Sub

    Public Function ObtieneContexto(dcn As tsl5.Datos.DatosConexionCliente) As System.Data.Objects.ObjectContext Implements tsWPF.IApLineas.ObtieneContexto
        bd = NuevoContextoCOASVD()
        Return bd
    End Function

    Public Function ObtienePermisos() As tsWPF.Permisos Implements tsWPF.IApLineas.ObtienePermisos
        Return bdCOASVD.permisos.ObtienePermisos(bd, "AP.ADMINISTRATIVOS", idUsuario)
    End Function

    Public Function ObtieneRejilla() As tsWPF.tsGridControl Implements tsWPF.IApLineas.ObtieneRejilla
        Return gc
    End Function

    Public Function ObtieneCampoIndice() As String Implements tsWPF.IApLineas.ObtieneCampoIndice
        Return "idCuenta"
    End Function

    Private Sub ApLineas_Enlazar(ByVal Celda As DevExpress.Xpf.Grid.EditGridCellData, ByVal Defecto As Boolean) Handles ApLineas.Enlazar

        ' CurrentItem is read through late binding, so this fails at runtime when no row is
        ' focused.
        Dim ValorId As Integer = gc.CurrentItem.idCuenta
        Dim apc = New ucCuentaCorreo(ApLineas.OtrosParametros)
        Dim dxwInicio As dxwInicio = DirectCast(Window.GetWindow(Me), dxwInicio)
        ' This matches the call in Nuevo plus ValorId as the final argument, which identifies the
        ' row to open.
        ApCabLin.AbrirUcCL(apc, dxwInicio.grupodoc, , ApLineas.dcfg, ApLineas.dcn, , ApLineas.dsc, ApLineas.OtrosParametros, ValorId)

    End Sub

End Class
