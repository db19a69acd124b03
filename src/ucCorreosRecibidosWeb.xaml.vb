' Lists received department emails in a grid, filtered by pending state, creation date range and
' free text in subject and body, and lets the user change an email's state or open it in its own
' tab. The host calls ObtieneBD to create the context kept in bd, which ObtienePermisos and
' ObtieneCorreos query, so it has to run before them. EstableceDCPrincipal and the search button
' both start ObtieneCorreosAsync. That method reads the filter controls on the UI thread, then
' runs ObtieneCorreos on a worker task or inline behind a splash screen.
Imports System.Linq.Dynamic
Imports System.Windows
Public Class ucCorreosRecibidosWeb


#Region "Propiedades heredadas"
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "Correos"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return ""
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "Correos"
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Context created by ObtieneBD; it stays Nothing until that call, and permissions and email
    ''' queries both go through it.
    ''' </summary>
    Private bd As bdCOASVD.COASVDEntities

#Region "Eventos heredados"

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
        ' Fills the state combo with the description and value pairs built from the email state
        ' enumeration.
        cbEstado.ItemsSource = tsl5.DescripcionValor.EnumADescripcionValor(GetType(bdCOASVD.Correos.EstadoCorreoEnum), Nothing).ToList
    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Correos"
    End Sub

    Public Overrides Sub Cargado()
        ContenedorAplicacion.btGuardar.IsVisible = True
        ContenedorAplicacion.siEstado.IsVisible = False
        HabilitarRefresco = False
        GridSeleccion = gcCorreos

    End Sub

    Private Sub Nuevo() Handles MyBase.BotonNuevoPulsado

        Dim ctrl As New ucPersona()
        ' The cast throws if the window hosting this control is not a dxwInicio, since the new tab
        ' is opened in that window's document group.
        Dim ven = CType(Window.GetWindow(Me), VelreRex.dxwInicio)

        FuncionesDinamicas.AbrirUcCL(ctrl, ven.grupodoc, Nothing, Comun.dcfg, Comun.dcn, 0, bdCOASVD.Utilidades.dsc, "", Nothing, True)
    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        Try
            ' ObtieneCorreosAsync is an Async Sub, so this call returns at its first Await and
            ' Correcto is reported before the load finishes; load errors are shown by that
            ' method's own handler, not caught here.
            ObtieneCorreosAsync(Background)
            Return tsWPF.Comun.EstadosAplicacion.Correcto

        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function


    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Permissions are read under the AP.AGENDA key and then overridden: delete and new are
        ' always off, and modify is always on so the state column can be edited.
        Dim permisos As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.AGENDA", bdCOASVD.Utilidades.idUsuario)
        permisos.Eliminar = False
        permisos.Nuevos = False
        permisos.Modificar = True
        Return permisos
    End Function

#End Region

    Public Function ObtieneCorreos(ByRef Background As Boolean, ByVal TextoBusqueda As String, incluirTodos As Boolean, FechaInicio As Date?, FechaFin As Date?) As List(Of bdCOASVD.Correos)
        Dim res As List(Of bdCOASVD.Correos) = Nothing
        Dim resiq As IQueryable(Of bdCOASVD.Correos) = Nothing


        Dim crt As Integer = 0
        ' In the foreground the first failure is rethrown. In the background three failures are
        ' retried and the fourth is rethrown; the whole query is rebuilt on each attempt.
        While True
            Try
                ' Keeps only emails whose application id is among the user's departments and whose
                ' Tipo starts with DEPARTAMENTO_.
                resiq = From row In bd.Correos Where bdCOASVD.Utilidades.idDepartamentos.Contains(row.idAplicacion) AndAlso row.Tipo.StartsWith("DEPARTAMENTO_")
                If Not incluirTodos Then
                    ' Unless all are requested, only emails still in the Ningunas state remain.
                    resiq = From row In resiq Where row.Estado = bdCOASVD.Correos.EstadoCorreoEnum.Ningunas
                End If
                If FechaInicio IsNot Nothing Then
                    resiq = From row In resiq Where row.FechaCreacion >= FechaInicio
                End If
                If FechaFin IsNot Nothing Then
                    ' Makes the end date inclusive: an end of 10 March 15:30 becomes strictly
                    ' before 11 March 00:00, so anything created on 10 March passes.
                    Dim finSiguienteDia As Date = FechaFin.Value.Date.AddDays(1)
                    resiq = From row In resiq Where row.FechaCreacion < finSiguienteDia
                End If

                Dim pars As Object() = Nothing
                If TextoBusqueda <> "" Then
                    ' Builds a Dynamic LINQ condition over Asunto and Cuerpo, joined with and, and
                    ' returns its parameters through pars; empty or Nothing text skips this
                    ' filter.
                    Dim exp As String = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, Nothing, Nothing, New String() {"Asunto", "Cuerpo"}, Nothing, pars, Nothing, "and")
                    resiq = resiq.Where(exp, pars)
                End If

                res = resiq.ToList
                Exit While
            Catch ex As Exception

                If Not Background Then
                    Throw New Exception(ex.Message, ex)
                Else
                    crt += 1
                    If crt > 3 Then
                        Throw New Exception(ex.Message, ex)
                    End If
                End If

            End Try
        End While


        Return res
    End Function

    Public Async Sub ObtieneCorreosAsync(Background As Boolean)
        Try
            Dim res As New List(Of bdCOASVD.Correos)
            ' Filter values are read here on the UI thread because the worker task cannot touch
            ' the controls.
            Dim texto As String = teBusqueda.Text.Trim
            Dim incluirTodos As Boolean? = Not cbPendientes.IsChecked
            Dim fechaInicio As Date? = CType(deFechaCreacionInicio.EditValue, Date?)
            Dim fechaFin As Date? = CType(deFechaCreacionFinal.EditValue, Date?)

            If Background Then
                ' The Finally block re-enables the container whether the load succeeds or fails.
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub() res = ObtieneCorreos(Background, texto, incluirTodos.Value, fechaInicio, fechaFin))
            Else
                If Not DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(System.Windows.WindowStartupLocation.CenterScreen, Nothing, DevExpress.Xpf.Core.SplashScreenClosingMode.Default)
                DevExpress.Xpf.Core.DXSplashScreen.SetState("Buscando Correos ...")
                res = ObtieneCorreos(Background, texto, incluirTodos.Value, fechaInicio, fechaFin)
            End If

            ' The same list feeds both the grid and the DataContext.
            gcCorreos.ItemsSource = res
            DataContext = res
        Catch ex As Exception
            ' Closes the splash screen before the error message box is shown.
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        Finally
            ContenedorAplicacion.IsEnabled = True
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
        End Try
    End Sub


    Private Sub ap_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles MyBase.Enlazar

        Select Case Celda.Column.FieldName.ToLower

            Case "idcorreo"
                ' A link in the idcorreo column opens the current row's email in a new tab.
                Dim idCorreo As Integer = CType(gcCorreos.CurrentItem, bdCOASVD.Correos).idCorreo
                FuncionesDinamicas.AbrirApEnPestaña(New ucCorreo(idCorreo), OtrosParametros)
        End Select
    End Sub

    Private Sub btBuscar_Click(sender As Object, e As RoutedEventArgs) Handles btBuscar.Click
        ObtieneCorreosAsync(False)
    End Sub

    Private Sub tvCorreos_CellValueChanged(sender As Object, e As DevExpress.Xpf.Grid.CellValueChangedEventArgs) Handles tvCorreos.CellValueChanged
        Select Case e.Column.FieldName.ToLower

            Case "estado"
                Dim dato = CType(gcCorreos.CurrentItem, bdCOASVD.Correos)
                ' Changing a row's state stamps its FechaEstado with the local current time.
                dato.FechaEstado = Now
        End Select
    End Sub

End Class
