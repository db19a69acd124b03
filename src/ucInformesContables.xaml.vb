' Lists accounting reports in a grid by overriding hooks of a base application control. ObtieneBD
' creates the database context kept in bd, which EstableceDCPrincipal, ObtienePermisos and the
' save check all read, so it has to run before them. New and row-link events open a detail control
' in a new tab, passing Nothing for a new report or the selected row's id.
Imports DevExpress.Xpf.Bars

Public Class ucInformesContables

    Dim bd As bdCOASVD.COASVDEntities


    Public Overrides Sub Cargado()
        ContenedorAplicacion.siEstado.IsVisible = False
    End Sub


    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        ' ToList loads every row of the table with no filter, and the grid shows them all.
        gc.ItemsSource = bd.informescontables.ToList
        Return tsWPF.Comun.EstadosAplicacion.EsperandoSeleccion
    End Function


    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Informes Contables"
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "informescontables"
        End Get
    End Property
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "informescontables"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Informes Contables"
        End Get
    End Property

    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Starts from the current user's permissions for "AP.CONTABILIDAD", then always turns off
        ' deletion whatever those permissions allow.
        Dim p = bdCOASVD.permisos.ObtienePermisos(bd, "AP.CONTABILIDAD", bdCOASVD.Utilidades.dsc.idUsuario)
        p.Eliminar = False
        Return p
    End Function


    Private Sub Nuevo() Handles Me.BotonNuevoPulsado
        AbrirApEnPestaña(New ucInformeContables(Nothing), OtrosParametros)
    End Sub


    Private Sub ap_Enlazar(ByVal Celda As DevExpress.Xpf.Grid.EditGridCellData, ByVal Defecto As Boolean) Handles Me.Enlazar
        Dim id = CType(gc.CurrentItem, bdCOASVD.informescontables).idInforme
        AbrirApEnPestaña(New ucInformeContables(id), OtrosParametros)
    End Sub

    Private Sub ap_AntesGuardar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, ByVal OpcionGuardado As Integer) Handles Me.AntesGuardar
        Dim dso As bdCOASVD.informescontables = DataContext
        If Estado = tsWPF.Comun.EstadosAplicacion.Nuevo Then
            ' Only for a new record: if any stored report already has the same Codigo, for example
            ' a second report with Codigo "A1", the save is cancelled.
            If (From x In bd.informescontables Where x.Codigo = dso.Codigo).Any Then Cancelar = True
        End If
    End Sub


End Class
