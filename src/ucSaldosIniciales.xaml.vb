' Shows the opening-entry balances of a chosen fiscal year, either one row per account entry or
' summed under the accounts of a shorter account-number level. ObtieneBD creates the database
' context held in the bd field, which every other query method reads, so it has to run before
' them. EstableceDCPrincipal fills the year and level combo boxes. The search button reads those
' choices and passes them through ObtieneApuntesAsync to ObtieneApuntes, and the result is bound
' to the grid. Linking a grid row opens that account in a new tab.
Imports System.Data.Entity
Imports bdCOASVD
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports tsWPF
Imports Task = System.Threading.Tasks.Task

Public Class ucSaldosIniciales
    Inherits tsUserControl

    Private TotalGastos As Double
    Private TotalIngresos As Double
    Private bd As COASVDEntities

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "BalanceSumasYSaldos"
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

    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Balance de Explotación"
    End Sub

    Public Overrides Sub Cargado()

    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion
        ' The years are sorted by descending start date and then by description; OrderBy is
        ' stable, so years with the same description keep the newest first. Last preselects the
        ' year whose description sorts highest, and an empty year table makes Last throw.
        Dim Ejercicios As List(Of ejercicioscontables) = bd.ejercicioscontables.OrderByDescending(Function(x) x.FechaInicio).ToList
        Dim EjerciciosOrdenados As List(Of ejercicioscontables) = Ejercicios.OrderBy(Function(x) x.Descripcion).ToList
        cbEjercicio.ItemsSource = EjerciciosOrdenados
        cbEjercicio.EditValue = EjerciciosOrdenados.Last.idEjercicio
        cbNivel.ItemsSource = cuentas.ListadoGruposCuentas()
        'Seleccionamos el nivel de cada grupo
        cbNivel.EditValue = cuentas.LongitudCuentaFinal
        Return Comun.EstadosAplicacion.Correcto
    End Function

    Public Overrides Function ObtieneBD() As Object
        ' This assignment is the only place the bd field is set, and every query in the control
        ' reads it.
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim PermisosAp As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.CONTABILIDAD", bdCOASVD.Utilidades.dsc.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\Contabilidad\ucSaldosIniciales.xaml.vb")
        ' Deletion is switched off whatever the stored permissions allow.
        PermisosAp.Eliminar = False
        Return PermisosAp
    End Function

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Reads the entries of the year's opening-type journal entries with their accounts, ordered by
    ''' account number, and turns them into balance rows at the requested level.
    ''' </summary>
    Public Function ObtieneApuntes(ByRef DataContext As Object, BackGround As Boolean, idEjercicio As Integer, Nivel As Integer) As List(Of CuentaSaldosIniciales)
        Dim LineasApuntes As List(Of apuntes)
        Dim Intentos As Integer = 0

        Dim SaldosIniciales As New List(Of CuentaSaldosIniciales)

        Do
            Try
                LineasApuntes = (From x In bd.apuntes.Include(Function(ap) ap.cuentas)
                                Where x.asientos.idEjercicio = idEjercicio And x.asientos.Tipo = asientos.TiposAsientos.Apertura
                                Order By x.cuentas.NumeroCuenta).ToList

                Select Case Nivel
                    ' At the final level there is one row per entry, not per account, so an
                    ' account with two opening entries shows twice. Saldo is debit minus credit:
                    ' Debe 500 and Haber 200 give 300.
                    Case cuentas.LongitudCuentaFinal
                        For Each Apunte In LineasApuntes
                            Dim Saldo As New CuentaSaldosIniciales
                            With Saldo
                                .Cuenta = Apunte.cuentas.NumeroCuenta
                                .Grupo1 = Apunte.cuentas.Grupo1
                                .Denominacion = Apunte.cuentas.Denominacion
                                .Debe = Apunte.Debe
                                .Haber = Apunte.Haber
                                .Saldo = .Debe - .Haber
                            End With
                            SaldosIniciales.Add(Saldo)
                        Next
                    Case Else
                        ' Entries are grouped by the first Nivel characters of their account
                        ' number. With Nivel 3, accounts 5720001 and 5720002 both go under 572,
                        ' and their Debe and Haber are summed. An account number shorter than
                        ' Nivel makes Substring throw.
                        Dim Grupos = LineasApuntes.GroupBy(Function(x) x.cuentas.NumeroCuenta.Substring(0, Nivel))
                        ' The heading accounts of the level are those of the same year whose
                        ' number has exactly Nivel characters. First below throws if a prefix has
                        ' no such account.
                        Dim CuentasNivel As List(Of cuentas) = bd.cuentas.Where(Function(x) x.idEjercicio = idEjercicio And x.NumeroCuenta.Length = Nivel).ToList
                        For Each grupo In Grupos
                            Dim Saldo As New CuentaSaldosIniciales
                            Dim Cuenta As cuentas = CuentasNivel.First(Function(x) x.NumeroCuenta = grupo.First.cuentas.NumeroCuenta.Substring(0, Nivel))
                            With Saldo
                                .Cuenta = Cuenta.NumeroCuenta
                                .Grupo1 = Cuenta.Grupo1
                                .Denominacion = Cuenta.Denominacion
                                .Debe = grupo.Sum(Function(x) x.Debe)
                                .Haber = grupo.Sum(Function(x) x.Haber)
                                .Saldo = .Debe - .Haber
                            End With
                            SaldosIniciales.Add(Saldo)
                        Next
                End Select
                Exit Do
            Catch ex As Exception

                ' Any exception counts as an attempt, so the query is tried at most four times.
                ' After the fourth failure the error is passed on to the caller.
                Intentos += 1
                If Intentos > 3 Then
                    Throw
                End If
                ' Clearing the list keeps rows from a failed attempt from being added twice on the
                ' next try.
                SaldosIniciales.Clear()
            End Try
        Loop

        Return SaldosIniciales

    End Function

    Private Sub Nuevo() Handles Me.BotonNuevoPulsado
        FuncionesDinamicas.AbrirApEnPestaña(New ucCuenta(Nothing), OtrosParametros)
    End Sub

    Private Sub ApLineas_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        ' The row's account number opens its account of the chosen fiscal year.
        Dim Fila = CType(gc.CurrentItem, CuentaSaldosIniciales)
        Dim idEjercicio As Integer = CInt(cbEjercicio.EditValue)
        ' The account is looked up by number within the selected year, because the same number can
        ' exist in other years. First throws if none matches.
        Dim idRegistro As Integer = bd.cuentas.First(Function(x) x.NumeroCuenta = Fila.Cuenta And x.idEjercicio = idEjercicio).idCuenta
        Dim Item = New ucCuenta(idRegistro)
        FuncionesDinamicas.AbrirApEnPestaña(New ucCuenta(idRegistro), OtrosParametros)
    End Sub

    Private Sub BtBuscar_Click(sender As Object, e As Windows.RoutedEventArgs)
        ' With Background False, the splash-screen path runs and the query blocks the UI thread.
        ObtieneApuntesAsync(bd, False)
    End Sub

    ''' <summary>
    ''' As an Async Sub it cannot be awaited, so every error is caught here. The combo values are
    ''' read on the UI thread before any Task.Run. In background mode the container is disabled
    ''' while the query runs on the thread pool.
    ''' </summary>
    Public Async Sub ObtieneApuntesAsync(bd As COASVDEntities, Background As Boolean)
        Try
            Dim Saldos As New List(Of CuentaSaldosIniciales)
            Dim idEjercicio As Integer = CInt(cbEjercicio.EditValue)
            Dim Nivel As Integer = CInt(cbNivel.EditValue)
            If Background Then
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub()
                                   Saldos = ObtieneApuntes(bd, Background, idEjercicio, Nivel)
                               End Sub)
            Else
                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)(Windows.WindowStartupLocation.CenterScreen, Nothing, SplashScreenClosingMode.Default)
                DXSplashScreen.SetState("Buscando Apuntes ...")
                Saldos = ObtieneApuntes(bd, Background, idEjercicio, Nivel)
            End If
            ' After the Await, execution resumes on the UI context, so the grid can be set
            ' directly.
            gc.ItemsSource = Saldos
            DataContext = Saldos
            gc.ExpandAllGroups()
        Catch ex As Exception
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ' Finally re-enables the container on every path, including after an error.
            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try
    End Sub
End Class
