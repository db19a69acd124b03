' Drives the search list for conceptosapuntes records, shown in the grid gc. The text in
' teBusqueda flows into ObtieneConceptosApuntesAsync, then into ObtieneConceptosApuntes, which
' queries the bd context created by ObtieneBD; the resulting list becomes both the grid source and
' the DataContext. Clicking an idConcepto cell opens ucConceptoApuntes for that id, and the Nuevo
' button opens it empty. Background loads run on a worker thread with retries, while foreground
' loads run on the UI thread behind a splash screen.
Imports System.ComponentModel
Imports DevExpress.Data
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports bdCOASVD
Imports tsWPF

Imports tsl5.Extensiones
Imports System.Data.Entity.Core.EntityCommandExecutionException
Imports tsWPF.Utilidades
Imports System.Threading.Tasks
Imports DevExpress.Xpf.Core
Imports System.Windows
Imports System.Windows.Threading
Imports System.Linq.Dynamic

Public Class ucConceptosApuntes

#Region " Mis Variables"
    Private bd As COASVDEntities
    ''' <summary>
    ''' Numeric and text field names are passed separately to GeneraExpresionBusqueda to build the
    ''' search filter.
    ''' </summary>
    Private _CamposBusquedaNumericos() As String = {"idConcepto"}
    Private _CamposBusquedaAlfabeticos() As String = {"Codigo", "Descripcion"}
#End Region

#Region " Eventos Base"
    Public Overrides Sub Cargado()
        ' The list does not edit records, so the save button and state indicator are hidden.
        Me.ContenedorAplicacion.btGuardar.IsVisible = False
        Me.ContenedorAplicacion.siEstado.IsVisible = False
    End Sub
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        ' Only background or refresh calls reload the data, and the state is always reported as
        ' Buscando.
        If Background Or Refrescar Then
            ObtieneConceptosApuntesAsync(bd, Background)
        End If
        Return Comun.EstadosAplicacion.Buscando
    End Function
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    Public Overrides Sub EstableceTitulo()
        Me.docpanel.Caption = "Conceptos Apuntes"
    End Sub


    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "ConceptosApuntes"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "conceptosapuntes"
        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Conceptos Apuntes"
        End Get
    End Property
    Public Overrides Function ObtieneBD() As Object
        Me.bd = NuevoContextoCOASVD()
        Return Me.bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Return bdCOASVD.permisos.ObtienePermisos(Me.bd, "AP.ADMINISTRATIVOS", bdCOASVD.Utilidades.idUsuario)
    End Function

#End Region

#Region " Botones"
    Private Sub Nuevo() Handles MyBase.BotonNuevoPulsado
        ' With no id passed, the new tab opens ucConceptoApuntes in Nuevo state.
        AbrirApEnPestaña(New ucConceptoApuntes, Me.OtrosParametros)
    End Sub
#End Region
#Region " Eventos del Control"
    Private Sub ap_Enlazar(ByVal Celda As EditGridCellData, ByVal Defecto As Boolean) Handles MyBase.Enlazar
        Dim Registro As conceptosapuntes = Me.gc.CurrentItem
        ' Matching on the lowercased field name ignores case, and only the idconcepto column opens
        ' the detail form.
        Select Case Celda.Column.FieldName.ToLower

            Case "idconcepto"
                Dim idConcepto As Integer = Registro.idConcepto
                AbrirApEnPestaña(New ucConceptoApuntes(idConcepto), Me.OtrosParametros)

        End Select
    End Sub
    Private Sub ap_AntesGuardar(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Collections.Hashtable, ByVal OpcionGuardado As Integer) Handles MyBase.AntesGuardar
    End Sub
  
#End Region

#Region " Mis Funciones"
    Public Function ObtieneConceptosApuntes(Background As Boolean, TextoBusqueda As String) As List(Of conceptosapuntes)
        Dim l As New List(Of conceptosapuntes)
        Dim NumError As Integer = 0
        ' A foreground failure is rethrown at once. In background mode a failure is retried, and
        ' the fourth consecutive failure makes NumError 4 (>3), which rethrows.
        Do
            Try
                Dim w As System.Linq.IQueryable(Of conceptosapuntes)
                If TextoBusqueda <> "" Then
                    Dim Param(0) As Object
                    ' Builds a textual condition joined with "and", which the System.Linq.Dynamic
                    ' Where overload parses with Param as its values.
                    Dim where As String = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, _CamposBusquedaNumericos, _CamposBusquedaAlfabeticos, Nothing, Nothing, "and")
                    w = bd.conceptosapuntes.Where(where, Param)
                Else
                    ' With no search text, every row is returned, sorted by Descripcion
                    ' descending; the filtered branch sets no order.
                    w = bd.conceptosapuntes.OrderByDescending(Function(x) x.Descripcion)
                End If
                ' ToList runs the query, so database errors are raised here inside the Try; Exit
                ' Do leaves the retry loop on success.
                l = w.ToList
                Exit Do
            Catch ex As Exception
                NumError = NumError + 1
                If Not Background Then
                    Throw New Exception(ex.Message, ex)
                Else
                    If NumError > 3 Then
                        Throw New Exception(ex.Message, ex)
                    End If
                End If
            End Try
        Loop
        Return l
    End Function

    ''' <summary>
    ''' As an Async Sub it cannot be awaited by callers, so all errors are shown from inside it.
    ''' </summary>
    Public Async Sub ObtieneConceptosApuntesAsync(bd As COASVDEntities, Background As Boolean)
        Try
            Dim l As New List(Of conceptosapuntes)
            ' The search text is read on the UI thread before any Task.Run, because the worker
            ' thread cannot touch the control.
            Dim TextoBusqueda As String = ObjetoNothingAVacio(Me.teBusqueda.EditValue)
            If Background Then
                Me.ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub()
                                   ' After the Await, execution resumes on the UI thread, which
                                   ' lets the grid be assigned below.
                                   l = ObtieneConceptosApuntes(Background, TextoBusqueda)
                               End Sub)
            Else
                ' A foreground load runs synchronously on the UI thread, and the splash screen is
                ' shown only if one is not already open.
                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen, Nothing, SplashScreenClosingMode.Default)
                DXSplashScreen.SetState("Buscando Facturas Recibidas ...")
                l = ObtieneConceptosApuntes(Background, TextoBusqueda)
            End If
            Me.gc.ItemsSource = l
            Me.DataContext = l
        Catch ex As Exception
            ' The splash screen is closed before the message box so that it cannot cover the
            ' error.
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ' Runs on success and on error, so the container is re-enabled and the splash screen
            ' closed in every case.
            Me.ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try
    End Sub

    Private Sub BtBuscar_Click(sender As Object, e As RoutedEventArgs)
        ' A foreground load, so a query failure is reported on its first occurrence without
        ' retrying.
        ObtieneConceptosApuntesAsync(bd, False)
    End Sub
#End Region

End Class
