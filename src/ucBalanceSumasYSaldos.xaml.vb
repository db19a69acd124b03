' A WPF user control that shows a trial balance of accounts at a digit level taken from the
' control's parameters. Cargado reads that level and sets the date range from the open fiscal
' years. The search button runs ObtieneApuntesAsync, which calls ObtieneApuntes to group ledger
' entries by account prefix, totalling debits and credits for the period and year to date, then
' binds the result to the grid. Activating a row opens that account. The bd context is assigned
' only in ObtieneBD, so it must run before the members that query bd.
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpf.Grid
Imports tsWPF
Imports System.Windows.Controls
Imports System.Windows
Imports bdCOASVD
Imports DevExpress.Utils
Imports DevExpress.Xpf.Core
Imports bdOficinaConcursos
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Docking
Imports System.Threading.Tasks

Partial Public Class ucBalanceSumasYSaldos
    Inherits tsUserControl
    ''' <summary>
    ''' The level is part of the identifier, so each digit level gets its own one; level 3 gives
    ''' "BalanceSumasYSaldos3".
    ''' </summary>
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "BalanceSumasYSaldos" & _Nivel.ToString
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Cuentas"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "Cuentas"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
        ' Returns at once without binding anything; the grid is filled only when a search runs.
        Return
    End Sub

    Public Overrides Sub EstableceTitulo()
        Me.docpanel.Caption = "Balance de Sumas y Saldos (" & _Nivel.ToString & " DÍGITOS)"
    End Sub

    Private TotalGastos As Double
    Private TotalIngresos As Double
    Dim bd As COASVDEntities
    ''' <summary>
    ''' Number of digits in the account numbers shown. It is both the grouping prefix length and the
    ''' account-number length used to look up names.
    ''' </summary>
    Private _Nivel As Integer

    Public Overrides Sub Cargado()
        ' Read by Ttagi from the "OPAR" entry of OtrosParametros, with "|" as the separator.
        _Nivel = Ttagi(Me.OtrosParametros, "OPAR", "|")
        Dim lejerciciosCont = (From x In bd.ejercicioscontables Order By x.FechaInicio Descending).ToList
        Dim lejerciciosAbiertos = From x In lejerciciosCont Where x.FechaCierre Is Nothing
        ' The range runs from the earliest start to the latest end among the years with no closing
        ' date; with two open years it spans both. If no year is open, First throws.
        deFechaInicio.EditValue = (From x In lejerciciosAbiertos Order By x.FechaInicio Ascending).First.FechaInicio
        deFechaFin.EditValue = (From x In lejerciciosAbiertos Order By x.FechaFin Descending).First.FechaFin
    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion
        Return Comun.EstadosAplicacion.SinFiltrosIniciales
    End Function

    Public Overrides Function ObtieneBD() As Object
        ' Every later query in this control goes through the context stored here.
        bd = Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ObtienePermisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.CONTABILIDAD", Utilidades.dsc.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\Contabilidad\ucBalanceSumasYSaldos.xaml.vb")
        ' Deletion is turned off whatever the granted permissions allow.
        ObtienePermisos.Eliminar = False
    End Function

    ''' <summary>
    ''' Debe and Haber cover FechaInicio to FechaFin, while the accumulated columns run from January
    ''' 1 of FechaInicio's year to FechaFin. For an April start and a June end, Debe sums April–June
    ''' and DebeAcumulado sums January–June.
    ''' </summary>
    Public Function ObtieneApuntes(BackGround As Boolean, FechaInicio As Date, FechaFin As Date, Nivel As Integer) As List(Of CuentaBalanceSumasYSaldos)
        Dim error_reintento = 0
        Dim ap As New List(Of CuentaBalanceSumasYSaldos)
        Do
            Try
                ' Used only to look up each row's Denominacion. It keeps accounts of exactly Nivel
                ' digits whose fiscal year contains FechaInicio or begins inside the range.
                Dim cuentasEjercicio = From x In bd.cuentas
                                       Where ((x.ejercicioscontables.FechaInicio <= FechaInicio And FechaInicio <= x.ejercicioscontables.FechaFin) _
                                       OrElse (FechaInicio <= x.ejercicioscontables.FechaInicio And FechaFin >= x.ejercicioscontables.FechaInicio)) _
                                       And x.NumeroCuenta.Length = Nivel
                ' Level 10 groups by the full account number. Other levels group by the first
                ' Nivel digits, so at level 3 account "4300001" falls under "430".
                If Nivel = 10 Then
                    Dim InicioAño = New DateTime(FechaInicio.Year, 1, 1)
                    ap = (From x In bd.apuntes
                          Where x.asientos.Fecha >= InicioAño And x.asientos.Fecha <= FechaFin).GroupBy(Function(x) x.cuentas.NumeroCuenta).Select(Function(g) New CuentaBalanceSumasYSaldos With
                          {
                            .Cuenta = g.Key,
                            .Denominacion = cuentasEjercicio.FirstOrDefault(Function(c) c.NumeroCuenta = g.Key).Denominacion,
                            .Debe = (From x In g Where x.asientos.Fecha >= FechaInicio).Sum(Function(y) y.Debe),
                            .Haber = (From x In g Where x.asientos.Fecha >= FechaInicio).Sum(Function(y) y.Haber),
                            .DebeAcumulado = g.Sum(Function(x) x.Debe),
                            .HaberAcumulado = g.Sum(Function(x) x.Haber)
                          }).ToList
                Else
                    Dim InicioAño = New DateTime(FechaInicio.Year, 1, 1)
                    ap = (From x In bd.apuntes
                          Where x.asientos.Fecha >= InicioAño And x.asientos.Fecha <= FechaFin).GroupBy(Function(x) New With {Key .CtaSuperior = x.cuentas.NumeroCuenta.Substring(0, Nivel)}).Select(Function(g) New CuentaBalanceSumasYSaldos With
                          {
                            .Cuenta = g.Key.CtaSuperior,
                            .Denominacion = cuentasEjercicio.FirstOrDefault(Function(c) c.NumeroCuenta = g.Key.CtaSuperior).Denominacion,
                            .Debe = (From x In g Where x.asientos.Fecha >= FechaInicio).Sum(Function(y) y.Debe),
                            .Haber = (From x In g Where x.asientos.Fecha >= FechaInicio).Sum(Function(y) y.Haber),
                            .DebeAcumulado = g.Sum(Function(x) x.Debe),
                            .HaberAcumulado = g.Sum(Function(x) x.Haber)
                          }).ToList
                End If
                ' A successful query leaves the retry loop.
                Exit Do
            Catch ex As Exception
                ' In the foreground an error is rethrown at once. In the background
                ' error_reintento counts failures and three retries are allowed, so the fourth
                ' failure is rethrown.
                If Not BackGround Then Throw New Exception(ex.Message, ex)
                error_reintento += 1
                If error_reintento > 3 Then Throw New Exception(ex.Message, ex)
            End Try
        Loop
        Return ap
    End Function

    Private Sub Nuevo() Handles MyBase.BotonNuevoPulsado
        AbrirApEnPestaña(New ucCuenta, Me.OtrosParametros)
    End Sub
    Private Sub ApLineas_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles MyBase.Enlazar
        ' The row's account number opens its account of the latest fiscal year begun by the range's end.
        Dim Fila = CType(gc.CurrentItem, CuentaBalanceSumasYSaldos)
        Dim FechaFin As Date = deFechaFin.EditValue
        ' Takes the account with this number whose fiscal year started latest on or before
        ' FechaFin. If none exists, First throws.
        Dim _idCuenta = bd.cuentas.Where(Function(x) x.NumeroCuenta = Fila.Cuenta And x.ejercicioscontables.FechaInicio <= FechaFin).OrderByDescending(Function(x) x.ejercicioscontables.FechaInicio).First.idCuenta
        AbrirApEnPestaña(New ucCuenta(_idCuenta), Me.OtrosParametros)
    End Sub

    Private Sub BtBuscar_Click(sender As Object, e As RoutedEventArgs)
        ' The call is not awaited, and foreground mode is used, so the query runs on the UI thread
        ' under a splash screen.
        ObtieneApuntesAsync(bd, False)
    End Sub

    ''' <summary>
    ''' Background mode disables the container and runs the query on the thread pool. Foreground
    ''' mode runs it directly under a splash screen. Any failure is shown in a message box instead
    ''' of propagating.
    ''' </summary>
    Public Async Sub ObtieneApuntesAsync(bd As COASVDEntities, Background As Boolean)
        Try
            Dim apuntes As List(Of CuentaBalanceSumasYSaldos) = New List(Of CuentaBalanceSumasYSaldos)
            ' If a date editor is empty, .Value throws; the exception is caught below and shown.
            Dim fi As Date? = deFechaInicio.EditValue
            Dim ff As Date? = deFechaFin.EditValue
            If Background Then
                ContenedorAplicacion.IsEnabled = False
                ' Because Background is true here, ObtieneApuntes also gets its retries.
                Await Task.Run(Sub() apuntes = ObtieneApuntes(Background, fi.Value, ff.Value, _Nivel))
            Else
                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
                DXSplashScreen.SetState("Buscando Apuntes ...")
                apuntes = ObtieneApuntes(Background, fi.Value, ff.Value, _Nivel)
            End If
            gc.ItemsSource = apuntes
            ' The list is both the grid's source and the control's DataContext.
            Me.DataContext = apuntes
            gc.ExpandAllGroups()
        Catch ex As Exception
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ' Runs on both success and failure, so the container never stays disabled and the
            ' splash screen is closed.
            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try
    End Sub

End Class
