' Drives the edit form for a single conceptosapuntes record, through overrides of a tsWPF base
' control. ObtieneBD creates the COASVDEntities context and stores it in bd. EstableceDCPrincipal
' uses that context to load the record named by _idConcepto, or builds a new one, and makes it the
' DataContext. The title, the record key and the validation handler then read the resulting Estado
' and DataContext. Both EstableceDCPrincipal's edit path and ObtienePermisos need bd, so ObtieneBD
' has to run before them.
Imports bdCOASVD
Imports tsWPF
Imports DevExpress.Xpf.Bars
Imports System.Collections

Public Class ucConceptoApuntes
#Region " Mis Variables"
    Private bd As COASVDEntities
    ''' <summary>
    ''' Set by the constructor; Nothing means the form opens on a new, unsaved record.
    ''' </summary>
    Friend _idConcepto As Integer?
    Private lConceptos As List(Of bdCOASVD.conceptosapuntes)
#End Region
#Region " Eventos Base"
    Public Overrides Sub Cargado()
        ' Links this edit form to the list control ucConceptosApuntes, which is declared alongside
        ' it.
        Tipo_ucControlBusqueda = GetType(ucConceptosApuntes)
    End Sub
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
    End Sub
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        Dim Estado As tsWPF.Comun.EstadosAplicacion
        Dim clCon As bdCOASVD.conceptosapuntes
        ' A forced new record wins over any id. For example, New(5) with FuerzaNuevo False loads
        ' idConcepto 5 in Editar, while New() always yields an empty entity in Nuevo.
        If FuerzaNuevo OrElse _idConcepto Is Nothing Then
            clCon = New bdCOASVD.conceptosapuntes
            Estado = Comun.EstadosAplicacion.Nuevo
        Else
            ' First throws if no row has that id, and it needs bd to be assigned by ObtieneBD
            ' beforehand.
            clCon = bd.conceptosapuntes.First(Function(x) x.idConcepto = _idConcepto)
            Estado = Comun.EstadosAplicacion.Editar
        End If
        Me.DataContext = clCon
        Return Estado
    End Function

    Public Overloads Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD()
        Return bd
    End Function

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "conceptosapuntes"
        End Get
    End Property
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String

        Get
            ' Gives the key "Concepto Apuntes.Nuevo" for a new record, or for example "Concepto
            ' Apuntes.5" when editing, which requires the DataContext to hold a conceptosapuntes.
            If Estado = Comun.EstadosAplicacion.Nuevo Then
                Return "Concepto Apuntes.Nuevo"
            Else
                Return "Concepto Apuntes." & CType(Me.DataContext, bdCOASVD.conceptosapuntes).idConcepto.ToString
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Concepto Apuntes"
        End Get
    End Property
    Public Sub New(Optional ByVal idConcepto As Integer? = Nothing)
        Me.InitializeComponent()
        _idConcepto = idConcepto
    End Sub
    Public Overrides Sub EstableceTitulo()
        ' The caption uses Codigo rather than idConcepto, so a record with Codigo "AB" shows
        ' "Concepto Apuntes AB".
        If Me.Estado = Comun.EstadosAplicacion.Editar Then
            Dim f As bdCOASVD.conceptosapuntes = CType(Me.DataContext, bdCOASVD.conceptosapuntes)
            Me.docpanel.Caption = "Concepto Apuntes " & f.Codigo
            Me.docpanel.Tag = "Concepto Apuntes." & f.Codigo
        Else
            Me.docpanel.Caption = "Concepto Apuntes Nueva"
            Me.docpanel.Tag = "Concepto Apuntes.Nuevo"
        End If
    End Sub
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Reads the current user's permissions for the "AP.ADMINISTRATIVOS" area, then always
        ' disables deletion, whatever that area allows.
        Dim p As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(Me.bd, "AP.ADMINISTRATIVOS", bdCOASVD.Utilidades.idUsuario)
        p.Eliminar = False
        Return p
    End Function
    Private Sub ap_ValidarControl(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.ValidationEventArgs, ByRef ev As ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles MyBase.ValidarControl
        ' The late-bound sender.parent lookup runs before the Try, so only failures after this
        ' point are turned into validation errors.
        Dim Propiedadts As PropiedadesTS = sender.parent.propiedadests
        Try
            If Propiedadts IsNot Nothing Then
                ' Puedo hacer aquí validaciones especiales de columna
                Me.ErroresValidacion.EliminaError("validando-" & Propiedadts.NombreCampo)
                Dim r As conceptosapuntes = Me.DataContext
            End If
        Catch ex As Exception
            ' Uses the same "validando-<field>" key as the removal above, so a later successful
            ' validation can clear this error.
            Dim s As String = "validando-"
            If Propiedadts IsNot Nothing Then s = s & Propiedadts.NombreCampo
            ' Records the exception as a critical error and marks the editor value invalid.
            ev = New ErrorValidacion(s, sender, ex.Message, ex, DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical)
            e.IsValid = False
        End Try
    End Sub
    Private Sub ap_DespuesGuardar(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByVal OpcionGuardado As Integer) Handles MyBase.DespuesGuardar
    End Sub
    Private Sub ap_Enlazar(ByVal Celda As DevExpress.Xpf.Grid.EditGridCellData, ByVal Defecto As Boolean) Handles MyBase.Enlazar

    End Sub
    Private Sub ap_EstadoCambiado(EstadoAnterior As tsWPF.Comun.EstadosAplicacion, EstadoNuevo As tsWPF.Comun.EstadosAplicacion) Handles MyBase.EstadoCambiado
        Select Case EstadoNuevo
            Case tsWPF.Comun.EstadosAplicacion.Editar
                Dim r As bdCOASVD.conceptosapuntes = CType(Me.DataContext, bdCOASVD.conceptosapuntes)

        End Select
    End Sub
    Private Sub ap_AntesGuardar(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Collections.Hashtable, ByVal OpcionGuardado As Integer) Handles MyBase.AntesGuardar
    End Sub
    Private Sub ap_ImprimirPlantilla(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByVal idPlantilla As Integer) Handles MyBase.ImprimirPlantilla
    End Sub
#End Region


#Region " Mis Funciones"

#End Region
End Class
