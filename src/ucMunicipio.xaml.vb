' A user control for editing one `Municipios` record and its `contactosmunicipios` in a grid,
' built on `tsUserControl` overrides. The constructor's code picks the record. An empty code or a
' forced new record creates a fresh entity. Otherwise the first match is loaded from the context
' made by `ObtieneBD`, which must therefore run before `EstableceDCPrincipal`. The record key and
' panel title both follow the pattern "Municipio." plus the code, or "Municipio.Nuevo". Validation
' checks contact identity documents and emails per cell, and the town hall CIF field through
' `ValidarControl`.
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Editors
Imports tsWPF
Imports tsWPF.Comun
Imports tsl5
Imports tsl5.Extensiones
Imports bdCOASVD
Imports DevExpress.Data.Filtering
Imports DevExpress.Office.History

Public Class ucMunicipio
    Inherits tsUserControl 'UserControl
    Dim bd As COASVDEntities
    Dim ra As Municipios
    ''' <summary>
    ''' An empty string means a new record; it is reset to empty when a new record is forced.
    ''' </summary>
    Dim _CodigoMunicipio As String

    Public Sub New(Optional CodigoMunicipio As String = "")
        _CodigoMunicipio = CodigoMunicipio
        InitializeComponent()
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Estado = EstadosAplicacion.Nuevo Then
                Return "Municipio.Nuevo"
            Else
                ' Read from `DataContext`, so code "46001" gives "Municipio.46001".
                Dim rW As Municipios = DataContext
                Return "Municipio." & rW.CodigoMunicipio
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Municipio"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "Municipios"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
    End Sub

    Public Overrides Sub EstableceTitulo()
        If Estado = EstadosAplicacion.Modificacion Then
            Dim rW As Municipios = DataContext
            docpanel.Caption = "Municipio " & rW.CodigoMunicipio
            docpanel.Tag = "Municipio." & rW.CodigoMunicipio
        Else
            docpanel.Caption = "Municipio Nuevo"
            docpanel.Tag = "Municipio.Nuevo"
        End If
    End Sub

    Public Overrides Sub Cargado()
    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As EstadosAplicacion
        ' `FuerzaNuevo` wins over any code given in the constructor.
        If FuerzaNuevo OrElse _CodigoMunicipio = "" Then
            ra = New Municipios
            Me.DataContext = ra
            _CodigoMunicipio = ""
            EstableceDCPrincipal = EstadosAplicacion.Nuevo
        Else
            ' `First` throws if no row has this code. It also needs `bd` to have been set by
            ' `ObtieneBD` beforehand.
            ra = (From x In bd.Municipios Where x.CodigoMunicipio = _CodigoMunicipio).First
            EstableceDCPrincipal = EstadosAplicacion.Modificacion
        End If
        DataContext = ra
        ' The contacts grid edits the entity's own collection, so its changes stay tracked by the
        ' same context `bd`.
        gcContactos.ItemsSource = ra.contactosmunicipios
    End Function

    Public Overrides Function ObtieneBD() As Object
        bd = Utilidades.NuevoContextoCOASVD
        Return bd
    End Function
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ObtienePermisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.CPP", Utilidades.idUsuario)
        ' Delete and create rights are turned off whatever the stored permissions for "AP.CPP"
        ' say.
        ObtienePermisos.Eliminar = False
        ObtienePermisos.Nuevos = False
    End Function

    Private Sub ap_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
    End Sub

    Private Sub tvContactos_ValidateCell(sender As Object, e As GridCellValidationEventArgs) Handles tvContactos.ValidateCell
        Select Case e.Column.FieldName.ToLower
            Case "documentoidentidad"
                Dim cif As String = e.Value
                Dim validador As New ValidarDocumentoIdentidad(cif)
                ' A contact may hold any valid document type except a CIF; a valid CIF is rejected
                ' here.
                If Not validador.EsCorrecto OrElse validador.TipoDocumento = ValidarDocumentoIdentidad.TiposDocumentosEnum.CIF Then
                    e.SetError("Documento de identidad inválido")
                    e.IsValid = False
                End If
            Case "email"
                Dim email As String = e.Value
                If Not email.EsEmailValido Then
                    e.SetError("email inválido")
                    e.IsValid = False
                End If
        End Select
    End Sub

    Private Sub ucMunicipio_ValidarControl(sender As Object, e As ValidationEventArgs, ByRef ev As tsWPF.ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles Me.ValidarControl
        ' `sender` is late bound. When it has no `PropiedadesTS`, no field check runs and no error
        ' is raised.
        Dim ps As PropiedadesTS = sender.parent.propiedadests
        Try
            If ps IsNot Nothing Then
                ' The old error for this field is cleared first, so a corrected value removes its
                ' earlier message.
                ErroresValidacion.EliminaError("validando-" & ps.NombreCampo)
                Select Case ps.NombreCampo.ToLower
                    Case "cifayuntamiento"
                        Dim cif As String = e.Value
                        ' An empty CIF is allowed; a non-empty one must be valid and of CIF type,
                        ' the reverse of the contacts rule.
                        If cif <> "" Then
                            Dim validador As New ValidarDocumentoIdentidad(cif)
                            If Not validador.EsCorrecto OrElse validador.TipoDocumento <> ValidarDocumentoIdentidad.TiposDocumentosEnum.CIF Then
                                ' The exception takes control to the Catch block, where the
                                ' validation error is built.
                                Throw New Exception("El cif del ayuntamiento es inválido")
                            End If
                        End If
                End Select
            End If
        Catch ex As Exception
            Dim Campo = "validando-"
            If ps IsNot Nothing Then Campo &= ps.NombreCampo
            ' The key "validando-" plus the field name matches the one removed before checking.
            ' When there is no `PropiedadesTS`, the key is just "validando-".
            ev = New ErrorValidacion(Campo, sender, ex.Message, ex)
            e.IsValid = False
        End Try
    End Sub
End Class
