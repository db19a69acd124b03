' Code-behind for a screen that lists collegiate statistical records in a grid, filtered by
' optional search text and a start date. The entity context in the bd field is created by
' ObtieneBD and then read by both the permissions lookup and the query. The search button and
' EstableceDCPrincipal start ObtieneregistrosestadisticoscolegiadosAsync, which reads the filter
' controls and calls the synchronous query. The query runs on a worker thread in background mode
' and on the UI thread behind a splash screen otherwise.
Imports System.Linq.Dynamic
Imports System.Windows
Imports DevExpress.Xpf.Core
Imports tsWPF
Imports tsWPF.Utilidades
Imports bdCOASVD

Public Class ucRegEstadisticosCol
    Inherits tsUserControl


    ''' <summary>
    ''' Entity context assigned in ObtieneBD; the query and ObtienePermisos both depend on it having
    ''' been set first.
    ''' </summary>
    Dim bd As COASVDEntities


    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "registrosestadisticoscolegiados"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Registros Estadísticos de Colegiados"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "registrosestadisticoscolegiados"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    Public Overrides Sub EstableceTitulo()

        docpanel.Caption = "Registros Estadísticos de Colegiados"

    End Sub

    ' Sub Objeto_Cargado
    Public Overrides Sub Cargado()

        ' Defaults the start-date filter to one month before today, so the first search shows
        ' roughly the last month of records.
        teFechaInicio.EditValue = Today.AddMonths(-1)

    End Sub


    ''' <summary>
    ''' In background mode a failure is retried; Iteraciones reaches 4 on the fourth failure and
    ''' then rethrows, giving at most four attempts. In foreground mode the first failure is
    ''' rethrown at once.
    ''' </summary>
    Public Overloads Function Obtieneregistrosestadisticoscolegiados(BackGround As Boolean, FechaInicio As Date?, FechaFin As Date?, TextoBusqueda As String) As List(Of registrosestadisticoscolegiados)
        Dim re As List(Of registrosestadisticoscolegiados) = Nothing

        Dim Iteraciones As Integer = 0

        While True
            Try
                Dim Data As IQueryable(Of registrosestadisticoscolegiados) = Nothing

                ' Búsqueda textual
                If TextoBusqueda <> "" Then
                    Dim Parametros(0) As Object
                    Dim CamposBusqueda As String() = New String() {"NumeroResidentes", "NumeroFuncionarios", "NumeroNoResidentes", "NumeroJubilados", "NumeroHabilitadosTemporales"}
                    ' The search text becomes a Dynamic LINQ string over the five count fields,
                    ' combined with "and", and is passed to the string-based Where.
                    Dim ExpresionBD As String = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, CamposBusqueda, Nothing, Nothing, Nothing, "and")
                    Data = bd.registrosestadisticoscolegiados.Where(ExpresionBD, Parametros)
                Else
                    Data = bd.registrosestadisticoscolegiados.AsQueryable
                End If

                If FechaInicio IsNot Nothing Then
                    ' Keeps records dated on or after the start date; when no start date is given,
                    ' every date is included.
                    Data = Data.Where(Function(x) x.Fecha >= FechaInicio)
                End If

                ' Materialising the list here makes any database error surface inside the Try,
                ' where the retry logic can handle it.
                re = Data.OrderBy(Function(x) x.Fecha).ToList

            Catch ex As Exception
                If BackGround = False Then
                    Throw New Exception(ex.Message, ex)
                Else
                    Iteraciones += 1
                    If Iteraciones > 3 Then
                        Throw New Exception(ex.Message, ex)
                    End If
                    Continue While
                End If
            End Try
            Exit While
        End While


        Return re

    End Function

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion

        ' Reloads only when a refresh is requested or when a background call finds the grid
        ' already bound. The call is not awaited, so Cargado is returned before the data arrives.
        If (Background AndAlso gc.ItemsSource IsNot Nothing) Or Refrescar Then
            ObtieneregistrosestadisticoscolegiadosAsync(Background)
        End If

        Return tsWPF.Comun.EstadosAplicacion.Cargado
    End Function

    Public Overrides Function ObtieneBD() As Object
        bd = NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd

    End Function


    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim Per As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.registrosestadisticoscolegiados", idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\Secretaria\ucRegEstadisticosCol.xaml.vb")
        ' Deletion is always denied, whatever the stored permissions grant.
        Per.Eliminar = False
        Return Per

    End Function


    Public Async Sub ObtieneregistrosestadisticoscolegiadosAsync(Background As Boolean)

        Try
            Dim Registros As New List(Of registrosestadisticoscolegiados)
            Dim FechaInicio As Date? = Nothing
            Dim FechaFin As Date? = Nothing

            If teFechaInicio.EditValue IsNot Nothing Then
                FechaInicio = teFechaInicio.EditValue
            End If

            Dim TextoBusqueda As String = teBusqueda.Text.Trim

            If Background Then
                ' Disables the container while the query runs on the thread pool; the Finally
                ' block re-enables it.
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub() Registros = Obtieneregistrosestadisticoscolegiados(Background, FechaInicio, FechaFin, TextoBusqueda))
            Else
                If Not DXSplashScreen.IsActive Then
                    DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
                End If
                DXSplashScreen.SetState("Buscando Registros Estadísticos Colegiados ...")
                Registros = Obtieneregistrosestadisticoscolegiados(Background, FechaInicio, FechaFin, TextoBusqueda)
            End If

            ' The list is bound both as the grid source and as the control's DataContext.
            gc.ItemsSource = Registros
            Me.DataContext = Registros
        Catch ex As Exception
            Comun.ErrorNoControladoAp(Me, ex)
            If DXSplashScreen.IsActive Then
                DXSplashScreen.Close()
            End If
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then
                DXSplashScreen.Close()
            End If
        End Try
    End Sub

    Private Sub BtBuscar_Click(sender As Object, e As RoutedEventArgs)

        ' A user-triggered search runs in foreground mode, so it shows the splash screen and does
        ' not retry.
        ObtieneregistrosestadisticoscolegiadosAsync(False)

    End Sub
End Class
