' Edits one group of visa note types. EstableceDCPrincipal loads the group by id, or creates a new
' one, and binds it as the DataContext; the grid is bound to the group's tiposnotasvisado
' collection. The query there and the lookup in GuardarDocumento both read bd, which is assigned
' only in ObtieneBD. Editar_Click opens a rich-text editor on the chosen type's stored file. The
' editor hands the edited stream back to GuardarDocumento, which creates the Ficheros record when
' the type has none and then copies in the bytes and metadata.
Imports System.Data.Objects.SqlClient
Imports System.Windows
Imports bdCOASVD
Imports bdCOASVD.Utilidades
Imports DevExpress.Xpf.Grid
Imports tsl5.Extensiones
Imports tsWPF
Imports tsWPF.Comun

Public Class ucTipoNotasVisado
    Inherits tsUserControl
    Private bd As COASVDEntities
    ''' <summary>
    ''' Id of the group to load; Nothing makes EstableceDCPrincipal create a new group. After each
    ''' save it takes the saved group's id, so a later reload fetches that group instead of starting
    ''' a new one.
    ''' </summary>
    Private _idGrupo As Integer?
    Private ra As gruposnotasvisado
    ''' <summary>
    ''' The type row being edited, set in Editar_Click and read later by the GuardarDocumento
    ''' callback.
    ''' </summary>
    Private TipoNotaActual As tiposnotasvisado

    Sub New(Optional idGrupo As Integer? = Nothing)
        _idGrupo = idGrupo
        ' Llamada necesaria para el diseñador.
        InitializeComponent()
        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            ' A new group may have no Descripcion yet, so the label for that state is fixed text.
            If Estado = EstadosAplicacion.Nuevo Then
                Return "Grupo Notas Visado .Nuevo"
            End If
            Return "Grupo Notas Visado." & DirectCast(DataContext, gruposnotasvisado).Descripcion.ToString
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Grupo Notas Visado"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "gruposnotasvisado"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
        tsl5.DescripcionValor.EnumADescripcionValor(GetType(gruposnotasvisado.TipoGrupoNotasVisado), Nothing)

    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Grupo Tipos Notas Visado"
    End Sub

    Public Overrides Sub Cargado()
    End Sub

    Private Sub ucGrupoEnumeraciones_DespuesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar
        _idGrupo = DirectCast(DataContext, gruposnotasvisado).idGrupoNota
    End Sub

    Private Sub ucGrupoEnumeraciones_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar

    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As EstadosAplicacion
        Dim r As EstadosAplicacion
        ' FuerzaNuevo overrides any stored id. Otherwise First throws if no group has that id.
        If FuerzaNuevo OrElse Not _idGrupo.HasValue Then
            ra = New gruposnotasvisado
            r = EstadosAplicacion.Nuevo
        Else
            Dim id = _idGrupo.Value
            ra = (From grup In bd.gruposnotasvisado Where grup.idGrupoNota = id).First
            r = EstadosAplicacion.Normal
        End If
        DataContext = ra
        ' The grid shows the group's own navigation collection rather than a separate query.
        gcTipos.ItemsSource = ra.tiposnotasvisado
        Return r
    End Function

    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Return bdCOASVD.permisos.ObtienePermisos(bd, "AP.VISADO", dsc.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\Visado\ucTipoNotasVisado.xaml.vb")
    End Function

    Private Sub Editar_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' For the row handle -2147483647, the row is read before editing is committed. For any
            ' other handle, editing is committed first and the focused row is read afterwards.
            If gcTipos.View.FocusedRowHandle = -2147483647 Then
                TipoNotaActual = gcTipos.GetRow(-2147483647)
                gcTipos.View.CommitEditing(True, False)
            Else
                gcTipos.View.CommitEditing(True, False)
                TipoNotaActual = gcTipos.GetFocusedRow()
            End If
            ' With no row, the thrown message ends up in the Catch's message box, and no editor
            ' opens.
            If TipoNotaActual Is Nothing Then Throw New Exception("Primero debe escoger el tipo de gestión")

            Dim _view As dxwEditor
            ' A type with a stored file opens its bytes; a type without one opens an empty editor.
            If TipoNotaActual.Ficheros IsNot Nothing Then

                _view = New dxwEditor(New System.IO.MemoryStream(TipoNotaActual.Ficheros.Fichero), DevExpress.XtraRichEdit.DocumentFormat.OpenDocument, DevExpress.XtraRichEdit.DocumentFormat.OpenDocument, AddressOf GuardarDocumento, Nothing, False)
            Else
                _view = New dxwEditor(Nothing, DevExpress.XtraRichEdit.DocumentFormat.OpenDocument, DevExpress.XtraRichEdit.DocumentFormat.OpenDocument, AddressOf GuardarDocumento, Nothing, False)
            End If
            _view.ShowDialog()
        Catch ex As Exception
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub
    ''' <summary>
    ''' Runs when the editor saves, so TipoNotaActual still points at the row picked in
    ''' Editar_Click.
    ''' </summary>
    Private Sub GuardarDocumento(ms As System.IO.MemoryStream)
        If TipoNotaActual.Ficheros Is Nothing Then
            ' First throws if no enumeration has this code, and the file is then left unsaved.
            Dim explicito = (From x In bd.Enumeraciones Where x.Codigo = "TIPFIC.TIPONOTVIS").First.idEnumeracion
            TipoNotaActual.Ficheros = New Ficheros With {.idTipo = explicito}
        End If
        TipoNotaActual.Ficheros.Fichero = ms.ToArray
        TipoNotaActual.Ficheros.FechaCreacion = Now
        TipoNotaActual.Ficheros.Descripcion = TipoNotaActual.Descripcion
        ' The file name is built from the type's Descripcion, passed through Acortar(95), with
        ' ".docx" added.
        TipoNotaActual.Ficheros.NombreFichero = TipoNotaActual.Descripcion.Acortar(95) & ".docx"
    End Sub
End Class
