' Code-behind for a WPF user control that lists accounting accounts in a grid, filtered by fiscal
' years, account number length and optional search text. Setting the main data context fills the
' year and level combos, preselecting years without a closing date; the search button then sets
' group column visibility and calls ObtienecuentasAsync, which reads the controls and queries
' through ObtieneCuentas. Every query uses the context that ObtieneBD stores in the bd field, so
' ObtieneBD must run before any loading. Opening a row or pressing New opens a ucCuenta control in
' a new tab.
Imports System.Data.Entity
Imports bdCOASVD
Imports System.Linq.Dynamic
Imports System.Windows
Imports DevExpress.Xpf.Core

Public Class ucCuentas
    Inherits tsWPF.tsUserControl

    Private bd As COASVDEntities

#Region "Plantilla"

    ''' <summary>
    ''' Field lists given to GeneraExpresionBusqueda, which builds the dynamic filter from the
    ''' search text.
    ''' </summary>
    Private _CamposBusquedaNumericos() As String = {"TotalDebe", "TotalHaber"}
    Private _CamposBusquedaAlfabeticos() As String = {"Denominacion", "Mote", "NumeroCuenta"}
    Private EjerContables As List(Of ejercicioscontables)

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "CuentasContables"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Cuentas"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "cuentas"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
    End Sub

    Public Overrides Sub EstableceTitulo()
        Me.docpanel.Caption = "Cuentas"
    End Sub

    Public Overrides Sub Cargado()

    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion

        ' The local variable hides the EjerContables field, so that field stays unset here; the
        ' combo lists the newest years first.
        Dim EjerContables = bd.ejercicioscontables.OrderByDescending(Function(x) x.FechaInicio).ToList
        Me.cbEjercicios.ItemsSource = EjerContables
        ' Preselects every fiscal year whose FechaCierre is empty, so the first search covers only
        ' open years.
        Me.cbEjercicios.EditValue = EjerContables.Where(Function(x) Not x.FechaCierre.HasValue).Select(Function(x) x.idEjercicio).ToList

        Me.cbNivel.ItemsSource = cuentas.ListadoGruposCuentas
        Me.cbNivel.EditValue = cuentas.LongitudCuentaFinal


        ' Returns EstadosAplicacion.Borrar to the base class whatever was loaded.
        Return tsWPF.Comun.EstadosAplicacion.Borrar

    End Function

    Public Overrides Function ObtieneBD() As Object
        ' Creates a new context and keeps it in bd; EstableceDCPrincipal and the searches all read
        ' this field.
        bd = Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ObtienePermisos = permisos.ObtienePermisos(bd, "AP.CONTABILIDAD", Utilidades.dsc.idUsuario)
        ' Deletion is always turned off here, whatever the stored permissions allow.
        ObtienePermisos.Eliminar = False
    End Function

    Public Sub New()

        ' Llamada necesaria al diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub

#End Region

    Public Function ObtieneCuentas(ByRef DataContext As Object, ByVal BackGround As Boolean, ByVal TextoBusqueda As String, Ejercicios() As Integer, Nivel As Integer) As List(Of cuentas)

        Dim _Cuentas As New List(Of cuentas)

        Dim values(0) As Object
        Dim I As Int32 = 0
        Do

            Try

                If TextoBusqueda <> "" Then

                    Dim StrExpresionNumero As String = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, _CamposBusquedaNumericos, _CamposBusquedaAlfabeticos, Nothing, Nothing, "and")
                    Dim StrExpresionAlfa As String = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, Nothing, _CamposBusquedaAlfabeticos, _CamposBusquedaNumericos, Nothing, "and")

                    ' The Dynamic LINQ string filter runs first, then the year and level filter.
                    ' For example, Nivel 3 keeps only accounts whose NumeroCuenta has exactly
                    ' three characters.
                    _Cuentas = bd.cuentas.Where(StrExpresionNumero, values).Where(Function(x) Ejercicios.Contains(x.idEjercicio) And x.NumeroCuenta.Length = Nivel).ToList
                Else

                    ' With an empty year list, Contains is never true, so the result is empty.
                    _Cuentas = bd.cuentas.Where(Function(x) Ejercicios.Contains(x.idEjercicio) And x.NumeroCuenta.Length = Nivel).ToList

                End If
                Exit Do
            Catch ex As Exception
                I += 1
                If I > 3 Then
                    _Cuentas = Nothing
                    Exit Do
                End If
            End Try

        Loop


        Return _Cuentas

    End Function

    Public Async Sub ObtienecuentasAsync(bd As COASVDEntities, Background As Boolean)

        Try

            Dim _Cuentas As New List(Of cuentas)
            Dim Ejercicios As New List(Of Integer)
            Dim TextoBusqueda As String = teBusqueda.Text.Trim

            ' The combo's value may be a List(Of Object) or a List(Of Integer), so both shapes are
            ' turned into a list of year ids.
            If cbEjercicios.EditValue IsNot Nothing Then
                If cbEjercicios.EditValue.GetType Is GetType(List(Of Object)) Then
                    For Each Ejercicio As Object In CType(cbEjercicios.EditValue, List(Of Object))
                        Ejercicios.Add(CInt(Ejercicio))
                    Next
                Else
                    Ejercicios = TryCast(cbEjercicios.EditValue, List(Of Integer))
                End If
            End If

            Dim Nivel As Integer = CInt(cbNivel.EditValue)

            ' The background path disables the container and queries on the thread pool. The
            ' foreground path shows the splash screen and queries synchronously.
            If Background Then
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub() _Cuentas = ObtieneCuentas(bd, Background, TextoBusqueda, Ejercicios.ToArray, Nivel))
            Else
                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation.CenterScreen, Nothing, SplashScreenClosingMode.Default)
                DXSplashScreen.SetState("Buscando cuentas ...")
                _Cuentas = ObtieneCuentas(bd, Background, TextoBusqueda, Ejercicios.ToArray, Nivel)
            End If

            ' Nothing means all four attempts failed; the Catch below reports it.
            If _Cuentas Is Nothing Then Throw New Exception("No se han podido obtener las cuentas.")

            Me.gc.ItemsSource = _Cuentas
            Me.DataContext = _Cuentas

        Catch ex As Exception
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ' Runs on both paths, so the container is enabled again even after an error.
            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try

    End Sub

    Private Sub Nuevo() Handles MyBase.BotonNuevoPulsado

        FuncionesDinamicas.AbrirApEnPestaña(New ucCuenta(Nothing), OtrosParametros)

    End Sub

    Private Sub ApLineas_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles MyBase.Enlazar

        ' Assumes the grid's current row is a cuentas item; its idCuenta opens that account's
        ' detail tab.
        Dim CuentaActual As cuentas = Me.gc.CurrentItem
        Dim idcuenta As Integer = CuentaActual.idCuenta

        Dim ApPresupuestos = New ucCuenta(idcuenta)
        FuncionesDinamicas.AbrirApEnPestaña(New ucCuenta(idcuenta), OtrosParametros)

    End Sub

    Private Sub BtBuscar_Click(sender As Object, e As RoutedEventArgs)
        Dim Nivel As Integer = cbNivel.EditValue
        ' Each group column is shown only when the level exceeds its index. For example, Nivel 3
        ' shows gcGrupo1 and gcGrupo2 and hides gcGrupo3 and gcGrupo4.
        gcGrupo1.Visible = Nivel > 1
        gcGrupo2.Visible = Nivel > 2
        gcGrupo3.Visible = Nivel > 3
        gcGrupo4.Visible = Nivel > 4

        Me.ObtienecuentasAsync(bd, False)

    End Sub

    ''' <summary>
    ''' Only changes column visibility for cbNivelBA's value; no search is started.
    ''' </summary>
    Private Sub CbNivelBA_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles cbNivelBA.EditValueChanged

        Dim Nivel As Integer = e.NewValue
        gcGrupo1.Visible = Nivel > 1
        gcGrupo2.Visible = Nivel > 2
        gcGrupo3.Visible = Nivel > 3
        gcGrupo4.Visible = Nivel > 4

    End Sub

#Region "Acciones Varias"

    Private Sub ApLineas_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByVal idAccion As Integer) Handles MyBase.EjecutarAccion

        ' Case 1 has no action, so every action id does nothing.
        Select Case idAccion
            Case 1

        End Select

    End Sub

#End Region

End Class
