' Shows one judicial district record, either new or loaded by id, and lists the registrations
' whose experts can be linked to it. ObtieneBD creates the shared context `bd`, which
' EstableceDCPrincipal, ObtienePermisos and printing all read, so it has to run before them.
' EstableceDCPrincipal binds the record and fills the registrations grid. Selecting a registration
' then fills the members grid with that registration's experts for this district. The print button
' prints one report for the selected registration.
Imports System.Windows
Imports bdCOASVD
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Grid
Imports tsWPF


Public Class ucPartidoJudicial
    Inherits tsUserControl
#Region "Definiciones"
    ''' <summary>
    ''' Assigned only in ObtieneBD; every query and the print routine reuse this same context.
    ''' </summary>
    Private bd As COASVDEntities
    ''' <summary>
    ''' Nothing means new-record mode; it is set once a save completes, so later loads query the
    ''' stored row.
    ''' </summary>
    Private _idPartido As Integer?

    Private ra As partidosjudiciales
#End Region
    Public Sub New(Optional ByVal idPartido As Integer? = Nothing)
        MyBase.New()

        _idPartido = idPartido

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

    End Sub
#Region "Eventos"

    Public Overrides Sub Cargado()

    End Sub
#End Region
#Region "Métodos"
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        Dim rEstados As tsWPF.Comun.EstadosAplicacion

        ' FuerzaNuevo wins over a stored id, and clearing the id keeps later calls in new mode
        ' until a save sets it again.
        If FuerzaNuevo OrElse Not _idPartido.HasValue Then
            ra = New partidosjudiciales
            _idPartido = Nothing
            rEstados = tsWPF.Comun.EstadosAplicacion.Nuevo
        Else
            ' First throws if no row has this id.
            ra = bd.partidosjudiciales.First(Function(x) x.idPartidoJudicial = _idPartido)
            rEstados = tsWPF.Comun.EstadosAplicacion.Consulta
        End If

        Me.DataContext = ra
        ' Grouping by idInscripcion gives each registration id that has at least one expert row
        ' exactly once, across all districts.
        Dim idInscripciones = (From x In bd.datosperitos Group By x.idInscripcion Into peritos = FirstOrDefault).Select(Function(x) x.idInscripcion).ToList
        ' The inner ToList loads the rows before sorting in memory: newest InicioPlazoInscripcion
        ' first, ties broken by DescripcionTipo.
        gcInscripciones.ItemsSource = (From x In (From x In bd.inscripcionesperitosyforenses Where idInscripciones.Contains(x.idInscripcion)).ToList Order By x.InicioPlazoInscripcion Descending, x.DescripcionTipo).ToList

        Return rEstados
    End Function
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub
    Private Sub uc_TeclaFuncionPulsada(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.TeclaFuncionPulsada

    End Sub
    Private Sub ap_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion
        Select Case idAccion
            Case tsDevApplication.AcccionesComandos.Guardar
        End Select
    End Sub

    Public Overrides Sub EstableceTitulo()
        If Estado = tsWPF.Comun.EstadosAplicacion.Nuevo Then
            MyBase.docpanel.Caption = "Partido Judicial. Nuevo"
        Else
            ' Only reached outside new mode, when ra holds a loaded or saved record.
            MyBase.docpanel.Caption = "Partido Judicial  " & ra.Nombre
        End If
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            ' The key is built from the id, so record 7 gives "partidojudicial.7".
            If Estado = tsWPF.Comun.EstadosAplicacion.Nuevo Then
                Return "partidojudicial.Nuevo"
            Else
                Return "partidojudicial." & ra.idPartidoJudicial.ToString
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "partidosjudiciales"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Partido Judicial"
        End Get
    End Property

#End Region

    Public Overrides Function ObtieneBD() As Object
        bd = Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim permisos As tsWPF.Permisos
        ' Permissions are read under the "AP.COLEGIADOS" code for the current user.
        permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.COLEGIADOS", Utilidades.idUsuario)
        Return permisos
    End Function

    Private Sub uc_DespuesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar
        ' After saving, ra carries its assigned id; keeping it makes the next EstableceDCPrincipal
        ' load in Consulta mode.
        _idPartido = ra.idPartidoJudicial
    End Sub

    Private Sub uc_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        ' The field name is lowercased so the comparison ignores case.
        Select Case Celda.Column.FieldName.ToLower
            Case "colegiados.numerocolegiado"
                ' The member comes from the current row of gcColegiados and is opened in a new
                ' tab.
                Dim idColegiado = DirectCast(gcColegiados.CurrentItem, datosperitos).idColegiado
                FuncionesDinamicas.AbrirApEnPestaña(New VelreRex.ucColegiado(idColegiado, Nothing), OtrosParametros)
        End Select
    End Sub


    Private Sub gcInscripciones_CurrentItemChanged(sender As Object, e As CurrentItemChangedEventArgs) Handles gcInscripciones.CurrentItemChanged
        Dim insc = DirectCast(gcInscripciones.CurrentItem, inscripcionesperitosyforenses)
        If Not IsNothing(insc) Then
            ' Keeps only the selected registration's experts who are linked to this district
            ' through datospartidosjudiciales, sorted by RazonSocial.
            gcColegiados.ItemsSource = (From x In insc.datosperitos.ToList Where x.datospartidosjudiciales.Any(Function(y) y.idPartidoJudicial = ra.idPartidoJudicial) Order By x.Colegiados.RazonSocial).ToList
        Else
            gcColegiados.ItemsSource = Nothing
        End If
    End Sub

    Private Sub btImprimirListado_Click(sender As Object, e As RoutedEventArgs)
        Dim insc = DirectCast(gcInscripciones.CurrentItem, inscripcionesperitosyforenses)
        If IsNothing(insc) Then Exit Sub
        ' The template code is "LPYF-" plus the registration type as text.
        Dim codigoPlantilla = "LPYF-" & insc.Tipo.ToString
        Select Case insc.Tipo
            ' Forense registrations have no district link, so a message is shown and nothing is
            ' printed.
            Case inscripcionesperitosyforenses.TipoPeritoEnum.Forense
                DevExpress.Xpf.Core.DXMessageBox.Show("Este tipo de inscripciones no tiene asociados partidos judiciales", "Atención")
                Exit Sub
        End Select
        ' First throws if no template has this code.
        Dim idPlantilla = bd.plantillas.First(Function(x) x.Codigo = codigoPlantilla).idPlantilla
        Dim lista = New List(Of bdCOASVD.PartidoJudicialInscripcion)
        ' The report receives a one-item list holding this district's data for the selected
        ' registration.
        lista.Add(ra.RellenaPartidoJudicialInscripcion(insc))
        Comun.ImprimirPlantilla(bd, idPlantilla, lista, False, 1, Nothing)

    End Sub
End Class
