' Lists people in a grid, filtered by a search text and by whether records with a leave date are
' included, and opens a person editor for a new record or for the current row. ObtieneBD creates
' the data context kept in bd, which ObtienePermisos and ObtienePersonas then read, so it must run
' before them. Loading starts from EstableceDCPrincipal or the search button and goes through
' ObtienePersonasAsync, which calls ObtienePersonas and binds the resulting list to both the grid
' and the DataContext.
Imports System.Linq.Dynamic
Imports System.Windows
Imports bdcoasvd
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Grid
Imports DevExpress.XtraReports.UI
Imports Jalberen.Entorno
Imports Jalberen.Utilidades
Imports tsWPF

Public Class ucPersonas
    Inherits tsUserControl

    ''' <summary>
    ''' Data context created by ObtieneBD and shared by the permission lookup and the person
    ''' queries.
    ''' </summary>
    Private bd As COASVDEntities


    Public Sub New()
        InitializeComponent()
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "Personas"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return ""
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "Personas"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Personas"
    End Sub
    Public Overrides Sub Cargado()
        Dim t As Type = GetType(Personas)
        ' Builds the grid columns from the Personas entity type, so an added entity property
        ' appears as a column without further code.
        gc.AgregaTodosCampos(t, False, True)
        HabilitarRefresco = True
        GridSeleccion = gc
    End Sub

    Private Sub Nuevo() Handles MyBase.BotonNuevoPulsado
        Dim up As New ucPersona
        Dim v As dxwInicio = Window.GetWindow(Me)
        ' Opens the person editor with no record id, which is the difference from the editor
        ' opened in ap_Enlazar.
        ApCabLin.AbrirUcCL(up, v.grupodoc, Nothing, dcfg, dcn, , dsc)
    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False,
                                                   Optional FuerzaNuevo As Boolean = False,
                                                   Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        Try
            ' Reloads only on an explicit refresh, or on a background call once the grid already
            ' holds data, so a first background call leaves the grid empty.
            If (Background AndAlso gc.ItemsSource IsNot Nothing) Or Refrescar Then
                ObtienePersonasAsync(Background)
            End If
            ' Always reports Modificado, and the load it starts is not awaited, so it may still be
            ' running when this returns.
            Return tsWPF.Comun.EstadosAplicacion.Modificado
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function


    Public Overrides Function ObtieneBD() As Object
        bd = NuevoContextoCOASVD()
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim p = bdcoasvd.permisos.ObtienePermisos(bd, "AP.ADMINISTRATIVOS", idUsuario)
        ' Deletion is switched off whatever the stored permissions allow.
        p.Eliminar = False
        Return p
    End Function

    Public Function ObtienePersonas(ByRef Background As Boolean, TextoBusqueda As String, IncluirBajas As Boolean) As List(Of Personas)
        Dim la As List(Of Personas) = Nothing
        Dim lq As IQueryable(Of Personas) = Nothing
        Dim numerr As Integer = 0
Inicio:
        Try
            lq = bd.Personas.AsQueryable
            If IncluirBajas Then
                lq = (From l In bd.Personas Order By l.Apellidos, l.Nombre).AsQueryable
            Else
                ' Without IncluirBajas, only people with no leave date are kept. Both branches
                ' sort by surname and then by first name.
                lq = (From l In bd.Personas Where l.FechaBaja = Nothing Order By l.Apellidos, l.Nombre).AsQueryable
            End If

            Dim parametros() As Object = Nothing
            If TextoBusqueda <> "" Then
                Dim Palabras() As String = {"Apellidos", "Nombre", "DocumentoIdentidad"}
                ' The search text is matched against surname, first name and identity document,
                ' with its terms joined by "and"; the expression and its parameters are applied
                ' through Dynamic LINQ.
                Dim exp = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, Nothing, Nothing, Palabras, Nothing, parametros, Nothing, "and")
                lq = DynamicQueryable.Where(lq, exp, parametros)
            End If
            la = lq.ToList

        Catch ex As Exception
            ' Background loads retry from Inicio: failures one to three retry, and the fourth
            ' failure throws, so there are at most four attempts. Foreground loads fail at once.
            If Background Then
                numerr += 1
                If numerr > 3 Then Throw New Exception(ex.Message, ex)
                GoTo Inicio
            Else
                Throw New Exception(ex.Message, ex)
            End If
        End Try
        Return la
    End Function

    Public Async Sub ObtienePersonasAsync(Background As Boolean)
        Try
            Dim lp As New List(Of Personas)
            Dim TextoBusqueda As String = teBusqueda.Text.Trim
            Dim IncluirBajas As Boolean? = cbPersonalBaja.IsChecked
            ' Background loads query on a worker thread while the container is disabled.
            ' Foreground loads run on the UI thread behind a splash screen.
            If Background Then
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub()
                                   lp = ObtienePersonas(Background, TextoBusqueda, IncluirBajas.Value)
                               End Sub)
            Else
                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)()
                DXSplashScreen.SetState("Buscando Personas ...")
                lp = ObtienePersonas(Background, TextoBusqueda, IncluirBajas.Value)
            End If
            gc.ItemsSource = lp
            DataContext = lp
        Catch ex As Exception
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ' Re-enables the container on success or failure, including after a foreground load
            ' that never disabled it.
            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try
    End Sub

    Private Sub ap_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles MyBase.Enlazar

        Dim idPersona As Integer = CType(gc.CurrentItem, Personas).idPersona


        ' Only cells in the identity document column open the editor, and it opens for the current
        ' row's idPersona.
        Select Case Celda.Column.FieldName.ToLower
            Case "documentoidentidad"
                Dim up As New ucPersona

                Dim v As dxwInicio = Window.GetWindow(Me)

                ApCabLin.AbrirUcCL(up, v.grupodoc, Nothing, dcfg, dcn, , dsc, , idPersona)
        End Select
    End Sub

    Private Sub btBuscar_Click(sender As Object, e As RoutedEventArgs) Handles btBuscar.Click

        ObtienePersonasAsync(False)
    End Sub
End Class
