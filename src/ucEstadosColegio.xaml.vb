' Lists estadoscolegio records in the grid gc, optionally filtered by the search box, and opens
' the selected record in its own tab. ObtieneBD creates the entity context held in bd, and both
' the query and the permission lookup use it, so it has to run first. EstableceDCPrincipal or the
' search button starts ObtieneEstadosColegioAsync. That method reads the search text, runs
' ObtieneEstadosColegio on a worker thread or on the UI thread behind a splash screen, and binds
' the result to the grid and the DataContext.
Imports System.Data.Entity
Imports System.Linq.Dynamic
Imports System.Windows
Imports bdCOASVD
Imports tsWPF
Imports tsWPF.Utilidades.Varias
Imports DevExpress.Xpf.Core

Public Class ucEstadosColegio
    Inherits tsUserControl
    Dim bd As COASVDEntities
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "EstadosColegio"
        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "EstadosColegio"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "estadoscolegio"
        End Get
    End Property
    Public Sub New()

        ' Llamada necesaria para inicializar el diseñador.
        InitializeComponent()
    End Sub

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    Public Overrides Sub EstableceTitulo()
        docPanel.Caption = "Estados"

    End Sub
    Public Overrides Sub Cargado()
        ' Builds the grid columns from the properties of estadoscolegio before any data arrives.
        AgregaTodosCampos(gc, GetType(bdCOASVD.estadoscolegio), False, True)

        HabilitarRefresco = True
    End Sub

    Public Async Sub ObtieneEstadosColegioAsync(bd As COASVDEntities, Background As Boolean)
        Try
            Dim lEstados As New List(Of estadoscolegio)

            ' The text is read here on the UI thread, because the worker thread started below
            ' cannot touch the text box.
            Dim TextoBusqueda = teBusqueda.Text.Trim

            If Background Then
                ' Background loads lock the whole container instead of showing the splash screen,
                ' and the Finally block unlocks it on success and on error alike.
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub()
                                   lEstados = ObtieneEstadosColegio(bd, Background, TextoBusqueda)
                               End Sub)
            Else
                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)()
                DXSplashScreen.SetState("Buscando Estados Documentos ...")
                lEstados = ObtieneEstadosColegio(bd, Background, TextoBusqueda)
            End If

            gc.ItemsSource = lEstados
            DataContext = lEstados
        Catch ex As Exception
            ' The splash screen is closed first so the error message does not end up hidden behind
            ' it.
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try
    End Sub
    Dim _CamposBusquedaAlfabeticos As String() = {"Codigo", "Descripcion"}
    Dim _CamposBusquedaNumericos As String() = {"idEstadoColegio"}

    ''' <summary>
    ''' The query always runs against the bd field, and the DataContext argument is never read. Rows
    ''' come back newest id first, so ids 1, 2, 3 are returned as 3, 2, 1.
    ''' </summary>
    Public Function ObtieneEstadosColegio(ByRef DataContext As Object, Background As Boolean, TextoBusqueda As String) As List(Of bdCOASVD.estadoscolegio)
        Dim lEs As List(Of estadoscolegio) = Nothing
        Dim NumReintentos = 0

        Do
            Try
                Dim rs As IQueryable(Of estadoscolegio) = Nothing
                ' Empty search text returns every row. Otherwise GeneraExpresionBusqueda turns the
                ' text and both field lists into a Dynamic LINQ expression string, which Where
                ' applies with a one-element argument array.
                If TextoBusqueda <> "" Then
                    Dim args(0) As Object
                    Dim e = GeneraExpresionBusqueda(TextoBusqueda, _CamposBusquedaNumericos, _CamposBusquedaAlfabeticos, Nothing, Nothing, "and")
                    rs = bd.estadoscolegio.Where(e, args)
                Else
                    rs = bd.estadoscolegio.AsQueryable()
                End If
                lEs = rs.OrderByDescending(Function(x) x.idEstadoColegio).ToList

                Exit Do
            Catch ex As Exception
                NumReintentos += 1
                ' The first try plus three retries makes four attempts in all; after the fourth
                ' failure the error is passed on to the caller, which shows it.
                If NumReintentos > 3 Then
                    Throw
                Else
                    Continue Do
                End If
            End Try
        Loop
        Return lEs
    End Function

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        ' A reload happens when Refrescar is set, or in the background only once the grid holds
        ' data. For example, Background True with an empty grid and Refrescar False loads nothing.
        ' Cargada is returned at once either way, because the async load is not awaited.
        If (Background AndAlso gc.ItemsSource IsNot Nothing) Or Refrescar Then
            ObtieneEstadosColegioAsync(bd, Background)
        End If
        Return tsWPF.Comun.EstadosAplicacion.Cargada

    End Function

    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False)

        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim perm = bdCOASVD.permisos.ObtienePermisos(bd, "AP.ADMINISTRADORES", bdCOASVD.Utilidades.dsc.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\Visado\ucEstadosColegio.xaml.vb")
        ' Deleting and adding are switched off whatever the stored permissions allow.
        perm.Eliminar = False
        perm.Nuevos = False
        Return perm
    End Function

    Private Sub ucEstadosColegio_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        ' The id of the current grid row chooses which record the new tab shows.
        Dim idEstadoMTI = CType(gc.CurrentItem, bdCOASVD.estadoscolegio).idEstadoColegio
        Dim uc = New ucEstadoColegio(idEstadoMTI)
        FuncionesDinamicas.AbrirApEnPestaña(New ucEstadoColegio(idEstadoMTI), OtrosParametros)

    End Sub

    Private Sub BtBuscar_Click(sender As Object, e As RoutedEventArgs)
        ObtieneEstadosColegioAsync(bd, False)
    End Sub

    Private Sub ucEstadosColegio_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Selecting the search text lets the first keystroke replace it.
        teBusqueda.SelectAll()
        HabilitarRefresco = True

    End Sub
End Class
