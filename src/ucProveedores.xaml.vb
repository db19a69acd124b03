' Shows suppliers in a grid inside a host control, loading them from the entity context and
' filtering them by the text in the search box. The bd field is assigned only in ObtieneBD, so
' that method has to run before ObtienePermisos or any load uses the context. EstableceDCPrincipal
' and the search button both call ObtieneProveedoresAsync. It runs ObtieneProveedores either on a
' worker task or on the UI thread behind a splash screen, then binds the resulting list to the
' grid. Clicking a CIF cell, or the new button, opens a ucProveedor tab.
Imports System.Linq.Dynamic

Public Class ucProveedores
    Inherits tsWPF.tsUserControl
    Private bd As bdCOASVD.COASVDEntities


    ''' <summary>
    ''' Field lists passed to GeneraExpresionBusqueda: the first holds numeric columns, the second
    ''' holds text columns, and both are matched against the search text.
    ''' </summary>
    Private _CamposBusquedaNumericos() As String = New String() {"idProveedor"}
    Private _CamposBusquedaAlfabeticos() As String = New String() {"RazonSocial", "CIF"}

    Public Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
    End Sub

    Public Overrides Sub Cargado()
        ' Hides the host's save button and state item while this list is shown.
        ContenedorAplicacion.btGuardar.IsVisible = False
        ContenedorAplicacion.siEstado.IsVisible = False
    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        ' Reloads only when Background or Refrescar is set; otherwise the grid keeps its current
        ' rows. The Async Sub is not awaited, so this returns before loading finishes.
        If Background Or Refrescar Then ObtieneProveedoresAsync(bd, Background)
        Return tsWPF.Comun.EstadosAplicacion.AplicacionSinIndice
    End Function

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Proveedores"
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "Proveedores"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "proveedores"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Proveedores"
        End Get
    End Property

    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Return bdCOASVD.permisos.ObtienePermisos(bd, "AP.ADMINISTRATIVOS", bdCOASVD.Utilidades.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\ucProveedores.xaml.vb")
    End Function

    Private Sub Nuevo() Handles MyBase.BotonNuevoPulsado
        AbrirApEnPestaña(New ucProveedor(Nothing), OtrosParametros)
    End Sub

    ''' <summary>
    ''' Only the cif column reacts; it opens the editor for the supplier in the grid's current row.
    ''' </summary>
    Private Sub ap_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles MyBase.Enlazar
        Dim ress As bdCOASVD.proveedores = gc.CurrentItem

        Select Case Celda.Column.FieldName.ToLower
            Case "cif"
                Dim idProveedor = ress.idProveedor
                AbrirApEnPestaña(New ucProveedor(idProveedor), OtrosParametros)
        End Select

    End Sub

    Private Sub ap_AntesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, OpcionGuardado As Integer) Handles MyBase.AntesGuardar
    End Sub

    Public Function ObtieneProveedores(ByRef DataContext As Object, TextoBusqueda As String) As List(Of bdCOASVD.proveedores)
        Dim ret As New List(Of bdCOASVD.proveedores)
        Dim Intentos As Integer = 0
        Dim _ApuntesIVA As IQueryable(Of bdCOASVD.proveedores)
        ' Up to four attempts in total. After the fourth failure the exception is passed on to
        ' the caller.
        Do
            Try
                ' Non-empty text becomes a string predicate applied through System.Linq.Dynamic.
                ' Empty text returns every supplier sorted by RazonSocial, descending.
                If TextoBusqueda <> "" Then
                    Dim args(0) As Object
                    Dim wh = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, _CamposBusquedaNumericos, _CamposBusquedaAlfabeticos, Nothing, Nothing, "and")
                    _ApuntesIVA = bd.proveedores.Where(wh, args)
                Else
                    _ApuntesIVA = (From x In bd.proveedores Order By x.RazonSocial Descending)
                End If
                ' ToList runs the query here, so database errors are raised inside the Try and
                ' count as failed attempts.
                ret = _ApuntesIVA.ToList()
                Exit Do
            Catch ex As Exception
                Intentos += 1
                If Intentos > 3 Then
                    Throw
                End If

            End Try
        Loop
        Return ret
    End Function

    Private Sub BtBuscar_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ObtieneProveedoresAsync(bd, False)
    End Sub

    Public Async Sub ObtieneProveedoresAsync(bd As bdCOASVD.COASVDEntities, Background As Boolean)
        Try
            Dim ret As New List(Of bdCOASVD.proveedores)
            ' Turns a Nothing editor value into an empty string, so an empty search box takes the
            ' unfiltered branch.
            Dim TextoBusqueda As String = tsl5.Extensiones.ObjetExtensions.ObjetoNothingAVacio(teBusqueda.EditValue)
            ' On the background path the container is disabled and the query runs on the thread
            ' pool. The Await resumes on the UI thread before the grid is bound.
            If Background Then
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub() ret = ObtieneProveedores(bd, TextoBusqueda))
            Else
                ' On the foreground path the query runs synchronously on the UI thread, with a
                ' splash screen showing progress.
                If Not DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(System.Windows.WindowStartupLocation.CenterScreen, Nothing, DevExpress.Xpf.Core.SplashScreenClosingMode.Default)
                DevExpress.Xpf.Core.DXSplashScreen.SetState("Buscando Proveedores ...")
                ret = ObtieneProveedores(bd, TextoBusqueda)
            End If
            gc.ItemsSource = ret
            DataContext = ret
        Catch ex As Exception
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        Finally
            ContenedorAplicacion.IsEnabled = True
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
        End Try
    End Sub

End Class
