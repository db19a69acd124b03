' Lists expert and forensic registrations whose InicioPlazoInscripcion falls in a date range
' chosen in two editors, and opens one in its own tab on demand or for a new entry. Cargado sets
' the default range, and a refresh (EstableceDCPrincipal) or the search button calls
' ObtieneInscripcionesAsync. That method reads the editors and runs the query in
' ObtieneInscripciones, either on a worker thread with retries or on the UI thread behind a splash
' screen. The results go to the grid gc and to DataContext. The query and ObtienePermisos both use
' the context field bd, which ObtieneBD assigns.
Imports System.Threading.Tasks
Imports bdCOASVD
Imports DevExpress.Spreadsheet
Imports DevExpress.Utils
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Office
Imports VelreRex.Comun
Imports tsWPF
Imports ComunSolderel
Imports System.Collections.Generic
Imports tsWPF.Comun

Public Class ucInscripcionesPeritosYForenses

    ''' <summary>
    ''' Nothing until ObtieneBD runs; afterwards shared by the permission lookup and every query,
    ''' including those run on a worker thread.
    ''' </summary>
    Dim bd As COASVDEntities

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "inscripcionesperitosyforenses"
        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Inscripción Peritos y Forenses"
        End Get
    End Property
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "inscripcionesperitosyforenses"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Inscripciones Peritos y Forenses"
    End Sub
    Public Overrides Sub Cargado()
        HabilitarRefresco = True
        ' The default range covers the past year up to today.
        teFechaInicio.EditValue = Today.AddYears(-1)
        teFechaFin.EditValue = Today
    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As EstadosAplicacion
        ' A background refresh reloads only once the grid already holds a list, while Refrescar
        ' always reloads. Otherwise nothing is queried, yet Cargado is still returned.
        If (Background AndAlso gc.ItemsSource IsNot Nothing) Or Refrescar Then
            ObtieneInscripcionesAsync(Background)
        End If
        Return EstadosAplicacion.Cargado
    End Function

    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim p = bdCOASVD.permisos.ObtienePermisos(bd, "AP.COLEGIADOS", bdCOASVD.Utilidades.idUsuario)
        ' Deletion is always switched off here, whatever the stored "AP.COLEGIADOS" permission
        ' grants.
        p.Eliminar = False
        Return p
    End Function

    ''' <summary>
    ''' Async Sub, so callers do not wait for it; every failure is caught and reported inside.
    ''' </summary>
    Async Sub ObtieneInscripcionesAsync(Background As Boolean)
        Try
            Dim ListadoInscripciones As List(Of bdCOASVD.inscripcionesperitosyforenses) = New List(Of bdCOASVD.inscripcionesperitosyforenses)
            Dim f1 As Nullable(Of DateTime) = Nothing, f2 As Nullable(Of DateTime) = Nothing
            If teFechaInicio.EditValue IsNot Nothing Then
                f1 = CType(teFechaInicio.EditValue, Nullable(Of DateTime))
            End If
            If teFechaFin.EditValue IsNot Nothing Then
                f2 = CType(teFechaFin.EditValue, Nullable(Of DateTime))
                ' Without this, an end day stored at midnight would drop a record starting at
                ' 10:00 that same day.
                f2 = New Nullable(Of DateTime)(New DateTime(f2.Value.Year, f2.Value.Month, f2.Value.Day, 23, 59, 59)) 'Para incluir la fecha Fin
            End If
            If Background Then
                ' The container stays disabled while the worker runs, and the Finally block
                ' re-enables it on both paths.
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub() ListadoInscripciones = ObtieneInscripciones(Background, f1, f2))
            Else
                If Not DXSplashScreen.IsActive Then
                    DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
                End If
                DXSplashScreen.SetState("Buscando Inscripciones ...")
                ListadoInscripciones = ObtieneInscripciones(Background, f1, f2)
            End If

            ' After the Await, execution resumes here to bind the grid and DataContext.
            gc.ItemsSource = ListadoInscripciones
            DataContext = ListadoInscripciones
        Catch ex As Exception
            ErrorNoControladoAp(Me, ex)
            ' The splash screen is closed before the message box so the box is not hidden behind
            ' it; the Finally check avoids a second close.
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Only background calls retry. Failures 1–3 set i to 1–3 and loop again, and the fourth
    ''' failure (i = 4) throws, so there are at most four attempts. A foreground call throws on the
    ''' first failure, and the wrapped exception keeps the original as its inner exception.
    ''' </summary>
    Function ObtieneInscripciones(BackGround As Boolean, FechaInicio As Nullable(Of DateTime), FechaFin As Nullable(Of DateTime)) As List(Of inscripcionesperitosyforenses)
        Dim l As List(Of inscripcionesperitosyforenses) = Nothing
        Dim i As Integer = 0
        While True
            Try
                Dim Q = bd.inscripcionesperitosyforenses.AsQueryable()
                If FechaInicio IsNot Nothing Then
                    Q = Q.Where(Function(x) x.InicioPlazoInscripcion >= FechaInicio)
                End If
                If FechaFin IsNot Nothing Then
                    Q = Q.Where(Function(x) x.InicioPlazoInscripcion <= FechaFin)
                End If
                ' Sorting happens in memory, and the later OrderBy becomes the primary key.
                ' Because Enumerable ordering is stable, rows are grouped by DescripcionTipo
                ' ascending, with the newest InicioPlazoInscripcion first within each group.
                l = Q.ToList().OrderByDescending(Function(x) x.InicioPlazoInscripcion).OrderBy(Function(x) x.DescripcionTipo).ToList()

            Catch ex As Exception
                If BackGround Then
                    i += 1
                    If i > 3 Then
                        Throw New Exception(ex.Message, ex)
                    Else
                        Continue While
                    End If
                Else
                    Throw New Exception(ex.Message, ex)
                End If
            End Try
            ' Reached only on success; Continue While skips it to retry.
            Exit While
        End While
        Return l
    End Function

    Private Sub ucInscripciones_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        ' The row comes from the grid's current item, not from the Celda argument.
        Dim insc As inscripcionesperitosyforenses = gc.CurrentItem
        FuncionesDinamicas.AbrirApEnPestaña(New ucInscripcionPeritosYForenses(insc.idInscripcion), OtrosParametros)
    End Sub

    Private Sub BtBuscar_Click(sender As Object, e As Windows.RoutedEventArgs)
        ' A button search runs in the foreground with the splash screen and no retries.
        ObtieneInscripcionesAsync(False)
    End Sub

    Private Sub ucInscripciones_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
        HabilitarRefresco = True
    End Sub
    Private Sub ap_EjecutarAccion(sender As Object, e As ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion
        Try
            Select Case idAccion
                Case 1
            End Select
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        Catch ex As Exception
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    Private Sub ucInscripciones_BotonNuevoPulsado() Handles Me.BotonNuevoPulsado
        ' Opens the detail control with no registration id.
        FuncionesDinamicas.AbrirApEnPestaña(New ucInscripcionPeritosYForenses(Nothing), OtrosParametros)
    End Sub
End Class
