Imports System.Data.Objects
Imports System.Data.Objects.SqlClient
Imports System.Linq.Dynamic
Imports bdCOASVD
Imports tsWPF
Imports tsWPF.Utilidades
Imports DevExpress.Xpf.Grid
Imports System.Windows
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Docking
Imports System.Data.Entity
Imports System.Windows.Controls
Imports DevExpress.Xpf.Core

''' <summary>
''' Clase que controla un apunte en general
''' </summary>
''' <remarks></remarks>
Public Class ucDiarios
    Inherits tsWPF.tsUserControl

    Private bd As COASVDEntities
    Private _ListadoFiltrado As List(Of asientos)

    ''' <summary>
    ''' Procedimiento que que se sobreescribe para establecer el titulo de la pestaña. De esta forma no se recargan los datos
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Asientos"
    End Sub

    ''' <summary>
    ''' Cadeana que identifica el registro principal de este modulo. Login de la pestaña
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "Asientos"
        End Get
    End Property

    ''' <summary>
    ''' Cadena que describe el registro principal de la aplicación. Titulo
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Asientos Diarios"
        End Get
    End Property

    ''' <summary>
    ''' Cadena que identifica en nombre de la tabla principal q gestiona el modulo. Se utiliza para comprobaciones de permisos
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "asientos"
        End Get
    End Property

    ''' <summary>
    ''' Procedimiento que establece los origenes de datos secundarios de la aplicación.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
    End Sub

    ''' <summary>
    ''' Procedimiento que trata el evento de que se acaba de cargar la pestaña.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Cargado()
        ' The default range runs from the earliest start to the latest end among the fiscal years
        ' with no closing date. With no open year both dates stay empty.
        Dim ListadoEjercicios As List(Of bdCOASVD.ejercicioscontables) = (From x As bdCOASVD.ejercicioscontables In bd.ejercicioscontables Order By x.FechaInicio Descending Select x).ToList
        Dim EjeActual = From x In ListadoEjercicios Where Not x.FechaCierre.HasValue

        deFechaInicio.EditValue = (From x In EjeActual Order By x.FechaInicio Select x).FirstOrDefault?.FechaInicio
        deFechaFin.EditValue = (From x In EjeActual Order By x.FechaFin Descending Select x).FirstOrDefault?.FechaFin
    End Sub

    ''' <summary>
    ''' Procedimiento que establece los origenes de datos principales de la aplicación
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        'La aplicación no dispone de dc principal
        Return tsWPF.Comun.EstadosAplicacion.CargandoDatos
    End Function

    ''' <summary>
    ''' Procedimiento que obtiene una instancia de la BD
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ObtieneBD() As Object
        ' Each call replaces bd, so the queries and permission checks use the newest context.
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD
        Return bd
    End Function

    ''' <summary>
    ''' Procedimiento que devuelve los permisos de acceso para el usuario vigente
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Return bdCOASVD.permisos.ObtienePermisos(bd, "AP.CONTABILIDAD", bdCOASVD.Utilidades.dsc.idUsuario)
    End Function

    Public Sub New()
        ' La llamada a InitializeComponent es exigida por el diseñador.
        InitializeComponent()

    End Sub


    Public Function ObtieneAsientos(ByRef DataContext As Object, ByVal BackGround As Boolean, ByVal TextoBusqueda As String, ByVal FechaInicio As Date, ByVal FechaFin As Date) As List(Of bdCOASVD.asientos)
        Dim ListadoAsientos As New List(Of bdCOASVD.asientos)
        ' The same one-element array is passed as parameter values to both text filters.
        Dim Valores(0) As Object
        Dim ctr As Integer = 0
        ListadoAsientos = Nothing
' Background calls jump back here after a failure, so a query is tried at most four times.
' Foreground calls fail on the first error. ctr is not reset between attempts.
Recomienza:
        Try
            If TextoBusqueda <> "" Then
                'Buscamos en asientos
                Dim Where As String = Varias.GeneraExpresionBusqueda(TextoBusqueda, {"Importe"}, {"NumeroAsiento"})
                'Buscamos en apuntes
                Dim CamposApunte() = {"idAsiento", "Debe", "Haber"}
                Dim query As String() = {"Concepto"}
                Dim WhereAsiento As String = Varias.GeneraExpresionBusqueda(TextoBusqueda, CamposApunte, query)

                ' An empty expression leaves only the date filter, so every entry in the range is
                ' listed.
                If Where = "" Then
                    ListadoAsientos = (From x As bdCOASVD.asientos In bd.asientos.Include("apuntes") Where x.Fecha >= FechaInicio And x.Fecha <= FechaFin).ToList
                Else
                    ListadoAsientos = (From x As bdCOASVD.asientos In bd.asientos.Include("apuntes").Where(Where, Valores) Where x.Fecha >= FechaInicio And x.Fecha <= FechaFin).ToList
                End If
                ' Lines are matched on idAsiento, Debe, Haber and Concepto, then mapped to their
                ' entries and limited to the same date range.
                Dim apuntes = bd.apuntes.Where(WhereAsiento, Valores)
                Dim ListadoAsientosApuntes As List(Of bdCOASVD.asientos) = apuntes.Select(Function(x) x.asientos).Where(Function(x) x.Fecha >= FechaInicio And x.Fecha <= FechaFin).ToList
                ' Only words whose length equals LongitudCuentaFinal are taken as account numbers.
                ' If there are none, the array is empty and this search matches no lines.
                Dim FiltroNumeroCuenta = TextoBusqueda.Split(" "c).Where(Function(x) x.Length = bdCOASVD.cuentas.LongitudCuentaFinal).ToArray
                Dim apuntesCuentas = bd.apuntes.Where(Function(x) FiltroNumeroCuenta.Contains(x.cuentas.NumeroCuenta))
                Dim ListadoAsientosApuntesCuentas As List(Of bdCOASVD.asientos) = apuntesCuentas.Select(Function(x) x.asientos). _
                                                                                              Where(Function(x) x.Fecha >= FechaInicio And x.Fecha <= FechaFin).ToList

                ' Union keeps one copy of an entry found by more than one of the three searches,
                ' since all three lists come from the same context.
                ListadoAsientos = ListadoAsientos.Union(ListadoAsientosApuntes).Union(ListadoAsientosApuntesCuentas). _
                OrderBy(Function(x) x.Fecha).ThenBy(Function(x) x.Fecha).ToList



            Else
                'La busqueda es basica
                ListadoAsientos = (From x As bdCOASVD.asientos In bd.asientos.Include("apuntes") Where x.Fecha >= FechaInicio And x.Fecha <= FechaFin).ToList
            End If
        Catch ex As Exception
            ctr += 1
            If Not BackGround Then
                Throw New Exception(ex.Message, ex)
            Else
                ' ctr reaches 4 on the fourth failure, so three retries follow the first attempt
                ' before the error is rethrown.
                If ctr > 3 Then
                    Throw New Exception(ex.Message, ex)
                Else
                    GoTo Recomienza
                End If
            End If
        End Try

        Return ListadoAsientos
    End Function


    Private Sub Nuevo() Handles MyBase.BotonNuevoPulsado
        AbrirApEnPestaña(New ucDiario(Nothing), OtrosParametros)
    End Sub


    Private Sub ApLineas_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles MyBase.Enlazar
        ' A row must be selected in the grid; its idAsiento opens that entry.
        Dim IDAsiento As Integer = CType(gc.CurrentItem, bdCOASVD.asientos).idAsiento
        AbrirApEnPestaña(New ucDiario(IDAsiento), OtrosParametros)

    End Sub

    Private Sub BtBuscar_Click(sender As Object, e As RoutedEventArgs)
        ' The button always searches in the foreground with the context from ObtieneBD.
        ObtieneAsientosAsync(bd, False)
    End Sub

    Async Sub ObtieneAsientosAsync(ByVal bd As COASVDEntities, ByVal Background As Boolean)

        Try
            Dim ListadoApuntes As New List(Of bdCOASVD.asientos)
            Dim TextoBusqueda As String = teBusqueda.Text.Trim
            ' An empty date editor gives a Date? with no value, and passing it as Date throws. The
            ' error is caught below and shown to the user.
            Dim FechaInicio As Date? = deFechaInicio.EditValue
            Dim FechaFin As Date? = deFechaFin.EditValue
            ' In the background path the query runs off the UI thread and the container is
            ' disabled until Finally. In the foreground path it runs on the UI thread under a
            ' splash screen.
            If Background Then
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub() ListadoApuntes = ObtieneAsientos(bd, Background, TextoBusqueda, FechaInicio, FechaFin))
            Else
                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
                DXSplashScreen.SetState("Buscando Asientos ...")
                ListadoApuntes = ObtieneAsientos(bd, Background, TextoBusqueda, FechaInicio, FechaFin)
            End If
            ' ItemsSource is set directly, which replaces the XAML binding on the grid.
            gc.ItemsSource = ListadoApuntes
            Me.DataContext = ListadoApuntes

        Catch ex As Exception
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try
    End Sub

End Class
