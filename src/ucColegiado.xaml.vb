' Presents a Colegiados record inside a tsWPF user control and reports to the base class its
' registry id, description and base table name. The optional colegiado and log ids are kept from
' construction, and the registry id is built from the edit state and the bound DataContext.
Imports bdCOASVD
Imports System.Windows.Markup
Imports DevExpress.Xpf.LayoutControl
Imports ComunSOLDEREL
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Settings
Imports tsWPF.Comun

Partial Public Class ucColegiado
    Inherits tsWPF.tsUserControl

    Private _idColegiado As Integer?

    Dim lTiposInf As List(Of Enumeraciones)
    Private NumColAnt As String

    Friend _idLog As Integer?

    ''' <summary>
    ''' Both ids are stored before InitializeComponent runs.
    ''' </summary>
    Sub New(Optional idColegiado As Integer? = Nothing, Optional idLog As Integer? = Nothing)

        _idColegiado = idColegiado

        _idLog = idLog

        InitializeComponent()

    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Estado = tsWPF.Comun.EstadosAplicacion.Nuevo Then
                Return "colegiado.Nuevo"
            Else
                ' Outside the Nuevo state, DataContext must hold a Colegiados. For example,
                ' idColegiado 15 and _idLog 3 give "Colegiado.15 R.C.:3".
                If _idLog IsNot Nothing Then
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

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "Colegiados"
        End Get
    End Property

    Dim nifA As String

    Friend WithEvents tvSuscripciones As tsWPF.tsTableView

End Class
