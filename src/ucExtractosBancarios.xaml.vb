Imports tsWPF
Imports DevExpress.Xpf.Grid

''' <summary>
''' List of bank statements: the search screen that ucExtractoBancario and ucConciliacionBancaria
''' name in Tipo_ucControlBusqueda. A double click opens the statement.
''' </summary>
Public Class ucExtractosBancarios
    Inherits tsUserControl
    ''' <summary>
    ''' Database context shared by the other members. It is assigned only in ObtieneBD, so
    ''' EstableceDCPrincipal and ObtienePermisos need ObtieneBD to have run first, or bd is Nothing.
    ''' </summary>
    Dim bd As bdCOASVD.COASVDEntities

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Overrides Sub EstableceTitulo()
        Me.docpanel.Caption = "Extractos Bancarios"
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual() As String
        Get
            Return "ExtractosBancarios"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro() As String
        Get
            Return "Extracto Bancario"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase() As String
        Get
            Return "extractosbancarios"
        End Get
    End Property

    ''' <summary>
    ''' Loads every statement into the grid with no filter or order. All three parameters are
    ''' ignored, and the screen always reports the Explorador state.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional ByVal Background As Boolean = False, Optional ByVal FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion
        gc.ItemsSource = bd.extractosbancarios.ToList
        Return Comun.EstadosAplicacion.Explorador
    End Function

    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As Permisos
        ' The rights are those of the AP.CONTABILIDAD module for the current user, taken from
        ' dsc.idUsuario.
        Dim Permisos As Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.CONTABILIDAD", bdCOASVD.Utilidades.dsc.idUsuario)
        ' Statements are read-only here, as in ucExtractoBancario.
        Permisos.Nuevos = False
        Permisos.Modificar = False
        Return Permisos
    End Function

    ''' <summary>
    ''' The id is read from the grid's current row, not from Celda. The DirectCast expects that row
    ''' to be an extractosbancarios entity.
    ''' </summary>
    Private Sub ApLineas_Enlazar(ByVal Celda As EditGridCellData, Defecto As Boolean) Handles MyBase.Enlazar
        Dim id As Integer = DirectCast(gc.CurrentItem, bdCOASVD.extractosbancarios).idExtracto
        FuncionesDinamicas.AbrirApEnPestaña(New ucExtractoBancario(id), OtrosParametros)
    End Sub

End Class
