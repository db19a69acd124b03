' Lists received invoices for one of two sign-off steps and lets the user stamp the selected rows;
' whether OtrosParametros contains "OPAR=LISTOPARAFIRMA" picks the step throughout. In the default
' mode the grid shows invoices assigned to the current user for administrative approval, and
' action 1 sets FechaVBAdministrativo. In the other mode the grid shows every invoice, and action
' 2 sets FechaListoParaFirma and records the user. ObtieneBD must fill the bd field before
' ObtienePermisos, the search and the actions run, since all of them use that one context. Moving
' to a grid row downloads the invoice's accounting-entry file over FTP into the PDF viewer.
Imports tsWPF
Imports bdCOASVD
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Core
Imports DevExpress.Spreadsheet
Imports System.Windows
Imports System.Linq.Dynamic
Public Class ucVBaFR
    Inherits tsUserControl

    ''' <summary>
    ''' Shared by the query, the save actions and the FTP setup, so grid rows are entities tracked
    ''' by this context and SaveChanges persists edits made to them.
    ''' </summary>
    Private bd As COASVDEntities

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Hides the date column that the other mode fills: gcFechaVB in the sign-ready mode and
    ''' gcFechaListo in the approval mode. It also points the container's row selection at gc.
    ''' </summary>
    Public Overrides Sub Cargado()
        'Esta pagina no permite guardar ni estados a nivel page
        ContenedorAplicacion.btGuardar.IsVisible = False
        ContenedorAplicacion.siEstado.IsVisible = False
        GridSeleccion = Me.gc
        ContenedorAplicacion.btSeleccionar.IsChecked = True
        If OtrosParametros.Contains("OPAR=LISTOPARAFIRMA") Then
            Me.gcFechaVB.Visible = False
        Else
            Me.gcFechaListo.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' A reload starts only when Background or Refrescar is set, and ObtienefacturasAsync is not
    ''' awaited, so this returns ModoEdicion before the grid fills. Exactly one action is offered,
    ''' matching the mode, and it is preselected.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        If Background Or Refrescar Then
            Me.ObtienefacturasAsync(bd, Background)
        End If

        Dim Acciones As New List(Of Accion) From {}
        If Me.OtrosParametros.Contains("OPAR=LISTOPARAFIRMA") Then
            Acciones.Add(New tsWPF.Accion With {.idAccion = 2, .Descripcion = "MARCAR FACTURAS SELECCIONACAS COMO LISTAS"})
        Else
            Acciones.Add(New tsWPF.Accion With {.idAccion = 1, .Descripcion = "DAR Vº Bº FACTURAS SELECCIONADAS"})
        End If
        Me.ContenedorAplicacion.cbAcciones.ItemsSource = Acciones
        Me.ContenedorAplicacion.beAcciones.EditValue = Acciones.First.idAccion

        Return tsWPF.Comun.EstadosAplicacion.ModoEdicion
    End Function

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
    End Sub

    Public Overrides Sub EstableceTitulo()
        If Me.OtrosParametros.Contains("OPAR=LISTOPARAFIRMA") Then
            Me.docpanel.Caption = "Validar Facturas para firma Tesorero"
        Else
            Me.docpanel.Caption = "Asignación Vº Bº Advto. a Fras. Rec."
        End If
    End Sub

    ''' <summary>
    ''' Appending OtrosParametros gives each mode its own registry id.
    ''' </summary>
    Public Overrides ReadOnly Property idRegistroAplicacionActual() As String
        Get
            Return "ucVBaFR" & Me.OtrosParametros
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase() As String
        Get
            Return "facturasrecibidas"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro() As String
        Get
            Return "Facturas Recibidas"
        End Get
    End Property

    Public Overrides Function ObtieneBD() As Object
        Me.bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return Me.bd
    End Function

    ''' <summary>
    ''' Reads permissions with bd, so ObtieneBD must already have run. New, modify and delete are
    ''' then turned off whatever the stored permissions grant.
    ''' </summary>
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim p As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.CONTABILIDAD", bdCOASVD.Utilidades.dsc.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\Contabilidad\ucVBaFR.xaml.vb")
        p.Nuevos = False
        p.Modificar = False
        p.Eliminar = False
        Return p
    End Function

    Private Sub Nuevo() Handles Me.BotonNuevoPulsado
        AbrirApEnPestaña(New ucFacturaRecibida(Nothing), Me.OtrosParametros)
    End Sub

    ''' <summary>
    ''' FieldName is lowercased, so the match ignores case. Only the idfactura and codigo link
    ''' columns open the current invoice in a new tab.
    ''' </summary>
    Private Sub ap_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        Dim FR As FacturasRecibidas = gc.CurrentItem
        Select Case Celda.Column.FieldName.ToLower
            Case "idfactura", "codigo"
                Dim idFactura As Integer = FR.idFactura
                AbrirApEnPestaña(New ucFacturaRecibida(idFactura), Me.OtrosParametros)
        End Select
    End Sub

    ''' <summary>
    ''' Builds the query afresh on each attempt, in this order: mode filter, optional free-text
    ''' filter, date range, then ordering by NumeroFactura. Attempts follow one another immediately
    ''' with no delay.
    ''' </summary>
    Public Overloads Function ObtieneFacturasRecibidas(TextoBusqueda As String, FechaInicio As Date?, FechaFin As Date?, SoloPendientes As Boolean) As List(Of FacturasRecibidas)

        Dim fri As IQueryable(Of bdCOASVD.FacturasRecibidas)
        Dim lfr As New List(Of bdCOASVD.FacturasRecibidas)
        Dim Intentos As Integer = 0
        ' The query gets up to four attempts. After the fourth failure the exception is rethrown
        ' to the caller.
        Do
            Try
                If Me.OtrosParametros.Contains("OPAR=LISTOPARAFIRMA") Then
                    fri = bd.FacturasRecibidas.Include("proveedores").AsQueryable
                    ' In sign-ready mode, "pending" means already approved but not yet marked
                    ' ready.
                    If SoloPendientes Then fri = fri.Where(Function(x) x.FechaVBAdministrativo.HasValue And x.FechaListoParaFirma.HasValue = False)
                Else
                    ' In approval mode only invoices whose approver is the logged-in user are
                    ' listed. "Pending" then means FechaVBAdministrativo is empty.
                    fri = bd.FacturasRecibidas.Include("proveedores").Where(Function(x) x.idUsuarioVBAdministrativo = bdCOASVD.Utilidades.dsc.idUsuario).AsQueryable
                    If SoloPendientes Then fri = fri.Where(Function(x) x.FechaVBAdministrativo.HasValue = False)
                End If

                ' The helper combines the search text with the four text fields and the numeric
                ' TotalFactura into a dynamic LINQ predicate string joined with "and". That string
                ' is applied through System.Linq.Dynamic's string Where, with no extra parameters.
                If TextoBusqueda <> "" Then
                    Dim CamposBusqueda As String() = {"Codigo", "proveedores.RazonSocial", "proveedores.CIF", "NumeroFactura"}
                    Dim CamposIntBusqueda As String() = {"TotalFactura"}
                    Dim text2 = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, CamposIntBusqueda, CamposBusqueda, Nothing, Nothing, "and")
                    fri = fri.Where(text2, New Object(0) {})
                End If

                If FechaInicio.HasValue Then
                    fri = fri.Where(Function(x) x.FechaRegistro >= FechaInicio.Value)
                End If

                If FechaFin.HasValue Then
                    ' Turns the inclusive end day into an exclusive bound: an end value of day D
                    ' at 14:30 becomes D+1 at 00:00, so every time on day D still matches.
                    Dim FechaFinExclusiva As Date = FechaFin.Value.Date.AddDays(1)
                    fri = fri.Where(Function(x) x.FechaRegistro < FechaFinExclusiva)
                End If
                lfr = fri.OrderBy(Function(x) x.NumeroFactura).ToList
                Exit Do
            Catch ex As Exception
                Intentos += 1
                If Intentos > 3 Then
                    Throw
                End If
                Continue Do
            End Try
        Loop
        Return lfr
    End Function

    ''' <summary>
    ''' Both actions sort the selected rows by FechaRegistro, stamp each one with Now, and commit
    ''' them with one SaveChanges. If the selection is empty, a message is shown and nothing is
    ''' saved. On success the selection is cleared and the grid refreshed; on failure the error is
    ''' logged and shown, and the selection stays.
    ''' </summary>
    Private Sub ucFacturasRecibidas_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion
        Select Case idAccion
            Case 1 ' Asignador Vº Bº a facturas seleccionadas
                Dim lFras As List(Of FacturasRecibidas) = (From x In gc.ElementosSeleccionados.Cast(Of FacturasRecibidas) Order By x.FechaRegistro).ToList
                If lFras.Count = 0 Then DXMessageBox.Show("Primero debe seleccionar alguna factura", "Atención") : Exit Select

                Try
                    If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)()
                    DXSplashScreen.SetState("Dando Vº Bº a las facturas seleccionadas ...")
                    For Each fras As FacturasRecibidas In lFras
                        fras.FechaVBAdministrativo = Now
                    Next
                    Me.bd.SaveChanges()
                    If DXSplashScreen.IsActive Then DXSplashScreen.Close()
                    DXMessageBox.Show("Se han marcado con Vº Bº " & lFras.Count.ToString & " facturas.", "Atención")
                    gc.UnselectAll()
                    gc.RefreshData()
                Catch ex As Exception
                    ErrorNoControladoAp(Me, ex)
                    If DXSplashScreen.IsActive Then DXSplashScreen.Close()
                    DXMessageBox.Show(ex.Message, "Error")

                End Try
            Case 2 ' Marcar facturas Vº Bº como listas para el ´Tesoreo. Se podrán firmar.
                Dim lFras As List(Of FacturasRecibidas) = (From x In gc.ElementosSeleccionados.Cast(Of FacturasRecibidas) Order By x.FechaRegistro).ToList
                If lFras.Count = 0 Then DXMessageBox.Show("Primero debe seleccionar alguna factura", "Atención") : Exit Select

                Try
                    If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)()
                    DXSplashScreen.SetState("Marcando Facturas Seleccionadas como listas para el Tesorero ...")
                    For Each fr As FacturasRecibidas In lFras
                        fr.FechaListoParaFirma = Now
                        ' Records who marked the invoice ready, alongside the timestamp.
                        fr.idUsuarioListoParaFirma = bdCOASVD.Utilidades.dsc.idUsuario
                    Next
                    Me.bd.SaveChanges()
                    If DXSplashScreen.IsActive Then DXSplashScreen.Close()
                    DXMessageBox.Show("Se han marcado " & lFras.Count.ToString & " Facturas como listas para el Tesorero.", "Atención")
                    gc.UnselectAll()
                    gc.RefreshData()
                Catch ex As Exception
                    ErrorNoControladoAp(Me, ex)
                    If DXSplashScreen.IsActive Then DXSplashScreen.Close()
                    DXMessageBox.Show(ex.Message, "Error")
                End Try
        End Select

    End Sub

#Region "Visualizar PDF factura"
    ''' <summary>
    ''' Pairs an accounting-entry id with its file held in memory.
    ''' </summary>
    Private Class FicheroDescargado
        Public Property idAsiento As Integer
        Public Property Fichero As System.IO.MemoryStream
    End Class
    Private lfd As New List(Of FicheroDescargado)
    Private Sub gc_CurrentItemChanged(sender As Object, e As CurrentItemChangedEventArgs) Handles gc.CurrentItemChanged
        If gc.CurrentItem Is Nothing OrElse System.IO.Directory.Exists("C:\jalberen.tfs") Then VisualizadorPDF.DocumentSource = Nothing : Exit Sub
        Try
            Dim FR As FacturasRecibidas = gc.CurrentItem
            If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)()
            DXSplashScreen.SetState("Cargando Factura " & FR.Codigo & " ...")
            '
            ' EVITO CARGAR varias veces el pdf correspondiente a una factura. Esto ocurre porque en el Asincrono
            ' se vacia el gc, y esqupa salta el gc_CurrentItemCahnged
            Dim fd As FicheroDescargado = lfd.FirstOrDefault(Function(x) x.idAsiento = FR.idAsiento)
            If fd Is Nothing Then
                Dim Carpeta = FR.asientos.Fecha.Year.ToString
                ' The remote path is built as CONTABILIDAD/ASIENTOS/<year of the entry's
                ' Fecha>/<idAsiento><extension of NombreFichero>. For example, idAsiento 1234 in
                ' year Y with NombreFichero "x.pdf" gives CONTABILIDAD/ASIENTOS/Y/1234.pdf.
                Dim Archivo As String = "CONTABILIDAD/ASIENTOS/" & Carpeta & "/" & FR.asientos.idAsiento.ToString & System.IO.Path.GetExtension(FR.asientos.NombreFichero)
                Dim servidor = bdCOASVD.Utilidades.ConfiguraFTP(bd)
                Dim ms As New System.IO.MemoryStream
                tsFluentFTP.ftp.DescargaFichero(Archivo, ms, servidor, Nothing)

                fd = New FicheroDescargado With {.idAsiento = FR.idAsiento.Value, .Fichero = ms}
            End If
            VisualizadorPDF.DocumentSource = fd.Fichero

            DXSplashScreen.Close()
        Catch ex As Exception
            ErrorNoControladoAp(Me, ex)
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            VisualizadorPDF.DocumentSource = Nothing

        End Try

    End Sub
#End Region

    Private Sub BtBuscar_Click(sender As Object, e As RoutedEventArgs)
        Me.ObtienefacturasAsync(Me.bd, False)
    End Sub

    ''' <summary>
    ''' Reads every filter value from the controls on the UI thread before any background work
    ''' starts. In background mode only the query runs on the thread pool via Task.Run. The
    ''' container is disabled meanwhile, and Finally re-enables it on both paths. After Await,
    ''' execution returns to the UI thread, so setting ItemsSource and DataContext is done there.
    ''' </summary>
    Public Async Sub ObtienefacturasAsync(bd As COASVDEntities, Background As Boolean)
        Try
            Dim lfr As New List(Of FacturasRecibidas)
            Dim TextoBusqueda As String = tsl5.Extensiones.ObjetExtensions.ObjetoNothingAVacio(teBusqueda.EditValue)
            Dim FechaInicio As Date? = teFechaInicio.EditValue
            Dim FechaFin As Date? = teFechaFin.EditValue
            Dim SoloPendientes As Boolean = cbPendientes.IsChecked.Value
            If Background Then
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub() lfr = ObtieneFacturasRecibidas(TextoBusqueda, FechaInicio, FechaFin, SoloPendientes))
            Else
                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)()
                DXSplashScreen.SetState("Buscando Facturas Recibidas ...")
                lfr = ObtieneFacturasRecibidas(TextoBusqueda, FechaInicio, FechaFin, SoloPendientes)
            End If
            ' The same list feeds both the grid and the control's DataContext.
            gc.ItemsSource = lfr
            Me.DataContext = lfr
        Catch ex As Exception
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try
    End Sub
End Class
