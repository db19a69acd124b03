' A WPF user control that edits one record of the tiposdocumentosSOLDEREL table. It does this by
' overriding the hooks of tsUserControl. ObtieneBD creates the entity context held in bd, and
' EstableceDCPrincipal, ObtienePermisos, EstableceDataContextSecundarios and the save handler all
' read it, so ObtieneBD must run first. EstableceDCPrincipal either creates a blank record or
' loads the one with the stored id, then binds it and its breakdown grid. After a save, the
' handler keeps the new id and logs an update row.
Imports tsWPF
Imports System.Data.Entity
Imports System.Windows
Imports DevExpress.XtraPrinting.Native
Imports DevExpress.Xpf.Bars
Imports System.Windows.Controls
Imports DevExpress.Spreadsheet
Imports DevExpress.Utils
Imports tsl5
Imports bdCOASVD

Public Class ucTipoDocumentoSOLDEREL
    Inherits tsUserControl
    Dim bd As bdCOASVD.COASVDEntities
    ''' <summary>
    ''' Id of the record to show, where Nothing means a new record. It is set by the constructor,
    ''' cleared when a new record is forced, and refreshed after each save.
    ''' </summary>
    Dim _idTipoDocumentosSOLDEREL? As Integer
    ''' <summary>
    ''' The record bound as DataContext. EstableceTitulo and the save handler read its id.
    ''' </summary>
    Dim ra As tiposdocumentosSOLDEREL

    Public Sub New(Optional idTipoDocumentosSOLDEREL? As Integer = Nothing)
        MyBase.New()
        _idTipoDocumentosSOLDEREL = idTipoDocumentosSOLDEREL
        Me.InitializeComponent()
    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional ByVal Background As Boolean = False, Optional ByVal FuerzaNuevo As Boolean = False, Optional ByVal Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        Dim Estado As tsWPF.Comun.EstadosAplicacion
        Dim lf As List(Of bdCOASVD.Fases) = bd.Fases.OrderBy(Function(x) x.DescripcionFase).ToList
        cbFases.ItemsSource = lf
        ' FuerzaNuevo takes priority over a stored id. For example, New(5) followed by a call with
        ' FuerzaNuevo True yields a blank record and resets the id to Nothing.
        If (FuerzaNuevo OrElse Not _idTipoDocumentosSOLDEREL.HasValue) Then
            ra = New tiposdocumentosSOLDEREL()
            Me.DataContext = ra
            _idTipoDocumentosSOLDEREL = Nothing
        Else
            ra = New tiposdocumentosSOLDEREL()
            ' First throws if no row has this id.
            ra = bd.tiposdocumentosSOLDEREL.First(Function(x) x.idTipoDocumentosSOLDEREL = _idTipoDocumentosSOLDEREL)
            Estado = Comun.EstadosAplicacion.Consulta
        End If
        Me.DataContext = ra
        ' The grid is bound to the record's own breakdown collection, so its rows follow the
        ' record.
        gcDesglose.ItemsSource = ra.desglosetiposdocumentoscoas
        Return Estado
    End Function

    Public Overrides Sub EstableceTitulo()
        ' Only Consulta puts the id in the caption and Tag. Any other state gets the new-record
        ' text.
        If Estado = Comun.EstadosAplicacion.Consulta Then
            docpanel.Caption = "Tipo Documento SOLDEREL Nº " & ra.idTipoDocumentosSOLDEREL.ToString
            docpanel.Tag = "TipoDocumentoSOLDEREL." & ra.idTipoDocumentosSOLDEREL.ToString
        Else
            docpanel.Caption = "Tipo Documentos SOLDEREL Nuevo"
            docpanel.Tag = "TipoDocumentosSOLDEREL.Nuevo"
        End If
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Estado = tsWPF.Comun.EstadosAplicacion.Nuevo Then
                Return "TipoDocumentoSOLDEREL.Nuevo"
            Else
                Return "TipoDocumentoSOLDEREL." & CType(Me.DataContext, bdCOASVD.tiposdocumentosSOLDEREL).idTipoDocumentosSOLDEREL.ToString
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "tiposdocumentosSOLDEREL"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "TipoDocumentoSOLDEREL"
        End Get
    End Property

    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Permissions come from the "AP.ADMINISTRADORES" entry for the current user.
        Dim jpermisos As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.ADMINISTRADORES", bdCOASVD.Utilidades.idUsuario)
        Return jpermisos
    End Function

    Private Sub ucConsultaWeb_DespuesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar
        ' Keeping the saved id lets a later EstableceDCPrincipal reload this record instead of a
        ' blank one.
        _idTipoDocumentosSOLDEREL = ra.idTipoDocumentosSOLDEREL
        Dim lactualizacionHP As New actualizacioneshp
        With lactualizacionHP
            .Aplicacion = "TIPOSDOCUMENTOSCOAS"
            .idAplicacion = ra.idTipoDocumentosSOLDEREL
            .FechaActualizacion = Now
        End With
        ' The log row is stored by its own SaveChanges, after the main save has already completed.
        bd.actualizacioneshp.AddObject(lactualizacionHP)
        bd.SaveChanges()
    End Sub

    Public Overrides Sub Cargado()
    End Sub

    Public Overrides Sub EstableceDataContextSecundarios(Optional ByVal Background As Boolean = False)
        ' The three combos are filled from the record's enums through DescripcionValor.
        cbClaseDocumento.ItemsSource = tsl5.DescripcionValor.EnumADescripcionValor(GetType(bdCOASVD.tiposdocumentosSOLDEREL.ClasesDocumentoEnum), Nothing).ToList
        cbTipoSellado.ItemsSource = tsl5.DescripcionValor.EnumADescripcionValor(GetType(bdCOASVD.tiposdocumentosSOLDEREL.TipoSelladoEnum), Nothing).ToList
        cbClaseSegunFase.ItemsSource = tsl5.DescripcionValor.EnumADescripcionValor(GetType(bdCOASVD.tiposdocumentosSOLDEREL.ClasesDocumentoSegunFaseEnum), Nothing).ToList
        Dim lfases As List(Of bdCOASVD.Fases) = bd.Fases.OrderBy(Function(x) x.DescripcionFase).ToList
        cbFases.ItemsSource = lfases
    End Sub
End Class
