' Shows a single liquidaciones record inside the tsWPF user-control framework. The record is
' either a blank new one or loaded by id from the COASVD context, and its detail lines are bound
' to a grid. The context field is only set by ObtieneBD, so that call has to come before
' EstableceDCPrincipal or ObtienePermisos use it. After a save, the record's id is kept so later
' loads reopen the same record.
Imports bdCOASVD
Imports tsWPF
Imports DevExpress.Xpf.Bars

Public Class ucLiquidacion
    Inherits tsUserControl

    Private bd As bdCOASVD.COASVDEntities
    ''' <summary>
    ''' Nothing means the control opens a new record; it is filled in after saving.
    ''' </summary>
    Friend _idLiquidacion As Integer?

    Public Sub New(Optional idLiquidacion As Integer? = Nothing)
        InitializeComponent()
        _idLiquidacion = idLiquidacion
    End Sub
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Me.Estado = EstadosAplicacion.Nuevo Then
                Return "Liquidación.Nueva"
            End If
            ' For an existing record the key is built from its number, e.g. NumeroLiquidacion 15
            ' gives "Liquidación.15".
            Return "Liquidación." + DirectCast(Me.DataContext, liquidaciones).NumeroLiquidacion.ToString
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Liquidación"
        End Get
    End Property
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "liquidaciones"
        End Get
    End Property
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
        Dim liquidacion = DirectCast(Me.DataContext, liquidaciones)
    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Liquidación"
    End Sub

    Public Overrides Sub Cargado()

    End Sub
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        Dim Estado As tsWPF.Comun.EstadosAplicacion
        Dim Liquidacion As liquidaciones
        ' FuerzaNuevo wins over a stored id, giving a blank record in the Nuevo state.
        If FuerzaNuevo OrElse Not _idLiquidacion.HasValue Then
            Liquidacion = New liquidaciones
            Estado = EstadosAplicacion.Nuevo
        Else
            Dim Id = _idLiquidacion.Value
            ' First throws if no row has this id, so the id must exist in the database.
            Liquidacion = (From x In bd.liquidaciones Where x.idLiquidacion = Id).First
            Estado = EstadosAplicacion.Modificar
        End If
        ' The grid is bound to the record's own detail collection, not to a separate query.
        gcConceptosLiquidacion.ItemsSource = Liquidacion.detallesliquidaciones
        Me.DataContext = Liquidacion
        Return Estado
    End Function
    Public Overrides Function ObtieneBD() As Object
        ' Each call creates a fresh context and replaces the one held in bd.
        bd = Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim RetVal = bdCOASVD.permisos.ObtienePermisos(bd, "AP.CONTABILIDAD", Utilidades.dsc.idUsuario)
        ' Whatever the stored permissions say for this area, creating and modifying are always
        ' turned off here.
        RetVal.Nuevos = False
        RetVal.Modificar = False
        Return RetVal
    End Function

    Private Sub ucLiquidacion_EstadoCambiado(EstadoAnterior As tsWPF.Comun.EstadosAplicacion, EstadoNuevo As tsWPF.Comun.EstadosAplicacion) Handles Me.EstadoCambiado
        Select Case EstadoNuevo
            Case EstadosAplicacion.Modificar
                Dim liquidacion = DirectCast(Me.DataContext, liquidaciones)

        End Select
    End Sub
    Private Sub ucLiquidacion_ValidarControl(sender As Object, e As DevExpress.Xpf.Editors.ValidationEventArgs, ByRef ErrorValidacion As tsWPF.ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles Me.ValidarControl
        Dim Propiedades As tsWPF.PropiedadesTS = sender.parent.propiedadests
    End Sub

    Private Sub ucLiquidacion_DespuesGuardar(sender As Object, e As ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar
        Dim liquidacion = DirectCast(Me.DataContext, liquidaciones)
        ' Keeps the id of the saved record, so a later EstableceDCPrincipal reloads it instead of
        ' making a new one.
        _idLiquidacion = liquidacion.idLiquidacion

    End Sub

End Class
