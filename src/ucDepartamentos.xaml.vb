' Lists departments in the grid gcDepartamentos sorted by name and opens a ucDepartamento tab for
' a new department or for the current row. When constructed with True, the list is limited to the
' ids in bdCOASVD.Utilidades.idDepartamentos. The bd field is assigned only in ObtieneBD, and both
' EstableceDCPrincipal and ObtienePermisos query through it, so ObtieneBD must have run before
' either of them. Permissions are looked up under the key "AP.AGENDA".
Imports tsWPF

Public Class ucDepartamentos
    Inherits tsUserControl
    Private bd As bdCOASVD.COASVDEntities
    Private _SoloLosDelUsuario As Boolean

    Public Sub New()
        InitializeComponent()
    End Sub


    ' Ponemos un constructor por si quieren entrar a departamentos pero sólo cuando pertenezcan a él.
    Public Sub New(SoloLosDelUsuario As Boolean)
        ' The flag is set before InitializeComponent, and EstableceDCPrincipal is the only code
        ' that reads it. The parameterless constructor leaves it False, so every department is
        ' shown.
        _SoloLosDelUsuario = SoloLosDelUsuario
        InitializeComponent()
    End Sub


    Public Overrides Sub Cargado()
        GridBusqueda = gcDepartamentos
        HabilitarRefresco = True
    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion
        If _SoloLosDelUsuario Then
            ' This keeps only departments whose id appears in bdCOASVD.Utilidades.idDepartamentos,
            ' so an empty collection gives an empty grid. ToList runs the query here, so the grid
            ' binds to a fixed list rather than a live query.
            Me.gcDepartamentos.ItemsSource = (From Departamento In bd.Departamentos Where bdCOASVD.Utilidades.idDepartamentos.Contains(Departamento.idDepartamento) Order By Departamento.Nombre).ToList
        Else
            Me.gcDepartamentos.ItemsSource = (From Departamento In bd.Departamentos Order By Departamento.Nombre).ToList
        End If

        Return Comun.EstadosAplicacion.Busqueda
    End Function


    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
        ' No hay más datacontext
    End Sub

    Public Overrides Sub EstableceTitulo()
        Me.docpanel.Caption = "Departamentos"
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "idDepartamento"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "Departamentos"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Departamentos"
        End Get
    End Property


    Public Overrides Function ObtieneBD() As Object
        ' Each call creates a new context and replaces the previous one in bd.
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function


    Public Overrides Function ObtienePermisos() As Permisos
        ObtienePermisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.AGENDA", bdCOASVD.Utilidades.idUsuario)
    End Function


    Private Sub Nuevo() Handles Me.BotonNuevoPulsado
        AbrirApEnPestaña(New ucDepartamento(), OtrosParametros)
    End Sub


    Private Sub ap_Enlazar(ByVal Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles Me.Enlazar

        ' The current grid row is cast to Departamentos, and only its id goes to the detail tab.
        ' If no row is current, CurrentItem is Nothing and reading idDepartamento throws.
        Dim idDepartamento As Integer = DirectCast(gcDepartamentos.CurrentItem, bdCOASVD.Departamentos).idDepartamento

        AbrirApEnPestaña(New ucDepartamento(idDepartamento), OtrosParametros)
    End Sub

End Class
