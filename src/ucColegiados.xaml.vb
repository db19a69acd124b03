' Lists members (Colegiados) in a DevExpress grid and opens a member's detail tab from it.
' ObtieneBD creates the data context held in bd, and ObtienePermisos and every query here read it,
' so it must run first. A search reloads the grid through ObtieneColegiadosAsync, which runs
' ObtieneColegiados either on a worker task with the container disabled or on the UI thread behind
' a splash screen. EstableceDCPrincipal fills the actions combo once, and ap_EjecutarAccion runs
' the chosen action: opening other tabs, exporting an Excel of consents valid at a chosen date, or
' replacing the grid with members who have 50 or more years of membership net of leave periods.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Linq.Dynamic
Imports tsWPF.Comun
Imports bdCOASVD.Utilidades
Imports tsWPF
Imports bdCOASVD
Imports DevExpress.Xpf.Grid

Public Class ucColegiados
    Inherits tsUserControl


    ''' <summary>
    ''' Context set by ObtieneBD and Nothing until then; the permission lookup, the searches and the
    ''' actions all query through it.
    ''' </summary>
    Private bd As COASVDEntities


    Public Sub New()
        ' Llamada necesaria para el diseñador.
        InitializeComponent()
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "Colegiados"
        End Get
    End Property


    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return ""
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "Colegiados"
        End Get
    End Property


    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    Public Overrides Sub EstableceTitulo()
        DirectCast(docpanel, DevExpress.Xpf.Docking.BaseLayoutItem).Caption = "Colegiados"
    End Sub

    ''' <summary>
    ''' Builds the grid columns from every property of the Colegiados entity type, turns on refresh
    ''' and registers gc as the grid whose current row is used for selection.
    ''' </summary>
    Public Overrides Sub Cargado()


        Dim t As Type = GetType(Colegiados)
        gc.AgregaTodosCampos(t, False, True)

        HabilitarRefresco = True
        GridSeleccion = gc

    End Sub


    ''' <summary>
    ''' Opens an empty detail tab; the two Nothing arguments mean no existing member is loaded.
    ''' </summary>
    Private Sub Nuevo() Handles MyBase.BotonNuevoPulsado
        Dim ap As New ucColegiado(Nothing, Nothing)
        AbrirApEnPestaña(New ucColegiado(Nothing, Nothing), "")
    End Sub

    ''' <summary>
    ''' Always reports the editing state, and rethrows any failure wrapped with the same message.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As EstadosAplicacion
        Try


            ' Reloads only on a background refresh when the grid already holds data, or when a
            ' refresh is forced; otherwise the grid keeps its rows until the user searches.
            If (Background AndAlso gc.ItemsSource IsNot Nothing) Or Refrescar Then
                ObtieneColegiadosAsync(Background)
            End If

            ' The combo is filled only while it has no items, so repeated calls keep the list and
            ' the user's choice; the first action is preselected.
            If ContenedorAplicacion.cbAcciones.ItemsSource Is Nothing Then
                Dim acciones As New List(Of Accion)
                acciones.Add(New Accion With {.idAccion = 1, .Descripcion = "VISUALIZA REGISTROS ESTADISTICOS DE COLEGIADOS"})
                acciones.Add(New Accion With {.idAccion = 2, .Descripcion = "INCORPORACIÓN DE DATOS DE ASEMAS"})
                acciones.Add(New Accion With {.idAccion = 3, .Descripcion = "EXCEL DE CONSENTIMIENTO DATOS PARA ASAMBLEA"})
                acciones.Add(New Accion With {.idAccion = 4, .Descripcion = "LISTADO DE COLEGIADOS CON MÁS DE 50 AÑOS DE COLEGIACIÓN"})

                ContenedorAplicacion.cbAcciones.ItemsSource = acciones
                If acciones.Count > 0 Then ContenedorAplicacion.beAcciones.EditValue = acciones.First.idAccion
            End If

            Return EstadosAplicacion.EnEdicion

        Catch ex As Exception
            Throw New Exception(ex.Message, ex)

        End Try

    End Function

    Public Overrides Function ObtieneBD() As Object
        bd = NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function
    ''' <summary>
    ''' Reads bd, so ObtieneBD must already have run; deletion is always denied from this list
    ''' whatever the stored permissions grant.
    ''' </summary>
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos

        Dim p As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.COLEGIADOS", idUsuario)
        p.Eliminar = False
        Return p
    End Function
    ''' <summary>
    ''' An empty search text returns the whole table unfiltered. In the foreground the first failure
    ''' is rethrown at once; in the background err counts failures and the fourth one is rethrown,
    ''' so there are at most four attempts, with no pause between them.
    ''' </summary>
    Public Function ObtieneColegiados(ByRef Background As Boolean, TextoBusqueda As String) As List(Of Colegiados)

        Dim reg As List(Of Colegiados) = Nothing

        Dim qColegiados As IQueryable(Of Colegiados) = Nothing

        Dim err As Integer = 0

        While True
            Try
                qColegiados = bd.Colegiados.AsQueryable


                Dim ArgumentosBusqueda() As Object = Nothing

                If TextoBusqueda <> "" Then

                    ' Free-text search is matched only against these six columns, with the terms
                    ' joined by "and".
                    Dim CamposBusquedaLibre() As String = {"NumeroColegiado", "NumeroConsejo", "NIF", "Apellidos", "Nombre", "Email"}

                    Dim ExpresionBusqueda = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, Nothing, Nothing, CamposBusquedaLibre, Nothing, ArgumentosBusqueda, Nothing, "and")

                    ' ArgumentosBusqueda goes through the helper and then, together with the
                    ' expression it returns, into Dynamic LINQ's string-based Where.
                    qColegiados = qColegiados.Where(ExpresionBusqueda, ArgumentosBusqueda)

                End If


                ' The query runs here, so database errors surface inside the retry loop.
                reg = qColegiados.ToList


                Exit While

            Catch ex As Exception
                If Not Background Then
                    Throw New Exception(ex.Message, ex)

                End If
                err += 1
                If err > 3 Then
                    Throw New Exception(ex.Message, ex)
                End If
            End Try


        End While


        Return reg
    End Function

    ''' <summary>
    ''' A default link opens the current row's member; any other link does so only when its column
    ''' is NIF, compared in lower case, and other columns are ignored.
    ''' </summary>
    Private Sub ap_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles MyBase.Enlazar
        If Defecto Then
            Dim idColegiado As Integer = DirectCast(gc.CurrentItem, Colegiados).idColegiado
            AbrirApEnPestaña(New ucColegiado(idColegiado, Nothing), "")
        Else
            Dim campo As String = Celda.Column.FieldName.ToLower
            Select Case campo
                Case "nif"

                    Dim idColegiado As Integer = DirectCast(gc.CurrentItem, Colegiados).idColegiado
                    AbrirApEnPestaña(New ucColegiado(idColegiado, Nothing), "")

            End Select
        End If

    End Sub


    Private Sub ap_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idAccion As Integer) Handles MyBase.EjecutarAccion
        Try


            ' Any failure in an action, including First finding no enumeration with the requested
            ' code, is logged, closes the splash screen and is shown in a message box.
            Select Case idAccion
                Case 1
                    AbrirApEnPestaña(New ucRegEstadisticosCol, OtrosParametros)
                Case 2
                    AbrirApEnPestaña(New ucImportacionAsemas, OtrosParametros)
                Case 3
                    Dim fecha As New dxwFecha(Today, "Fecha referencia", True)
                    ' ShowDialog returns a nullable Boolean, and a cancelled dialog skips the
                    ' export.
                    If fecha.ShowDialog Then
                        Dim f As Date = fecha.Fecha
                        Dim cdaId As Integer = bd.Enumeraciones.First(Function(x) x.Codigo = "TIN.CDA").idEnumeracion
                        Dim reColId As Integer = bd.Enumeraciones.First(Function(x) x.Codigo = "TIPCOL.RE").idEnumeracion

                        ' Keeps consent records of the subtype coded TIN.CDA for members of the
                        ' type coded TIPCOL.RE who have a definitive admission date and no leave
                        ' date, and whose end date is empty or later than the chosen date.
                        Dim regs = bd.expedientescolegiados.Where(Function(x) x.idSubtipo = cdaId AndAlso
                                                                            x.Colegiados.FechaAltaDefinitiva.HasValue AndAlso
                                                                            x.Colegiados.FechaBaja.HasValue = False AndAlso
                                                                            x.Colegiados.idTipoColegiado.HasValue AndAlso
                                                                            x.Colegiados.idTipoColegiado.Value = reColId AndAlso
                                                                            (x.FechaFin Is Nothing OrElse x.FechaFin.Value > f)).
                                Select(Function(x) New With {
                                        x.Colegiados.NumeroColegiado,
                                        .DocumentoIdentidad = x.Colegiados.NIF,
                                        x.Colegiados.Apellidos,
                                        x.Colegiados.Nombre,
                                        .FechaConsentimiento = x.Fecha
                                    }).ToList
                        Dim s As New Microsoft.Win32.SaveFileDialog()
                        s.FileName = "Consentimiento Datos Asamblea a " & f.ToString("dd-MM-yyyy") & ".xlsx" ' Archivo por defecto
                        s.Filter = "Archivo xlsx|*.xlsx"
                        s.DefaultExt = ".xlsx"
                        If s.ShowDialog Then
                            ' The Excel bytes are built only after a file name is chosen, then
                            ' overwrite any existing file at that path.
                            Dim bytes = tsWPF.Utilidades.Varias.IEnumerableAExcel(regs)
                            IO.File.WriteAllBytes(s.FileName, bytes)

                        End If
                    End If
                Case 4
                    If Not DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Show(Of SplashScreenJalberen)(System.Windows.WindowStartupLocation.CenterScreen, Nothing, DevExpress.Xpf.Core.SplashScreenClosingMode.Default)
                    DevExpress.Xpf.Core.DXSplashScreen.SetState("Buscando Colegiados ...")

                    Dim re As Integer = bd.Enumeraciones.First(Function(x) x.Codigo = "TIPCOL.RE").idEnumeracion

                    ' Prefilters by calendar-year difference only; the gaps subtracted below can
                    ' only lower the total, so no member left out here could reach 50.
                    Dim regs As List(Of Colegiados) = bd.Colegiados.Where(Function(x) x.idTipoColegiado.HasValue AndAlso x.idTipoColegiado.Value = re AndAlso
                                                                                      x.FechaAltaDefinitiva.HasValue AndAlso
                                                                                      x.FechaBaja.HasValue = False AndAlso
                                                                                      Today.Year - x.FechaAltaDefinitiva.Value.Year >= 50).ToList


                    Dim regsAux As New List(Of Colegiados)
                    For Each Regcol As Colegiados In regs
                        ' caculamos tiempo en dias trabajados
                        Dim regsExp As List(Of expedientescolegiados) = bd.expedientescolegiados.Where(Function(x) x.idColegiado = Regcol.idColegiado AndAlso
                                                                                                                     x.idSubtipo.HasValue AndAlso
                                                                                                                     x.Enumeraciones1.ValorAlfabetico1 = "EXPCOL" AndAlso
                                                                                                                     x.Enumeraciones1.Codigo <> "TIN.COA1" AndAlso
                                                                                                                     (x.Enumeraciones1.Codigo.StartsWith("TIN.COA") OrElse x.Enumeraciones1.Descripcion.StartsWith("BAJA")
                                                                                                                      )).OrderBy(Function(x) x.Fecha).ToList
                        Dim regsExpAsibaja As List(Of expedientescolegiados) = regsExp.Where(Function(x) x.Enumeraciones1.Descripcion.StartsWith("BAJA")).ToList
                        ' Records not starting with BAJA count as re-admissions; because regsExp
                        ' is date-ordered, FirstOrDefault below picks the earliest one on or after
                        ' each leave.
                        Dim regsExpAsialta As List(Of expedientescolegiados) = regsExp.Where(Function(x) Not x.Enumeraciones1.Descripcion.StartsWith("BAJA")).ToList
                        ' Starts from whole calendar years times 365 days, ignoring months and
                        ' leap days.
                        Dim ddAux As Integer = (Today.Year - Regcol.FechaAltaDefinitiva.Value.Year) * 365
                        If regsExpAsibaja.Count > 0 Then
                            For Each regexpBaja As expedientescolegiados In regsExpAsibaja
                                ' A leave with no later re-admission subtracts nothing.
                                Dim ab As expedientescolegiados = regsExpAsialta.FirstOrDefault(Function(x) x.Fecha >= regexpBaja.Fecha)
                                If ab IsNot Nothing Then
                                    Dim dd As Double = ab.Fecha.Value.Subtract(regexpBaja.Fecha.Value).TotalDays
                                    ddAux -= dd
                                End If
                            Next
                        End If

                        ' Worked example: admitted 55 calendar years ago gives 20075 days; one
                        ' leave followed by a re-admission 1825 days later leaves 18250, which
                        ' divided by 365 gives 50, so the member is listed.
                        Dim años As Integer = ddAux / 365
                        ' Members whose rounded total is 50 or more are listed.
                        If años >= 50 Then

                            regsAux.Add(Regcol)
                        End If

                    Next


                    ' Replaces the search results with this list until the next search or refresh.
                    gc.ItemsSource = regsAux
                    DataContext = regsAux

                    DevExpress.Xpf.Core.DXSplashScreen.Close()
            End Select
        Catch ex As Exception
            Comun.ErrorNoControladoAp(Me, ex)
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        End Try


    End Sub

    Private Sub btBuscar_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btBuscar.Click
        ObtieneColegiadosAsync(False)
    End Sub

    ''' <summary>
    ''' Async Sub, so callers do not wait for it, and any error is shown here rather than passed
    ''' back up.
    ''' </summary>
    Public Async Sub ObtieneColegiadosAsync(Background As Boolean)
        Try
            Dim reg As New List(Of Colegiados)
            Dim TextoBusqueda As String = teBusqueda.Text.Trim

            If Background Then
                ' The container stays disabled while the worker task runs; Finally re-enables it
                ' on every path.
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub()
                                   ' reg is assigned on the worker task and read after the Await,
                                   ' back on the UI thread, where the grid is updated.
                                   reg = ObtieneColegiados(Background, TextoBusqueda)
                               End Sub)
            Else
                If Not DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Show(Of SplashScreenJalberen)(System.Windows.WindowStartupLocation.CenterScreen, Nothing, DevExpress.Xpf.Core.SplashScreenClosingMode.Default)
                DevExpress.Xpf.Core.DXSplashScreen.SetState("Buscando Colegiados ...")
                ' Foreground searches block the UI thread behind the splash screen, and
                ' ObtieneColegiados makes only a single attempt.
                reg = ObtieneColegiados(Background, TextoBusqueda)
            End If

            gc.ItemsSource = reg
            DataContext = reg

        Catch ex As Exception
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        Finally
            ContenedorAplicacion.IsEnabled = True
            ' Closes the splash screen after success too, since the try block never closes it.
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
        End Try
    End Sub

End Class
