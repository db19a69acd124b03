' Lists call queries from the COASVD entity context in a DevExpress grid, filtered by search text,
' a date range, finished state and department. Every search path goes through
' ObtieneConsultasAsync: the search button, the activation delegate, reloading after a save, and
' EstableceDCPrincipal. It reads the filter controls, creates a fresh context in the bd field, and
' hands the values to ObtieneConsultas, which builds and runs the query. Editing the "solucionado"
' cell sets or clears the row's FechaFin, and a link in the idconsulta column opens that record in
' its own tab.
Imports bdCOASVD
Imports System.Data.Objects.SqlClient
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Grid
Imports System.Windows
Imports DevExpress.Xpf.Core
Imports tsWPF
Imports tsWPF.Utilidades
Imports System.ComponentModel
Imports System.Linq.Dynamic

Public Class ucConsultasLlamadas
    Inherits tsUserControl

    Private bd As bdCOASVD.COASVDEntities
    ''' <summary>
    ''' When true, EstableceDCPrincipal runs a search as soon as the main context is established;
    ''' otherwise the grid stays empty until a search is triggered or a background load is
    ''' requested.
    ''' </summary>
    Private _IniciarBuscando As Boolean = False

    Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Sub New(IniciarBuscando As Boolean)
        MyBase.New()
        Me._IniciarBuscando = IniciarBuscando
        InitializeComponent()
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "ConsultasLlamadas"
        End Get
    End Property


    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Consultas Llamadas"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "Consultas"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
    End Sub

    Public Overrides Sub EstableceTitulo()
        Me.docpanel.Caption =  "Consultas Llamadas" 
    End Sub

    ''' <summary>
    ''' Assigned as DelegadoActivacion in Cargado, so activating the control reruns the search with
    ''' whatever filters are currently entered.
    ''' </summary>
    Public Function FuncionDelegadoActivacion()

        btBuscar_Click(Nothing, Nothing)
    End Function

    Public Overrides Sub Cargado()

        Me.DelegadoActivacion = AddressOf FuncionDelegadoActivacion

        Me.ContenedorAplicacion.btGuardar.IsVisible = True
        Me.ContenedorAplicacion.siEstado.IsVisible = False

        Me.HabilitarRefresco = True
        Me.GridSeleccion = gcConsultas
    End Sub


    Private Sub Nuevo() Handles Me.BotonNuevoPulsado
        Dim aa As New ucConsultaLlamada

        FuncionesDinamicas.AbrirApEnPestaña(New ucConsultaLlamada(), "")
    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion
        Try

            ' A background load always queries, even when the control was not created with
            ' IniciarBuscando.
            If Me._IniciarBuscando Or Background Then
                ObtieneConsultasAsync(Background)
            End If
            Return Comun.EstadosAplicacion.Normal
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function

    Public Overrides Function ObtieneBD() As Object
        ' ObtienePermisos reads this bd field, so it works against whichever context was last
        ' assigned here or in ObtieneConsultasAsync.
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim PermisosBD As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.ADMINISTRADORES", bdCOASVD.Utilidades.idUsuario)
        ' Only Eliminar depends on the database permissions for "AP.ADMINISTRADORES"; every other
        ' permission is granted unconditionally.
        Dim Permisos As New tsWPF.Permisos With {.Nuevos = True, _
                                      .Modificar = True, _
                                      .Eliminar = PermisosBD.Eliminar, _
                                      .Consultar = True, _
                                      .Exportar = True, _
                                      .Impresion = True, _
                                      .Otros = True}
        Return Permisos
    End Function

    ''' <summary>
    ''' Filters are composed onto an IQueryable and nothing reaches the database until ToList, so
    ''' each condition becomes part of a single query.
    ''' </summary>
    Public Function ObtieneConsultas(ByRef Background As Boolean, TextoBusqueda As String, FechaInicio As Date?, FechaFin As Date?, IncluirFinalizadas As Boolean, IncluirTodosDepartamentos As Boolean) As List(Of Consultas)

        Dim Ok As Boolean = False
        Dim d As List(Of Consultas) = Nothing
        Dim d2 As IQueryable(Of Consultas) = Nothing

        Dim NumeroIntentos As Integer = 0
        ' In foreground mode the first failure is rethrown; in background mode failures are
        ' retried, and the counter only exceeds 3 on the fourth failure, so there are at most four
        ' attempts.
        While Not Ok
            Try

                If IncluirFinalizadas Then
                    d2 = bd.Consultas
                Else
                    ' Without IncluirFinalizadas only open queries, those with no FechaFin, are
                    ' kept.
                    d2 = bd.Consultas.Where(Function(x) x.FechaFin = Nothing)
                End If

                If IncluirTodosDepartamentos = False Then
                    ' Restricts results to the departments held in
                    ' bdCOASVD.Utilidades.idDepartamentos.
                    d2 = d2.Where(Function(x) bdCOASVD.Utilidades.idDepartamentos.Contains(x.idDepartamento))
                End If

                If FechaInicio IsNot Nothing Then
                    d2 = d2.Where(Function(x) x.FechaInicio >= FechaInicio.Value)
                End If

                If FechaFin IsNot Nothing Then
                    ' The end date is made inclusive by adding a day and using a strict less-than:
                    ' an end date of the 10th at 00:00 keeps queries starting before the 11th at
                    ' 00:00, so the whole 10th is included.
                    Dim FechaFin2 = FechaFin.Value.AddDays(1)
                    d2 = d2.Where(Function(x) x.FechaInicio < FechaFin2)
                End If

                Dim Params As Object() = Nothing
                If Not TextoBusqueda = "" Then
                    Dim CamposBusquedaTexto() As String = {"NombreNoColegiado", "Colegiados.Nombre", "Colegiados.Apellidos", "TextoConsulta"}
                    ' Builds a dynamic LINQ expression matching the text against the non-member
                    ' name, the member's name and surname, and the query text, with terms combined
                    ' by "and"; Params is filled by reference for the Where call below.
                    Dim ExpresionBusqueda = Varias.GeneraExpresionBusqueda(TextoBusqueda, Nothing, Nothing, CamposBusquedaTexto, Nothing, Params, Nothing, "and")
                    d2 = d2.Where(ExpresionBusqueda, Params)
                End If

                ' Ordered by start date ascending; this is where the query executes.
                d = d2.OrderBy(Function(x) x.FechaInicio).ToList()

                Ok = True
            Catch ex As Exception
                If Background Then
                    NumeroIntentos += 1
                    If NumeroIntentos > 3 Then
                        Throw New Exception(ex.Message, ex)
                    End If
                Else
                    Throw New Exception(ex.Message, ex)
                End If

            End Try

        End While

        Return d

    End Function

    Public Async Sub ObtieneConsultasAsync(Optional Background As Boolean = False)
        Try
            ' A new context is created for every search so the grid reflects the current database,
            ' and it is also exposed as Contexto.
            bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
            Me.Contexto = bd
            Dim ListaConsultas As New List(Of Consultas)
            Dim TextoBusqueda As String = teBusqueda.Text.Trim()
            Dim IncluirFinalizadas As Boolean = cbFinalizadas.IsChecked.Value
            Dim IncluirTodosDepartamentos As Boolean = cbTodosDepartamentos.IsChecked.Value
            Dim FechaInicio As Date? = Nothing
            Dim FechaFin As Date? = Nothing
            If teFechaInicio.EditValue IsNot Nothing Then FechaInicio = DirectCast(teFechaInicio.EditValue, Date?)
            If teFechaFin.EditValue IsNot Nothing Then FechaFin = DirectCast(teFechaFin.EditValue, Date?)

            ' Background mode disables the container and runs the query on the thread pool;
            ' foreground mode shows a splash screen and queries synchronously on the UI thread.
            If Background Then
                Me.ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub() ListaConsultas = ObtieneConsultas(Background, TextoBusqueda, FechaInicio, FechaFin, IncluirFinalizadas, IncluirTodosDepartamentos))
            Else
                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen, Nothing, SplashScreenClosingMode.Default)
                DXSplashScreen.SetState("Buscando Consultas ...")
                ListaConsultas = ObtieneConsultas(Background, TextoBusqueda, FechaInicio, FechaFin, IncluirFinalizadas, IncluirTodosDepartamentos)
            End If

            ' The same list is used both as the grid source and as the control's DataContext.
            gcConsultas.ItemsSource = ListaConsultas
            Me.DataContext = ListaConsultas
        Catch ex As Exception
            ' On error the splash is closed before the message box so it does not cover it;
            ' Finally re-enables the container in every case.
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            Me.ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try
    End Sub

    Private Sub ap_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        ' Only the idconsulta column reacts; it opens the current row's query in a new tab,
        ' passing OtrosParametros.
        Select Case Celda.Column.FieldName.ToLower
            Case "idconsulta"
                Dim idConsulta As Integer = CType(gcConsultas.CurrentItem, Consultas).idConsulta
                FuncionesDinamicas.AbrirApEnPestaña(New ucConsultaLlamada(idConsulta), OtrosParametros)
        End Select
    End Sub

    Private Sub btBuscar_Click(sender As Object, e As RoutedEventArgs) Handles btBuscar.Click
        ObtieneConsultasAsync()
    End Sub
    Private Sub tvConsultas_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles tvConsultas.CellValueChanged
        Dim Consulta As Consultas = e.Row
        Select Case e.Column.FieldName.ToLower
            Case "solucionado"
                ' Checking solucionado stamps FechaFin with the current time and unchecking clears
                ' it, so without IncluirFinalizadas a solved row drops out on the next search.
                If DirectCast(e.Value, Boolean) Then
                    Consulta.FechaFin = Now
                Else
                    Consulta.FechaFin = Nothing
                End If
        End Select

    End Sub

    Private Sub ucConsultasLlamadas_DespuesGuardar(sender As Object, e As ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar
        ' Reloads the list after saving so the grid shows the stored state.
        ObtieneConsultasAsync()
    End Sub
End Class
