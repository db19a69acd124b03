''' <summary>
''' Shows one bank statement and its movements grid inside a tsWPF user control, whose base class
''' calls these overrides. ObtieneBD creates the data context that EstableceDCPrincipal then
''' queries, so it must run before an existing statement is loaded. With no id, or when FuerzaNuevo
''' is set, a blank statement is bound and the state is Nuevo; otherwise the stored statement is
''' loaded and the state is Modificar. The title and record key read the bound statement's id back
''' when in Modificar. Permissions come from the accounting area, with create and modify turned off.
''' </summary>
Public Class ucExtractoBancario
    Inherits tsWPF.tsUserControl

    Private bd As bdCOASVD.COASVDEntities
    Friend _idExtracto As Integer?
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        Dim EstadoResult As tsWPF.Comun.EstadosAplicacion
        Dim Extracto As bdCOASVD.extractosbancarios
        ' Clearing _idExtracto in this branch means later calls keep building blank statements
        ' instead of reloading an earlier one.
        If (Not _idExtracto.HasValue) Or FuerzaNuevo Then
            Extracto = New bdCOASVD.extractosbancarios
            Me.DataContext = Extracto
            _idExtracto = Nothing
            EstadoResult = tsWPF.Comun.EstadosAplicacion.Nuevo
        Else
            ' First throws if no statement has this id, and bd must already be set by ObtieneBD.
            Extracto = bd.extractosbancarios.First(Function(x) x.idExtracto = _idExtracto.Value)
            EstadoResult = tsWPF.Comun.EstadosAplicacion.Modificar
        End If
        Me.DataContext = Extracto
        ' The grid binds straight to the entity's movements collection, so it shows exactly what
        ' that statement holds.
        Me.gcMovimientos.ItemsSource = Extracto.movimientosbancarios
        Return EstadoResult
    End Function
    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "extractosbancarios"
        End Get
    End Property
    Public Sub New(Optional idExtracto As Integer? = Nothing)
        MyBase.New()
        Me.InitializeComponent()
        _idExtracto = idExtracto
    End Sub
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Estado = tsWPF.Comun.EstadosAplicacion.Nuevo Then
                Return "ExtractoBancario.Nuevo"
            Else
                With CType(Me.DataContext, bdCOASVD.extractosbancarios)
                    ' For example, id 12 gives "ExtractoBancario.12".
                    Return "ExtractoBancario." & .idExtracto.ToString
                End With
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Extracto Bancario"
        End Get
    End Property
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub
    Public Overrides Sub EstableceTitulo()
        If Estado = tsWPF.Comun.EstadosAplicacion.Modificar Then
            With CType(Me.DataContext, bdCOASVD.extractosbancarios)
                Me.docpanel.Caption = "Extracto Bancario " & .idExtracto.ToString
                Me.docpanel.Tag = "Extracto Bancario." & .idExtracto.ToString
            End With
        Else
            Me.docpanel.Caption = "Movimiento Bancario Nuevo"
            Me.docpanel.Tag = "Movimiento Bancario.Nuevo"
        End If
    End Sub
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim Permisos As tsWPF.Permisos
        Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.CONTABILIDAD", bdCOASVD.Utilidades.dsc.idUsuario)
        ' Whatever the stored permissions allow, creating and modifying are switched off for this
        ' control.
        Permisos.Nuevos = False
        Permisos.Modificar = False
        Return Permisos
    End Function

    Public Overrides Sub Cargado()
        ' Sets the search control type to the statements list control.
        Me.Tipo_ucControlBusqueda = GetType(ucExtractosBancarios)
    End Sub
End Class
