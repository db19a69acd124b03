' Lists jobs that need GUMA processing in a DevExpress grid and lets the user filter them and open
' one in its own tab. ObtieneBD must run first, because it creates the shared bd context used by
' ObtieneTrabajos and ObtienePermisos. ObtieneTrabajosAsync reads the filter controls and calls
' ObtieneTrabajos, either on a worker task or on the UI thread behind a splash screen, and binds
' the result to the grid. EstableceDCPrincipal, the search button and the expediente cell link all
' feed into this path.
Imports System.Windows
Imports tsWPF
Imports bdCOASVD.Utilidades
Imports tsWPF.Comun
Imports System.Linq.Dynamic
Imports bdCOASVD
Imports DevExpress.Mvvm.Native
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid

Partial Public Class ucTrabajosTramitacionGUMA
    Inherits tsUserControl

    Private bd As COASVDEntities

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "trabajosguma"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "trabajos"
        End Get
    End Property
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "trabajos"
        End Get
    End Property


    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Trabajos con Tramitacion GUMA"
    End Sub

    Public Overrides Sub Cargado()
        HabilitarRefresco = True
    End Sub
    ''' <summary>
    ''' Loads the jobs, optionally filters them and returns them newest first by FechaCreacion. On
    ''' failure, a background call retries: NumVueltas rises by one per error and the call throws
    ''' once it passes 3, so there are up to four attempts. A foreground call rethrows on the first
    ''' error.
    ''' </summary>
    Public Function ObtieneTrabajos(ByVal BackGround As Boolean, IncluirYaTramitados As Boolean, TextoBusqueda As String) As System.Collections.Generic.List(Of TrabajosGUMA)

        Dim ListadoTrabajos As System.Collections.Generic.List(Of TrabajosGUMA) = Nothing
        Dim NumVueltas As Integer = 0

        ' These fields are the ones the generated search condition checks, with the search terms
        ' joined by "and".
        Dim CamposBusquedaAplicacion = New String() {"Arquitectos", "Promotores", "NTL", "NumeroExpediente", "Localizacion"}
        Dim OtrosCampos As String() = New String() {}

        Do
            Try
                ListadoTrabajos = TrabajosGUMA.ObtieneTrabajosGUMA(bd, IncluirYaTramitados)


                If TextoBusqueda <> "" Then

                    ' This one-element array is passed as the parameter array of the dynamic LINQ
                    ' Where, together with the condition string.
                    Dim argumento As Object() = New Object(0) {}
                    Dim Condicion As String = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, OtrosCampos, CamposBusquedaAplicacion, Nothing, Nothing, "and")
                    ListadoTrabajos = ListadoTrabajos.AsQueryable.Where(Condicion, argumento).ToList

                End If

                Return ListadoTrabajos.OrderByDescending(Function(x) x.FechaCreacion).ToList

            Catch ex As Exception
                If BackGround Then
                    NumVueltas += 1
                    If NumVueltas > 3 Then
                        Throw New Exception(ex.Message, ex)
                    End If
                Else
                    Throw New Exception(ex.Message, ex)
                End If

            End Try

        Loop

        Return ListadoTrabajos

    End Function


    Public Overrides Function EstableceDCPrincipal(Optional ByVal Background As Boolean = False, Optional ByVal FuerzaNuevo As Boolean = False, Optional ByVal Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion

        ' A background refresh only reloads when the grid has already been filled once, while
        ' Refrescar forces a reload. A first background call with an empty grid therefore loads
        ' nothing.
        If (Background AndAlso gcTrabajos.ItemsSource IsNot Nothing) Or Refrescar Then
            ObtieneTrabajosAsync(Background)
        End If

        Return EstadosAplicacion.OK

    End Function

    Public Overrides Function ObtieneBD() As Object

        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD()
        Return bd

    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos

        ' Permissions come from the "AP.VISADOGUMA" entry for the current user. Delete and create
        ' are then turned off whatever was granted, because jobs are only listed here.
        Dim res As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.VISADOGUMA", bdCOASVD.Utilidades.idUsuario)
        res.Eliminar = False
        res.Nuevos = False
        Return res

    End Function


    Private Sub uc_Enlazar(ByVal Celda As DevExpress.Xpf.Grid.EditGridCellData, ByVal Defecto As Boolean) Handles MyBase.Enlazar

        ' The field name is lowercased so the match against "numeroexpediente" does not depend on
        ' how the column was named.
        Select Case Celda.Column.FieldName.ToLower()

            Case "numeroexpediente"

                ' The job is taken from the grid's current row, not from the clicked cell's value.
                Dim rTrabajo As TrabajosGUMA = CType(gcTrabajos.CurrentItem, TrabajosGUMA)
                If rTrabajo IsNot Nothing Then
                    Dim u As New ucTrabajoTramitacionGUMA(rTrabajo.idTrabajo)
                    FuncionesDinamicas.AbrirApEnPestaña(u, OtrosParametros)
                End If

        End Select

    End Sub

    Private Sub BtBuscar_Click(sender As Object, e As Windows.RoutedEventArgs)

        ObtieneTrabajosAsync(False)

    End Sub
    Private Sub uc_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        HabilitarRefresco = True
    End Sub

    Public Async Sub ObtieneTrabajosAsync(ByVal Background As Boolean)

        Try
            Dim ListadoTrabajos As New System.Collections.Generic.List(Of TrabajosGUMA)
            ' The checkbox and search text are read here, on the UI thread, before any Task.Run,
            ' since WPF controls cannot be touched from the worker thread.
            Dim IncluirYaTramitados As Boolean = cbIncluirYaTramitados.IsChecked.Value
            Dim TextoBusqueda As String = teBusqueda.Text.Trim()

            If Background Then
                ' The container is disabled during the background load so the user cannot act on
                ' stale data. The Await resumes on the UI thread, so the grid can be assigned
                ' afterwards.
                Me.ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub()
                                   ListadoTrabajos = Me.ObtieneTrabajos(Background, IncluirYaTramitados, TextoBusqueda)
                               End Sub)
            Else
                ' The foreground load blocks the UI thread, so a splash screen shows progress
                ' instead.
                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
                DXSplashScreen.SetState("Buscando Trabajos ...")
                ListadoTrabajos = Me.ObtieneTrabajos(Background, IncluirYaTramitados, TextoBusqueda)
            End If
            gcTrabajos.ItemsSource = ListadoTrabajos
            Me.DataContext = ListadoTrabajos
        Catch ex As Exception
            Comun.ErrorNoControladoAp(Me, ex)
            ' The splash is closed before the message box so the error is not hidden behind it.
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ' The container is re-enabled on every exit, including foreground loads that never
            ' disabled it.
            Me.ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try
    End Sub
End Class
