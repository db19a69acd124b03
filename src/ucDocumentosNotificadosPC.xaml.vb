' Lists the documents that DocumentosExtendidos returns for a date range in a grid and opens a
' selected one in its own tab. bd is assigned only in ObtieneBD, so that call must come before
' ObtienePermisos or any search. Searches go through ObtieneDocumentosAsync, started by the search
' button or by EstableceDCPrincipal.
Imports bdCOASVD
Imports tsWPF
Imports System.Data.Entity
Imports System.Windows
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid

Public Class ucDocumentosNotificadosPC
    Dim bd As COASVDEntities

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "DocumentosNotificadosPC"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Documentos"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "Documentos"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional ByVal Background As Boolean = False)

    End Sub

    Public Overrides Sub EstableceTitulo()
        Me.docpanel.Caption = "Documentos Reclamados"
    End Sub

    Public Overrides Sub Cargado()
        ' The default range is the past year up to today, for example 2023-06-10 to 2024-06-10.
        Dim hoy As Date = Date.Today
        teFechaFin.EditValue = hoy
        teFechaInicio.EditValue = hoy.AddYears(-1)

    End Sub

    Public Function ObtieneDocumentos(FechaInicio As Date, FechaFin As Date) As List(Of DocumentosExtendidos)
        Return DocumentosExtendidos.ObtieneDocumentosExtendidosEnviadosEnListadoPendienteAbono(bd, FechaInicio, FechaFin)
    End Function
    Public Overrides Function EstableceDCPrincipal(Optional ByVal Background As Boolean = False, Optional ByVal FuerzaNuevo As Boolean = False, Optional ByVal Refrescar As Boolean = False) As Comun.EstadosAplicacion

        ' Refrescar always reloads. A background call reloads only when the grid already has a
        ' source, so it does nothing before the first search. The result is Edición whether or not
        ' a reload happens.
        If (Background AndAlso gc.ItemsSource IsNot Nothing) Or Refrescar Then
            ObtieneDocumentosAsync(Background)
        End If
        Return Comun.EstadosAplicacion.Edición
    End Function

    Public Overrides Function ObtieneBD() As Object
        bd = Utilidades.NuevoContextoCOASVD()
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim p As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.VISADO", Utilidades.dsc.idUsuario)
        ' Delete and new are switched off whatever the stored permissions say.
        p.Eliminar = False
        p.Nuevos = False
        Return p
    End Function
    Private Sub BtBuscar_Click(sender As Object, e As RoutedEventArgs)
        ObtieneDocumentosAsync(False)
    End Sub

    Private Sub ucDocumentos_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        HabilitarRefresco = False
    End Sub

    Private Sub ucDocumentos_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        Dim doc As DocumentosExtendidos = gc.CurrentItem
        ' Because the field name is lowercased, the column's casing does not matter. Only the
        ' file-number column opens a document; clicks on other cells are ignored.
        Select Case Celda.Column.FieldName.ToLower
            Case "numeroexpedientedocumento"
                FuncionesDinamicas.AbrirApEnPestaña(New ucDocumento(doc.idTrabajo, doc.idDocumento), OtrosParametros)
        End Select
    End Sub

    Public Async Sub ObtieneDocumentosAsync(ByVal Background As Boolean)
        Try
            Dim docs As New List(Of DocumentosExtendidos)
            Dim fi As Date?
            Dim ff As Date?

            If teFechaInicio.EditValue IsNot Nothing Then
                fi = teFechaInicio.EditValue
            End If
            If teFechaFin.EditValue IsNot Nothing Then
                ff = teFechaFin.EditValue
            End If

            ' If either date is missing, the search stops. Only a user-started search shows the
            ' message, so background refreshes fail silently.
            If Not fi.HasValue OrElse Not ff.HasValue Then
                If Not Background Then
                    DXMessageBox.Show("Las fechas de inicio y fin son obligatorias", "Atención")
                End If
                Exit Sub
            End If
            ' A background search disables the container and queries on a worker thread. A
            ' foreground search queries on the UI thread behind the splash screen.
            If Background Then
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub() docs = ObtieneDocumentos(fi, ff))
            Else
                If Not DXSplashScreen.IsActive Then
                    DXSplashScreen.Show(Of SplashScreenJalberen)()
                End If
                DXSplashScreen.SetState("Buscando Documentos ...")
                docs = ObtieneDocumentos(fi, ff)
            End If
            ' The grid and the control's DataContext receive the same list instance.
            gc.ItemsSource = docs
            DataContext = docs
        Catch ex As Exception
            If DXSplashScreen.IsActive Then
                DXSplashScreen.Close()
            End If
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ' This block re-enables the container and closes the splash on every path, including
            ' the early exit and errors.
            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then
                DXSplashScreen.Close()
            End If
        End Try


    End Sub
End Class
