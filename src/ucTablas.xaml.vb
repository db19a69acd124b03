' Lists the table records in grid gc, filtered by the search box over Codigo and Descripcion, and
' opens a ucTabla tab to create or edit one. The field bd is set by ObtieneBD and read by
' ObtienePermisos and ObtieneTablas, so ObtieneBD must have run before either of them.
' EstableceDCPrincipal and the search button both load through ObtieneTablasAsync, which queries
' with ObtieneTablas and binds the result to gc and DataContext. A background load runs the query
' on a worker thread with the container disabled; a foreground load shows a splash screen and
' queries on the calling thread.
Imports bdCOASVD
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports System.Linq.Dynamic
Imports tsWPF
Imports tsWPF.Utilidades

Public Class ucTablas
    Inherits tsUserControl

    ''' <summary>
    ''' Context created by ObtieneBD and shared by the permission lookup and the table query.
    ''' </summary>
    Private bd As COASVDEntities

    Public Sub New()
        InitializeComponent()
    End Sub

#Region "Define Aplicación"
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "Tablas"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Tablas"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "tablas"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Tablas"
    End Sub

    Public Overrides Sub Cargado()
        ContenedorAplicacion.btGuardar.IsVisible = True
        ContenedorAplicacion.siEstado.IsVisible = False
        HabilitarRefresco = False

        GridSeleccion = gc
    End Sub

    Private Sub Nuevo() Handles Me.BotonNuevoPulsado
        Dim ap = New ucTabla(Nothing)
        AbrirApEnPestaña(New ucTabla(Nothing), "")
    End Sub


    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False,
                                                   Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion

        Try
            ' The load is not awaited, so this state is returned before a background load
            ' finishes; load errors are shown inside ObtieneTablasAsync and do not reach this
            ' Catch.
            ObtieneTablasAsync(Background)
            Return Comun.EstadosAplicacion.EditandoDatos
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function


#End Region

    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Permissions come from the "AP.ADMINISTRADORES" entry for the current user, looked up
        ' through the shared context.
        Dim perm As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.ADMINISTRADORES", bdCOASVD.Utilidades.idUsuario)

        Return perm
    End Function

    '**************OBTENER DATOS*******************
    Public Function ObtieneTablas(ByRef Background As Boolean, TextoBusqueda As String) As List(Of tablas)
        Dim queryDatos As IQueryable(Of tablas) = Nothing
        Dim res As List(Of tablas) = Nothing
        Dim intentos As Integer = 0
        ' Only background loads retry. intentos counts failures, so the fourth failure throws, for
        ' at most four attempts. A foreground load throws on the first failure.
        Do
            Try
                queryDatos = bd.tablas.AsQueryable

                Dim parameters As Object() = Nothing
                ' An empty search text applies no filter and returns every row.
                If TextoBusqueda <> "" Then
                    Dim cam() As String = {"Codigo", "Descripcion"}
                    Dim FilterExpression As String = GeneraExpresionBusqueda(TextoBusqueda, Nothing, Nothing, cam,
                                                              Nothing, parameters, Nothing, "and")
                    ' The expression and its parameters come from GeneraExpresionBusqueda and are
                    ' applied with Dynamic LINQ's string-based Where.
                    queryDatos = queryDatos.Where(FilterExpression, parameters)
                End If

                res = queryDatos.ToList
            Catch ex As Exception
                If Background = False Then
                    Throw New Exception(ex.Message, ex)
                Else
                    intentos += 1
                    If intentos > 3 Then
                        Throw New Exception(ex.Message, ex)
                    End If
                    Continue Do
                End If
            End Try
            ' Reached only after a successful query, ending the retry loop.
            Exit Do
        Loop

        Return res
    End Function

    Private Sub ap_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        ' Only a click on the codigo cell opens the record; the row is taken from gc.CurrentItem.
        Select Case Celda.Column.FieldName.ToLower
            Case "codigo"
                Dim id As Integer = CType(gc.CurrentItem, tablas).idTabla
                AbrirApEnPestaña(New ucTabla(id), OtrosParametros)
        End Select
    End Sub

    Private Sub btBuscar_Click(sender As Object, e As Windows.RoutedEventArgs)
        ObtieneTablasAsync(False)
    End Sub

    Public Async Sub ObtieneTablasAsync(Background As Boolean)
        Try
            Dim bd As New List(Of bdCOASVD.tablas)()
            ' The text is read here on the UI thread, because the worker thread must not touch WPF
            ' controls.
            Dim t As String = teBusqueda.Text.Trim
            If Background Then
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub() bd = ObtieneTablas(Background, t))
            Else
                If Not DXSplashScreen.IsActive Then
                    DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)()
                End If
                DXSplashScreen.SetState("Buscando Tablas ...")
                bd = ObtieneTablas(Background, t)
            End If
            ' After the Await, execution returns to the UI thread, so the grid can be bound here
            ' in both modes.
            gc.ItemsSource = bd
            DataContext = bd

        Catch ex As Exception
            Dim fe As Exception = ex
            If DXSplashScreen.IsActive Then
                DXSplashScreen.Close()
            End If
            DXMessageBox.Show(fe.Message, "Error")
        Finally
            ' Runs on success and on failure, so the container is always re-enabled and any splash
            ' screen is closed.
            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then
                DXSplashScreen.Close()
            End If
        End Try
    End Sub
End Class
