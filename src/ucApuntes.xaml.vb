' Shows an account statement built from ledger entries. For a date range, and optionally a search
' text matched against the account name and number, it loads entries with their journal entry and
' account, groups them by account number and flattens them into ApunteExtracto rows for the grid.
' Each account group starts with an opening-balance row, followed by its entries, and each row
' carries a running balance. ObtieneBD creates the bd context that every other member queries, so
' it must run first. Cargado then fills the date range, the search button builds the rows, and
' activating a row opens its journal entry.
Imports System.Linq.Expressions
Imports DevExpress.Xpf.Bars
Imports System.Data.Objects
Imports System.Data.Entity
Imports System.Linq.Dynamic
Imports System.Windows
Imports DevExpress.Xpf.Grid

Partial Public Class ucApuntes
    Inherits tsWPF.tsUserControl



    ''' <summary>
    ''' Context assigned only in ObtieneBD and shared by every query here, including the one handed
    ''' to ObtieneApuntesAsync.
    ''' </summary>
    Dim bd As bdCOASVD.COASVDEntities
    Dim EjerContables As List(Of bdCOASVD.ejercicioscontables)
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "Apuntes"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Apuntes"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "apuntes"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    Public Overrides Sub EstableceTitulo()
        DirectCast(Me.docpanel, DevExpress.Xpf.Docking.BaseLayoutItem).Caption = "Extractos Cuentas"
    End Sub
    Public Overrides Sub Cargado()
        ' Open fiscal years are those with no FechaCierre.
        Dim TodosEjer As List(Of bdCOASVD.ejercicioscontables) = (From x In bd.ejercicioscontables Order By x.FechaInicio Descending).ToList
        Dim EjerAbiertos = From x In TodosEjer Where x.FechaCierre Is Nothing
        ' The range runs from the earliest start to the latest end among open years, so two open
        ' years give the first one's start and the second's end. With no open year, First throws.
        deFechaInicio.EditValue = (From x In EjerAbiertos Order By x.FechaInicio).First.FechaInicio
        deFechaFin.EditValue = (From x In EjerAbiertos Order By x.FechaFin Descending).First.FechaFin

    End Sub
    ''' <summary>
    ''' Grid rows are loaded only by the search button, so this just reports that a record is being
    ''' shown.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        Dim EjerContables As List(Of bdCOASVD.ejercicioscontables) = (From x In bd.ejercicioscontables Order By x.FechaInicio Descending).ToList()

        Return tsWPF.Comun.EstadosAplicacion.MostrandoRegistro
    End Function


    Public Overrides Function ObtieneBD() As Object


        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return (bd)
    End Function


    Public Overrides Function ObtienePermisos() As tsWPF.Permisos

        ' Permissions for the accounting area for the current user. New and delete are then
        ' switched off whatever the stored permissions grant.
        Dim PermisosVariados As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.CONTABILIDAD", bdCOASVD.Utilidades.dsc.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\Contabilidad\ucApuntes.xaml.vb")
        PermisosVariados.Nuevos = False
        PermisosVariados.Eliminar = False
        Return PermisosVariados


    End Function


    Public Sub New()
         
        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent(). 

    End Sub



    ''' <summary>
    ''' Touches only bd and its arguments, never controls, so it can run on a worker thread.
    ''' </summary>
    Public Function ObtieneApuntes(ByRef DataContext As Object, BackGround As Boolean, TextoBusqueda As String, FechaInicio As Date, FechaFin As Date) As List(Of ApunteExtracto)
        Dim Resultado1 As List(Of bdCOASVD.apuntes)
        ' Single empty slot passed as the dynamic LINQ parameter array.
        Dim Prms(0) As Object
        ' Numbers rows consecutively across all accounts from 1 and is not reset per account.
        Dim Orden As Integer

        Dim Reintentos As Integer = 0
        Dim ApuntesFinal As New List(Of ApunteExtracto)
        Do
            Try
                Dim Sentencia As String
                If TextoBusqueda <> "" Then
                    Dim CamposLista As String() = {"cuentas.Denominacion"}
                    Dim CamposDepend As String() = {"cuentas.NumeroCuenta"}
                    ' Matches words against the account name and, as a dependent field, the
                    ' account number, joined with "and". An empty result means no usable filter,
                    ' so the unfiltered query runs.
                    Sentencia = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, Nothing, CamposLista, Nothing, CamposDepend, "and")
                    If Sentencia = "" Then
                        ' Both date bounds are inclusive. Ordering by account, date and entry
                        ' number is the order the running balance below follows.
                        Resultado1 = (From x In bd.apuntes.Include(Function(ap) ap.asientos).Include(Function(ap) ap.cuentas) Where x.asientos.Fecha >= FechaInicio And x.asientos.Fecha <= FechaFin Order By x.cuentas.NumeroCuenta, x.asientos.Fecha, x.asientos.NumeroAsiento).ToList

                    Else
                        Resultado1 = (From x In bd.apuntes.Include(Function(ap) ap.asientos).Include(Function(ap) ap.cuentas).Where(Sentencia, Prms) Where x.asientos.Fecha >= FechaInicio And x.asientos.Fecha <= FechaFin Order By x.cuentas.NumeroCuenta, x.asientos.Fecha, x.asientos.NumeroAsiento).ToList

                    End If
                Else
                    Resultado1 = (From x In bd.apuntes.Include(Function(ap) ap.asientos).Include(Function(ap) ap.cuentas) Where x.asientos.Fecha >= FechaInicio And x.asientos.Fecha <= FechaFin Order By x.cuentas.NumeroCuenta, x.asientos.Fecha, x.asientos.NumeroAsiento).ToList
                End If
                ' GroupBy keeps first-seen order, so groups stay in account-number order and
                ' entries keep date order inside each group.
                Dim Resultado As List(Of IGrouping(Of String, bdCOASVD.apuntes)) = Resultado1.GroupBy(Function(x) x.cuentas.NumeroCuenta).ToList
                Dim ImporteAc As Double = 0
                For Each Cta In Resultado
                    Dim NuevoApunte1 As New ApunteExtracto
                    Orden = Orden + 1
                    With NuevoApunte1
                        .Orden = Orden
                        .Concepto = "Saldo Anterior"
                        .Cuenta = Cta.First.cuentas.Descripcion
                        ' Opening debit and credit come from the group's first entry through
                        ' DebeAnterior and HaberAnterior for FechaInicio.
                        .Debe = Cta.First.DebeAnterior(bd, FechaInicio)
                        .Haber = Cta.First.HaberAnterior(bd, FechaInicio)
                        .Saldo = .Debe - .Haber
                        .Tipo = ApunteExtracto.ApunteExtractoTipoEnum.SALDO_ANTERIOR
                        ' Each account's running balance restarts from its own opening balance.
                        ImporteAc = .Saldo
                    End With
                    ApuntesFinal.Add(NuevoApunte1)
                    For Each appt In Cta
                        Dim NuevoApunte As New ApunteExtracto
                        Orden = Orden + 1
                        With NuevoApunte
                            .Orden = Orden
                            .Concepto = appt.Concepto
                            .Fecha = appt.asientos.Fecha
                            .Cuenta = appt.cuentas.Descripcion
                            .NumeroAsiento = appt.asientos.NumeroAsiento
                            .idAsiento = appt.idAsiento
                            .Debe = appt.Debe
                            .Haber = appt.Haber
                            ' Example: opening debit 500 and credit 200 give 300. An entry with
                            ' debit 0 and credit 50 then shows 250.
                            ImporteAc += appt.Debe - appt.Haber
                            .Saldo = ImporteAc
                            .Tipo = ApunteExtracto.ApunteExtractoTipoEnum.APUNTE

                        End With
                        ApuntesFinal.Add(NuevoApunte)

                    Next

                Next

            Catch ex As Exception
                ' A failure reruns the whole query, up to four attempts in all. After that the
                ' exception is passed on to the caller.
                Reintentos = Reintentos + 1
                ' Clearing rows and numbering keeps a retry from duplicating rows.
                ApuntesFinal.Clear()
                Orden = 0
                If Reintentos > 3 Then
                    Throw
                End If
                Continue Do

            End Try
            ' Reached only when the whole build succeeded.
            Exit Do
        Loop
        Return ApuntesFinal


    End Function

    Private Sub ApLineas_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles MyBase.Enlazar
        ' Opening-balance rows have no journal entry to open.
        If CType(gc.CurrentItem, ApunteExtracto).Tipo = ApunteExtracto.ApunteExtractoTipoEnum.SALDO_ANTERIOR Then Exit Sub
        Dim idAp = CType(gc.CurrentItem, ApunteExtracto).idAsiento
        Dim nCta As New ucCuenta(idAp)
        ' Opens the journal view for the row's idAsiento in a new tab.
        FuncionesDinamicas.AbrirApEnPestaña(New ucDiario(idAp), OtrosParametros)
    End Sub


    Private Sub BtBuscar_Click(sender As Object, e As RoutedEventArgs)


        ' Uses the foreground path, which shows a splash screen and runs the query on the UI
        ' thread.
        ObtieneApuntesAsync(bd, False)
    End Sub

End Class
