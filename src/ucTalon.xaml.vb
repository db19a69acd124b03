' Shows one check record from the talones table in a docked panel. ObtieneBD creates the COASVD
' context and keeps it in bd, and EstableceDCPrincipal and EstableceDataContextSecundarios query
' through that field, so ObtieneBD must run before them. The _idTalon field decides whether a
' blank entity or the stored row becomes the DataContext, and the resulting state drives the panel
' title and record identifier. The permissions switch off new, modify and delete, and the
' hyperlink handlers open the linked journal entry, received invoice or exit register from the
' current record.
Imports bdCOASVD
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Editors
Imports General
Imports ProcesosServidor
Imports InformesSOLDEREL
Imports tsWPF
Imports VelreRex.Comun
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Bars
Imports System.ComponentModel
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.DXBinding
Imports DevExpress.Xpf.Core.Native
Imports DevExpress.Utils
Imports tsWPF.Comun
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraReports.UserDesigner

Partial Public Class ucTalon
    Inherits tsUserControl
    Dim RutaFichero As String

    Dim bd As COASVDEntities
    ''' <summary>
    ''' Nothing means no stored record is selected, which makes EstableceDCPrincipal build a new
    ''' talon.
    ''' </summary>
    Friend _idTalon As Nullable(Of Integer)


    Public Overrides Function EstableceDCPrincipal(Optional ByVal Background As Boolean = False, Optional ByVal FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As EstadosAplicacion

        ' estableceremos el dataContext correspondiente 
        Dim EstadoRegistro As EstadosAplicacion
        Dim d As talones
        ' A new blank entity is used when the state is Nuevo, when no id is held, or when
        ' FuerzaNuevo is set. Clearing _idTalon keeps later calls in new mode until an id is
        ' assigned again.
        If Estado = EstadosAplicacion.Nuevo Or Not _idTalon.HasValue Or FuerzaNuevo Then
            d = New talones
            Me.DataContext = d
            _idTalon = Nothing
            EstadoRegistro = EstadosAplicacion.Nuevo
        Else

            ' First throws when no row has this id, so _idTalon must point to an existing talon.
            d = (From X In bd.talones
                    Where X.idTalon = _idTalon.Value
                    ).First

            EstadoRegistro = EstadosAplicacion.Modificar

        End If


        Me.DataContext = d

        Return EstadoRegistro

    End Function

    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "talones"
        End Get
    End Property


    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Me.Estado = EstadosAplicacion.Nuevo Then
                Return "Talon.Nuevo"
            Else
                ' The DataContext is cast to talones, so EstableceDCPrincipal must already have
                ' set it. For example, idTalon 15 gives "Talon.15".
                Dim P As talones = Me.DataContext
                Return "Talon." & P.idTalon.ToString
            End If

        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Talón"
        End Get
    End Property

#Region "Metodos Generados"
    ''' <summary>
    ''' An omitted idTalon leaves the control on a new record.
    ''' </summary>
    Public Sub New(Optional idTalon As Nullable(Of Integer) = Nothing)

        ' Llamada necesaria para el diseñador.
        InitializeComponent()
        _idTalon = idTalon
        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub

    Public Overrides Sub EstableceDataContextSecundarios(Optional ByVal Background As Boolean = False)

        ' Only enumerations in group "TIPTAL" are offered as types. These and all cajas are sorted
        ' by Descripcion and loaded into lists.
        cbTipo.ItemsSource = (From X In bd.Enumeraciones
                             Where X.GruposEnumeraciones.Grupo = "TIPTAL"
                             Select X).OrderBy(Function(X) X.Descripcion).ToList


        cbCaja.ItemsSource = (From X In bd.cajas
                            Select X).OrderBy(Function(X) X.Descripcion).ToList

    End Sub


    Public Overrides Sub EstableceTitulo()
        If Me.Estado = EstadosAplicacion.Modificar Then
            Dim M As talones = Me.DataContext
            ' The Tag uses the same "Talon.<id>" format as idRegistroAplicacionActual.
            docpanel.Caption = "Talón " & M.idTalon.ToString
            docpanel.Tag = "Talon." & M.idTalon.ToString
        Else
            docpanel.Caption = "Talón Nuevo"
            docpanel.Tag = "Talon.Nuevo"
        End If

    End Sub

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' The permissions granted to the current user for "AP.CONTAPAR" are kept, except that
        ' creating, modifying and deleting are always turned off.
        Dim permisosval = bdCOASVD.permisos.ObtienePermisos(bd, "AP.CONTAPAR", bdCOASVD.Utilidades.dsc.idUsuario)
        permisosval.Nuevos = False
        permisosval.Modificar = False
        permisosval.Eliminar = False
        Return permisosval
    End Function

    Public Overrides Sub Cargado()
        ' Sets ucMovimientosCaja as the search control type for this panel.
        Tipo_ucControlBusqueda = GetType(ucMovimientosCaja)
    End Sub


    Private Sub ucCaja_EjecutarAccion(sender As Object, e As ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion
        Select Case idAccion
            Case 1
        End Select
    End Sub

#End Region

#Region "Metodos de esta interface"

    Private Sub HlAsiento_Click(sender As Object, e As Windows.RoutedEventArgs)
        Dim M As talones = Me.DataContext
        ' The current talon's idAsiento selects the journal entry that opens in a new tab.
        FuncionesDinamicas.AbrirApEnPestaña(New ucDiario(M.idAsiento), OtrosParametros)
    End Sub

    Private Sub ucTalon_Enlazar(ByVal Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar

        Select Case Celda.Column.FieldName.ToLower

        End Select


    End Sub

    Private Sub HlFacturaRecibida_Click(sender As Object, e As Windows.RoutedEventArgs)
        Dim M As talones = Me.DataContext
        FuncionesDinamicas.AbrirApEnPestaña(New ucFacturaRecibida(M.idFacturaRecibida), OtrosParametros)

    End Sub

    Private Sub hlRegistroSalida_Click(sender As Object, e As Windows.RoutedEventArgs)
        Dim m As talones = Me.DataContext
        Dim U As New ucRegistroSalida
        Dim g = Windows.Window.GetWindow(Me)
        ' DirectCast throws unless the hosting window is a dxwInicio. The talon's idRegistroSalida
        ' is passed to select the exit register record.
        Comun.AbrirUcCL(U, DirectCast(g, dxwInicio).grupodoc, Nothing, Comun.dcfg, Comun.dcn, 0, bdCOASVD.Utilidades.dsc, Comun.OtrosParametros, m.idRegistroSalida, True)
    End Sub
#End Region

End Class
