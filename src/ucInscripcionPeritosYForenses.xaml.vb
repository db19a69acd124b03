' Edits one inscripcionesperitosyforenses record. It either builds a new record with default type
' and dates or loads an existing one by id. It also lists the linked datosperitos rows, with their
' Colegiados, in a grid. Three grid columns are shown or hidden according to the record's Tipo,
' and a single action prints the record through a template. The bd field is assigned only in
' ObtieneBD, so that call must come before EstableceDCPrincipal, ObtienePermisos or the action
' handler use the context.
Imports tsWPF
Imports ComunSolderel
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Grid
Imports System.ComponentModel
Imports System.Data.Entity


Public Class ucInscripcionPeritosYForenses
    Inherits tsWPF.tsUserControl

    Private bd As bdCOASVD.COASVDEntities
    ''' <summary>
    ''' Id of the record being edited, where Nothing means a new record. It is set by the
    ''' constructor, cleared when a new record is forced, and refreshed after each save.
    ''' </summary>
    Dim _idInscripcion As Integer?
    Dim ra As bdCOASVD.inscripcionesperitosyforenses  ' Registro Actual

    ''' <summary>
    ''' The idEleccion argument is stored as the inscription id that EstableceDCPrincipal will load.
    ''' </summary>
    Public Sub New(Optional idEleccion As Integer? = Nothing)

        Me._idInscripcion = idEleccion
        InitializeComponent()

    End Sub

    Public Overrides Sub Cargado()


    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion

        If FuerzaNuevo OrElse _idInscripcion Is Nothing Then
            ra = New bdCOASVD.inscripcionesperitosyforenses
            DataContext = ra
            ' Clearing the id keeps a forced new record from being tied to the previously loaded
            ' one.
            _idInscripcion = Nothing
            ra.Tipo = bdCOASVD.inscripcionesperitosyforenses.TipoPeritoEnum.justicia_gratuita
            ra.FechaCreacion = Now()
            ra.InicioPlazoInscripcion = Now()
            ' The registration window opens now and closes one calendar month later.
            ra.FinPlazoInscripcion = Now().AddMonths(1)
            EstableceDCPrincipal = tsWPF.Comun.EstadosAplicacion.Insertando

        Else
            ' First throws if no row has this id.
            ra = bd.inscripcionesperitosyforenses.First(Function(x) x.idInscripcion = _idInscripcion)
            EstableceDCPrincipal = tsWPF.Comun.EstadosAplicacion.Editando
        End If
        DataContext = ra

        EstableceColumnasVisibles()

        ' Include loads each Colegiados row in the same query, so the ordering by surname and name
        ' and any grid column bound through Colegiados can use it. ToList runs the query once.
        gcColegiados.ItemsSource = (From x In bd.datosperitos.Include(Function(x) x.Colegiados) Where x.idInscripcion = ra.idInscripcion Order By x.Colegiados.Apellidos, x.Colegiados.Nombre).ToList()


    End Function

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
        ' The type combo is filled from the values of TipoPeritoEnum.
        cbTipo.ItemsSource = tsl5.DescripcionValor.EnumADescripcionValor(GetType(bdCOASVD.inscripcionesperitosyforenses.TipoPeritoEnum), Nothing)

        ' Acciones
        Dim acciones As New List(Of Accion)
        acciones.Add(New Accion With {.idAccion = 1, .Descripcion = "GENERA LISTADO DE INSCRIPCIONES"})
        ContenedorAplicacion.cbAcciones.ItemsSource = acciones
        ' The first action is preselected so the action selector starts with a value.
        If acciones.Count > 0 Then ContenedorAplicacion.beAcciones.EditValue = acciones.First.idAccion
    End Sub

    Private Sub uc_TeclaFuncionPulsada(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles MyBase.TeclaFuncionPulsada

    End Sub

    Public Overrides Sub EstableceTitulo()
        If Estado = tsWPF.Comun.EstadosAplicacion.Insertando Then
            docpanel.Caption = "Inscripción P. y F. Nueva"
        Else
            docpanel.Caption = "Inscripción nº " & ra.idInscripcion.ToString() & " " & ra.DescripcionTipo
        End If
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Estado = tsWPF.Comun.EstadosAplicacion.Insertando Then
                Return "inscripcionesperitosyforenses.Nuevo"
            Else
                Return "inscripcionesperitosyforenses." & ra.idInscripcion.ToString()
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "inscripcionesperitosyforenses"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Inscripción P. y F."

        End Get
    End Property


    ''' <summary>
    ''' Each call creates a fresh context and replaces bd, so entities loaded earlier belong to the
    ''' previous context.
    ''' </summary>
    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function


    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ObtienePermisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.COLEGIADOS", bdCOASVD.Utilidades.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\Secretaria\ucInscripcionPeritosYForenses.xaml.vb")

    End Function

    Private Sub uc_DespuesGuardar(ByVal sender As Object, ByVal e As ItemClickEventArgs, ByVal OpcionGuardado As Integer) Handles MyBase.DespuesGuardar
        ' Storing the saved id makes the next EstableceDCPrincipal call without FuerzaNuevo reload
        ' this record in editing mode.
        _idInscripcion = ra.idInscripcion
    End Sub

    Private Sub ucInscripcionPeritosYForenses_CampoActualizado(sender As Object, e As Windows.Data.DataTransferEventArgs) Handles MyBase.CampoActualizado
        ' Columns are re-evaluated on every field update, so a change of Tipo is reflected at
        ' once.
        EstableceColumnasVisibles()
    End Sub

    Private Sub EstableceColumnasVisibles()
        ' A Tipo value that matches no case leaves the column visibility as it was.
        Select Case CType(ra.Tipo, bdCOASVD.inscripcionesperitosyforenses.TipoPeritoEnum)
            Case bdCOASVD.inscripcionesperitosyforenses.TipoPeritoEnum.justicia_gratuita
                gcJusticiaGratuita.Visible = True
                gcPerteneceAPYFCOAS.Visible = True
                gcQuierePertenecerAPYFCOAS.Visible = True
            Case bdCOASVD.inscripcionesperitosyforenses.TipoPeritoEnum.peritos_dentro_provincia
                gcJusticiaGratuita.Visible = True
                gcPerteneceAPYFCOAS.Visible = False
                gcQuierePertenecerAPYFCOAS.Visible = False
            Case bdCOASVD.inscripcionesperitosyforenses.TipoPeritoEnum.peritos_fuera_provincia
                gcJusticiaGratuita.Visible = False
                gcPerteneceAPYFCOAS.Visible = False
                gcQuierePertenecerAPYFCOAS.Visible = False
        End Select
    End Sub


    Private Sub ucInscripcionPeritosYForenses_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles MyBase.Enlazar
        ' Field names are compared in lower case, so "Colegiados.NumeroColegiado" also matches.
        Select Case Celda.Column.FieldName.ToLower()
            Case "colegiados.numerocolegiado"
                ' The colegiado id is read from the grid's current row, not from Celda, and opened
                ' in its own tab.
                Dim idColegiado As Integer = DirectCast(gcColegiados.CurrentItem, bdCOASVD.datosperitos).idColegiado
                AbrirApEnPestaña(New ucColegiado(idColegiado, Nothing), OtrosParametros)
        End Select
    End Sub

    Private Sub ucInscripcionPeritosYForenses_EjecutarAccion(sender As Object, e As ItemClickEventArgs, idAccion As Integer) Handles MyBase.EjecutarAccion
        Select Case idAccion
            Case 1
                ' First throws if no template has the code "LIPYF".
                Dim idplantilla As Integer = (From x In bd.plantillas Where x.Codigo = "LIPYF").First.idPlantilla
                Dim ralista As New List(Of bdCOASVD.inscripcionesperitosyforenses)
                ' The template receives a list holding only the current record.
                ralista.Add(ra)
                Comun.ImprimirPlantilla(bd, idplantilla, ralista, False, 1)
        End Select
    End Sub

End Class
