' Lists the action/procedure types in a DevExpress grid and opens an editor tab for a chosen or
' new type. ObtieneBD creates the entity context kept in bd, which EstableceDCPrincipal and
' ObtienePermisos then read, so ObtieneBD has to run before either of them. Cargado shows the save
' button, hides the status item and registers the grid for searching.
Imports DevExpress.Xpf.Grid
Imports bdCOASVD
Imports tsWPF

Partial Public Class ucTiposActuacionesTramites
    Inherits tsUserControl
    Dim bd As COASVDEntities


    Public Overrides Sub Cargado()
        CType(ContenedorAplicacion.btGuardar, DevExpress.Xpf.Bars.BarItem).IsVisible = True
        CType(ContenedorAplicacion.siEstado, DevExpress.Xpf.Bars.BarItem).IsVisible = False
        GridBusqueda = gcTipos

    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion

        ' Reloads the whole table sorted by Codigo into a list on every call, ignores all three
        ' optional flags and always returns Correcto.
        gcTipos.ItemsSource = (From c In bd.tiposactuacionestramites Order By c.Codigo).ToList
        Return Comun.EstadosAplicacion.Correcto

    End Function

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub
    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Tipos Actuaciones Tramites"
    End Sub

    ''' <summary>
    ''' The record identifier, title and description all use the same text, while NombreTablaBase
    ''' names the underlying table.
    ''' </summary>
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "Tipos Actuaciones Tramites"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "tiposactuacionestramites"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Tipos Actuaciones Tramites"
        End Get
    End Property

    Public Overrides Function ObtieneBD() As Object
        ' Each call puts a new context into bd in place of the previous one.
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Permissions are looked up under the key "AP.CPP" for the current user, through the
        ' context held in bd.
        Dim p = bdCOASVD.permisos.ObtienePermisos(bd, "AP.CPP", bdCOASVD.Utilidades.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\registro\ucTiposActuacionesTramites.xaml.vb")

        Return p
    End Function

    Private Sub uctiposactuacionestramites_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar

        Dim tipo = CType(gcTipos.CurrentItem, tiposactuacionestramites)

        Dim prop = Celda.Column.FieldName.ToLower
        ' The editor is built from the idTipoActuacion of the grid's current row and opened in a
        ' new tab.
        Dim ap As New ucTipoActuacionTramite(tipo.idTipoActuacion)
        FuncionesDinamicas.AbrirApEnPestaña(ap, "")
    End Sub


    Private Sub uctiposactuacionestramites_BotonNuevoPulsado() Handles Me.BotonNuevoPulsado
        ' The new-record button opens the same editor, passing Nothing instead of an id.
        Dim ap As New ucTipoActuacionTramite(Nothing)
        FuncionesDinamicas.AbrirApEnPestaña(ap, "")
    End Sub

End Class
