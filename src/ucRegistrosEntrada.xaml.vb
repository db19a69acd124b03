' Lists registry entries in a grid, filtered by date range, pending state, search text and the
' user's department and confidentiality permissions. The query is built in the shared
' ObtieneRegistrosEntrada, and ObtieneRegistrosEntradaAsync calls it either on a background task
' or in the foreground behind a splash screen. One context held in bd is created by ObtieneBD and
' then reused for permissions, the query, attachment viewing and saving. A row opens its entry or
' its attachment in a tab. The single action on offer links the selected entries to an existing
' procedure.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Entity
Imports System.Linq
Imports System.Linq.Dynamic
Imports System.Security.Policy
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports bdCOASVD
Imports DevExpress.Docs
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Filtering
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Spreadsheet
Imports tsWPF
Imports tsWPF.Extensiones
Imports tsWPF.Utilidades

Public Class ucRegistrosEntrada
    Inherits tsUserControl
    ''' <summary>
    ''' Assigned only in ObtieneBD; every other member reads it, so ObtieneBD has to run before
    ''' permissions, queries or saves.
    ''' </summary>
    Private bd As COASVDEntities

    Sub New()


        ' Llamada necesaria para inicializar los componentes del diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "RegistrosEntrada"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Registros de Entrada"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "RegistroEntrada"
        End Get
    End Property

    ''' <summary>
    ''' Offers one action, whose id 1 matches the Case 1 handled in
    ''' ucRegistrosEntrada_EjecutarAccion, and preselects it in the container's combo.
    ''' </summary>
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
        Dim lst As New List(Of Accion)
        lst.Add(New Accion With {.idAccion = 1, .Descripcion = "ADJUNTAR REGISTROS DE ENTRADA A TRÁMITE EXISTENTE"})

        ContenedorAplicacion.cbAcciones.ItemsSource = lst

        If lst.Count > 0 Then ContenedorAplicacion.beAcciones.EditValue = lst.First.idAccion

    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Registros Entrada"
    End Sub

    Public Overrides Sub Cargado()
        ' The start filter defaults to midnight fifteen days before today; the end filter is left
        ' empty, so it does not apply.
        teFechaInicio.EditValue = Now.Date.AddDays(-15)
        If bdCOASVD.Utilidades.PermisoConfidenciales Then gcConfidencial.Visible = True
        HabilitarRefresco = True


        ' The confidential column is shown only to users who hold that permission, matching the
        ' query filter that hides confidential entries from everyone else.
        GridSeleccion = gcRegistroEntrada
    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion
        Try
            ' A background refresh reloads only when the grid already has data, so the first
            ' background pass leaves it empty until a search is made. The Async Sub is not
            ' awaited, so Editando is returned before the load finishes.
            If (Background AndAlso gcRegistroEntrada.ItemsSource IsNot Nothing) Or Refrescar Then ObtieneRegistrosEntradaAsync(Background)

            Return Comun.EstadosAplicacion.Editando

        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function

    Public Overrides Function ObtieneBD() As Object

        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Reads permissions through bd, which ObtieneBD must already have assigned; deletion is
        ' then turned off whatever the stored permission says.
        Dim ret = bdCOASVD.permisos.ObtienePermisos(bd, "AP.REGISTROENTRADA", bdCOASVD.Utilidades.dsc.idUsuario)
        ret.Eliminar = False
        Return ret
    End Function


    Friend Shared Function ObtieneRegistrosEntrada(bd As COASVDEntities, Background As Boolean, FechaInicio As Nullable(Of DateTime), FechaFin As Nullable(Of DateTime), SoloPendientes As Boolean, TextoBusqueda As String) As List(Of RegistroEntrada)

        Dim ret As New List(Of RegistroEntrada)
        Dim reTotal As IQueryable(Of RegistroEntrada) = Nothing

        Dim intentos As Integer = 0

        ' Checked once, before the retry label, so a retry reuses it and only the query steps run
        ' again.
        Dim ConsultaTotal As Boolean = bdCOASVD.permisos.ObtienePermisos(bd, "TODOS_REG_ES", Utilidades.dsc.idUsuario).Consultar
reintento:
        Try
            Dim idsDepartamento As List(Of Integer)
            ' Without full access and with a known person, only that person's departments count.
            ' Otherwise every department in PersonasDepartamento is used, though this list only
            ' matters when ConsultaTotal is False.
            If Utilidades.idPersona IsNot Nothing AndAlso Not ConsultaTotal Then
                idsDepartamento = bd.PersonasDepartamento.Where(Function(x) x.idPersona = Utilidades.idPersona AndAlso x.idDepartamento.HasValue).Select(Function(x) x.idDepartamento.Value).ToList
            Else
                idsDepartamento = bd.PersonasDepartamento.Where(Function(x) x.idDepartamento.HasValue).Select(Function(x) x.idDepartamento.Value).ToList
            End If

            ' Pending means neither registered nor annulled. Without full access, an entry must
            ' also have at least one recipient in one of the departments found above.
            If SoloPendientes Then
                If ConsultaTotal Then
                    reTotal = bd.RegistroEntrada.Where(Function(x) x.FechaRegistro.HasValue = False AndAlso x.FechaAnulacion.HasValue = False).AsQueryable
                Else
                    reTotal = bd.RegistroEntrada.Where(Function(x) x.FechaRegistro.HasValue = False AndAlso x.FechaAnulacion.HasValue = False AndAlso x.DestinatariosRegEnt.Any(Function(y) idsDepartamento.Contains(y.idDepartamento))).AsQueryable
                End If

            Else
                If ConsultaTotal = False Then
                    reTotal = bd.RegistroEntrada.Where(Function(x) x.DestinatariosRegEnt.Any(Function(y) idsDepartamento.Contains(y.idDepartamento))).AsQueryable
                Else
                    reTotal = bd.RegistroEntrada.AsQueryable
                End If
            End If

            If FechaInicio.HasValue Then
                ' Both date bounds are inclusive, the end bound covers the whole end day, and each
                ' applies only when set.
                reTotal = reTotal.Where(Function(x) x.FechaEntrada >= FechaInicio)
            End If
            If FechaFin.HasValue Then
                ' An end value of 14:30 on a day becomes 00:00 of the next day, and the strict
                ' less-than keeps everything up to the end of the chosen day.
                Dim FechaFinExclusiva As Date = FechaFin.Value.Date.AddDays(1)
                reTotal = reTotal.Where(Function(x) x.FechaEntrada < FechaFinExclusiva)
            End If

            If Utilidades.PermisoConfidenciales = False Then reTotal = reTotal.Where(Function(x) x.Confidencial = False)

            Dim vltxt() As Object = Nothing

            ' In VB a Nothing string equals "", so a missing search text skips this filter as
            ' well.
            If TextoBusqueda <> "" Then
                Dim lstCampos() As String = {"NumeroRegistro", "Contenido", "Expone", "Solicita", "Observaciones", "Colegiados.Apellidos", "Colegiados.Nombre", "Colegiados.NumeroColegiado", "Entidades.RazonSocial"}

                ' The helper builds a Dynamic LINQ expression over the listed fields and fills
                ' vltxt with its parameter values, which the string overload of Where then binds.
                Dim Expression As String = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, Nothing, Nothing, lstCampos, Nothing, vltxt)

                reTotal = reTotal.Where(Expression, vltxt)
            End If

            ' Colegiados and Entidades are loaded together with the entries, so the grid can show
            ' them without going back to the context.
            ret = reTotal.Include(Function(x) x.Colegiados).Include(Function(x) x.Entidades).ToList

        Catch ex As Exception
            If Background = False Then
                Throw New Exception(ex.Message, ex)
            Else
                ' Only background calls retry. The counter reaches 4 on the fourth failure, and
                ' that failure throws, so there are at most four attempts.
                intentos += 1
                If intentos > 3 Then Throw New Exception(ex.Message, ex)
                GoTo reintento
            End If

        End Try


        Return ret
    End Function


    Private Sub ucRegistrosEntrada_BotonNuevoPulsado() Handles Me.BotonNuevoPulsado
        Dim win = New dxwClaseRegistroEntrada
        ' Opens a blank entry editor in a new tab; all three constructor arguments are Nothing.
        Dim reg As New ucRegistroEnt(Nothing, Nothing, Nothing)
        AbrirApEnPestaña(reg, "")
    End Sub

    Private Sub ucRegistrosEntrada_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar

        ' The field name is lowercased first, so the match is case-insensitive.
        Dim nombre As String = Celda.Column.FieldName.ToLower

        If nombre = "verdocumento" Then
            Dim registro As RegistroEntrada = gcRegistroEntrada.CurrentItem

            ' Takes the first stored attachment of the current row's entry, if there is one.
            Dim ar = bd.archivosadjuntosre.FirstOrDefault(Function(x) x.idRegistroEntrada = registro.idRegistroEntrada)
            Dim esProvisional As Boolean = False
            ' With no stored attachment and a Version that is missing or below 2, an attachment
            ' named from the registry number is built, e.g. 123 gives "123.pdf". It is added to
            ' the entry in memory only, and taken off again once it has been shown.
            If ar Is Nothing AndAlso (registro.Version Is Nothing OrElse registro.Version < 2) Then

                ar = New archivosadjuntosre
                With ar
                    .Descripcion = "Archivo Adjunto"
                    .NombreArchivo = registro.NumeroRegistro.ToString & ".pdf"
                    .Tipo = ArchivosAdjuntosRE.Tipos.Registro
                End With

                registro.archivosadjuntosre.Add(ar)
                esProvisional = True

            End If

            ' The last argument is True while the entry still has no FechaRegistro.
            ucRegistroEnt.VisualizaArchivoAdjunto(bd, ar, registro.FechaRegistro.HasValue = False)

            If esProvisional Then
                ' Besides taking the attachment out of the collection, it is detached from bd when
                ' tracked, so a later SaveChanges, such as the one in the procedure action, does
                ' not insert it.
                registro.archivosadjuntosre.Remove(ar)
                Dim entrada As System.Data.Objects.ObjectStateEntry = Nothing
                If bd.ObjectStateManager.TryGetObjectStateEntry(ar, entrada) Then bd.Detach(ar)
            End If



        Else
            ' Any other link column opens the first selected entry in its own tab and passes
            ' OtrosParametros on.
            Dim idre As Integer = gcRegistroEntrada.SelectedItems(0).idRegistroEntrada
            AbrirApEnPestaña(New ucRegistroEnt(idre, Nothing, Nothing), OtrosParametros)
        End If


    End Sub

    Private Sub btBuscar_Click(sender As Object, e As RoutedEventArgs) Handles btBuscar.Click
        ObtieneRegistrosEntradaAsync(False)
    End Sub

    Private Sub ucRegistrosEntrada_EjecutarAccion(sender As Object, e As ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion

        Select Case idAccion
            Case 1
                If gcRegistroEntrada.ElementosSeleccionados Is Nothing OrElse gcRegistroEntrada.ElementosSeleccionados.Count = 0 Then
                    DXMessageBox.Show("Antes seleccione los registros de entrada a los que asignar un trámite.", "Atención")
                    Exit Sub
                End If
                Dim lst As List(Of RegistroEntrada) = gcRegistroEntrada.ElementosSeleccionados.Cast(Of RegistroEntrada).ToList

                ' Linking is all-or-nothing: one entry that already has a procedure cancels the
                ' whole action.
                If lst.Any(Function(x) x.idTramite IsNot Nothing) Then
                    DXMessageBox.Show("Ya Existen algunos registros de entrada asignados a un trámite.", "Atención")
                    Exit Sub

                End If

                ' The dialog is given the same context, so the chosen procedure's id is valid for
                ' these entries. They are all changed in memory and then saved with a single
                ' SaveChanges.
                Dim win As New dxwTramites(bd)
                If win.ShowDialog Then
                    For Each Reg As RegistroEntrada In lst
                        Reg.idTramite = win.Tramite.idTramite
                    Next

                    bd.SaveChanges()

                    DXMessageBox.Show("Se han asignado " & lst.Count.ToString & " al trámite nº " & win.Tramite.idTramite.ToString)
                End If
        End Select
    End Sub

    Public Async Sub ObtieneRegistrosEntradaAsync(Background As Boolean)
        Try
            Dim lst As New List(Of RegistroEntrada)
            Dim FechaInicio As Nullable(Of DateTime) = Nothing
            Dim FechaFin As Nullable(Of DateTime) = Nothing

            ' The filter values are read from the controls here, on the UI thread, before any
            ' background work begins.
            If teFechaInicio.EditValue IsNot Nothing Then FechaInicio = CType(teFechaInicio.EditValue, Nullable(Of DateTime))
            If teFechaFin.EditValue IsNot Nothing Then FechaFin = CType(teFechaFin.EditValue, Nullable(Of DateTime))

            Dim SoloPendientes As Boolean = cbPendientes.IsChecked.Value
            Dim TextoBusqueda As String = teBusqueda.Text.Trim

            If Background Then
                ' The container stays disabled while the task queries bd, and the Await resumes on
                ' the UI thread, so the grid is assigned from the thread that owns it.
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub() lst = ObtieneRegistrosEntrada(bd, Background, FechaInicio, FechaFin, SoloPendientes, TextoBusqueda))
            Else
                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)()
                DXSplashScreen.SetState("Buscando Registros de Entrada ...")
                lst = ObtieneRegistrosEntrada(bd, Background, FechaInicio, FechaFin, SoloPendientes, TextoBusqueda)
            End If

            gcRegistroEntrada.ItemsSource = lst
            DataContext = lst

        Catch ex As Exception
            ' The splash screen is closed before the error box is shown, so it does not cover the
            ' box; Finally closes it again only if it is still active.
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ' Runs on both paths and on errors, so a failed background load never leaves the
            ' container disabled.
            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try
    End Sub

End Class
