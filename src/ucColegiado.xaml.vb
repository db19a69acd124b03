Imports bdCOASVD
Imports System.Windows.Markup
Imports DevExpress.Xpf.LayoutControl
Imports ComunSOLDEREL
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Settings
Imports tsWPF.Comun

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated>
Partial Public Class ucColegiado
    Inherits tsWPF.tsUserControl
    Implements IComponentConnector, IStyleConnector

    Private _idColegiado As Integer?

    Dim lTiposInf As List(Of Enumeraciones)
    Private NumColAnt As String

    ''' <summary>
    ''' This stays Nothing when the screen shows the live record. When it is set, the record key
    ''' gets the log suffix.
    ''' </summary>
    Friend _idLog As Integer?

    ''' <summary>
    ''' Both arguments are optional. Whether the screen counts as new is read from Estado, not from
    ''' idColegiado.
    ''' </summary>
    Sub New(Optional idColegiado As Integer? = Nothing, Optional idLog As Integer? = Nothing)

        ' Both ids are stored before InitializeComponent, so anything the XAML load triggers can
        ' already read them.
        _idColegiado = idColegiado

        _idLog = idLog

        InitializeComponent()

    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            ' A new record has no id yet, so every new record shares the one fixed key. In any
            ' other state, DataContext must already hold a Colegiados. Another type makes the cast
            ' throw, and Nothing fails on reading idColegiado.
            If Estado = tsWPF.Comun.EstadosAplicacion.Nuevo Then
                Return "colegiado.Nuevo"
            Else
                If _idLog IsNot Nothing Then
                    ' A change-log entry gets its own key, for example "Colegiado.57 R.C.:12" for
                    ' record 57 viewed through log entry 12. That way it never shares a key with
                    ' the live record "Colegiado.57".
                    Return "Colegiado." & CType(DataContext, Colegiados).idColegiado.ToString & " R.C.:" & _idLog.ToString
                Else
                    Return "Colegiado." & CType(DataContext, Colegiados).idColegiado.ToString
                End If
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Colegiado"
        End Get
    End Property

    ''' <summary>
    ''' This returns the table name as a fixed string, so it has to be changed by hand if the table
    ''' is renamed.
    ''' </summary>
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "Colegiados"
        End Get
    End Property

    Dim nifA As String

    Friend WithEvents contenido As System.Windows.Controls.Grid
    Friend WithEvents Foto As ImageEdit
    Friend WithEvents lgDatos As LayoutGroup
    Friend WithEvents liNumeroColegiado As tsWPF.tsLayoutItem
    Friend WithEvents cbTipoColegiado As ComboBoxEdit
    Friend WithEvents cbSexo As ComboBoxEdit
    Friend WithEvents cbColegio As ComboBoxEdit
    Friend WithEvents beCodigoPostal As ButtonEdit
    Friend WithEvents cbTipoDomicilio As ComboBoxEdit
    Friend WithEvents tslPoblacion As tsWPF.tsLayoutItem
    Friend WithEvents teDomicilio As TextEdit
    Friend WithEvents beCodigoPostal1 As ButtonEdit
    Friend WithEvents cbTipoDomicilio1 As ComboBoxEdit
    Friend WithEvents teDomicilio1 As TextEdit
    Friend WithEvents cbTipoDireccion1 As ComboBoxEdit
    Friend WithEvents beCodigoPostal2 As ButtonEdit
    Friend WithEvents cbTipoDomicilio2 As ComboBoxEdit
    Friend WithEvents teDomicilio2 As TextEdit
    Friend WithEvents cbTipoDireccion2 As ComboBoxEdit
    Friend WithEvents beCodigoPostal3 As ButtonEdit
    Friend WithEvents cbTipoDomicilio3 As ComboBoxEdit
    Friend WithEvents teDomicilio3 As TextEdit
    Friend WithEvents cbTipoDireccion3 As ComboBoxEdit
    Friend WithEvents beCodigoPostal4 As ButtonEdit
    Friend WithEvents cbTipoDomicilio4 As ComboBoxEdit
    Friend WithEvents teDomicilio4 As TextEdit
    Friend WithEvents cbTipoDireccion4 As ComboBoxEdit
    Friend WithEvents cbCausaBaja As ComboBoxEdit
    Friend WithEvents cbPaisNacimiento As ComboBoxEdit
    Friend WithEvents cbNacionalidadNacimiento As ComboBoxEdit
    Friend WithEvents cbNacionalidadActual As ComboBoxEdit
    Friend WithEvents cbCiaSeguro As ComboBoxEdit
    Friend WithEvents cbCamposPublicos As ComboBoxEdit
    Friend WithEvents gcExpediente As tsWPF.tsGridControl
    Friend WithEvents tvExpediente As tsWPF.tsTableView
    Friend WithEvents cbTipo As ComboBoxEditSettings
    Friend WithEvents cbSubtipo As ComboBoxEditSettings
    Friend WithEvents biBuscarSubtipo As ButtonInfo
    Friend WithEvents biCancelarSubTipo As ButtonInfo
    Friend WithEvents gcAvisos As tsWPF.tsGridControl
    Friend WithEvents tvAvisos As tsWPF.tsTableView
    Friend WithEvents cbCodigoMunicipio As ComboBoxEditSettings
    Friend WithEvents biBuscarMunicipio As ButtonInfo
    Friend WithEvents gcCIFPropiedad As tsWPF.tsGridColumn
    Friend WithEvents gcCertificados As tsWPF.tsGridControl
    Friend WithEvents tvCertificados As tsWPF.tsTableView
    Friend WithEvents Firma As ImageEdit
    Friend WithEvents FirmaCompleta As ImageEdit
    Friend WithEvents tiSuscripciones As DXTabItem
    Friend WithEvents gcSuscripciones As tsWPF.tsGridControl
    Friend WithEvents tvSuscripciones As tsWPF.tsTableView
    Friend WithEvents gcDPJudiciales As tsWPF.tsGridControl
    Friend WithEvents tvDPJudiciales As tsWPF.tsTableView
    Friend WithEvents gcPartidosJudiciales As tsWPF.tsGridControl
    Friend WithEvents tvPartidosJudiciales As tsWPF.tsTableView
    Friend WithEvents gcDPTasadores As tsWPF.tsGridControl
    Friend WithEvents tvDPTasadores As tsWPF.tsTableView
    Friend WithEvents gcPartidosJudicialesTas As tsWPF.tsGridControl
    Friend WithEvents tvPartidosJudicialesTas As tsWPF.tsTableView
    Friend WithEvents gcDPTerceros As tsWPF.tsGridControl
    Friend WithEvents tvDPTerceros As tsWPF.tsTableView
    Friend WithEvents cbPendientesPago As CheckEdit
    Friend WithEvents gcFacturasEmitidas As tsWPF.tsGridControl
    Friend WithEvents tvFacturasEmitidas As tsWPF.tsTableView
    Friend WithEvents gcLogs As tsWPF.tsGridControl
    Friend WithEvents tvLogs As tsWPF.tsTableView

    ''' <summary>
    ''' This flag guards InitializeComponent so the XAML content is connected only once per
    ''' instance.
    ''' </summary>
    Private _contentLoaded As Boolean
End Class
