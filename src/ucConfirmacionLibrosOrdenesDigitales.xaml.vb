' Lists digital order-book works in a grid, filtered by a state combo and a free-text search, and
' lets the user mark selected ones as confirmed. Loading starts in EstableceDCPrincipal, which
' fills the state combo on its first call and hands off to ObtieneTrabajosAsync. That method runs
' ObtieneTrabajos either on a background task or behind a splash screen. Saving is intercepted in
' AntesGuardar, which writes confirmation dates through the shared context bd and always cancels
' the host's own save. It leaves the Guardado flag so the cancel handler can refresh. ObtieneBD
' must create bd before queries or permissions use it.
Imports System.Data.Objects
Imports bdCOASVD
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Bars
Imports System.ComponentModel
Imports System.Data
Imports System.Linq.Dynamic
Imports tsl5
Imports tsWPF.Comun
Imports System.Windows
Imports tsWPF


Public Class ucConfirmacionLibrosOrdenesDigitales
    Inherits tsUserControl

    ''' <summary>
    ''' Context shared by the queries, the permission lookup and the save; it is replaced each time
    ''' ObtieneBD runs.
    ''' </summary>
    Dim bd As COASVDEntities
    ''' <summary>
    ''' Set only after a successful SaveChanges and cleared by DespuesCancelarGuardar, so one
    ''' refresh follows each real save.
    ''' </summary>
    Dim Guardado As Boolean = False


#Region "Propiedades Obligatorias en Ficha Padre"

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "librosordenesdigitales"
        End Get
    End Property


    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "trabajos"
        End Get
    End Property


    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "trabajos"
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Establece el DataContext de los objetos secundarios. Se lanza desde TraerDatos una vez traidos los registros principales de la aplicación
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    ''' <summary>
    ''' Establece el título del docpanel
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Libros de Órdenes Digitales"

    End Sub

    Public Overrides Sub Cargado()
        HabilitarRefresco = False

        ' The save button is shown because AntesGuardar uses it to confirm the selected works,
        ' even though ObtienePermisos disables creating and deleting.
        ContenedorAplicacion.btGuardar.IsVisible = True
    End Sub



    ''' <summary>
    ''' In background mode a failed query is retried: the fourth consecutive failure leaves Intentos
    ''' at 4 and rethrows, so there are at most four attempts. In foreground mode the first error is
    ''' rethrown at once.
    ''' </summary>
    Function ObtieneTrabajos(BackGround As Boolean, Estado As Integer, TextoBusqueda As String) As List(Of TrabajosLOD)
        Dim R As List(Of TrabajosLOD) = Nothing
        Dim Intentos = 0

        Dim CamposBusqueda = {"Arquitectos", "Promotores", "NTL", "NumeroExpediente", "Localizacion", "ClaseTrabajo", "DescripcionTrabajo"}
        Dim CamposBusquedaNumericos As String() = {}

Inicio:
        Try
            Dim Q = TrabajosLOD.ObtieneTrabajosLOD(bd, Estado)
            If TextoBusqueda <> "" Then
                Dim WhereBusqueda As String
                Dim where(1 - 1) As Object

                WhereBusqueda = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, CamposBusquedaNumericos, CamposBusqueda)

                ' The search text becomes a dynamic LINQ string over the text fields; the
                ' one-element array fills the parameter slot of the Where overload.
                Q = Q.Where(WhereBusqueda, where)
            End If
            ' Newest archive date first; this is the order the grid shows.
            R = Q.OrderByDescending(Function(x) x.FechaArchivo).ToList

        Catch Err As System.Exception
            If Not BackGround Then Throw New System.Exception(Err.Message, Err)
            Intentos += 1
            If Intentos > 3 Then
                Throw New System.Exception(Err.Message, Err)
            Else
                GoTo Inicio
            End If
        End Try

        Return R
    End Function

    Public Async Sub ObtieneTrabajosAsync(Background As Boolean)
        Try
            Dim R As New List(Of TrabajosLOD)
            Dim Estado As Integer = CInt(cbEstadoLOD.EditValue)
            Dim TextoBusqueda As String = teBusqueda.Text.Trim

            If Background Then
                ContenedorAplicacion.IsEnabled = False
                ' The container stays disabled while the query runs off the UI thread, and Finally
                ' re-enables it on every path.
                Await Task.Run(Sub() R = ObtieneTrabajos(Background, Estado, TextoBusqueda))
            Else
                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)()
                DXSplashScreen.SetState("Buscando Trabajos ...")
                R = ObtieneTrabajos(Background, Estado, TextoBusqueda)
            End If

            ' The grid is replaced with the new list even when the search matched nothing.
            gcTrabajos.ItemsSource = R
        Catch ex As System.Exception
            Comun.ErrorNoControladoAp(Me, ex)
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try
    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As EstadosAplicacion
        If cbEstadoLOD.ItemsSource Is Nothing Then
            Dim LDV = tsl5.DescripcionValor.EnumADescripcionValor(GetType(TrabajosLOD.EstadoLODEnum))
            LDV.Add(New DescripcionValor With {.Valor = 99, .Descripcion = "TODOS"})
            cbEstadoLOD.ItemsSource = LDV
            ' The combo defaults to state 2 before the first search.
            cbEstadoLOD.EditValue = 2
            ObtieneTrabajosAsync(Background)
        ElseIf (Background AndAlso gcTrabajos.ItemsSource IsNot Nothing) Or Refrescar Then ' Solo refrescamos si la búsqueda ya ha sido accionada
            ObtieneTrabajosAsync(Background)
        End If

        Return EstadosAplicacion.DatosEnlazados
    End Function

    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD

        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim R As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.VISADOLOD", bdCOASVD.Utilidades.idUsuario)
        ' Users can never create or delete works here, whatever the stored permission says.
        R.Eliminar = False
        R.Nuevos = False

        Return R
    End Function


#Region "Eventos UC"

    Private Sub uc_Enlazar(ByVal Celda As DevExpress.Xpf.Grid.EditGridCellData, ByVal Defecto As Boolean) Handles Me.Enlazar
        Dim NombreColumna As String = Celda.Column.FieldName.ToLower


        Select Case NombreColumna
            ' Clicking the file number opens the selected work in a new tab.
            Case "numeroexpediente"
                Dim R As TrabajosLOD = gcTrabajos.CurrentItem
                If R IsNot Nothing Then
                    Dim U As New ucTrabajo(R.idTrabajo)
                    AbrirApEnPestaña(U, OtrosParametros)
                End If

        End Select
    End Sub

    Private Sub BtBuscar_Click(sender As Object, e As RoutedEventArgs)
        ObtieneTrabajosAsync(False)
    End Sub
#End Region

    Private Sub ucConfirmacionLibrosOrdenesDigitales_AntesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, EliminacionManual As Integer) Handles Me.AntesGuardar

        Dim TrabajosSeleccionados = gcTrabajos.ElementosSeleccionados.Cast(Of TrabajosLOD)
        If TrabajosSeleccionados.Count = 0 Then
            DXMessageBox.Show("Seleccione antes los libros a marcar como disponibles", "Atención")
            GoTo Salir
        End If

        ' All-or-nothing check: if any selected work is not yet communicated or is already
        ' confirmed, nothing is changed.
        If TrabajosSeleccionados.Any(Function(x) x.FechaComunicadoCSCAE Is Nothing OrElse x.FechaConfirmadoCSCAE IsNot Nothing) Then
            DXMessageBox.Show("Ha seleccionado algún libro ya confirmado o pendiente de comunicar al CSCAE, por lo que no se marcarán ninguno", "Atención")
            GoTo Salir
        End If

        If DXMessageBox.Show("Atención, los libros de órdenes seleccionados se marcarán como ya disponibles y se les enviará un correo a los colegiados. ¿Desea Continuar?", "Atención", MessageBoxButton.YesNo) <> MessageBoxResult.Yes Then GoTo Salir


        For Each T In TrabajosSeleccionados
            ' First throws if a work has no matching document management, and that aborts the save
            ' loop before SaveChanges.
            Dim GestionDocumentacion = bd.gestionesdocumentos.First(Function(x) x.idGestion = T.idGestion)
            ' An existing confirmation date is kept, so repeating the action does not overwrite
            ' it.
            If GestionDocumentacion.FechaConfirmacion Is Nothing Then
                GestionDocumentacion.FechaConfirmacion = Now
            End If
        Next

        bd.SaveChanges()
        Guardado = True


Salir:
        ' Every path ends here with Cancelar set, so the host's generic save never runs; any real
        ' save has already gone through bd.SaveChanges.
        Cancelar = True
    End Sub

    Private Sub ucConfirmacionLibrosOrdenesDigitales_DespuesCancelarGuardar(sender As Object, e As ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesCancelarGuardar
        ' Refreshes only after a save done in AntesGuardar, not after a user cancellation or a
        ' rejected selection.
        If Guardado Then
            Guardado = False
            RefrescaUC()
        End If
    End Sub
End Class
