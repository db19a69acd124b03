' Edits a single estadoscolegio record through a COASVD entity context. ObtieneBD creates that
' context and stores it in bd. The other overrides query bd, so it must run before them.
' EstableceDCPrincipal picks a new or an existing record and binds it as the DataContext.
' EstableceDataContextSecundarios fills the lookup combos from the permisos table and two enums.
Imports VelreRex.Comun
Imports DevExpress.Xpf.Grid
Imports tsWPF
Imports tsl5
Imports bdCOASVD
Imports System.Data.Entity
Imports System.Windows
Imports DevExpress.Xpf.LayoutControl

Public Class ucEstadoColegio
    Inherits tsWPF.tsUserControl


    Dim bd As COASVDEntities
    ''' <summary>
    ''' Nothing means no existing record is targeted, so EstableceDCPrincipal creates a new one.
    ''' </summary>
    Friend _idEstadoColegio As Integer?

    Public Sub New(Optional idEstadoColegio As Integer? = Nothing)
        ' Llamada necesaria para el diseñador.
        InitializeComponent()
        _idEstadoColegio = idEstadoColegio
        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual() As String
        Get
            Return "EstadoColegio"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro() As String
        Get
            Return "EstadoColegio"
        End Get
    End Property

    ''' <summary>
    ''' Returns the name of the underlying table, matching the estadoscolegio entity set queried
    ''' below.
    ''' </summary>
    Public Overrides ReadOnly Property NombreTablaBase() As String
        Get
            Return "estadoscolegio"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)


        cbPermisos.ItemsSource = bd.permisos.ToList
        cbTipoEstadoColegio.ItemsSource = DescripcionValor.EnumADescripcionValor(GetType(Estados.TipoEstadoSOLDEREL), Nothing).ToList
        cbTipoAccionSiguiente.ItemsSource = DescripcionValor.EnumADescripcionValor(GetType(Estados.TipoAccionSiguienteEstadoSOLDEREL), Nothing).ToList

    End Sub

    Public Overrides Sub EstableceTitulo()
        Me.docpanel.Caption = "Estado Colegio"
    End Sub

    Public Overrides Sub Cargado()

    End Sub


    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion

        ' The query is deferred and is only executed by First in the existing-record branch.
        Dim ssnqc = (From c In bd.estadoscolegio
        Where c.idEstadoColegio = _idEstadoColegio)

        Dim estadosco As estadoscolegio
        Dim estadoup As Comun.EstadosAplicacion

        ' FuerzaNuevo forces a blank record even when an id was supplied.
        If FuerzaNuevo OrElse Not _idEstadoColegio.HasValue Then
            estadosco = New estadoscolegio
            estadoup = Comun.EstadosAplicacion.EnModificacion

            gcEstadosAP.ItemsSource = bd.estadoscolegio.ToList
        Else
            ' First throws if no row has the stored id.
            estadosco = ssnqc.First
            ' Excludes the current record, so a state cannot be chosen as its own next action.
            cbAccionSiguiente.ItemsSource = (From x In bd.estadoscolegio
                                            Where x.idEstadoColegio <> estadosco.idEstadoColegio).ToList

            estadoup = Comun.EstadosAplicacion.EnEdicion

        End If
        ' Binds the grid to the record's estadosap navigation collection.
        gcEstadosAP.ItemsSource = estadosco.estadosap
        ' Lists every other state as a possible previous or next state, again excluding the record
        ' itself.
        cbEstadoAnteriorPosterior.ItemsSource = (From x In bd.estadoscolegio
                        Where x.idEstadoColegio <> estadosco.idEstadoColegio).ToList
        cbTipo.ItemsSource = DescripcionValor.EnumADescripcionValor(GetType(Estados.TipoEstadoSOLDEREL), Nothing)
        Me.DataContext = estadosco
        Return estadoup

    End Function

    Public Overrides Function ObtieneBD() As Object


        ' Each call replaces bd with a fresh context, so entities loaded from an earlier context
        ' are no longer tracked by it.
        bd = Utilidades.NuevoContextoCOASVD()

        Return bd


    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos

        ' Permissions come from the AP.ADMINISTRADORES entry for the current user, and then delete
        ' and create are always switched off.
        Dim p = bdCOASVD.permisos.ObtienePermisos(bd, "AP.ADMINISTRADORES", Utilidades.dsc.idUsuario)
        p.Eliminar = False
        p.Nuevos = False
        Return p

    End Function

    Private Sub ucEstadoColegio_EstadoCambiado(EstadoAnterior As Comun.EstadosAplicacion, EstadoNuevo As Comun.EstadosAplicacion) Handles Me.EstadoCambiado
        Select Case EstadoNuevo
            Case Comun.EstadosAplicacion.EnEdicion
                Dim est = CType(DataContext, estadoscolegio)
        End Select
    End Sub

    Private Sub BiBuscarEstado_Click(sender As Object, e As RoutedEventArgs) Handles BiBuscarEstado.Click

    End Sub

End Class
