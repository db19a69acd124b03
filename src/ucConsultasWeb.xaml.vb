' Lists web enquiries from an entity context and lets the user filter them by text, state,
' creation-date range and assigned person, then edit them in a grid. ObtieneBD stores the context
' in bd, which EstableceDataContextSecundarios, ObtienePermisos and ObtieneConsultas all query, so
' it has to exist before they run. Every search (button, activation delegate, or load when built
' with IniciarBuscando) goes through ObtieneConsultasAsync, which reads the filter controls, calls
' ObtieneConsultas and binds the list. Changing a state cell stamps FechaEstado, and clicking an
' id opens that enquiry in its own tab.
Imports System.Data.Entity
Imports System.Linq.Dynamic
Imports System.Threading.Tasks
Imports System.Windows

Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports DevExpress.Mvvm

Imports tsWPF
Imports bdCOASVD
Imports tsl5
Imports ComunSolderel

Partial Public Class ucConsultasWeb
    Inherits tsUserControl

    Dim bd As COASVDEntities
    ''' <summary>
    ''' Only the second constructor sets this; when True, EstableceDCPrincipal starts a foreground
    ''' search as the control loads.
    ''' </summary>
    Dim _IniciarBuscando As Boolean = False

    Public Sub New()
        MyBase.New()

        'Carga el control
        InitializeComponent()
    End Sub

    Public Sub New(IniciarBuscando As Boolean)
        MyBase.New()

        'Carga el control
        _IniciarBuscando = IniciarBuscando

        InitializeComponent()
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "ConsultasWeb"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return ""
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "consultasweb"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

        cbEstado.ItemsSource = DescripcionValor.EnumADescripcionValor(GetType(consultasweb.EstadoConsultaEnum), Nothing).ToList

        ' One list, ordered by surname then first name, feeds both person combos; cbPersona's
        ' value later narrows the search to that assignee.
        Dim lpersona = (From x In bd.Personas Order By x.Apellidos, x.Nombre).ToList
        cbAsignadoA.ItemsSource = lpersona
        cbPersona.ItemsSource = lpersona

        Dim ldpto = (From x In bd.Departamentos Order By x.Nombre, x.Nombre).ToList
        cbDpto.ItemsSource = ldpto

    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Consultas Via Web"
    End Sub

    Private Delegate Function buscar() As Object

    ''' <summary>
    ''' Set as DelegadoActivacion in Cargado, so each activation reruns the search with whatever
    ''' filters are on screen.
    ''' </summary>
    Public Function FuncionDelegadoActivacion()
        btBuscar_Click(Nothing, Nothing)    'Busco las consultas de nuevo
    End Function

    Public Overrides Sub Cargado()

        DelegadoActivacion = AddressOf FuncionDelegadoActivacion

        ContenedorAplicacion.btGuardar.IsVisible = True
        ContenedorAplicacion.siEstado.IsVisible = False

        HabilitarRefresco = False

        GridSeleccion = gcConsultas

    End Sub

    Private Sub Nuevo() Handles Me.BotonNuevoPulsado

        Dim ap As New ucPersona
        Dim grupodoc = DirectCast(Window.GetWindow(Me), dxwInicio).grupodoc
        FuncionesDinamicas.AbrirUcCL(ap, grupodoc, Nothing, Comun.dcfg, Comun.dcn, 0, Utilidades.dsc, "", Nothing, True)

    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion
        Try

            ' The search is started without being awaited, so Editando is returned before results
            ' arrive, and background calls never search here.
            If _IniciarBuscando And Not Background Then ObtieneConsultasAsync(Background)

            Return Comun.EstadosAplicacion.Editando

        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function

    Public Overrides Function ObtieneBD() As Object

        ' Kept in bd because the other methods query through this field.
        bd = Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd

    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos

        ' Only Eliminar depends on the user's rights over "AP.ADMINISTRADORES"; Nuevos is always
        ' off and the rest always on.
        Dim permisosUsuario = bdCOASVD.permisos.ObtienePermisos(bd, "AP.ADMINISTRADORES",
                                                Utilidades.idUsuario)
        Dim p As New tsWPF.Permisos With {
            .Nuevos = False,
            .Modificar = True,
            .Eliminar = permisosUsuario.Eliminar,
            .Consultar = True,
            .Exportar = True,
            .Impresion = True,
            .Otros = True
        }
        Return p

    End Function

    ''' <summary>
    ''' Builds one query and loads it with Correos included. The base filter keeps rows whose
    ''' department is one of the user's departments or that are assigned to the user; every later
    ''' filter narrows that set.
    ''' </summary>
    Public Function ObtieneConsultas(ByRef Background As Boolean, TextoBusqueda As String,
                                     IncluirPendientes As Boolean, IncluirEnProgreso As Boolean, IncluirFinalizados As Boolean,
                                     FechaInicio As Date?, FechaFin As Date?, Optional idPersona As Integer? = Nothing) As List(Of consultasweb)

        Dim lConsultas As List(Of consultasweb) = Nothing
        Dim resQuery As IQueryable(Of consultasweb) = Nothing
        Dim intentos = 0
reintenta:
        Try

            'Departamentos del usuario actual o consultas asignadas a el
            resQuery = bd.consultasweb.Where(Function(x) Utilidades.idDepartamentos.Contains(x.idDepartamento) OrElse x.idPersonaAsignada.HasValue AndAlso x.idPersonaAsignada = Utilidades.idPersona)

            ' The three flags map to states 1, 2 and 3; with all three off the list is empty,
            ' Contains matches nothing and an empty list is returned.
            Dim lEstados As New List(Of Integer)

            If IncluirPendientes Then
                lEstados.Add(1)
            End If
            If IncluirEnProgreso Then
                lEstados.Add(2)
            End If
            If IncluirFinalizados Then
                lEstados.Add(3)
            End If

            'Filtrado
            resQuery = resQuery.Where(Function(x) lEstados.Contains(x.Estado))

            ' Both date bounds are inclusive; the end bound covers the whole end day.
            If FechaInicio.HasValue Then resQuery = resQuery.Where(Function(x) x.Correos.FechaCreacion >= FechaInicio.Value)
            If FechaFin.HasValue Then
                ' Day after the end date at midnight, compared with "<": an end value of day D at
                ' 15:30 becomes the start of D+1, so enquiries created late on D still match.
                Dim FechaFinExclusiva As Date = FechaFin.Value.Date.AddDays(1)
                resQuery = resQuery.Where(Function(x) x.Correos.FechaCreacion < FechaFinExclusiva)
            End If
            ' Applied on top of the base filter, so a chosen person's enquiries appear only if
            ' they also pass the department-or-own-assignment rule.
            If idPersona.HasValue Then resQuery = resQuery.Where(Function(x) x.idPersonaAsignada = idPersona.Value)

            Dim param() = Nothing

            'Filtrado por texto de busqueda
            If TextoBusqueda <> "" Then
                ' GeneraExpresionBusqueda turns the text into a System.Linq.Dynamic expression
                ' over these paths, and param then supplies its values to Where.
                Dim campos() As String = {"Correos.Asunto", "Cuerpo", "Email", "RazonSocial"}
                Dim exp = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, Nothing, Nothing, campos, Nothing, param, Nothing, "and")
                resQuery = resQuery.Where(exp, param)
            End If

            resQuery = resQuery.Include(Function(x) x.Correos)
            lConsultas = resQuery.ToList
        Catch ex As Exception
            ' Foreground errors surface at once. Background calls rebuild the whole query from bd
            ' and retry: the fourth failure sets intentos to 4 and is rethrown, giving four
            ' attempts in all.
            If Not Background Then
                Throw New Exception(ex.Message, ex)
            End If

            intentos += 1
            If intentos > 3 Then
                Throw New Exception(ex.Message, ex)
            End If

            GoTo reintenta

        End Try

        Return lConsultas
    End Function

    Private Sub ap_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        Select Case Celda.Column.FieldName.ToLower

            Case "idconsulta"
                ' Uses the grid's current row to get the id of the enquiry to open.
                Dim idConsulta = DirectCast(gcConsultas.CurrentItem, consultasweb).idConsulta
                FuncionesDinamicas.AbrirApEnPestaña(New ucConsultaWeb(idConsulta), OtrosParametros)
        End Select
    End Sub

    Private Sub btBuscar_Click(sender As Object, e As RoutedEventArgs)
        ObtieneConsultasAsync(False)
    End Sub

    'Ponemos la fecha ultima del estado si cambia
    Private Sub tvConsultas_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles tvConsultas.CellValueChanged

        Select Case e.Column.FieldName.ToLower
            Case "estado"
                Dim ac = DirectCast(gcConsultas.CurrentItem, consultasweb)
                ' The time is set only on the entity tracked by bd; nothing is written to the
                ' database here.
                ac.FechaEstado = Now
        End Select

    End Sub

    Async Sub ObtieneConsultasAsync(Background As Boolean)

        Try

            Dim lNuevoConsultas As New List(Of consultasweb)
            ' All filter values are read here on the UI thread, before Task.Run, because the
            ' worker lambda cannot touch the controls.
            Dim TextoBusqueda As String = teBusqueda.Text.Trim
            Dim IncluirPendientes = cbPendientes.IsChecked
            Dim IncluirEnProgreso = cbProgreso.IsChecked
            Dim IncluirFinalizados = cbFinalizados.IsChecked
            Dim FechaInicio As Date? = deFechaCreacionInicio.EditValue
            Dim FechaFin As Date? = deFechaCreacionFinal.EditValue
            ' An empty combo leaves this Nothing, which means no person filter.
            Dim idPersona As Integer? = cbPersona.EditValue


            If Background Then
                ' The container stays disabled while the worker runs; Finally re-enables it on
                ' success and on error alike.
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(
                Sub()
                    lNuevoConsultas =
                    ObtieneConsultas(Background, TextoBusqueda, IncluirPendientes:=IncluirPendientes, IncluirEnProgreso:=IncluirEnProgreso, IncluirFinalizados:=IncluirFinalizados, FechaInicio:=FechaInicio, FechaFin:=FechaFin, idPersona:=idPersona)
                End Sub)

            Else
                ' The foreground path queries synchronously on the UI thread behind the splash
                ' screen, reusing it if one is already showing.
                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
                DXSplashScreen.SetState("Buscando Consultas ...")
                lNuevoConsultas = ObtieneConsultas(Background, TextoBusqueda, IncluirPendientes:=IncluirPendientes, IncluirEnProgreso:=IncluirEnProgreso, IncluirFinalizados:=IncluirFinalizados, FechaInicio:=FechaInicio, FechaFin:=FechaFin, idPersona:=idPersona)
            End If

            ' The grid and the control's DataContext both get the same new list.
            gcConsultas.ItemsSource = lNuevoConsultas

            DataContext = lNuevoConsultas

        Catch ex As Exception
            ' The splash is closed before the error box is shown, so the Finally check finds it
            ' already closed.
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ContenedorAplicacion.IsEnabled = True

            'Cerramos la animacion del splash screen
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try

    End Sub

End Class
