' A list screen for work records that fills a grid from a date range, a colegiado, a pending-only
' box and search text, and opens the focused row in its own tab. ObtieneBD stores a new entity
' context in bd, and the permission, combo and search code all read bd afterwards. The search
' reads the filter editors on the UI thread, then queries either on a background task with the
' container disabled or directly behind a splash screen. The result is bound to both gcTrabajos
' and DataContext.
Imports bdCOASVD
Imports DevExpress.XtraReports.UI
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports tsWPF
Imports System.Linq.Dynamic

Public Class ucTrabajos
    Inherits tsUserControl

    ''' <summary>
    ''' Shared entity context, Nothing until ObtieneBD assigns it; the background search also uses
    ''' it from a worker thread.
    ''' </summary>
    Dim bd As bdCOASVD.COASVDEntities
#Region "Overrides"
    Sub New()

        ' El Diseñador de Window necesita esta llamada.
        InitializeComponent()

        ' Agregue las inicializaciones después de la llamada a InitializeComponent().

    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "Trabajos"
        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Trabajos"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "Trabajos"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Expedientes"
    End Sub

    Public Overrides Sub Cargado()
        Dim FechaActual As Date = Date.Today


        teFechaFin.EditValue = FechaActual
        ' Default range is the last two months: on 31 May the start is 31 March, and on 30 April
        ' AddMonths clamps it to the end of February.
        teFechaInicio.EditValue = FechaActual.AddMonths(-2)
    End Sub


    Function ObtieneTrabajos(ByVal FechaInicio As Nullable(Of Date), ByVal FechaFin As Nullable(Of Date), ByVal Incluirtodos As Boolean, ByVal idColegiado As Nullable(Of Integer), ByVal TextoBusqueda As String) As List(Of TrabajosExtendidos)
        Return TrabajosExtendidos.ObtieneTrabajosExtendidos(bd, FechaInicio, FechaFin, Incluirtodos, idColegiado, TextoBusqueda)
    End Function

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        ' The whole table is loaded with ToList, then sorted in memory, on every call.
        cbColegiado.ItemsSource = bd.Colegiados.ToList.OrderBy(Function(x) x.ApellidosNombreNumeroColegiado)
        ' A background refresh only reloads a grid that already has data, so the grid stays empty
        ' until the first search unless Refrescar is set.
        If (Background AndAlso gcTrabajos.ItemsSource IsNot Nothing) Or Refrescar Then
            ObtieneTrabajosAsync(Background)
        End If

        Return Comun.EstadosAplicacion.Editando

    End Function

    Public Overrides Function ObtieneBD() As Object
        bd = Utilidades.NuevoContextoCOASVD
        Return bd
    End Function


    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim P = bdCOASVD.permisos.ObtienePermisos(bd, "AP.VISADO", Utilidades.dsc.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\Visado\ucTrabajos.xaml.vb")
        ' Deletes and new records are denied whatever the stored permission grants.
        P.Eliminar = False
        P.Nuevos = False

        Return P
    End Function

#End Region

    Private Sub BtBuscar_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ObtieneTrabajosAsync(False)
    End Sub

    Private Sub ucDocumentos_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        teBusqueda.SelectAll()
        HabilitarRefresco = True
    End Sub


    Private Sub biBuscarColegiado_Click(sender As Object, e As RoutedEventArgs)
        Dim dxw = New dxwColegiados(bd)
        If dxw.ShowDialog Then
            ' ShowDialog returns a nullable Boolean, and If treats Nothing as False, so only an
            ' accepted dialog changes the filter.
            cbColegiado.EditValue = dxw.idColegiado
        End If
    End Sub

    Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)
        ' With EditValue cleared, the next search passes Nothing as idColegiado.
        cbColegiado.EditValue = Nothing

    End Sub

    Private Sub ucTrabajos_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        ' CurrentItem is Nothing when no row is focused, and then nothing opens.
        Dim TrabajoExtendido As TrabajosExtendidos = gcTrabajos.CurrentItem
        If TrabajoExtendido IsNot Nothing Then
            Dim ucT As ucTrabajo = New ucTrabajo(TrabajoExtendido.idTrabajo)
            AbrirApEnPestaña(ucT, OtrosParametros)

        End If
    End Sub

    ''' <summary>
    ''' This is an Async Sub, so callers cannot await it; every error is caught and shown here.
    ''' </summary>
    Public Async Sub ObtieneTrabajosAsync(ByVal Background As Boolean)

        Try
            Dim ListaTrabajos As List(Of TrabajosExtendidos) = New List(Of TrabajosExtendidos)
            Dim FechaIni As Nullable(Of Date) = Nothing
            Dim FechaFin As Nullable(Of Date) = Nothing
            ' The flag is inverted: a ticked cbSoloPendientes passes False as Incluirtodos, and an
            ' unticked one passes True.
            Dim Pendientes As Boolean = Not cbSoloPendientes.IsChecked
            Dim idColegiado As Nullable(Of Integer) = cbColegiado.EditValue

            If teFechaInicio.EditValue IsNot Nothing Then
                FechaIni = teFechaInicio.EditValue
            End If
            If teFechaFin.EditValue IsNot Nothing Then
                FechaFin = teFechaFin.EditValue
            End If
            ' Every filter is read here, before Task.Run, because WPF controls cannot be read from
            ' the worker thread.
            Dim TextoBusqueda As String = Me.teBusqueda.Text.Trim

            If Background Then
                ' This stops user input while the task runs; the Finally block turns it back on.
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub()
                                   ListaTrabajos = ObtieneTrabajos(FechaIni, FechaFin, Pendientes, idColegiado, TextoBusqueda)
                               End Sub)
            Else
                ' The foreground path blocks the UI thread, so a splash is shown, reusing one that
                ' is already open.
                If Not DevExpress.Xpf.Core.DXSplashScreen.IsActive Then
                    DevExpress.Xpf.Core.DXSplashScreen.Show(Of SplashScreenJalberen)
                End If
                DevExpress.Xpf.Core.DXSplashScreen.SetState("Buscando Trabajos ...")
                ListaTrabajos = ObtieneTrabajos(FechaIni, FechaFin, Pendientes, idColegiado, TextoBusqueda)
            End If


            ' After Await, execution is back on the UI thread, so the grid can be assigned.
            gcTrabajos.ItemsSource = ListaTrabajos
            DataContext = ListaTrabajos
        Catch ex As Exception
            ' The splash is closed before the message box so the box is not hidden behind it.
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then
                DevExpress.Xpf.Core.DXSplashScreen.Close()
            End If
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        Finally
            ' This runs on both paths and on failure, so the container always ends enabled.
            ContenedorAplicacion.IsEnabled = True

            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then
                DevExpress.Xpf.Core.DXSplashScreen.Close()
            End If
        End Try
    End Sub

End Class
