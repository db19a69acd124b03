' Shows a searchable grid of extended documents, filtered by date range, a chosen colegiado, two
' status multi-selects, free text and a pending-only checkbox. ObtieneBD must run first to create
' the shared context bd, which EstableceDCPrincipal then uses to fill the three lookup combos
' before any search. Searches go through ObtieneDocumentosAsync, which reads the filter controls
' and delegates the query to ObtieneDocumentos. Clicking the expediente-number cell of a row opens
' that document in its own tab.
Imports System.Linq
Imports System.Windows

Imports bdCOASVD
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports tsl5
Imports tsWPF

Public Class ucDocumentos
    Inherits tsUserControl

    ''' <summary>
    ''' Data context created in ObtieneBD and shared by the lookups, the document query and the
    ''' colegiado picker dialog.
    ''' </summary>
    Dim bd As COASVDEntities
    ''' <summary>
    ''' Passed straight to the query; stays False unless other code sets it.
    ''' </summary>
    Friend SoloConUsos As Boolean

    ''' <summary>
    ''' These three overrides return the same key.
    ''' </summary>
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "Documentos"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Documentos"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "Documentos"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
    End Sub

    Public Sub New()
        InitializeComponent()

    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Documentos"
    End Sub
    Public Overrides Sub Cargado()

        Dim fechafin As Date = Date.Today

        teFechaFin.EditValue = fechafin
        ' AddMonths keeps the day number and clamps it to the target month's length, so a run on
        ' day 31 starts on the last day of the month two back.
        teFechaInicio.EditValue = fechafin.AddMonths(-2)

    End Sub
    Function ObtieneDocumentos(FechaInicio As Date?,
                      FechaFin As Date?,
                      Incluirtodos As Boolean,
                      idColegiado As Integer?,
                      EstadosSOLDEREL As List(Of Object),
                      EstadosColegiado As List(Of Object),
                      TextoBusqueda As String) As List(Of DocumentosExtendidos)

        ' Thin wrapper so the same call can run either on the UI thread or inside Task.Run.
        Return bdCOASVD.DocumentosExtendidos.ObtieneDocumentosExtendidos(bd, FechaInicio:=FechaInicio,
                           FechaFin:=FechaFin,
                           Incluirtodos:=Incluirtodos,
                           idColegiado:=idColegiado,
                           EstadosSOLDEREL:=EstadosSOLDEREL,
                           EstadosColegiado:=EstadosColegiado,
                           TextoBusqueda:=TextoBusqueda,
                           SoloConUsos:=SoloConUsos)

    End Function

    Public Async Sub ObtieneDocumentosAsync(Background As Boolean)

        Try
            Dim Documentos As New List(Of DocumentosExtendidos)
            Dim FechaInicio As Date? = Nothing
            Dim FechaFin As Date? = Nothing
            ' Including all is the negation of the pending-only checkbox, so a checked box narrows
            ' the results.
            Dim Incluirtodos As Boolean = (Not cbSoloPendientes.IsChecked).Value

            If teFechaInicio.EditValue IsNot Nothing Then FechaInicio = DirectCast(teFechaInicio.EditValue, Date?)
            If teFechaFin.EditValue IsNot Nothing Then FechaFin = DirectCast(teFechaFin.EditValue, Date?)

            ' Each filter value is read on the UI thread before any Task.Run, because the controls
            ' cannot be touched from the worker thread.
            Dim idColegiado As Integer? = DirectCast(cbColegiado.EditValue, Integer?)
            Dim EstadosSOLDEREL As List(Of Object) = DirectCast(cbEstadoSOLDEREL.EditValue, List(Of Object))
            Dim EstadosColegiado As List(Of Object) = DirectCast(cbEstadoColegiado.EditValue, List(Of Object))
            Dim TextoBusqueda As String = teBusqueda.Text.Trim

            ' Background mode disables the container and queries on a worker thread, keeping the
            ' window responsive; otherwise a splash screen is shown and the query blocks the UI
            ' thread.
            If Background Then
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub()
                                   Documentos = ObtieneDocumentos(FechaInicio, FechaFin, Incluirtodos, idColegiado, EstadosSOLDEREL, EstadosColegiado, TextoBusqueda)
                               End Sub)
            Else
                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen, Nothing, SplashScreenClosingMode.Default)
                DXSplashScreen.SetState("Buscando Documentos ...")
                Documentos = ObtieneDocumentos(FechaInicio, FechaFin, Incluirtodos, idColegiado, EstadosSOLDEREL, EstadosColegiado, TextoBusqueda)
            End If

            ' Both the grid and the control's DataContext point at the same result list.
            gc.ItemsSource = Documentos
            DataContext = Documentos

        Catch ex As Exception
            ' Closing the splash before the message box keeps it from covering the error.
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ' Runs on success and failure alike, so the container is re-enabled and the splash
            ' closed in both modes.
            If ContenedorAplicacion IsNot Nothing Then ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try

    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion

        ' The lookups are rebuilt from bd on every call, so bd must already be set by ObtieneBD.
        cbEstadoColegiado.ItemsSource = DescripcionValor.EnumADescripcionValor(GetType(Estados.EstadosDocumento))
        cbEstadoSOLDEREL.ItemsSource = bd.estadoscolegio.OrderBy(Function(x) x.Descripcion).ToList
        cbColegiado.ItemsSource = ColegiadoReducido.ListadoColegiadoReducido(
            bd.Colegiados.OrderBy(Function(x) x.Apellidos).ThenBy(Function(x) x.Nombre).ThenBy(Function(x) x.NumeroColegiado)
            )

        ' And-family operators bind tighter than Or, so this reads (Background and grid already
        ' loaded) or Refrescar; a background call on a never-searched grid queries nothing.
        If Background AndAlso gc.ItemsSource IsNot Nothing Or Refrescar = True Then
            ObtieneDocumentosAsync(Background)
        End If

        ' Reported as modified whether or not a search was started.
        Return Comun.EstadosAplicacion.ModificadoDC

    End Function
    Public Overrides Function ObtieneBD() As Object

        bd = Utilidades.NuevoContextoCOASVD

        Return bd


    End Function
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos

        ObtienePermisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.VISADO", Utilidades.dsc.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\Visado\ucDocumentos.xaml.vb")

        ' Whatever the stored permissions say, deleting and creating are turned off here.
        ObtienePermisos.Eliminar = False
        ObtienePermisos.Nuevos = False

    End Function
    Private Sub BtBuscar_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ObtieneDocumentosAsync(False)
    End Sub

    Private Sub ucDocumentos_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        teBusqueda.SelectAll()

        HabilitarRefresco = True
    End Sub

    Private Sub biBuscarColegiado_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim cw = New dxwColegiados(bd)

        If cw.ShowDialog Then
            ' Only sets the filter; the user must still click search.
            Me.cbColegiado.EditValue = cw.idColegiado
        End If

    End Sub

    Private Sub btCancelar_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Me.cbColegiado.EditValue = Nothing
    End Sub

    Private Sub ucDocumentos_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        Dim doc = CType(gc.CurrentItem, DocumentosExtendidos)


        ' Matching is case-insensitive through ToLower, and the document comes from the grid's
        ' current row rather than from the cell.
        Select Case Celda.Column.FieldName.ToLower
            Case "numeroexpedientedocumento"

                FuncionesDinamicas.AbrirApEnPestaña(New ucDocumento(doc.idTrabajo, doc.idDocumento), OtrosParametros)

        End Select

    End Sub

End Class
