' A user control that lists avisos in the gcAvisos grid, filtered by optional search text and a
' date range. ObtieneBD creates the shared context bd, which ObtienePermisos and the queries
' depend on. A refresh, a background load or the search button calls ObtieneAvisosAsync. That
' method reads the filter controls, runs ObtieneAvisos, and binds the resulting list to the grid
' and DataContext. Clicking an idaviso cell opens that record in its own tab, and the New button
' opens an empty one.
Imports System.Data.Entity
Imports System.Linq.Dynamic
Imports System.Windows
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports tsWPF

Public Class ucAvisos
    Inherits tsUserControl
    ''' <summary>
    ''' Set only by ObtieneBD, so ObtieneBD must run before permissions are read or any query runs.
    ''' </summary>
    Dim bd As bdCOASVD.COASVDEntities

    Public Sub New()

        ' Llamada necesaria para el compilador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub
    ''' <summary>
    ''' Hides the save button and status indicator, and registers gcAvisos as the grid used for
    ''' searching.
    ''' </summary>
    Public Overrides Sub Cargado()
        ContenedorAplicacion.btGuardar.IsVisible = False
        ContenedorAplicacion.siEstado.IsVisible = False
        GridBusqueda = gcAvisos
        HabilitarRefresco = True
    End Sub
    ''' <summary>
    ''' Data loads only on a background load or a refresh. ObtieneAvisosAsync is an Async Sub, so
    ''' Standby comes back before the list arrives, and load errors are reported inside that method
    ''' rather than caught here.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        Try

            If (Background Or Refrescar) Then
                ObtieneAvisosAsync(bd, Background)
            End If
            Return tsWPF.Comun.EstadosAplicacion.Standby
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try

    End Function
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub
    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Avisos"
    End Sub
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "Avisos"

        End Get

    End Property
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "avisos"

        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "avisos"

        End Get
    End Property
    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD
        Return bd
    End Function
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Return bdCOASVD.permisos.ObtienePermisos(bd, "AP.ADMINISTRATIVOS", bdCOASVD.Utilidades.idUsuario, "C:\proyectos\VelreRex\Visado\ucAvisos.xaml.vb")
    End Function

    Private Sub ap_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles MyBase.Enlazar
        ' The field name is lower-cased so the match ignores case. Only the idaviso column reacts,
        ' opening the current row in a new tab.
        Select Case Celda.Column.FieldName.ToLower

            Case "idaviso"

                Dim aviso As bdCOASVD.avisos = gcAvisos.CurrentItem
                Call AbrirApEnPestaña(New ucAviso(aviso.idAviso), "")

        End Select
    End Sub
    Public Function ObtieneAvisos(ByRef DataContext As Object, TextoBusqueda As String, FechaInicio As Date?, FechaFin As Date?) As List(Of bdCOASVD.avisos)
        Dim vAvisos As IQueryable(Of bdCOASVD.avisos) = bd.avisos
        Dim lAvisos As New List(Of bdCOASVD.avisos)
        Dim intentos As Integer = 0
        ' Up to four attempts are made. Earlier failures are swallowed, and the fourth failure
        ' is passed on to the caller.
        Do
            Try
                ' With search text, a dynamic LINQ predicate string is built over the five listed
                ' columns with "and" and applied as a string Where. Without text, the whole set is
                ' queried.
                If TextoBusqueda <> "" Then
                    Dim p(0) As Object
                    Dim sta() As String = {"CIF Propiedad", "Municipio", "Colegiado", "Referencia Catastral", "Trabajo"}
                    Dim str As String = Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, Nothing, sta, Nothing, Nothing, "and")
                    vAvisos = bd.avisos.Where(str, p)
                Else
                    vAvisos = bd.avisos
                End If

                If FechaInicio IsNot Nothing Then
                    ' The start date is inclusive.
                    vAvisos = vAvisos.Where(Function(x) x.Fecha >= FechaInicio.Value)
                End If

                If FechaFin IsNot Nothing Then
                    ' The end date is moved one day forward and compared with strict less-than, so
                    ' an end day D keeps every record before midnight after D, including records
                    ' late on D itself.
                    Dim vFechaLimite As Date = FechaFin.Value.AddDays(1)
                    vAvisos = vAvisos.Where(Function(x) x.Fecha < vFechaLimite)
                End If


                ' Municipios and Colegiados are eager-loaded for the grid. Results are ordered
                ' newest first, and ToList runs the query.
                lAvisos = vAvisos.Include(Function(x) x.Municipios).Include(Function(x) x.Colegiados).OrderByDescending(Function(x) x.Fecha).ToList

                Exit Do
            Catch ex As Exception
                intentos += 1
                If intentos > 3 Then
                    Throw
                End If
            End Try
        Loop Until 1 = 0
        Return lAvisos

    End Function

    Private Sub Nuevo() Handles MyBase.BotonNuevoPulsado

        Call AbrirApEnPestaña(New ucAviso(Nothing), OtrosParametros)


    End Sub
    Private Sub BtBuscar_Click(sender As Object, e As RoutedEventArgs)

        ObtieneAvisosAsync(bd, False)

    End Sub
    Private Sub ucAlbaranesEntrega_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        teBusqueda.SelectAll()

    End Sub
    ''' <summary>
    ''' Fills only empty date boxes, giving a default range from 1 January of the current year
    ''' through today.
    ''' </summary>
    Private Sub cbIncluirTodos_Checked(sender As Object, e As RoutedEventArgs) Handles cbIncluirTodos.Checked

        Dim fechaHasta As Date = Date.Today

        If teFechaFin.EditValue Is Nothing Then
            teFechaFin.EditValue = fechaHasta
        End If

        If teFechaInicio.EditValue Is Nothing Then
            teFechaInicio.EditValue = New Date(fechaHasta.Year, 1, 1)
        End If

    End Sub
    Public Async Sub ObtieneAvisosAsync(bd As bdCOASVD.COASVDEntities, Background As Boolean)

        Try

            Dim lAvisos As New List(Of bdCOASVD.avisos)
            ' The control values are read here, on the UI thread, because the worker task started
            ' below must not touch controls.
            Dim vBusqueda As String = tsl5.Extensiones.ObjetExtensions.ObjetoNothingAVacio(teBusqueda.EditValue)
            Dim vFechaDesde As Date? = teFechaInicio.EditValue
            Dim vFechaHasta As Date? = teFechaFin.EditValue

            ' A background load disables the container and awaits the query on a worker thread.
            ' Otherwise a splash screen is shown and the query blocks the UI thread.
            If Background Then
                ContenedorAplicacion.IsEnabled = False

                Await Task.Run(Sub() lAvisos = ObtieneAvisos(bd, vBusqueda, vFechaDesde, vFechaHasta))

            Else
                If Not DXSplashScreen.IsActive Then
                    DXSplashScreen.Show(Of tsWPF.SplashScreenTecnosis)(WindowStartupLocation.CenterScreen)

                End If

                DXSplashScreen.SetState("Buscando Avisos ...")

                lAvisos = ObtieneAvisos(bd, vBusqueda, vFechaDesde, vFechaHasta)

            End If

            ' After Await this runs back on the UI thread, so the grid can be assigned.
            gcAvisos.ItemsSource = lAvisos
            DataContext = lAvisos

        Catch ex As Exception
            If DXSplashScreen.IsActive Then
                DXSplashScreen.Close()
            End If
            DXMessageBox.Show(ex.Message, "Error")

        Finally
            ' In both paths the container is re-enabled and any splash screen is closed.
            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then
                DXSplashScreen.Close()

            End If

        End Try

    End Sub

End Class
