' A list screen for the user records of the planning database. ObtieneBD creates both contexts: bd
' feeds every query and the import, and bdC only feeds the permission lookup. A search, refresh or
' background load reaches ObtieneUsuariospapAsync, which runs ObtieneUsuariospap either on a
' worker task or behind a splash screen. The resulting list is then bound to the grid gc. New
' records and clicks on the "usuario" column open ucUsuarioUA in a tab, and the single action
' copies Cargo and Organismo from a workbook onto existing users matched by DNI.
Imports tsWPF
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports System.Windows
Imports DevExpress.Xpf.Core
Imports System.Windows.Controls
Imports bdPlaneamiento
Imports System.Data.Objects
Imports System.Linq.Dynamic

Public Class ucUsuariosUA : Inherits tsUserControl

    ''' <summary>
    ''' Both contexts stay Nothing until ObtieneBD runs, so no query or permission call can come
    ''' before it.
    ''' </summary>
    Dim bdC As bdCOASVD.COASVDEntities
    Dim bd As PLANEAMIENTOEntities

    Public Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub

    Public Overrides Sub Cargado()
        ContenedorAplicacion.btGuardar.IsVisible = False
        ContenedorAplicacion.siEstado.IsVisible = False

        HabilitarRefresco = True


        ' The same grid serves both roles, so the search and the row selection act on one list.
        GridBusqueda = gc
        GridSeleccion = gc

    End Sub

    ''' <summary>
    ''' The list loads only when Background or Refrescar is set, and any other call leaves the grid
    ''' as it is; the returned state is always Sel_Nueva.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion

        ' ObtieneUsuariospapAsync is an Async Sub and is not awaited, so this function returns
        ' before the grid is filled.
        If Background Or Refrescar Then ObtieneUsuariospapAsync(bd, Background)

        ' The action list is built once; action 1 imports posts and bodies from a workbook.
        If ContenedorAplicacion.cbAcciones.ItemsSource Is Nothing Then
            Dim Acciones As New List(Of Accion)
            Acciones.Add(New Accion With {.idAccion = 1, .Descripcion = "IMPORTAR CARGOS Y ORGANISMOS (EXCEL)"})
            ContenedorAplicacion.cbAcciones.ItemsSource = Acciones
            ContenedorAplicacion.beAcciones.EditValue = Acciones.First.idAccion
        End If

        Return Comun.EstadosAplicacion.Sel_Nueva

    End Function

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    Public Overrides Sub EstableceTitulo()

        docpanel.Caption = "Usuarios Urbanismo Abierto"

    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "usuariospap"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "usuariospap"
        End Get

    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "usuariospap"
        End Get

    End Property

    Public Overrides Function ObtieneBD() As Object
        bdC = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        bd = PLANEAMIENTOEntities.NuevaConexion()
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As Permisos
        Return bdCOASVD.permisos.ObtienePermisos(bdC, "AP.PLANEAMIENTO", bdCOASVD.Utilidades.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\ucUsuariosUA.xaml.vb")

    End Function

    Private Sub Nuevo() Handles MyBase.BotonNuevoPulsado
        ' With no id, ucUsuarioUA opens as a blank record.
        AbrirApEnPestaña(New ucUsuarioUA(), OtrosParametros)
    End Sub

    Private Sub ap_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles MyBase.Enlazar
        Dim oUsuario As usuariospap
        ' The record comes from the grid's current row, not from Celda, so the clicked cell is
        ' expected to lie on that row.
        oUsuario = gc.CurrentItem
        Select Case Celda.Column.FieldName.ToLower
            Case "usuario"
                Dim xx As Integer = oUsuario.idUsuario
                AbrirApEnPestaña(New ucUsuarioUA(xx), OtrosParametros)

        End Select

    End Sub

    ''' <summary>
    ''' The handler returns at once without setting Cancelar or adding to MensajesError.
    ''' </summary>
    Private Sub ap_AntesGuardar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, OpcionGuardado As Integer) Handles MyBase.AntesGuardar

        Return

    End Sub


    ''' <summary>
    ''' Makes four attempts in total. If the fourth also throws, the exception is rethrown to the
    ''' caller. Only the unfiltered query is sorted by Nombre; search results come back in
    ''' database order.
    ''' </summary>
    Function ObtieneUsuariospap(ByRef DataContext As Object, TextoBusqueda As String) As List(Of usuariospap)

        Dim oProyectos As New List(Of usuariospap)

        Dim Sale As IQueryable(Of usuariospap)
        Dim Intentos = 0
Reintento:
        Try
            ' Non-empty text becomes a Dynamic LINQ predicate over the five fields, joined with
            ' "and"; args is a one-element array holding Nothing, passed as the predicate's
            ' parameters.
            If TextoBusqueda <> "" Then

                Dim args(0) As Object

                Dim campos() As String = {"Usuario", "Nombre", "Email", "Organismo", "Cargo"}

                Dim expresion = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, Nothing, campos, Nothing, Nothing, "and")
                Sale = bd.usuariospap.Where(expresion, args)

            Else

                ' Empty text, which includes a search box holding Nothing, loads every user sorted
                ' by Nombre.
                Sale = bd.usuariospap.OrderBy(Function(x) x.Nombre)

            End If

            oProyectos = Sale.ToList

        Catch ex As Exception
            Intentos += 1
            If Intentos > 3 Then
                Throw
            Else
                ' GoTo re-enters the Try and rebuilds the query from scratch on each attempt.
                GoTo Reintento
            End If
        End Try
        Return oProyectos
    End Function

    Private Sub BtBuscar_Click(sender As Object, e As RoutedEventArgs)
        ObtieneUsuariospapAsync(bd, False)
    End Sub

    Private Sub ucUsuariosUA_EjecutarAccion(sender As Object, e As ItemClickEventArgs, idAccion As Integer) Handles MyBase.EjecutarAccion
        Select Case idAccion

            Case 1
                Dim openFile As New Microsoft.Win32.OpenFileDialog
                openFile.Filter = "Archivo xlsx|*.xlsx"
                openFile.DefaultExt = ".xlsx"
                Dim lista = bd.usuariospap.ToList
                If openFile.ShowDialog Then
                    DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation.CenterScreen, Nothing, SplashScreenClosingMode.Default)
                    Try
                    DXSplashScreen.SetState("Importando datos ...")
                    Dim libro As New DevExpress.Spreadsheet.Workbook
                    libro.LoadDocument(openFile.FileName, DevExpress.Spreadsheet.DocumentFormat.Xlsx)
                    ' Row 1 is taken as a header; column B holds the DNI, C the Cargo and D the
                    ' Organismo.
                    Dim i = 2
                    Do While True

                        Dim dni = libro.Worksheets(0).Cells("B" & i.ToString).Value.ToString
                        Dim cargo = libro.Worksheets(0).Cells("C" & i.ToString).Value.ToString
                        Dim organismo = libro.Worksheets(0).Cells("D" & i.ToString).Value.ToString

                        ' Each row runs its own database lookup. A DNI with no user is skipped,
                        ' and when a DNI repeats, the last row wins because the edits pile up in
                        ' bd.
                        Dim usuario = bd.usuariospap.FirstOrDefault(Function(x) x.DNI = dni)
                        If usuario IsNot Nothing Then
                            With usuario
                                .Cargo = cargo
                                .Organismo = organismo
                            End With
                        End If

                        i += 1
                        ' Only column A decides when the loop stops, and row 2 is always read. For
                        ' example, with A2 to A5 filled and A6 empty, rows 2 to 5 are applied.
                        If libro.Worksheets(0).Cells("A" & i.ToString).Value.ToString = "" Then Exit Do
                    Loop
                    ' One SaveChanges covers the whole sheet, so an exception in the loop writes
                    ' nothing here, though the edited entities stay tracked in bd.
                    bd.SaveChanges()
                    Catch ex As Exception
                        ' The splash is closed before the message box is shown, and the Finally
                        ' block checks IsActive again so it does not close twice.
                        If DXSplashScreen.IsActive Then DXSplashScreen.Close()
                        DXMessageBox.Show(ex.Message, "Error")
                    Finally
                        If DXSplashScreen.IsActive Then DXSplashScreen.Close()
                    End Try
                End If
        End Select
    End Sub

    ''' <summary>
    ''' The bd parameter shadows the field of the same name.
    ''' </summary>
    Async Sub ObtieneUsuariospapAsync(bd As PLANEAMIENTOEntities, Background As Boolean)

        Dim oProyectos As New List(Of usuariospap)
        Try
            Dim TextoBusqueda = tsl5.Extensiones.ObjetExtensions.ObjetoNothingAVacio(teBusqueda.EditValue)

            If Background Then

                ' In background mode the whole container is disabled while the query runs on the
                ' thread pool; the other mode queries on the UI thread behind the splash screen.
                ContenedorAplicacion.IsEnabled = False

                ' The lambda fills oProyectos, and after the Await the code carries on on the UI
                ' thread, where binding the grid is allowed.
                Await Task.Run(Sub()
                                   oProyectos = ObtieneUsuariospap(bd, TextoBusqueda)
                               End Sub)

            Else

                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation.CenterScreen, Nothing, SplashScreenClosingMode.Default)
                DXSplashScreen.SetState("Buscando Usuarios ...")
                oProyectos = ObtieneUsuariospap(bd, TextoBusqueda)

            End If

            With gc
                .ItemsSource = oProyectos
                DataContext = oProyectos

            End With

        Catch ex As Exception
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        Finally

            ' This runs on success and on error alike, so the container never stays disabled.
            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()

        End Try
    End Sub

End Class
