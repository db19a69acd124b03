' List screen for visa-note groups, built on a base class that calls its overrides. ObtieneBD
' creates the data context kept in bd. EstableceDCPrincipal and ObtienePermisos both read bd, so
' ObtieneBD must run before them. Linking a row opens a ucTipoNotasVisado tab for that group's id,
' and the New button opens one with Nothing.
Imports System.Data.Entity
Imports bdCOASVD

Public Class ucGruposTiposNotaVisado
    ''' <summary>
    ''' Stays Nothing until ObtieneBD runs.
    ''' </summary>
    Private bd As COASVDEntities
    Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

    End Sub
    Public Overrides ReadOnly Property idRegistroAplicacionActual() As String
        Get
            Return "gruposnotasvisado"
        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro() As String
        Get
            Return "Grupos Notas Visado"
        End Get
    End Property
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "gruposnotasvisado"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
    End Sub
    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Grupos de Notas de Visado"
    End Sub
    Public Overrides Sub Cargado()
        HabilitarRefresco = True
    End Sub
    Private Sub ucGruposEnumeraciones_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        Dim g As gruposnotasvisado = CType(gc.CurrentItem, gruposnotasvisado)
        ' The group id is passed so the new tab opens on the row under the cursor.
        FuncionesDinamicas.AbrirApEnPestaña(New ucTipoNotasVisado(g.idGrupoNota), OtrosParametros)
    End Sub

    Private Sub ucGruposEnumeraciones_BotonNuevoPulsado() Handles Me.BotonNuevoPulsado
        ' Nothing stands for no group yet, so the tab starts a new one.
        FuncionesDinamicas.AbrirApEnPestaña(New ucTipoNotasVisado(Nothing), OtrosParametros)

    End Sub
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        ' The LINQ query is deferred and runs against bd when the grid enumerates it.
        Dim grup = From g In bd.gruposnotasvisado Select g

        DataContext = grup
        gc.ItemsSource = grup

        ' Always reports the Libre state, whatever the optional flags.
        Return tsWPF.Comun.EstadosAplicacion.Libre
    End Function
    Public Overrides Function ObtieneBD() As Object
        bd = Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Checks the "AP.VISADO" permissions for the current user through the same context as the
        ' grid.
        Return permisos.ObtienePermisos(bd, "AP.VISADO", Utilidades.dsc.idUsuario)
    End Function

End Class
