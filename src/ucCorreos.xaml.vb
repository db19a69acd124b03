' A WPF user control lists stored mail records in a grid and lets the user queue a copy of the
' selected mail to be sent again. The grid can be filtered by search text over recipient and
' subject, and by a range of creation dates. ObtieneBD creates the data context kept in bd, which
' the queries, the permission lookup and the resend all use. EstableceDCPrincipal and the search
' button both go through ObtieneCorreosAsync. That method reads the filter editors, then runs
' ObtieneCorreos either on a worker thread or inline behind a splash screen.
Imports System.Linq.Dynamic
Imports System.Windows
Imports System.Windows.Controls
Imports bdCOASVD
Imports tsWPF
Imports tsl5.Extensiones
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid

''' <summary>
''' Lógica de interacción para ucCorreos.xaml
''' </summary>
Public Class ucCorreos
    Inherits tsUserControl

    ''' <summary>
    ''' Assigned only in ObtieneBD, so that call must come before any query, permission check or
    ''' resend.
    ''' </summary>
    Private bd As COASVDEntities

    Sub New()

        ' Llamada necesaria para diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub

    Public Overrides Sub Cargado()
        ContenedorAplicacion.btGuardar.IsVisible = False
        ContenedorAplicacion.siEstado.IsVisible = False

        GridBusqueda = gcCorreos

        Dim miElementoReenviar As New MenuItem With {
            .Header = "Reenviar Correo"
        }
        AddHandler miElementoReenviar.Click, AddressOf ReenviarMensaje

        ' A menu already defined for the grid is kept, and the resend item is appended to it.
        If gcCorreos.ContextMenu Is Nothing Then gcCorreos.ContextMenu = New ContextMenu
        gcCorreos.ContextMenu.Items.Add(miElementoReenviar)


    End Sub

    Private Sub ReenviarMensaje(sender As Object, e As RoutedEventArgs)
        ' Grid rows come from the reduced view, so the full record is loaded again by its id to
        ' get the body and account for the copy.
        Dim Reducido As v_CorreosReducidos = gcCorreos.CurrentItem
        If Reducido Is Nothing Then Exit Sub

        Dim Correo As Correos = bd.Correos.FirstOrDefault(Function(x) x.idCorreo = Reducido.idCorreo)
        If Correo Is Nothing Then Exit Sub

        ' The copy gets the current time as its creation time and no send time, and it stores the
        ' source mail's id in idAplicacion.
        Dim Nuevo As New Correos With {
                .Destinatario = Correo.Destinatario,
                .Remitente = Correo.Remitente,
                .idcuenta = Correo.idcuenta,
                .DireccionRespuesta = Correo.DireccionRespuesta,
                .Asunto = Correo.Asunto,
                .FechaEnvio = Nothing,
                .FechaCreacion = Now,
                .Cuerpo = Correo.Cuerpo,
                .idAplicacion = Correo.idCorreo
            }

        Dim Resultado As MessageBoxResult
        Resultado = DXMessageBox.Show("¿Está seguro de querer reenviar este correo a " & Nuevo.Destinatario & "?", "Atención", MessageBoxButton.YesNo)
        ' Nothing is added or saved unless the user answers Yes, after which the list is reloaded.
        If Resultado = MessageBoxResult.Yes Then
            bd.Correos.AddObject(Nuevo)
            bd.SaveChanges()

            RefrescaUC(False, False)

        End If

    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion
        Try
            ' With neither flag set, no query runs and Mostrar is still returned. The Async Sub is
            ' not awaited, so in background mode Mostrar returns before the rows arrive.
            If Background Or Refrescar Then
                ObtieneCorreosAsync(bd, Background)
            End If
            Return Comun.EstadosAplicacion.Mostrar

        Catch ex As Exception
            ' Rethrown as a new exception with the same message and the original as its inner
            ' exception.
            Throw New Exception(ex.Message, ex)
        End Try
    End Function

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Correos"
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "Correos"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "correos"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "correos"
        End Get
    End Property

    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Return bdCOASVD.permisos.ObtienePermisos(bd, "AP.ADMINISTRATIVOS", bdCOASVD.Utilidades.idUsuario)
    End Function

    ''' <summary>
    ''' Field names are compared lower-cased, and only the idcorreo column reacts, opening a
    ''' ucCorreo tab for the current row's id.
    ''' </summary>
    Private Sub ap_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles MyBase.Enlazar
        Dim NombreColumna As String = Celda.Column.FieldName.ToLower

        Select Case NombreColumna
            Case "idcorreo"
                Dim Correo As v_CorreosReducidos = gcCorreos.CurrentItem
                FuncionesDinamicas.AbrirApEnPestaña(New ucCorreo(Correo.idCorreo), "")

        End Select

    End Sub

    Public Function ObtieneCorreos(ByRef DataContext As Object, TextoBusqueda As String, FechaInicio As Date?, FechaFin As Date?) As List(Of v_CorreosReducidos)
        Dim Resultado As List(Of v_CorreosReducidos)

        Dim q As IQueryable(Of v_CorreosReducidos) = bd.v_CorreosReducidos.AsQueryable
        Dim Datos As New List(Of v_CorreosReducidos)

        Dim Cont As Integer = 0
Reintento:
        Try

            ' Search text becomes a dynamic LINQ string over Destinatario and Asunto, built by
            ' GeneraExpresionBusqueda with "and" passed as its joiner. Empty text means every row.
            If TextoBusqueda <> "" Then
                Dim Valores(0) As Object
                Dim BuscarEn() As String = {"Destinatario", "Asunto"}
                Dim Expresion As String = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, Nothing, BuscarEn, Nothing, Nothing, "and")

                q = bd.v_CorreosReducidos.Where(Expresion, Valores)

            Else
                q = bd.v_CorreosReducidos.AsQueryable

            End If

            If FechaInicio IsNot Nothing Then
                q = q.Where(Function(x) x.FechaCreacion >= FechaInicio.Value)
            End If

            If FechaFin IsNot Nothing Then
                ' The end date is made inclusive. For an end day D, the test becomes earlier than
                ' midnight of D+1, so records created at any time on D still match.
                Dim FechaLimite As Date = FechaFin.Value.AddDays(1)
                q = q.Where(Function(x) x.FechaCreacion < FechaLimite)
            End If

            ' Newest records come first.
            Datos = q.OrderByDescending(Function(x) x.FechaCreacion).ToList

        Catch ex As Exception
            ' A failing query is tried four times in all. After the fourth failure the error is
            ' passed on to the caller.
            Cont += 1
            If Cont > 3 Then
                Throw
            Else
                GoTo Reintento
            End If

        End Try

        Resultado = Datos
        Return Resultado

    End Function

    Private Sub BtBuscar_Click(sender As Object, e As RoutedEventArgs)
        ObtieneCorreosAsync(bd, False)
    End Sub

    Private Sub ucAlbaranesEntrega_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        teBusqueda.SelectAll()
    End Sub

    Private Sub cbIncluirTodos_Checked(sender As Object, e As RoutedEventArgs)
        Dim Hoy As Date = Date.Today

        ' Only empty editors are filled. The end becomes today, and the start becomes January 1 of
        ' the current year.
        If teFechaFin.EditValue Is Nothing Then teFechaFin.EditValue = Hoy
        If teFechaInicio.EditValue Is Nothing Then teFechaInicio.EditValue = New Date(Hoy.Year, 1, 1)

    End Sub

    Public Async Sub ObtieneCorreosAsync(bd As COASVDEntities, Background As Boolean)
        Try

            Dim Datos As New List(Of v_CorreosReducidos)
            ' Filter values are read here, on the calling thread, before any work moves to
            ' Task.Run.
            Dim TextoBusqueda As String = ObjetoNothingAVacio(teBusqueda.EditValue)
            Dim FechaInicio As Date? = teFechaInicio.EditValue
            Dim FechaFin As Date? = teFechaFin.EditValue

            ' In background mode the whole container is disabled while the query runs on a worker
            ' thread. Otherwise the query runs inline with a splash screen showing.
            If Background Then
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub() Datos = ObtieneCorreos(bd, TextoBusqueda, FechaInicio, FechaFin))

            Else
                If DXSplashScreen.IsActive = False Then
                    DXSplashScreen.Show(Of SplashScreenJalberen)()
                End If
                DXSplashScreen.SetState("Buscando Correos ...")
                Datos = ObtieneCorreos(bd, TextoBusqueda, FechaInicio, FechaFin)

            End If

            gcCorreos.ItemsSource = Datos
            ' The same list is both the grid source and the control's data context.
            DataContext = Datos

        Catch ex As Exception
            ' The splash is closed before the error box appears.
            If DXSplashScreen.IsActive Then
                DXSplashScreen.Close()
            End If
            DXMessageBox.Show(ex.Message, "Error")

        Finally
            ' Runs in both modes, re-enabling the container and closing the splash if it is still
            ' open.
            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then
                DXSplashScreen.Close()
            End If

        End Try

    End Sub

End Class
