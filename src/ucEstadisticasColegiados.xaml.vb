' Loads registrosestadisticoscolegiados rows, newest first and optionally limited to a date range,
' into the grid gc. The search button and refreshes requested through EstableceDCPrincipal both go
' through ObtieneEstadisticasColegiadosAsync. That method reads the two date editors and calls
' ObtieneEstadisticasColegiados, either on a worker thread with the container disabled or on the
' UI thread behind a splash screen. The query uses the context in bd, so ObtieneBD must have run
' first.
Imports System.Data.Entity
Imports System.Data.Objects
Imports System.Linq.Dynamic
Imports System.Windows
Imports bdCOASVD
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Grid
Imports tsWPF
Imports tsWPF.Comun
Imports tsl5

Public Class ucEstadisticasColegiados
    Inherits tsUserControl

    Dim bd As COASVDEntities

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "EstadisticasColegiados"
        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return ""
        End Get
    End Property
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "EstadisticasColegiados"
        End Get
    End Property
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
    End Sub
    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Estadísticas Colegiados"
    End Sub

    Public Overrides Sub Cargado()
    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As EstadosAplicacion
        Try
            ' The grid reloads only on an explicit refresh, or on a background call once it
            ' already holds data, so the first load waits for the search button. The async call is
            ' not awaited, so this returns before the data arrives, and its errors are handled
            ' inside it.
            If (Background AndAlso gc.ItemsSource IsNot Nothing) Or Refrescar Then
                ObtieneEstadisticasColegiadosAsync(Background)
            End If
            Return EstadosAplicacion.LecturaEscritura

        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function

    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Permissions come from the AP.COLEGIADOS entry for the current user, and deletion is then
        ' turned off whatever that entry grants.
        Dim permisosUsuario = bdCOASVD.permisos.ObtienePermisos(bd, "AP.COLEGIADOS", bdCOASVD.Utilidades.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\ucEstadisticasColegiados.xaml.vb")
        permisosUsuario.Eliminar = False
        Return permisosUsuario
    End Function

    Public Function ObtieneEstadisticasColegiados(ByRef Background As Boolean, fi As Date?, ff As Date?) As List(Of registrosestadisticoscolegiados)

        Dim I As Integer = 0
        GetEstadisticas:
        Dim estadisticass As List(Of registrosestadisticoscolegiados) = Nothing
        Dim estadisticasq As IQueryable(Of registrosestadisticoscolegiados) = Nothing
        Try
            estadisticasq = (From x In bd.registrosestadisticoscolegiados
                             Select x)

            ' Each bound is inclusive, and a missing date leaves that side open; the filters
            ' compose into one query, which ToList runs below.
            If fi IsNot Nothing Then
                estadisticasq = estadisticasq.Where(Function(x) x.Fecha >= fi.Value)
            End If
            If ff IsNot Nothing Then
                estadisticasq = estadisticasq.Where(Function(x) x.Fecha <= ff.Value)
            End If

            estadisticass = (From x In estadisticasq
                             Order By x.Fecha Descending
                             Select x).ToList

        Catch excep As Exception
            If Not Background Then
                Throw New Exception(excep.Message, excep)
            Else
                I = I + 1
                If I > 3 Then
                    Throw New Exception(excep.Message, excep)
                Else
                    GoTo GetEstadisticas
                End If
            End If
        End Try
        Return estadisticass
    End Function


    Private Sub btBuscar_Click(sender As Object, e As RoutedEventArgs) Handles btBuscar.Click
        ObtieneEstadisticasColegiadosAsync(False)
    End Sub
    Async Sub ObtieneEstadisticasColegiadosAsync(Background As Boolean)
        Try
            Dim estadisticasqt As List(Of registrosestadisticoscolegiados) = New List(Of registrosestadisticoscolegiados)
            ' The dates are read on the UI thread before Task.Run, because the worker thread
            ' cannot touch the editors.
            Dim fecha As Date? = teFechaInicio.EditValue
            Dim fechaF As Date? = teFechaFin.EditValue
            If Background Then
                ' Disabling the container blocks input while the worker query runs; the Finally
                ' block re-enables it on every path.
                ContenedorAplicacion.IsEnabled = False

                Await Task.Run(Sub() estadisticasqt = ObtieneEstadisticasColegiados(Background, fecha, fechaF))
            Else
                ' A splash screen that is already open is reused, and only its text is updated.
                If Not DevExpress.Xpf.Core.DXSplashScreen.IsActive Then
                    DevExpress.Xpf.Core.DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
                End If
                DevExpress.Xpf.Core.DXSplashScreen.SetState("Buscando Estadísticas Colegiados ...")

                estadisticasqt = ObtieneEstadisticasColegiados(Background, fecha, fechaF)
            End If
            gc.ItemsSource = estadisticasqt
            DataContext = estadisticasqt

        Catch ex As Exception
            ' The splash screen is closed first so that it does not stay over the error message.
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then
                DevExpress.Xpf.Core.DXSplashScreen.Close()
            End If
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        Finally
            ContenedorAplicacion.IsEnabled = True
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then
                DevExpress.Xpf.Core.DXSplashScreen.Close()
            End If
        End Try
    End Sub
End Class
