' Lists minutas in a searchable grid and opens each one in its own ucMinuta tab.
' ObtieneMinutasAsync reads the search box, calls ObtieneMinutas on the context set by ObtieneBD,
' and binds the resulting list to the grid and DataContext. In background mode the query runs on a
' worker thread while the container is disabled. In foreground mode it runs on the UI thread
' behind a splash screen. EstableceDCPrincipal starts these reloads and fills the action list
' once. The New button and the Enlazar event open single records.
Imports bdCOASVD
Imports tsWPF
Imports tsWPF.Comun
Imports System.Linq.Dynamic
Imports System.Windows

Public Class ucMinutas
    Inherits tsUserControl

#Region "Declaraciones"
    Private bd As COASVDEntities
    Private _CamposBusquedaAlfabeticos() As String = {"", ""}
    Private _CamposBusquedaNumericos() As String = {""}
#End Region

#Region "Constructor"
    Public Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

    End Sub
#End Region

#Region "Heredados de tsUserControl"
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "Minutas"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Minutas"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "minutas"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Minutas"
    End Sub
    Public Overrides Sub Cargado()

        Dim minutas As Type = GetType(bdCOASVD.minutas)
        modExtensiones.AgregaTodosCampos(Me.gc, minutas, False, True)
        HabilitarRefresco = True

    End Sub

    ''' <summary>
    ''' The query always runs on the bd field, and the caller must already have trimmed
    ''' TextoBusqueda.
    ''' </summary>
    Public Function ObtieneMinutas(ByRef DataContext As Object, BackGround As Boolean, TextoBusqueda As String) As List(Of minutas)

        Dim Contador As Integer = 0
        Dim minutas As New List(Of minutas)

        ' One attempt plus up to three retries, four queries in all. After the fourth failure the
        ' error is thrown on to the caller, which shows it.
        Do
            Try

                ' A one-element parameter array is passed with the dynamic filter string to Where.
                Dim arg(0) As Object
                ' An empty search loads every minuta. Because the caller trims the text, a search
                ' of only spaces also loads every row.
                If TextoBusqueda <> "" Then
                    Dim CamposAlfa() As String = {"Codigo", "ConceptoMinutacion"}
                    ' The typed text is matched against Codigo and ConceptoMinutacion, with the
                    ' terms joined by "and".
                    Dim Filtro As String = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, Nothing, CamposAlfa, Nothing, Nothing, "and")
                    minutas = (From q In bd.minutas.Where(Filtro, arg)).ToList
                Else
                    minutas = (From q In bd.minutas).ToList
                End If
            Catch err As Exception
                Contador += 1
                If Contador <= 3 Then ' Que intente recuperar el aviso tres veces, y si no lo logra que salga el aviso de error
                    ' Retries start at once, with no delay between attempts.
                    Continue Do
                Else
                    Throw
                End If
            End Try
            ' A successful query returns here, so the loop repeats only through Continue Do after
            ' a failure.
            Return minutas
        Loop

    End Function

    Private Sub ucMinutas_BotonNuevoPulsado() Handles MyBase.BotonNuevoPulsado
        ' Nothing as the id opens a blank statement in its own tab.
        FuncionesDinamicas.AbrirApEnPestaña(New ucMinuta(Nothing), OtrosParametros)
    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As EstadosAplicacion
        ' A background refresh runs only when the grid already has data. An explicit Refrescar
        ' always reloads.
        If (Background = True AndAlso gc.ItemsSource IsNot Nothing) Or Refrescar Then
            ' The call is not awaited, so this method returns before the list arrives.
            ObtieneMinutasAsync(bd, Background)
        End If

        ' The action list is built only once, while the combo box has no items source.
        If ContenedorAplicacion.cbAcciones.ItemsSource Is Nothing Then
            Dim la As New List(Of Accion)
            ' Both actions are offered only with the Consultar permission. Otherwise an empty list
            ' is set, which still stops this block from running again.
            If bdCOASVD.permisos.ObtienePermisos(bd, "AP.CONTABILIDAD", bdCOASVD.Utilidades.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\Contabilidad\ucMinutas.xaml.vb").Consultar Then
                la.Add(New Accion() With {.idAccion = 1, .Descripcion = "ACCIÓN 1"})
                la.Add(New Accion() With {.idAccion = 2, .Descripcion = "ACCIÓN 2"})
            End If
            ContenedorAplicacion.cbAcciones.ItemsSource = la
            If la.Count > 0 Then
                ' The first action is preselected so an action is chosen from the start.
                ContenedorAplicacion.beAcciones.EditValue = la.First.idAccion
            End If
        End If


        Return EstadosAplicacion.Generico

    End Function

    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Private Sub BtBuscar_Click(sender As Object, e As RoutedEventArgs)
        ObtieneMinutasAsync(bd, False)
    End Sub

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim p As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.CONTABILIDAD", bdCOASVD.Utilidades.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\Contabilidad\ucMinutas.xaml.vb")

        Return p
    End Function

#End Region

#Region "Acciones"
    Private Sub ucMinutas_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles MyBase.Enlazar
        ' A current row must be selected in the grid, because its id picks the record to open.
        Dim m As minutas = CType(gc.CurrentItem, minutas)
        Dim idMinuta As Integer = m.idMinuta
        FuncionesDinamicas.AbrirApEnPestaña(New ucMinuta(idMinuta), OtrosParametros)
    End Sub
    Private Sub ApLineas_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idAccion As Integer) Handles MyBase.EjecutarAccion
        Try
            Select Case (idAccion)
                Case 1
                Case 2
            End Select
            ' The splash screen is closed on both the success path and the error path, so it never
            ' stays over the screen.
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive() Then
                DevExpress.Xpf.Core.DXSplashScreen.Close()
            End If
        Catch ex As Exception
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive() Then
                DevExpress.Xpf.Core.DXSplashScreen.Close()
            End If
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Being Async Sub, callers cannot await it, so every error is caught and shown here instead.
    ''' </summary>
    Public Async Sub ObtieneMinutasAsync(bd As COASVDEntities, Background As Boolean)
        Try
            Dim minutas As List(Of minutas) = New List(Of minutas)
            ' The text is read on the UI thread before any worker thread starts, because the WPF
            ' control cannot be touched from Task.Run.
            Dim TextoBusqueda As String = Me.teBusqueda.Text.Trim
            If Background Then
                ' The container is disabled while the worker thread queries. The Finally block
                ' re-enables it.
                Me.ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub()
                                   minutas = ObtieneMinutas(bd, Background, TextoBusqueda)
                               End Sub)

            Else
                ' Foreground mode blocks the UI thread, so the splash screen tells the user a
                ' search is running.
                If Not DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen, Nothing, DevExpress.Xpf.Core.SplashScreenClosingMode.Default)
                DevExpress.Xpf.Core.DXSplashScreen.SetState("Buscando Minutas ...")
                minutas = ObtieneMinutas(bd, Background, TextoBusqueda)
            End If
            gc.ItemsSource = minutas
            DataContext = minutas
        Catch ex As Exception
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive() Then
                DevExpress.Xpf.Core.DXSplashScreen.Close()
            End If
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        Finally
            ' This runs after both success and failure, so the container is never left disabled.
            Me.ContenedorAplicacion.IsEnabled = True
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
        End Try
    End Sub

#End Region

End Class
