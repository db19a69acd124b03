' Shows a searchable, read-only list of companies from the v_sociedadesextendidas view in the grid
' gc, and opens a ucSociedad tab for a chosen or new row. A refresh request or the search button
' calls ObtieneSociedadesAsync, which reads the search box and runs ObtieneSociedades, either on a
' worker task or on the UI thread behind a splash screen. It then binds the result to the grid and
' to DataContext. All queries and the permission lookup use the bd context created in ObtieneBD,
' so ObtieneBD must run before them.
Imports System.Data.Entity
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports tsWPF
Imports tsWPF.Utilidades
Imports DevExpress.Xpf
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports bdCOASVD
Imports System.Collections.Generic
Imports System.Data.Entity.Infrastructure
Imports System.Linq.Dynamic

Public Class ucSociedades
    ''' <summary>
    ''' Entity context created by ObtieneBD and shared by the permission lookup and every search; it
    ''' stays Nothing until ObtieneBD runs.
    ''' </summary>
    Private bd As COASVDEntities
    Public Overrides ReadOnly Property idRegistroAplicacionActual() As String
        Get
            Return "Sociedades"
        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro() As String
        Get
            Return "Sociedades"
        End Get
    End Property
    Public Overrides ReadOnly Property NombreTablaBase() As String
        Get
            Return "Sociedades"
        End Get
    End Property
    Public Sub New()
        InitializeComponent()
    End Sub

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Sociedades"
    End Sub

    Public Overrides Sub Cargado()
        ContenedorAplicacion.siEstado.IsVisible = False
        ' Grid columns are generated from the view's entity type, so a new view property appears
        ' as a new column without changes here.
        Dim t = GetType(bdCOASVD.v_sociedadesextendidas)
        gc.AgregaTodosCampos(t, False, True)
    End Sub
    ''' <summary>
    ''' Data is fetched only when Background or Refrescar is set; otherwise nothing loads. The
    ''' screen always reports the read-only state.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion
        If Background Or Refrescar Then ObtieneSociedadesAsync(bd, Background)
        Return Comun.EstadosAplicacion.Lectura
    End Function

    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.COLEGIADOS", bdCOASVD.Utilidades.dsc.idUsuario)
        Return Permisos
    End Function
    ''' <summary>
    ''' Queries the bd field and swallows exceptions with a retry. Each failure raises numError, and
    ''' the fourth failure (numError = 4 &gt; 3) returns Nothing, so a query is tried at most four
    ''' times.
    ''' </summary>
    Public Function ObtieneSociedades(ByRef DataContext As Object, BackGround As Boolean, TextoBusqueda As String) As List(Of bdCOASVD.v_sociedadesextendidas)

        Dim numError As Integer = 0
        Dim res As New List(Of bdCOASVD.v_sociedadesextendidas)
        Do
            Try
                Dim consulta As IQueryable(Of bdCOASVD.v_sociedadesextendidas)
                Dim argumentos(0) As Object
                ' An empty search returns the whole view; otherwise the text is matched against
                ' idSociedad as a code field and the listed text fields, with terms combined by
                ' "and".
                If TextoBusqueda <> "" Then
                    Dim camposcodigos() As String = {"idSociedad"}
                    Dim campos() As String = {"RazonSocial", "NIF", "Telefono1", "Telefono2", "Email", "NumeroRegistro", "Colegiados", "OtrosAsociados"}
                    Dim expresion = Varias.GeneraExpresionBusqueda(TextoBusqueda, camposcodigos, campos, Nothing, Nothing, "and")
                    consulta = bd.v_sociedadesextendidas.Where(expresion, argumentos)
                Else
                    consulta = bd.v_sociedadesextendidas.AsQueryable
                End If
                ' ToList runs the query here, so database errors surface inside the Try and
                ' trigger a retry.
                res = consulta.OrderBy(Function(x) x.RazonSocial).ToList
            Catch ex As Exception
                numError += 1
                If numError > 3 Then
                    res = Nothing
                    Exit Do
                End If
                Continue Do
            End Try
            Exit Do
        Loop
        Return res
    End Function

    Private Sub BtBuscar_Click(sender As Object, e As RoutedEventArgs)
        ObtieneSociedadesAsync(bd, False)
    End Sub

    Private Sub ap_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles MyBase.Enlazar
        If Defecto Then
            ' With Defecto set, the current row opens whatever cell was used; otherwise only the
            ' RazonSocial column opens it.
            Dim ID As Integer = CType(gc.CurrentItem, bdCOASVD.v_sociedadesextendidas).idSociedad
            AbrirApEnPestaña(New ucSociedad(ID, Nothing), "")
        Else
            Select Case Celda.Column.FieldName.ToLower
                Case "razonsocial"
                    Dim ID As Integer = CType(gc.CurrentItem, bdCOASVD.v_sociedadesextendidas).idSociedad
                    AbrirApEnPestaña(New ucSociedad(ID, Nothing), "")
            End Select

        End If
    End Sub

    Private Sub Nuevo() Handles MyBase.BotonNuevoPulsado
        Dim n As New ucColegiado(Nothing, Nothing)
        ' A Nothing ID opens the company screen for a new record.
        AbrirApEnPestaña(New ucSociedad(Nothing, Nothing), "")
    End Sub

    Public Async Sub ObtieneSociedadesAsync(bd As COASVDEntities, Background As Boolean)

        Try

            Dim sociedades As List(Of bdCOASVD.v_sociedadesextendidas) = New List(Of bdCOASVD.v_sociedadesextendidas)
            ' The text is read on the UI thread, before Task.Run, because the worker must not
            ' touch controls.
            Dim TextoBusqueda As String = teBusqueda.Text.Trim
            If Background Then
                ' Blocks interaction while the worker query runs; the Finally block re-enables the
                ' container.
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub() sociedades = ObtieneSociedades(bd, Background, TextoBusqueda))
            Else
                ' The foreground path queries on the UI thread, so a splash is shown, and only
                ' when none is already open.
                If DXSplashScreen.IsActive = False Then DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
                DXSplashScreen.SetState("Buscando Sociedades ...")
                sociedades = ObtieneSociedades(bd, Background, TextoBusqueda)
            End If


            ' When every attempt failed, sociedades is Nothing, the user is told and the grid is left empty.
            If sociedades Is Nothing Then
                If DXSplashScreen.IsActive Then DXSplashScreen.Close()
                DXMessageBox.Show("No se han podido obtener las sociedades.", "Error")
            End If
            gc.ItemsSource = sociedades
            Me.DataContext = sociedades

        Catch ex As Exception
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ' Runs after success, a Nothing result or an exception, so the container is never left
            ' disabled and the splash is closed.
            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try
    End Sub


End Class
