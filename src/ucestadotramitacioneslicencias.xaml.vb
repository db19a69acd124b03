' Edits one processing state: its own fields, the action types attached to it, the document
' templates of each action type and its related states. The constructor keeps the optional id, and
' EstableceDCPrincipal loads or creates the record through the context built in ObtieneBD. Picking
' an action type refills the template grid. Editing a template opens a rich-text editor whose save
' callback writes the document bytes back into the template held in PlantillaActual.
Imports System.IO
Imports System.Windows
Imports DevExpress.Data.Filtering
Imports tsWPF
Imports tsWPF.Comun
Imports bdCOASVD
Imports ComunSolderel
Imports tsl5
Public Class ucEstadoTramitacionLicencia
    Inherits tsWPF.tsUserControl

    Dim _idEstado As Integer? 'Siempre estoy hablando de solicitudes de tramitaciones
    Public Sub New(Optional idEstado As Integer? = Nothing)
        _idEstado = idEstado
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' ra is the record bound to the form; idRegistroAplicacionActual and EstableceTitulo read it,
    ''' so they need EstableceDCPrincipal to have run.
    ''' </summary>
    Dim ra As estadostramites
    Dim bd As COASVDEntities

    Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Estado = EstadosAplicacion.Nuevo Then
                Return "EstadoTramitacionLicencia.Nuevo"
            Else
                Return "EstadoTramitacionLicencia." & ra.idEstado.ToString
            End If
        End Get
    End Property


    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Estado Tramitaciones Licencias"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "estadostramites"
        End Get
    End Property

    Public Overrides Sub EstableceTitulo()
        If Estado = EstadosAplicacion.Edicion Then
            docpanel.Caption = "Estado Tramitación Licencias " & ra.Codigo
            docpanel.Tag = "Estado Tramitación Licencias" & ra.Codigo.ToString
        Else
            docpanel.Caption = "Estado Tramitación Licencias Nuevo"
            docpanel.Tag = "Estado Tramitación Licencias.Nuevo"
        End If
    End Sub

    Public Overrides Sub Cargado()

    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As EstadosAplicacion
        Try
            Dim estadoResultado As EstadosAplicacion
            ' FuerzaNuevo takes priority over a stored id, so the same control can be reset to a
            ' blank record.
            If FuerzaNuevo OrElse Not _idEstado.HasValue Then
                estadoResultado = EstadosAplicacion.Nuevo
                ra = New estadostramites
            Else
                estadoResultado = EstadosAplicacion.Edicion
                ' First throws when no row has this id; the Catch below rethrows it with the same
                ' message and the original as inner exception.
                ra = (From r In bd.estadostramites Where r.idEstado = _idEstado.Value).First
            End If
            ' The child grids bind straight to the record's own collections, not to copies.
            gcActuaciones.ItemsSource = ra.tiposactuacionestramites
            gcEstadosSiguientes.ItemsSource = ra.estadostramitessiguientes1
            Me.DataContext = ra
            Return estadoResultado
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
        cbAplicacion.ItemsSource = DescripcionValor.EnumADescripcionValor(GetType(tiposactuacionestramites.AplicacionesEnum), Nothing).ToList
        cbEstadoTramite.ItemsSource = DescripcionValor.EnumADescripcionValor(GetType(tramites.EstadoTramiteEnum), Nothing).ToList
        ' ToList runs before OrderBy, so all states are loaded and then sorted in memory by
        ' CodigoDescripcion.
        cbEstadoSiguiente.ItemsSource = bd.estadostramites.ToList.OrderBy(Function(x) x.CodigoDescripcion).ToList
    End Sub

    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim r As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.REGISTROENTRADA", bdCOASVD.Utilidades.idUsuario)
        ' Whatever the lookup grants, deleting is turned off for this editor.
        r.Eliminar = False
        Return r
    End Function

    Private Sub gcActuaciones_CurrentItemChanged(sender As Object, e As DevExpress.Xpf.Grid.CurrentItemChangedEventArgs) Handles gcActuaciones.CurrentItemChanged
        Dim ta As tiposactuacionestramites = gcActuaciones.CurrentItem
        ' With no action type selected, the template grid is emptied rather than keeping the
        ' previous type's templates.
        If ta Is Nothing Then
            gcPlantillas.ItemsSource = Nothing
        Else
            gcPlantillas.ItemsSource = ta.plantillastiposactuacionestramites
        End If
    End Sub

    ''' <summary>
    ''' Set by Editar_Click and read later by GuardarDocumento, so it must still point to the
    ''' template being edited when the editor saves.
    ''' </summary>
    Dim PlantillaActual As plantillastiposactuacionestramites
    Private Sub Editar_Click(sender As Object, e As RoutedEventArgs)
        Try
            If gcActuaciones.CurrentItem Is Nothing Then Throw New Exception("Primero debe escoger el tipo de actuacion")
            ' For this row handle the row is read before the edit is committed; otherwise the edit
            ' is committed first, so the focused row carries the typed values.
            If gcPlantillas.View.FocusedRowHandle = -2147483647 Then
                PlantillaActual = gcPlantillas.GetRow(-2147483647)
                gcPlantillas.View.CommitEditing(True, False)
            Else
                gcPlantillas.View.CommitEditing(True, False)
                PlantillaActual = gcPlantillas.GetFocusedRow
            End If
            If PlantillaActual Is Nothing Then Throw New Exception("Primero debe asignarle una descripción a la plantilla")
            Dim dxw As dxwEditor
            If Not PlantillaActual.Fichero Is Nothing Then
                dxw = New dxwEditor(New MemoryStream(PlantillaActual.Fichero),
                                              DevExpress.XtraRichEdit.DocumentFormat.OpenDocument,
                                              DevExpress.XtraRichEdit.DocumentFormat.OpenDocument,
                                              AddressOf GuardarDocumento, AddressOf CargarDatosMailMergeTL, False)
            Else
                ' A template with no file starts from the empty template resource; both paths load
                ' and save in OpenDocument format.
                Dim PlantillaVacia = My.Resources.PlantillaVacia
                dxw = New dxwEditor(New MemoryStream(PlantillaVacia),
                                              DevExpress.XtraRichEdit.DocumentFormat.OpenDocument,
                                              DevExpress.XtraRichEdit.DocumentFormat.OpenDocument,
                                              AddressOf GuardarDocumento, AddressOf CargarDatosMailMergeTL, False)
            End If
            ' ShowDialog keeps this handler waiting until the editor closes, and an error from any
            ' step ends in a message box instead of propagating.
            dxw.ShowDialog()
        Catch ex As Exception
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    Private Sub GuardarDocumento(ms As MemoryStream)
        ' ToArray copies the whole stream regardless of its position and replaces the template's
        ' bytes.
        PlantillaActual.Fichero = ms.ToArray
    End Sub
    Private Sub CargarDatosMailMergeTL(drte As DevExpress.Xpf.RichEdit.RichEditControl)
        ' An empty list typed to the view gives the merge its fields without any records.
        drte.Options.MailMerge.DataSource = New List(Of v_tramitacioneslicencias_cc)
    End Sub

End Class
