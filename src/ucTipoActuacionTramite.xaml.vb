' Edits one tipo de actuación de trámite, together with its document templates and its following
' actuation types. The constructor stores an optional id. EstableceDCPrincipal either loads that
' record into ra from bd or creates a new one, then binds its child collections and makes it the
' DataContext. EstableceDataContextSecundarios fills the combo boxes from enums and lookup tables.
' Editar_Click keeps the chosen template in PlantillaActual and opens it in a modal editor, whose
' save callback writes the document bytes back into that template.
Imports System.Windows
Imports System.Windows.Media.Effects
Imports System.Windows.Media.Animation
Imports bdCOASVD
Imports tsWPF
Imports System.Windows.Threading

Public Class ucTipoActuacionTramite
    Inherits tsUserControl

    ''' <summary>
    ''' Nothing means the screen opens a new record instead of loading an existing one.
    ''' </summary>
    Private _idTipoActuación As Integer?

    Private ra As tiposactuacionestramites
    Private bd As COASVDEntities
    Private PlantillaActual As plantillastiposactuacionestramites

    Sub New(Optional ByVal idTipoActuacion As Integer? = Nothing)
        _idTipoActuación = idTipoActuacion
        InitializeComponent()
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            ' Outside the Nuevo state this reads ra, so EstableceDCPrincipal must already have
            ' loaded it.
            If Estado = Comun.EstadosAplicacion.Nuevo Then
                Return "TipoActuacionTramite.Nuevo"
            Else
                Return "TipoActuacionTramite." + ra.idTipoActuacion.ToString()
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Tipo Actuación Tramite"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "tiposactuacionestramites"
        End Get
    End Property

    Public Overrides Sub EstableceTitulo()
        ' Only Consulta shows the code. With Codigo "A1", Caption becomes "Tipo Actuación Tramite
        ' A1" and Tag "Tipo Actuación TramiteA1", with no space in the Tag.
        If Estado = Comun.EstadosAplicacion.Consulta Then
            docpanel.Caption = "Tipo Actuación Tramite " + ra.Codigo
            docpanel.Tag = "Tipo Actuación Tramite" + ra.Codigo.ToString
        Else
            docpanel.Caption = "Tipo Actuación Tramite Nuevo"
            docpanel.Tag = "Tipo Actuación Tramite.Nuevo"
        End If
    End Sub

    Public Overrides Sub Cargado()

    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional ByVal Background As Boolean = False,
                                                    Optional ByVal FuerzaNuevo As Boolean = False,
                                                    Optional ByVal Refrescar As Boolean = False) As Comun.EstadosAplicacion
        Try
            ' This local hides the Estado property; the base class gets the state only through the
            ' return value.
            Dim Estado As Comun.EstadosAplicacion
            ' FuerzaNuevo wins even when an id was supplied.
            If FuerzaNuevo OrElse Not _idTipoActuación.HasValue Then
                Estado = Comun.EstadosAplicacion.Nuevo
                ra = New tiposactuacionestramites
            Else
                Estado = Comun.EstadosAplicacion.Consulta
                ' First throws if no row has this id; the Catch below rethrows it.
                ra = (From r In bd.tiposactuacionestramites Where r.idTipoActuacion = _idTipoActuación.Value).First

            End If

            ' Binding the entity's own collections means rows added in these grids go straight
            ' into ra.
            gcPlantillas.ItemsSource = ra.plantillastiposactuacionestramites
            gcTiposActuacionesSiguientes.ItemsSource = ra.tiposactuacionestramitessiguientes

            DataContext = ra

            Return Estado
        Catch ex As Exception
            ' Keeps the original message and nests the original exception as the inner one.
            Throw New Exception(ex.Message, ex)
        End Try

    End Function

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

        cbAplicacion.ItemsSource = tsl5.DescripcionValor.EnumADescripcionValor(GetType(tiposactuacionestramites.AplicacionesEnum), Nothing).ToList
        cbEstado.ItemsSource = tsl5.DescripcionValor.EnumADescripcionValor(GetType(tramites.EstadoTramiteEnum), Nothing).ToList

        ' ToList loads the whole table before ordering, so sorting by CodigoDescripcion happens in
        ' memory.
        cbTipoActuacionSiguiente.ItemsSource = (From t In bd.tiposactuacionestramites.ToList Order By t.CodigoDescripcion).ToList
        cbSituacion.ItemsSource = (From t In bd.situacionestramites Order By t.Codigo).ToList

    End Sub

    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim p = bdCOASVD.permisos.ObtienePermisos(Me.bd, "AP.CPP", bdCOASVD.Utilidades.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\registro\ucTipoActuacionTramite.xaml.vb")
        ' Deletion is turned off here whatever the stored permissions allow.
        p.Eliminar = False
        Return p
    End Function


    Private Sub Editar_Click(sender As Object, e As RoutedEventArgs)
        Try

            ' A row on the new-item line is fetched by its handle before the commit. Other rows
            ' are committed first, so the focused row carries any pending edits.
            If gcPlantillas.View.FocusedRowHandle = DevExpress.Xpf.Grid.DataControlBase.NewItemRowHandle Then
                PlantillaActual = gcPlantillas.GetRow(DevExpress.Xpf.Grid.DataControlBase.NewItemRowHandle)
                gcPlantillas.View.CommitEditing(True, False)
            Else
                gcPlantillas.View.CommitEditing(True, False)
                PlantillaActual = gcPlantillas.GetFocusedRow
            End If

            ' Nothing here means the new-item row has no data entered yet.
            If PlantillaActual Is Nothing Then Throw New Exception("Primero debe asignarle una descripción a la plantilla")

            Dim doceditor As dxwEditor
            ' A template without stored bytes starts from the blank document held in the
            ' resources.
            If PlantillaActual.Fichero IsNot Nothing Then
                doceditor = New dxwEditor(New IO.MemoryStream(PlantillaActual.Fichero), DevExpress.XtraRichEdit.DocumentFormat.OpenDocument, DevExpress.XtraRichEdit.DocumentFormat.OpenXml,
                                           AddressOf GuardarDocumento,
                                           AddressOf CargarDatosMailMergeTL,
                                           False)
            Else
                Dim b = My.Resources.PlantillaVacia
                doceditor = New dxwEditor(New IO.MemoryStream(b), DevExpress.XtraRichEdit.DocumentFormat.OpenDocument, DevExpress.XtraRichEdit.DocumentFormat.OpenXml,
                                          AddressOf GuardarDocumento,
                                          AddressOf CargarDatosMailMergeTL,
                                          False)


            End If
            ' The dialog is modal, and GuardarDocumento can run while it is open.
            doceditor.ShowDialog()
        Catch ex As Exception
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    Private Sub GuardarDocumento(ms As IO.MemoryStream)
        ' This sets only the entity property; the bytes reach the database only when bd is saved.
        PlantillaActual.Fichero = ms.ToArray
    End Sub

    Private Sub CargarDatosMailMergeTL(drte As DevExpress.Xpf.RichEdit.RichEditControl)
        ' The list is empty and typed to the view class, so mail merge has that type's fields but
        ' no records.
        drte.Options.MailMerge.DataSource = New List(Of v_tramitacioneslicencias_cc)
    End Sub
End Class
