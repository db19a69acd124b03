' Shows every row of the elecciones table in a grid and opens a ucEleccion tab, either to create
' an election or to edit the focused row. ObtieneBD creates the data context stored in bd, which
' EstableceDCPrincipal and ObtienePermisos then read, so it has to run before them. The title goes
' to the docking panel when there is one, and otherwise to the hosting window.
Imports System.Windows
Imports DevExpress.Xpf.Grid
Imports tsWPF
Imports DevExpress.Xpf.Docking
Imports DevExpress.Data.Filtering
Imports System.Data.Entity
Public Class ucElecciones
    Inherits tsUserControl
    Dim bd As bdCOASVD.COASVDEntities


    Public Sub New()

        InitializeComponent()

    End Sub

    Public Overrides Sub Cargado()
        HabilitarRefresco = True
    End Sub
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion
        ' ToList loads all rows into a list at once, so the grid shows a snapshot that only
        ' changes when this method runs again.
        gcElecciones.ItemsSource = bd.elecciones.ToList
        Return Comun.EstadosAplicacion.Lista
    End Function
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub
    Public Overrides Sub EstableceTitulo()
        If docpanel Is Nothing Then
            Dim ventana = Window.GetWindow(Me)
            ventana.Title = "Seleccione Elección"
        Else
            docpanel.Caption = "Elecciones"
        End If
    End Sub


    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "idEleccion"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "elecciones"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Elecciones"
        End Get
    End Property

    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim p As Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.DELEGACIONVOTOS", bdCOASVD.Utilidades.idUsuario)
        Return p
    End Function

    Private Sub Nuevo() Handles MyBase.BotonNuevoPulsado
        AbrirApEnPestaña(New ucEleccion(Nothing), OtrosParametros)
    End Sub

    Private Sub ap_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles MyBase.Enlazar

        Dim entrada As bdCOASVD.elecciones = gcElecciones.CurrentItem
        ' The focused row's idEleccion tells ucEleccion which election to open, whereas the new
        ' button passes Nothing.
        AbrirApEnPestaña(New ucEleccion(entrada.idEleccion), OtrosParametros)
    End Sub


End Class
