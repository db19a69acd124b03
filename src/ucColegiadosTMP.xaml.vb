' Shows a searchable grid of Colegiados records inside a tsUserControl. On load, every column of
' the Colegiados type is added to grid gc. A search click or a background refresh then runs
' ObtieneColegiadosAsync, which reads the search box and the include-withdrawn checkbox, calls
' ObtieneColegiados on a worker task or on the UI thread behind a splash screen, and binds the
' result to gc and DataContext. All queries use the shared context bd, which ObtieneBD sets. The
' Enlazar event opens a ucColegiadoTMP tab for the current row.
Imports System.Threading.Tasks
Imports System.Linq.Dynamic
Imports bdCOASVD
Imports tsWPF
Imports tsWPF.Comun
Imports tsWPF.Utilidades
Imports DevExpress.Xpf.Core

Public Class ucColegiadosTMP
    Inherits tsUserControl

    Dim bd As COASVDEntities

    ''' <summary>
    ''' Text fields that GeneraExpresionBusqueda matches against the search text, while the next
    ''' array lists the numeric ones; the terms are combined with "and".
    ''' </summary>
    Private _CamposBusquedaAlfabeticos() As String = {"Apellidos", "Nombre", "NIF", "NumeroInstalacion", "Telefono1", "Telefono2", "NumeroColegiado"}
    Private _CamposBusquedaNumericos() As String = {"idColegiado"}

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "Colegiados"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Colegiados"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "Colegiados"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional ByVal Background As Boolean = False)

    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Colegiados"
    End Sub

    Public Overrides Sub Cargado()
        Dim t As Type = GetType(bdCOASVD.Colegiados)
        gc.AgregaTodosCampos(t, False, True)
        HabilitarRefresco = True
    End Sub

    Function ObtieneColegiados(ByRef DataContext As Object, ByVal BackGround As Boolean, ByVal Todos As Boolean, ByVal TextoBusqueda As String) As List(Of bdCOASVD.Colegiados)
        Dim ListaDocumentos As List(Of Colegiados) = Nothing
        Dim intentos As Integer = 0
        ' Up to four attempts; after the fourth failure the exception is passed on to the caller,
        ' which shows it.
        While intentos < 4
            Try
                Dim ColegiadosConsulta As IQueryable(Of Colegiados) = Nothing
                If TextoBusqueda <> "" Then
                    Dim ArgumentosExpresion(0)
                    Dim ExpresionBusqueda As String = GeneraExpresionBusqueda(TextoBusqueda, _CamposBusquedaNumericos, _CamposBusquedaAlfabeticos, , , "and")

                    ' The expression string is parsed at run time by System.Linq.Dynamic against
                    ' the Colegiados entity.
                    ColegiadosConsulta = System.Linq.Dynamic.DynamicQueryable.Where((From n In bd.Colegiados Select n), ExpresionBusqueda, ArgumentosExpresion)
                    If Not Todos Then ColegiadosConsulta = ColegiadosConsulta.Where(Function(x) x.FechaBaja = Nothing)
                Else
                    If Todos Then
                        ColegiadosConsulta = From n In bd.Colegiados Select n
                    Else
                        ColegiadosConsulta = From n In bd.Colegiados Where n.FechaBaja = Nothing Select n
                    End If
                End If
                ' ToList runs the query, so database errors are raised here, inside the Try, and
                ' count as an attempt.
                ListaDocumentos = ColegiadosConsulta.OrderByDescending(Function(x) x.idColegiado).ToList

                Exit While
            Catch ex As Exception
                intentos += 1
                ' On the fourth failure intentos becomes 4, and Throw rethrows the original
                ' exception with its stack.
                If intentos > 3 Then
                    Throw
                End If
            End Try
        End While
        Return ListaDocumentos
    End Function

    Public Overrides Function EstableceDCPrincipal(Optional ByVal Background As Boolean = False, Optional ByVal FuerzaNuevo As Boolean = False, Optional ByVal Refrescar As Boolean = False) As EstadosAplicacion
        ' A reload happens only for a background refresh of an already bound grid, or when
        ' Refrescar is set; otherwise the state is reported without querying.
        If (Background AndAlso gc.ItemsSource IsNot Nothing) Or Refrescar Then ObtieneColegiadosAsync(bd, Background)

        Return EstadosAplicacion.DatosCargados
    End Function

    Public Overrides Function ObtieneBD() As Object
        ' Replaces bd with a new context on the first entry of dcn.BasesDatos, which every later
        ' query uses.
        bd = bdCOASVD.Utilidades.NuevaConexion(dcn.BasesDatos(0), False)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Starts from the "AP.ADMINISTRADORES" permissions of the current user, then always turns
        ' off deleting and creating.
        Dim p As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.ADMINISTRADORES", dsc.idUsuario)
        With p
            .Eliminar = False
            .Nuevos = False
        End With
        Return p
    End Function

    Private Sub ucColegiados_Enlazar(ByVal Celda As DevExpress.Xpf.Grid.EditGridCellData, ByVal Defecto As Boolean) Handles MyBase.Enlazar
        ' The current grid row's idColegiado selects the record the new tab loads.
        Dim idColegiado As Integer = CType(gc.CurrentItem, Colegiados).idColegiado
        Dim aa As New ucColegiadoTMP(idColegiado)

        AbrirApEnPestaña(New ucColegiadoTMP(idColegiado), OtrosParametros)
    End Sub

    Private Sub BtBuscar_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ObtieneColegiadosAsync(bd, False)
    End Sub

    Private Sub ucColegiados_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        teBusqueda.SelectAll()
        HabilitarRefresco = True
    End Sub

    ''' <summary>
    ''' Being Async Sub, callers cannot await it, so errors are caught here and shown in a message
    ''' box.
    ''' </summary>
    Public Async Sub ObtieneColegiadosAsync(ByVal bd As COASVDEntities, ByVal Background As Boolean)
        Try
            Dim ListaColegiados As New List(Of Colegiados)
            Dim IncluirBajas As Boolean? = ceColegiadoBaja.IsChecked
            ' Control values are read on the UI thread before Task.Run, because WPF controls
            ' cannot be touched from the worker.
            Dim TextoBusqueda As String = teBusqueda.Text.Trim
            If Background Then
                ' The container stays disabled while the worker runs and is re-enabled in Finally.
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub()
                                   ListaColegiados = ObtieneColegiados(bd, Background, IncluirBajas.Value, TextoBusqueda)
                               End Sub)
            Else
                ' The foreground path queries on the UI thread, so a splash screen shows progress
                ' meanwhile.
                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)(System.Windows.WindowStartupLocation.CenterScreen, Nothing, SplashScreenClosingMode.Default)
                DXSplashScreen.SetState("Buscando Colegiados ...")
                ListaColegiados = ObtieneColegiados(bd, Background, IncluirBajas.Value, TextoBusqueda)
            End If
            ' After Await, execution resumes on the UI context, which is what allows the grid to
            ' be set here.
            gc.ItemsSource = ListaColegiados
            DataContext = ListaColegiados
        Catch ex As Exception
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try
    End Sub
End Class
