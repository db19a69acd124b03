''' <summary>
''' Edits a group of reference prices (a preciosreferencia record with EsGrupo set) and its child
''' prices, which are shown in the gcHijos grid. ObtieneBD creates the context bd, which
''' EstableceDCPrincipal and ObtienePermisos query, so it must run before them. EstableceDCPrincipal
''' creates or loads the group, keeps it in ra and DataContext, and binds the children.
''' EstableceTitulo and the child-code handler then read ra. A save is cancelled unless the group
''' has at least one child.
''' </summary>
Public Class ucPrecioReferencia
    Inherits tsWPF.tsUserControl
    Dim bd As bdCOASVD.COASVDEntities
    ''' <summary>
    ''' Id of the group to edit. Nothing means a new group is created.
    ''' </summary>
    Dim _idPrecio As Integer?
    ''' <summary>
    ''' Group being edited, set by EstableceDCPrincipal. The title and the child-code prefixing
    ''' depend on it.
    ''' </summary>
    Dim ra As bdCOASVD.preciosreferencia


    Public Sub New(Optional ByVal idPrecio As Integer? = Nothing)

        ' Llamada necesaria para inicializar el diseñador WPF.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        _idPrecio = idPrecio

    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Estado = tsWPF.Comun.EstadosAplicacion.Nuevo Then Return "PrecioReferencia.Nuevo"
            ' In edit state the key comes from the bound record's id; id 7 gives
            ' "PrecioReferencia.7", the same format EstableceTitulo writes to docpanel.Tag.
            Return "PrecioReferencia." & DirectCast(DataContext, bdCOASVD.preciosreferencia).idPrecio.ToString
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Precio Referencia"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "preciosreferencia"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    Public Overrides Sub EstableceTitulo()

        ' With no dock panel, the hosting window is assumed to be a dxwGenerica, and its title is
        ' set instead.
        If IsNothing(docpanel) Then
            Dim ventana = DirectCast(Window.GetWindow(Me), tsWPF.dxwGenerica)
            ventana.Title = "Agregar nuevo grupo de precios de referencia"
        Else
            If Estado = tsWPF.Comun.EstadosAplicacion.Edición Then
                docpanel.Caption = "Grupo Precios Referencia " & ra.Codigo
                docpanel.Tag = "PrecioReferencia." & ra.idPrecio.ToString
            Else
                docpanel.Caption = "Grupo Precios Referencia"
                docpanel.Tag = "PrecioReferencia.Nuevo"
            End If

        End If


    End Sub

    Public Overrides Sub Cargado()

    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        Dim EstadoControl As tsWPF.Comun.EstadosAplicacion
        ' FuerzaNuevo creates a new group even when an id was supplied.
        If FuerzaNuevo OrElse Not _idPrecio.HasValue Then
            ra = New bdCOASVD.preciosreferencia
            ra.EsGrupo = True
            EstadoControl = tsWPF.Comun.EstadosAplicacion.Nuevo

        Else

            ' First requires a row with this id to exist in bd; otherwise it throws.
            ra = bd.preciosreferencia.First(Function(x) x.idPrecio = _idPrecio)
            EstadoControl = tsWPF.Comun.EstadosAplicacion.Edición

        End If
        DataContext = ra
        ' The grid edits the child collection itself, so rows added there are the ones
        ' AntesGuardar counts.
        gcHijos.ItemsSource = ra.preciosreferencia1
        Return EstadoControl

    End Function

    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd

    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos

        Dim permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.CONTABILIDAD", bdCOASVD.Utilidades.dsc.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\Visado\ucPrecioReferencia.xaml.vb")
        Return permisos
    End Function

    Private Sub ucPrecioReferencia_AntesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, OpcionGuardado As Integer) Handles Me.AntesGuardar
        Dim pr As bdCOASVD.preciosreferencia = DirectCast(DataContext, bdCOASVD.preciosreferencia)
        Dim errores As New Hashtable
        ' With zero children, the save is cancelled and the message is returned under the key
        ' "Almacenar-0Hijos".
        If pr.preciosreferencia1.Count = 0 Then
            errores.Add("Almacenar-0Hijos", "Es obligatorio meter al menos 1 Hijo")
        End If
        If errores.Count > 0 Then
            MensajesError = (errores)
            Cancelar = True
        End If
    End Sub

    Private Sub ucPrecioReferencia_ValidarControl(sender As Object, e As DevExpress.Xpf.Editors.ValidationEventArgs, ByRef ev As tsWPF.ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles Me.ValidarControl
        Try
            Dim dc As tsWPF.PropiedadesTS = sender.parent.propiedadests
            If IsNothing(dc) Then Return


        Catch ex As Exception
            ' Any exception is passed to Comun.ErrorNoControladoAp and also shown to the user.
            Comun.ErrorNoControladoAp(Me, ex)
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    Private Sub tvHijos_CellValueChanged(sender As Object, e As DevExpress.Xpf.Grid.CellValueChangedEventArgs) Handles tvHijos.CellValueChanged
        Dim columnName = e.Column.FieldName.ToLower
        Select Case columnName
            Case "codigo"
                ' A child code is prefixed only when both it and the group code are non-empty.
                ' With group "A1", typing "05" becomes "A1.05", while "A1.05" is left unchanged.
                If Not IsNothing(e.Value) AndAlso e.Value.ToString.Length > 0 AndAlso Not String.IsNullOrEmpty(ra.Codigo) Then
                    If Not e.Value.ToString.StartsWith(ra.Codigo & ".") Then
                        Dim row As bdCOASVD.preciosreferencia = e.Row
                        row.Codigo = ra.Codigo & "." & e.Value
                    End If
                End If
        End Select
    End Sub
End Class
