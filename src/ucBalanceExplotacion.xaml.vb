' Builds a profit-and-loss view for a date range from journal entries whose account number starts
' with 6 (expenses) or 7 (income). Cargado presets the date editors from the open fiscal years,
' and the search button runs ObtieneApuntesAsync, which calls ObtieneApuntes to make one
' CuentaBalanceExplotacion row per account number and binds the rows to the grid gc. The grid's
' custom summary uses the shared fields TotalGastos and TotalIngresos to show the period result.
' The context bd is created by ObtieneBD and has to be set before Cargado, ObtienePermisos, a
' search or a row link use it.
Imports System.ComponentModel
Imports System.Data.Entity
Imports System.Data.Objects
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports bdCOASVD.COASVDEntities
Imports DevExpress.Data
Imports DevExpress.Docs
Imports GR = DevExpress.Xpf.Grid
Imports DE = DevExpress.Xpf.Editors
Imports DX = DevExpress.Xpf.Core
Imports DXCo = DevExpress.Xpf.Core
Imports TS = tsWPF
Partial Public Class ucBalanceExplotacion
    Inherits TS.tsUserControl


    ''' <summary>
    ''' Reset by ObtieneApuntes and by the Start step of each grid summary pass, then summed during
    ''' Calculate.
    ''' </summary>
    Private TotalGastos As Double

    Private TotalIngresos As Double

    ''' <summary>
    ''' Set only by ObtieneBD; every query in this control goes through it.
    ''' </summary>
    Dim bd As bdCOASVD.COASVDEntities

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "BalanceExplotacion"
        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Cuentas"
        End Get
    End Property
    Public Overrides ReadOnly Property NombreTablaBase() As String
        Get
            Return "Cuentas"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)



    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Balance de Explotación"

    End Sub
    Public Overrides Sub Cargado()
        Dim qEjercicios = bd.ejercicioscontables.OrderByDescending(Function(x) x.FechaInicio).ToList()

        ' A fiscal year counts as open while it has no closing date.
        Dim qEjerciciosAbiertos = qEjercicios.Where(Function(x) Not x.FechaCierre.HasValue)

        ' The range runs from the earliest start to the latest end of the open fiscal years. With
        ' no open year both dates stay empty.
        deFechaInicio.EditValue = qEjerciciosAbiertos.OrderBy(Function(x) x.FechaInicio).FirstOrDefault?.FechaInicio
        deFechaFin.EditValue = qEjerciciosAbiertos.OrderByDescending(Function(x) x.FechaFin).FirstOrDefault?.FechaFin


    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As TS.Comun.EstadosAplicacion
        ' Reports Ninguno because the grid is filled by the search button, not by this call.
        Return TS.Comun.EstadosAplicacion.Ninguno

    End Function
    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As TS.Permisos
        Dim p = bdCOASVD.permisos.ObtienePermisos(bd, "AP.CONTABILIDAD", bdCOASVD.Utilidades.dsc.idUsuario)
        ' Deletion is always turned off for this view, whatever the stored permissions allow.
        p.Eliminar = False
        Return p

    End Function
    Public Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub

    ''' <summary>
    ''' Returns one row per account number whose entries fall in the range, with both end dates
    ''' included.
    ''' </summary>
    Public Function ObtieneApuntes(ByRef DataContext As Object, BackGround As Boolean, FechaInicio As Date, FechaFin As Date) As List(Of CuentaBalanceExplotacion)

        Dim i As Integer = 0

        Dim ResBalExpl As New List(Of CuentaBalanceExplotacion)

        TotalGastos = 0

        TotalIngresos = 0
        Dim qbjcta As Object() = New Object(0) {}

        Dim Contador As Integer = 0

        ' The query is tried up to four times. A failure clears the rows and goes back to the
        ' start through Continue Do, and the fourth failure is passed on to the caller.
        Do


            Try

                ' Include loads each entry's account so that First.cuentas can be read without
                ' further loading. Grouping by the number alone merges accounts that share a
                ' number across fiscal years into one row.
                Dim qApuntesCuentas = bd.apuntes.Include(Function(x) x.cuentas).
                    Where(Function(x) x.asientos.Fecha >= FechaInicio And x.asientos.Fecha <= FechaFin And
                          (x.cuentas.NumeroCuenta.StartsWith("6") Or x.cuentas.NumeroCuenta.StartsWith("7"))).
                    GroupBy(Function(x) x.cuentas.NumeroCuenta).ToList

                For Each ApuntesCuenta In qApuntesCuentas

                    Dim Saldo As Double

                    Dim Cuenta As New CuentaBalanceExplotacion

                    i = i + 1

                    With Cuenta

                        .Cuenta = ApuntesCuenta.First.cuentas.NumeroCuenta
                        .Denominacion = ApuntesCuenta.First.cuentas.Denominacion
                        ' The balance is debit minus credit, negated for income. For example, an
                        ' expense account with 500 debit and 100 credit gives 400, and an income
                        ' account with 50 debit and 300 credit gives (50 - 300) * -1 = 250.
                        .Importe = (ApuntesCuenta.Sum(Function(x) CDbl(x.Debe)) - ApuntesCuenta.Sum(Function(x) CDbl(x.Haber))) * If(.Cuenta.StartsWith("6"), 1, -1)
                        ' Because of the query filter, any number not starting with 6 here starts
                        ' with 7.
                        .Grupo = If(.Cuenta.StartsWith("6"), "GASTOS", "INGRESOS")

                    End With

                    ResBalExpl.Add(Cuenta)

                Next

            Catch ex As Exception

                Contador = Contador + 1

                If Contador > 3 Then
                    Throw

                End If
                ' Rows from a failed pass are dropped so that a retry does not add them a second
                ' time.
                ResBalExpl.Clear()

                Continue Do

            End Try

            ' Reached only after a pass with no exception.
            Exit Do
        Loop

        Return ResBalExpl

    End Function

    Private Sub Nuevo() Handles MyBase.BotonNuevoPulsado
        FuncionesDinamicas.AbrirApEnPestaña(New ucCuenta(Nothing), OtrosParametros)
    End Sub
    Private Sub ApLineas_Enlazar(Celda As GR.EditGridCellData, Defecto As Boolean) Handles MyBase.Enlazar
        ' The row's account number opens its account of the latest fiscal year begun by the range's end.
        Dim Fila = CType(gc.CurrentItem, CuentaBalanceExplotacion)
        Dim FechaFin As Date = deFechaFin.EditValue
        ' First throws when no account with this number belongs to a fiscal year begun by the end
        ' date.
        Dim idc As Integer = bd.cuentas.Where(Function(x) x.NumeroCuenta = Fila.Cuenta And x.ejercicioscontables.FechaInicio <= FechaFin).OrderByDescending(Function(x) x.ejercicioscontables.FechaInicio).First.idCuenta

        Dim ap As New ucCuenta(idc)

        FuncionesDinamicas.AbrirApEnPestaña(New ucCuenta(idc), OtrosParametros)
    End Sub
    ''' <summary>
    ''' The Importe total is the result of the period: income minus expenses.
    ''' </summary>
    Private Sub Gc_CustomSummary(sender As Object, e As CustomSummaryEventArgs)
        Select Case e.SummaryProcess
            Case CustomSummaryProcess.Start
                TotalGastos = 0
                TotalIngresos = 0
            Case CustomSummaryProcess.Calculate
                Dim c As CuentaBalanceExplotacion = e.Row
                ' Any group other than GASTOS counts as income. With the rows above, 250 - 400
                ' gives a total of -150.
                If c.Grupo = "GASTOS" Then TotalGastos += c.Importe Else TotalIngresos += c.Importe
            Case CustomSummaryProcess.Finalize
                e.TotalValue = TotalIngresos - TotalGastos
        End Select
    End Sub

    Private Sub BtBuscar_Click(sender As Object, e As RoutedEventArgs)

        ' The foreground mode shows a splash screen instead of disabling the container. The Async
        ' Sub is not awaited, so its errors are handled inside it.
        ObtieneApuntesAsync(bd, False)


    End Sub
    Public Async Sub ObtieneApuntesAsync(bd As bdCOASVD.COASVDEntities, Background As Boolean)

        Try

            Dim ResBalExpl As New List(Of CuentaBalanceExplotacion)
            ' Both dates are read on the UI thread before any background work. An empty editor
            ' makes .Value throw, and the Catch shows that as a message.
            Dim FechaInicio As Date? = CType(deFechaInicio.EditValue, Date?)
            Dim FechaFin As Date? = CType(deFechaFin.EditValue, Date?)

            If Background Then

                ContenedorAplicacion.IsEnabled = False
                ' The query runs on a thread pool thread while the container is disabled so the
                ' user cannot interact with it.
                Await Task.Run(Sub() ResBalExpl = ObtieneApuntes(bd, Background, FechaInicio.Value, FechaFin.Value))

            Else

                If Not DX.DXSplashScreen.IsActive Then
                    DX.DXSplashScreen.Show(Of TS.SplashScreenJalberen)(WindowStartupLocation.CenterScreen, Nothing, DX.SplashScreenClosingMode.Default)
                End If
                DX.DXSplashScreen.SetState("Buscando Apuntes ...")

                ResBalExpl = ObtieneApuntes(bd, Background, FechaInicio.Value, FechaFin.Value)

            End If

            ' The list serves as both the grid source and the DataContext, and then the grid's
            ' groups are expanded.
            gc.ItemsSource = ResBalExpl
            DataContext = ResBalExpl
            gc.ExpandAllGroups()

        Catch ex As Exception

            If DX.DXSplashScreen.IsActive Then
                DX.DXSplashScreen.Close()
            End If

            DX.DXMessageBox.Show(ex.Message, "Error")

        Finally

            ' Runs after success or failure. The IsActive check avoids closing a splash screen
            ' that the Catch has already closed.
            ContenedorAplicacion.IsEnabled = True
            If DX.DXSplashScreen.IsActive Then
                DX.DXSplashScreen.Close()
            End If

        End Try

    End Sub

End Class
