' Lists trámites in a grid, filtered by date range, state, an unviewed flag and search text, and
' opens the chosen row in a new tab with an editor picked by its type. ObtieneBD creates the
' entity context held in bd. ObtienePermisos and every search use that context.
' EstableceDCPrincipal fills the state combo once with defaults that depend on the IniciarBuscando
' constructor flag, and then may start a search. The Buscar button and the activation delegate set
' in Cargado run the same search. ObtieneTramitesAsync copies the filter values, then queries
' either on a worker thread with the container disabled or on the UI thread behind a splash
' screen.
Imports System.ComponentModel
Imports Microsoft
Imports System.Windows
Imports DevExpress.Xpf.Core

Public Class ucTramites
    Inherits tsWPF.tsUserControl

    Private bd As bdCOASVD.COASVDEntities
    Private Version2 As Boolean
    Private _IniciarBuscando As Boolean
    Private _DeshabilitaPrimeraBusqueda As Boolean

    Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            ' Appending the current clock ticks makes the identifier vary between reads instead of
            ' being a fixed string.
            Return "Tramites-" & Now.Ticks.ToString
        End Get
    End Property

    Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Trámites"
        End Get
    End Property

    Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "tramites"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    Overrides Sub EstableceTitulo()
        docpanel.Caption = "Trámites"
    End Sub

    ''' <summary>
    ''' IniciarBuscando chooses the initial filters and makes each EstableceDCPrincipal call search.
    ''' DeshabilitaPrimeraBusqueda suppresses only the first activation search.
    ''' </summary>
    Sub New(IniciarBuscando As Boolean, Optional DeshabilitaPrimeraBusqueda As Boolean = False)
        _DeshabilitaPrimeraBusqueda = DeshabilitaPrimeraBusqueda
        _IniciarBuscando = IniciarBuscando

        InitializeComponent()
    End Sub
    Sub New()
        InitializeComponent()
    End Sub

    Public Function FuncionDelegadoActivacion()
        If Not _DeshabilitaPrimeraBusqueda Then
            btBuscar_Click(Nothing, Nothing)
        Else
            _DeshabilitaPrimeraBusqueda = False
        End If
    End Function

    Overrides Sub Cargado()
        ' The search runs each time the tab is shown. With the first search disabled, the first
        ' showing skips it and clears the flag.
        DelegadoActivacion = AddressOf FuncionDelegadoActivacion
        HabilitarRefresco = True
        GridSeleccion = gcTramites
    End Sub


    Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        Try
            ' The defaults are applied only while the combo has no items, so later calls keep
            ' whatever filters the user has changed.
            If cbEstados.ItemsSource Is Nothing Then
                Dim DSValores = tsl5.DescripcionValor.EnumADescripcionValor(GetType(bdCOASVD.tramites.EstadoTramiteEnum)).ToList
                cbEstados.ItemsSource = DSValores
                If Not _IniciarBuscando Then
                    ' Without IniciarBuscando, the start date is 15 days before today and every
                    ' state is selected.
                    teFechaInicio.EditValue = Now.Date.AddDays(-15)
                    cbEstados.EditValue = DSValores.Select(Function(x) CObj(x.Valor)).ToList
                Else
                    cbNoVisualizados.IsChecked = True
                    ' Keeps states whose value is below 100, except 5. For example, values 1, 5
                    ' and 100 leave only 1 selected.
                    cbEstados.EditValue = DSValores.Where(Function(x) x.Valor < 100 AndAlso x.Valor <> 5).Select(Function(x) CObj(x.Valor)).ToList
                End If
            End If

            ' Searches on a background refresh once the grid already holds data, in search-start
            ' mode, or on an explicit refresh. Otherwise the grid waits for Buscar.
            If (Background AndAlso gcTramites.ItemsSource IsNot Nothing) Or _IniciarBuscando Or Refrescar Then
                ' Async Sub is not awaited, so Buscar is returned before the query finishes.
                ' Search errors are shown inside ObtieneTramitesAsync rather than thrown here.
                ObtieneTramitesAsync(Background)
            End If
            Return tsWPF.Comun.EstadosAplicacion.Buscar
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function

    Public Overrides Function ObtieneBD()
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim PermisosAp As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.REGISTROENTRADA", bdCOASVD.Utilidades.dsc.idUsuario)
        ' Permissions come from the AP.REGISTROENTRADA entry for the current user, and deletion is
        ' turned off whatever they grant.
        PermisosAp.Eliminar = False
        Return PermisosAp
    End Function

    Private Sub uctramites_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles Me.Enlazar

        ' The grid's source is always the List(Of tramites) set by the search, so the current row
        ' casts to tramites.
        Dim tramite = CType(gcTramites.CurrentItem, bdCOASVD.tramites)
        Dim idTramite As Integer = tramite.idTramite

        ' Cambio_Accesos opens ucTramiteCA, Telemático opens ucTramiteTL, and any other type opens
        ' ucTramite, each with the row's id.
        Select Case tramite.Tipo
            Case bdCOASVD.tramites.TipoTramiteEnum.Cambio_Accesos
                AbrirApEnPestaña(New ucTramiteCA(idTramite), OtrosParametros)
            Case bdCOASVD.tramites.TipoTramiteEnum.Telemático
                AbrirApEnPestaña(New ucTramiteTL(idTramite), OtrosParametros)
            Case Else
                AbrirApEnPestaña(New ucTramite(idTramite), OtrosParametros)
        End Select

    End Sub

    Private Sub btBuscar_Click(sender As Object, e As RoutedEventArgs) Handles btBuscar.Click
        ObtieneTramitesAsync(False)
    End Sub
    Async Sub ObtieneTramitesAsync(Background As Boolean)
        Try
            Dim tramites1 As List(Of bdCOASVD.tramites) = New List(Of bdCOASVD.tramites)
            Dim teFechaInicio1 As Date? = Nothing
            Dim teFechaFin1 As Date? = Nothing
            Dim cbo1 As List(Of Integer)
            Dim cbNoVisualizados1 As Boolean
            Dim teBusqueda1 As String

            ' Control values are copied into locals first so the Task.Run lambda never reads UI
            ' controls from a worker thread.
            If teFechaInicio.EditValue IsNot Nothing Then
                teFechaInicio1 = teFechaInicio.EditValue
            End If
            If teFechaFin.EditValue IsNot Nothing Then
                teFechaFin1 = teFechaFin.EditValue
                ' One day is added, so choosing an end day passes the following day to
                ' ObtieneTramites.
                teFechaFin1 = teFechaFin1.Value.AddDays(1)
            End If
            cbNoVisualizados1 = cbNoVisualizados.IsChecked
            cbo1 = New List(Of Integer)
            If Not cbEstados.EditValue Is Nothing Then
                ' EstableceDCPrincipal stores a List(Of Object), which is converted item by item.
                ' Any other type goes through TryCast, which yields Nothing unless it is a List(Of
                ' Integer).
                If cbEstados.EditValue.GetType Is GetType(List(Of Object)) Then
                    For Each item In CType(cbEstados.EditValue, List(Of Object))
                        cbo1.Add(item)
                    Next
                Else
                    cbo1 = TryCast(cbEstados.EditValue, List(Of Integer))
                End If
            End If
            teBusqueda1 = teBusqueda.Text.Trim

            If Background Then
                ' The container stays disabled during the worker query, and Finally re-enables it
                ' on every path.
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub()
                                   tramites1 = bdCOASVD.tramites.ObtieneTramites(bdCOASVD.Utilidades.idPersona, bd, Background, teFechaInicio1, teFechaFin1, cbo1, cbNoVisualizados1, teBusqueda1)
                               End Sub)
            Else
                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
                DXSplashScreen.SetState("Buscando Trámites ...")

                ' Runs synchronously on the UI thread, so the splash screen is what shows while it
                ' blocks.
                tramites1 = bdCOASVD.tramites.ObtieneTramites(bdCOASVD.Utilidades.idPersona, bd, Background, teFechaInicio1, teFechaFin1, cbo1, cbNoVisualizados1, teBusqueda1)

            End If
            ' The grid and the control's DataContext both receive the same list.
            gcTramites.ItemsSource = tramites1
            DataContext = tramites1
        Catch ex As Exception
            ' The splash is closed before the message box so it does not cover it. Finally closes
            ' it again only if it is still active.
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try

    End Sub

End Class
