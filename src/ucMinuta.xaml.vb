' Shows one minuta and its detail lines as a read-only record in a tab. ObtieneBD must run before
' EstableceDCPrincipal, because loading a stored record queries the bd context that ObtieneBD
' sets. EstableceDCPrincipal reads _idMinuta and binds either a new entity or the stored row.
' DespuesGuardar writes the saved id back, so later loads find that row.
Imports bdCOASVD
Imports tsWPF
Imports tsWPF.Comun
Imports DevExpress.Xpf.Grid

Public Class ucMinuta
    Inherits tsUserControl

#Region "Declaraciones"
    Private bd As COASVDEntities
    ''' <summary>
    ''' Nothing means a blank record; a value selects the row that EstableceDCPrincipal loads.
    ''' </summary>
    Friend _idMinuta As Integer?
#End Region

#Region "Constructor"
    Public Sub New(Optional idMinuta As Integer? = Nothing)
        InitializeComponent()
        Me._idMinuta = idMinuta
    End Sub
#End Region

#Region "Heredados de tsUserControl"
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Estado = EstadosAplicacion.Nuevo Then
                Return "Minuta.Nueva"
            End If
            ' Any state other than Nuevo reads Codigo from DataContext, so a minutas entity must
            ' already be bound.
            Return "Minuta." + CType(DataContext, minutas).Codigo.ToString
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Minuta"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "minutas"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
        Dim minuta = CType(DataContext, minutas)
    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Minuta"
    End Sub
    Public Overrides Sub Cargado()
    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As EstadosAplicacion
        Dim Estado As EstadosAplicacion
        Dim minuta As minutas
        ' FuerzaNuevo wins over a stored id, so a blank record is bound even when _idMinuta has a
        ' value.
        If FuerzaNuevo OrElse Not _idMinuta.HasValue() Then
            minuta = New minutas()
            Estado = EstadosAplicacion.Nuevo
        Else
            ' First throws if no row has this id, so the id must exist in the database.
            minuta = (From c In bd.minutas Where c.idMinuta = _idMinuta.Value()).First
            Estado = EstadosAplicacion.Consultar
        End If

        ' The grid shows the detail collection of whichever entity was chosen, so a new record
        ' starts with that entity's own collection.
        gcConceptosMinutas.ItemsSource = minuta.detalleminutas

        DataContext = minuta

        Return Estado

    End Function

    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim p As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.CONTABILIDAD", bdCOASVD.Utilidades.dsc.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\Contabilidad\ucMinuta.xaml.vb")
        ' These two flags are cleared whatever the database grants, so the screen can never create
        ' or modify records.
        p.Nuevos = False
        p.Modificar = False
        Return p
    End Function

#End Region

#Region "Acciones"
    Private Sub ucMinuta_EstadoCambiado(EstadoAnterior As EstadosAplicacion, EstadoNuevo As EstadosAplicacion) Handles MyBase.EstadoCambiado
        Select Case EstadoNuevo
            Case EstadosAplicacion.Consultar
                Dim minuta As minutas = CType(DataContext, minutas)
        End Select
    End Sub

    Private Sub ucMinuta_ValidarControl(sender As Object, e As DevExpress.Xpf.Editors.ValidationEventArgs, ByRef ErrorValidacion As ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles MyBase.ValidarControl
        Dim p As PropiedadesTS = sender.parent.propiedadests
    End Sub

    Private Sub ucMinuta_DespuesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, OpcionGuardado As Integer) Handles MyBase.DespuesGuardar
        Dim minuta As minutas = CType(DataContext, minutas)
        ' After a save, later calls to EstableceDCPrincipal without FuerzaNuevo reload this saved
        ' row instead of binding a blank one.
        Me._idMinuta = minuta.idMinuta
    End Sub

#End Region

End Class
