' Lists the exit-register types from the TiposRegistroSalida set in the grid gc, and opens an
' ucTipoRegSal editor either for a new type or for the current row. Unlike ucTiposRegEnt, this
' control opens the editor through Comun.AbrirUcCL inside the grupodoc of the dxwInicio window
' that hosts it. The row id travels as one of that call's arguments, not through the constructor.
' ObtieneBD must set bd before loading, permission lookup or deletion use it.
Imports System.Windows
Imports tsWPF
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Bars
Imports bdCOASVD

Public Class ucTiposRegSal
    Inherits tsWPF.tsUserControl
    ''' <summary>
    ''' Nothing until ObtieneBD assigns it.
    ''' </summary>
    Dim bd As COASVDEntities

    Public Overrides ReadOnly Property idRegistroAplicacionActual() As String
        Get
            Return "TiposRegistrosSalida"
        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro() As String
        Get
            Return ""
        End Get
    End Property
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "TiposRegistroSalida"
        End Get
    End Property
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
    End Sub
    Public Overrides Sub EstableceTitulo()
        CType(docpanel, DevExpress.Xpf.Docking.BaseLayoutItem).Caption = "Tipos Registros Salida"
    End Sub
    Public Overrides Sub Cargado()
        ContenedorAplicacion.btNuevo.IsVisible = True
        ContenedorAplicacion.btGuardar.IsVisible = False
    End Sub
    Private Sub Nuevo() Handles Me.BotonNuevoPulsado
        Dim uc As New ucTipoRegSal()
        ' The cast fails unless this control sits in a dxwInicio window, whose grupodoc receives
        ' the opened editor.
        Dim w = CType(Window.GetWindow(Me), dxwInicio)
        ' The ninth argument is Nothing here and the row's idTipoRegistroSalida in
        ' ucTiposRegSal_Enlazar, which is the only difference between the two calls.
        Comun.AbrirUcCL(uc, w.grupodoc, Nothing, Comun.dcfg, Comun.dcn, 0, dsc, Comun.OtrosParametros, Nothing, True)
    End Sub
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        Try
            ' ToList runs the query now, so failures are caught below, shown, and rethrown wrapped
            ' with the original as inner exception.
            Dim ts = bd.TiposRegistroSalida.ToList
            gc.ItemsSource = ts
            Me.DataContext = ts
            Return tsWPF.Comun.EstadosAplicacion.Correcto
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
            Throw New Exception(ex.Message, ex)
        End Try
    End Function
    Public Overrides Function ObtieneBD() As Object
        bd = NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Permissions are looked up under AP.ADMINISTRATIVOS, and delete permission is then forced
        ' off regardless of the stored value.
        Dim pm As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.ADMINISTRATIVOS", idUsuario)
        pm.Eliminar = False
        Return pm
    End Function
    Private Sub ucTiposRegSal_Enlazar(ByVal Celda As EditGridCellData, ByVal Defecto As Boolean) Handles Me.Enlazar
        Dim r = CType(gc.CurrentItem, TiposRegistroSalida)
        Dim ColumnName As String = Celda.Column.FieldName.ToLower
        Dim uc As New ucTipoRegSal
        Dim w = CType(Window.GetWindow(Me), dxwInicio)
        ' The id of the grid's current row goes in the same position that Nuevo fills with
        ' Nothing.
        Comun.AbrirUcCL(uc, w.grupodoc, Nothing, Comun.dcfg, Comun.dcn, 0, dsc, Comun.OtrosParametros, r.idTipoRegistroSalida, True)
    End Sub

    Private Sub ucTiposRegSal_AntesEliminar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As System.Collections.Hashtable, ByRef OmitirPreguntaContinuar As Boolean) Handles Me.AntesEliminar
        If gc.CurrentItem IsNot Nothing Then
            Dim r = CType(gc.CurrentItem, TiposRegistroSalida)
            If DXMessageBox.Show("¿Está seguro de querer eliminar el el tipo " & r.Descripcion & "?", "Atención", MessageBoxButton.YesNo) = System.Windows.MessageBoxResult.Yes Then
                ' Removal and save go straight through the shared context, followed by a grid
                ' reload so the row disappears.
                bd.DeleteObject(r)
                bd.SaveChanges()
                RefrescaUC(False, False)
            End If
        End If
        ' Set whether or not the user confirmed, so cancellation is reported back to the caller on
        ' every path.
        Cancelar = True
    End Sub
End Class
