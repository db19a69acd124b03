' Lists signature holders in a grid for the tsWPF list host, which must call ObtieneContexto first
' so bd exists for loading and permission lookups. Rows with a FechaBaja are hidden unless the
' checkbox is ticked. Creating a row and opening a row both open a ucFirmanteRegistro editor;
' opening also passes the current row's idFirmante.
Imports bdCOASVD
Imports System.Data.Objects
Imports System.Windows
Public Class ucFirmantesRegistro

    Implements tsWPF.IApLineas

    Private bd As COASVDEntities


    Public Overloads ReadOnly Property Titulo As String Implements tsWPF.IApLineas.Titulo
        Get
            Return "Firmantes Registro"
        End Get
    End Property

    Public Overloads ReadOnly Property NombreTablaBase As String Implements tsWPF.IApLineas.NombreTablaBase
        Get
            Return "FirmantesRegistro"
        End Get
    End Property

    ''' <summary>
    ''' Filtering by FechaBaja runs in the query, and sorting by ApellidosNombre happens in memory
    ''' afterwards on the fetched list. Any error only shows a message box, and the grid keeps its
    ''' previous rows.
    ''' </summary>
    Public Sub EstableceDataContext(ByRef DataContext As Object, Optional Background As Boolean = False) Implements tsWPF.IApLineas.EstableceDataContext
        Try
            Dim r As List(Of bdCOASVD.FirmantesRegistro)
            If cbIncluirBajas.IsChecked Then
                r = (From e In bd.FirmantesRegistro Select e).ToList().OrderBy(Function(x) x.ApellidosNombre).ToList()
            Else
                r = (From e In bd.FirmantesRegistro Where e.FechaBaja.HasValue = False Select e).ToList().OrderBy(Function(x) x.ApellidosNombre).ToList()

            End If
            ' DataContext is ByRef, so the caller's variable receives the same list that is bound
            ' to the grid.
            DataContext = r
            gc.ItemsSource = r
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Public Sub Nuevo() Implements tsWPF.IApLineas.Nuevo
        Dim uc As New ucFirmanteRegistro
        Dim vent As dxwInicio = Window.GetWindow(Me)
        tsWPF.ApCabLin.AbrirUcCL(uc, vent.grupodoc, , ApLineas.dcfg, ApLineas.dcn, Nothing, ApLineas.dsc, ApLineas.OtrosParametros)
    End Sub

    Private WithEvents ApLineas As tsWPF.ApLineas

    Public Sub EstableceApLin(ApLin As tsWPF.ApLineas) Implements tsWPF.IApLineas.EstableceApLin
        ApLineas = ApLin
    End Sub

    Public Function ObtieneRejilla() As tsWPF.tsGridControl Implements tsWPF.IApLineas.ObtieneRejilla
        Return gc
    End Function

    Public Function ObtieneContexto(dcn As tsl5.Datos.DatosConexionCliente) As ObjectContext Implements tsWPF.IApLineas.ObtieneContexto
        bd = NuevoContextoCOASVD()
        Return bd
    End Function

    Public Function ObtieneCampoIndice() As String Implements tsWPF.IApLineas.ObtieneCampoIndice
        Return "idFirmante"
    End Function

    Public Function ObtienePermisos() As tsWPF.Permisos Implements tsWPF.IApLineas.ObtienePermisos
        ' Deletion is always switched off, whatever the AP.ADMINISTRATIVOS permissions for the
        ' current user return.
        Dim p As tsWPF.Permisos = permisos.ObtienePermisos(bd, "AP.ADMINISTRATIVOS", Utilidades.idUsuario)
        p.Eliminar = False
        Return p
    End Function

    Private Sub ApLineas_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles ApLineas.Enlazar
        ' The id comes from the grid's current row. Passing it as the extra argument makes the
        ' editor load that record rather than start a new one.
        Dim id As Integer = gc.CurrentItem.idFirmante

        Dim uc As New ucFirmanteRegistro
        Dim vent As dxwInicio = Window.GetWindow(Me)
        tsWPF.ApCabLin.AbrirUcCL(uc, vent.grupodoc, , ApLineas.dcfg, ApLineas.dcn, Nothing, ApLineas.dsc, ApLineas.OtrosParametros, id)

    End Sub

    ''' <summary>
    ''' A throwaway variable takes the ByRef DataContext, so toggling the checkbox only reloads the
    ''' grid.
    ''' </summary>
    Private Sub cbIncluirBajas_Cambiado(sender As Object, e As RoutedEventArgs)
        Dim dc As Object = Nothing
        EstableceDataContext(dc)
    End Sub

End Class
