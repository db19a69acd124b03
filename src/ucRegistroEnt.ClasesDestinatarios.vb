Imports System.Data.Objects.DataClasses
Imports System.Drawing.Printing
Imports System.Windows.Automation
Imports System.Windows.Controls.Primitives
Imports bdCOASVD
Imports ComunSolderel
Imports DevExpress.Utils.CommonDialogs.Internal
Imports DevExpress.Utils.Drawing
Imports DevExpress.XtraRichEdit.Layout
Imports System.Windows.Markup
Imports bd = bdCOASVD
Imports bdOC = bdOficinaConcursos

Partial Public Class ucRegistroEnt
    Inherits tsWPF.tsUserControl

End Class

#Region "Correos electronicos"

''' <summary>
''' Person recipient of a register entry. These are plain auto-properties, so setting them raises no
''' EntityObject change notification.
''' </summary>
Public Class DestinatarioRegEnt
    Inherits EntityObject
    Property idPersona As Integer
    ''' <summary>
    ''' Nullable, so a recipient may have no linked mail record.
    ''' </summary>
    Property idCorreo As Nullable(Of Integer)
    Property ApellidosNombre As String
    Property EnviarACorreoDirecto As Boolean
    Property CorreoElectronico As String
    Property FechaEnvio As Nullable(Of Date)
    ''' <summary>
    ''' The name as the recipients grid shows it.
    ''' </summary>
    ReadOnly Property DescripcionNombre As String
        Get
            Return ApellidosNombre
        End Get
    End Property
    ''' <summary>
    ''' The department column of the recipients grid. A person recipient carries no department,
    ''' so nothing fills it.
    ''' </summary>
    Property DescripcionDepartamento As String
End Class

''' <summary>
''' Department recipient: the same fields as DestinatarioRegEnt plus the date the department viewed
''' the mail.
''' </summary>
Public Class DepDestinatarioRegEnt
    Inherits EntityObject
    Property idDepartamento As Integer
    Property idCorreo As Nullable(Of Integer)
    Property Nombre As String
    Property EnviarACorreoDirecto As Boolean
    Property CorreoElectronico As String
    Property FechaEnvio As Nullable(Of Date)
    Property FechaVistoDepartamento As Nullable(Of Date)
    ''' <summary>
    ''' The department's name as the department recipients grid shows it, in its name column too.
    ''' </summary>
    ReadOnly Property DescripcionNombre As String
        Get
            Return Nombre
        End Get
    End Property
    ReadOnly Property DescripcionDepartamento As String
        Get
            Return Nombre
        End Get
    End Property
End Class

#End Region
