' Lists received invoices that have no administrative approval user yet and whose accounting entry
' has an attached file. It shows that file in a PDF viewer and assigns a chosen user to the
' selected invoices. ObtieneBD creates the shared context bd that every query and save uses.
' EstableceDCPrincipal loads the grid through ObtienefacturasAsync, which calls
' ObtieneFacturasRecibidas. Moving the grid's current row downloads the entry's file over FTP
' unless lfd already holds one for it, and the assign button writes the user to each selected
' invoice and saves through the same context.
Imports bdCOASVD
Imports System.Data.Objects
Imports System.Data.Objects.DataClasses
Imports System.Linq.Dynamic
Imports System.ComponentModel
Imports DevExpress.Xpf.Grid
Imports FluentFTP
Imports DevExpress.Xpf.PdfViewer.Utils
Imports System.IO
Imports DevExpress.Xpf.Spreadsheet
Imports DevExpress.Xpf.PdfViewer
Imports System.Threading.Tasks
Imports System.Windows
Imports DevExpress.Xpf.Core
Imports tsWPF
Imports tsFluentFTP

Public Class ucAsignarUsuarioVBaFR : Inherits tsUserControl

    ''' <summary>
    ''' Pairs an accounting entry id with its downloaded file bytes, so a lookup by idAsiento can
    ''' return the stream without another FTP call.
    ''' </summary>
    Private Class FicheroDescargado
        Public Property idAsiento As Integer
        Public Property Fichero As MemoryStream
    End Class

    Private bd As COASVDEntities

    ''' <summary>
    ''' Searched by idAsiento before each download in gc_CurrentItemChanged.
    ''' </summary>
    Private lfd As New List(Of FicheroDescargado)

    Public Sub New()
        InitializeComponent()

    End Sub

    Public Overrides Sub Cargado()
        'controles
        ContenedorAplicacion.btGuardar.IsVisible = False
        ContenedorAplicacion.siEstado.IsVisible = False

        'Orden Grid
        GridSeleccion = gc

        'Carga
        ContenedorAplicacion.btSeleccionar.IsChecked = True

    End Sub
    ''' <summary>
    ''' The call is not awaited, but with Background False ObtienefacturasAsync reaches no Await, so
    ''' the grid is filled before the state is returned.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion
        'obtenemos factuars recibidas
        ObtienefacturasAsync(bd, False)

        Return Comun.EstadosAplicacion.VisualizacionUnica
    End Function

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
        ' Only people linked to a user account are offered, sorted by surname then name;
        ' btAsignar_Click reads the selected EditValue as an integer user id.
        cbVBAdministrativo.ItemsSource = bd.Personas.Where(Function(X) X.idUsuario.HasValue).OrderBy(Function(x) x.Apellidos).ThenBy(Function(X) X.Nombre).ToList

    End Sub
    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Asignación Vº Bº Advto. a Fras. Rec."
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "AsignacionVBAdministrativoFR"
        End Get
    End Property
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "facturasrecibidas"
        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Facturas Recibidas"
        End Get
    End Property
#Region "Funciones basicas# (IMPORTANTE, NO TOCAR)"
    Public Overrides Function ObtieneBD() As Object
        ' Every other member reads this field, so it must be assigned here before loading, listing
        ' users or saving.
        bd = Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim p As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.CONTABILIDAD", Utilidades.dsc.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\Contabilidad\ucAsignarUsuarioVBaFR.xaml.vb")

        ' The screen allows viewing plus the assign action, which saves directly through bd rather
        ' than through the standard save button hidden in Cargado.
        p.Nuevos = False
        p.Modificar = False
        p.Eliminar = False

        Return p
    End Function

#End Region
    Private Sub Nuevo() Handles MyBase.BotonNuevoPulsado
        Dim ucp As New ucFacturaRecibida(Nothing)
        FuncionesDinamicas.AbrirApEnPestaña(ucp, OtrosParametros)
    End Sub
    Private Sub ap_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles MyBase.Enlazar
        Dim df As FacturasRecibidas = gc.CurrentItem

        ' Lowercasing makes the column match case-insensitive; a click on any other linked column
        ' does nothing.
        Select Case Celda.Column.FieldName.ToLower
            Case "idfactura", "codigo"
                Dim idF As Integer = df.idFactura

                Dim ap As New ucFacturaRecibida(idF)
                FuncionesDinamicas.AbrirApEnPestaña(ap, OtrosParametros)

        End Select

    End Sub

    Public Function ObtieneFacturasRecibidas(ByRef DataContext As Object) As List(Of FacturasRecibidas)
        Dim df As New List(Of FacturasRecibidas)
        Dim ocupado As IQueryable(Of FacturasRecibidas)
        Dim errores As Integer = 0

        ' Up to four attempts; after the fourth failure the exception is passed on to the caller.
        Do
            Try
                ' Pending means no approval user set yet and a linked accounting entry whose file
                ' name is filled, since that file is what the viewer shows; results are ordered by
                ' Codigo.
                df = bd.FacturasRecibidas.Where(Function(x) x.idUsuarioVBAdministrativo.HasValue = False And (x.idAsiento.HasValue AndAlso x.asientos.NombreFichero IsNot Nothing)).OrderBy(Function(x) x.Codigo).ToList

                Exit Do
            Catch ex As Exception
                errores += 1
                If errores > 3 Then
                    Throw
                End If
            End Try
        Loop

        Return df
    End Function

    Private Sub gc_CurrentItemChanged(sender As Object, e As CurrentItemChangedEventArgs) Handles gc.CurrentItemChanged
        Try
            ' The viewer is cleared when there is no current row, and also whenever a particular
            ' local folder exists on the machine, which skips the FTP download entirely.
            If gc.CurrentItem Is Nothing OrElse Directory.Exists("C:\jalberen.tfs") Then
                VisualizadorPDF.DocumentSource = Nothing
            Else

                Dim df As FacturasRecibidas = gc.CurrentItem

                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
                DXSplashScreen.SetState($"Cargando Factura {df.Codigo} ...")

                Dim fd As FicheroDescargado = lfd.FirstOrDefault(Function(x) x.idAsiento = df.idAsiento)

                If fd Is Nothing Then
                    Dim anioAsiento As String = df.asientos.Fecha.Year.ToString
                    ' For example idAsiento 150 with NombreFichero "scan.PDF" gives
                    ' CONTABILIDAD/ASIENTOS/<year of the entry date>/150.PDF; the stored name
                    ' contributes only its extension.
                    Dim RutaFichero As String = $"CONTABILIDAD/ASIENTOS/{anioAsiento}/{df.asientos.idAsiento.ToString}{Path.GetExtension(df.asientos.NombreFichero)}"

                    Dim sftp As ServidorFTP = Utilidades.ConfiguraFTP(bd)

                    Dim msFich As New MemoryStream()
                    ' The stream filled here is handed to the viewer as it is.
                    ftp.DescargaFichero(RutaFichero, msFich, sftp, Nothing)

                    fd = New FicheroDescargado
                    fd.idAsiento = df.idAsiento
                    fd.Fichero = msFich
                End If

                VisualizadorPDF.DocumentSource = fd.Fichero

                DXSplashScreen.Close()

            End If
        Catch ex As Exception
            ' Any failure, such as a download error or an invoice without an entry, closes the
            ' splash and shows a generic message instead of the exception text.
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show("Error leyendo documento")
        End Try

    End Sub

    Private Sub btAsignar_Click(sender As Object, e As RoutedEventArgs) Handles btAsignar.Click


        If cbVBAdministrativo.EditValue Is Nothing Then
            DXMessageBox.Show("Primero debe elegir un usuario a las facturas selecionadas", "Atención")
            Exit Sub
        End If

        ' Selected rows are processed oldest registration date first; an empty selection stops
        ' below with a warning.
        Dim lu As List(Of FacturasRecibidas) = gc.ElementosSeleccionados.Cast(Of FacturasRecibidas).OrderBy(Function(x) x.FechaRegistro).ToList

        If lu.Count = 0 Then
            DXMessageBox.Show("Primero debe seleccionar alguna factura", "Atención")
            Exit Sub
        End If

        Try
            If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
            DXSplashScreen.SetState($"Asignando Usuarios a las facturas seleccionada ...")

            Dim idUsuarioVB As Integer = CInt(cbVBAdministrativo.EditValue)

            ' First throws if no user has that id, which lands in the Catch and shows the
            ' exception message.
            Dim usr As usuarios = bd.usuarios.First(Function(x) x.idUsuario = idUsuarioVB)

            For Each f As FacturasRecibidas In lu
                f.usuarios = usr

                ' Assigning to oneself also records the approval time and approving user id, so
                ' those invoices stop matching the pending query; for any other user only the
                ' related user is set.
                If idUsuarioVB = Utilidades.dsc.idUsuario Then
                    f.FechaVBAdministrativo = Now
                    f.idUsuarioVBAdministrativo = idUsuarioVB
                End If
            Next

            ' A single SaveChanges writes every modified invoice together after the loop.
            bd.SaveChanges()

            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show($"Se han asignado {lu.Count.ToString} facturas.", "Atención")

            gc.UnselectAll()
            gc.RefreshData()

        Catch ex As Exception
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' With Background True the query runs on a worker thread while the container is disabled;
    ''' otherwise it runs on the calling thread behind a splash screen. In both cases Finally
    ''' re-enables the container and closes the splash.
    ''' </summary>
    Public Async Sub ObtienefacturasAsync(bd As COASVDEntities, Background As Boolean)
        Try
            Dim df As New List(Of FacturasRecibidas)

            If Background Then
                ContenedorAplicacion.IsEnabled = False

                Await Task.Run(Sub()
                                   df = ObtieneFacturasRecibidas(bd)
                               End Sub)
            Else
                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
                DXSplashScreen.SetState($"Buscando Facturas Recibidas Pendientes Asignación Vº Bº Administrativo ...")


                df = ObtieneFacturasRecibidas(bd)

            End If

            ' The grid and the control's DataContext receive the same list instance.
            gc.ItemsSource = df
            DataContext = df

        Catch ex As Exception
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try
    End Sub

End Class
