' Keeps an optional company id and log id passed at construction, and reports through overridden
' properties a fixed description, the base table name and a record key built from the bound
' company's NIF.
Imports bdCOASVD
Imports System.ComponentModel
Imports tsWPF.Comun
Imports tsWPF
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Editors
Imports System.Data.Entity
Imports tsUtils

Partial Public Class ucSociedad
    Inherits tsUserControl

    Dim bd As COASVDEntities

    Dim _idSociedad As Integer?
    Private lTiposInf As List(Of Enumeraciones)
    Friend _idLog As Integer?

    Private WithEvents blColegiados As BindingList(Of Asociados)
    Private WithEvents blOtrosSocios As BindingList(Of Asociados)

    Private ra As Sociedades

#Region "Campos de control"


#End Region

    Public Sub New(Optional idSociedad As Integer? = Nothing, Optional idLog As Integer? = Nothing)

        Me._idSociedad = idSociedad
        Me._idLog = idLog
        InitializeComponent()


    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            ' Only new records get a fixed key. Otherwise DataContext must hold a Sociedades, or
            ' the cast or the NIF read throws.
            If Me.Estado = EstadosAplicacion.Nuevo Then
                Return "Sociedad.Nueva"
            Else
                ' A log id is appended to the key. For example, NIF B123 with log 7 gives
                ' "Sociedad.B123 R.C.:7".
                If _idLog.HasValue Then
                    Return "Sociedad." & CType(Me.DataContext, Sociedades).NIF.ToString() & " R.C.:" & _idLog.ToString()
                Else
                    Return "Sociedad." & CType(Me.DataContext, Sociedades).NIF.ToString()
                End If
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Sociedad"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "Sociedades"
        End Get
    End Property

End Class
