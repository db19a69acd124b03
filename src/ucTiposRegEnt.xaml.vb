' Lists the entry-register classes from the TiposRegistroEntrada set in the grid gc, and opens an
' ucTipoRegEnt editor in a new tab to create one or to edit the current row. The field bd is
' filled by ObtieneBD and then read by EstableceDCPrincipal, ObtienePermisos and the delete
' handler, so ObtieneBD has to run before them. Deletion happens here, against bd, after a
' confirmation prompt.
Imports System.Windows
Imports tsWPF
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Bars
Imports bdCOASVD

Public Class ucTiposRegEnt
    Inherits tsWPF.tsUserControl
    ''' <summary>
    ''' Shared by loading, permission lookup and deletion, and Nothing until ObtieneBD assigns it.
    ''' </summary>
    Dim bd As COASVDEntities

    Public Overrides ReadOnly Property idRegistroAplicacionActual() As String
        Get
            Return "TipoRegistroEntrada"
        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro() As String
        Get
            Return ""
        End Get
    End Property
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "TiposRegistroEntrada"
        End Get
    End Property
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
    End Sub
    Public Overrides Sub EstableceTitulo()
        CType(docpanel, DevExpress.Xpf.Docking.BaseLayoutItem).Caption = "Clases Registros Entrada"
    End Sub
    Public Overrides Sub Cargado()
        ContenedorAplicacion.btNuevo.IsVisible = True
        ContenedorAplicacion.btGuardar.IsVisible = False
    End Sub
    Private Sub Nuevo() Handles Me.BotonNuevoPulsado
        ' Nothing takes the place of the id that ap_Enlazar passes from the current row.
        Dim uc As New ucTipoRegEnt(Nothing)
        AbrirApEnPestaña(uc, "")
    End Sub
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        Try
            ' ToList runs the query immediately, so database errors surface inside this Try rather
            ' than later during grid binding.
            Dim ts = bd.TiposRegistroEntrada.ToList
            gc.ItemsSource = ts
            Me.DataContext = ts
            Return tsWPF.Comun.EstadosAplicacion.Correcto
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
            ' The user sees the message, and the exception is still rethrown with the original as
            ' its inner exception.
            Throw New Exception(ex.Message, ex)
        End Try
    End Function
    Public Overrides Function ObtieneBD() As Object
        bd = NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim pm As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.REGISTROENTRADA", idUsuario)
        ' Delete permission is forced off, whatever is stored under AP.REGISTROENTRADA.
        pm.Eliminar = False
        Return pm
    End Function
    Private Sub ap_Enlazar(ByVal Celda As EditGridCellData, ByVal Defecto As Boolean) Handles Me.Enlazar
        Dim r = CType(gc.CurrentItem, TiposRegistroEntrada)
        Dim ColumnName As String = Celda.Column.FieldName.ToLower
        Dim uc As New ucTipoRegEnt(r.idTipoRegistroEntrada)
        AbrirApEnPestaña(uc, "")
    End Sub

    Private Sub ap_AntesEliminar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As System.Collections.Hashtable, ByRef OmitirPreguntaContinuar As Boolean) Handles Me.AntesEliminar
        If gc.CurrentItem IsNot Nothing Then
            Dim r = CType(gc.CurrentItem, TiposRegistroEntrada)
            If DXMessageBox.Show("¿Está seguro de querer eliminar el la clase " & r.Descripcion & "?", "Atención", MessageBoxButton.YesNo) = System.Windows.MessageBoxResult.Yes Then
                ' The row is deleted and saved at once on the shared context, and the grid is then
                ' reloaded without it.
                bd.DeleteObject(r)
                bd.SaveChanges()
                RefrescaUC(False, False)
            End If
        End If
        ' Set on every path, whether or not the user confirmed, so cancellation is always reported
        ' back to the caller.
        Cancelar = True
    End Sub
End Class
