' Compile-level stand-in for DevExpress reports (DevExpress.XtraReports.UI, DevExpress.XtraReports.Parameters): only the types and members that VelreRex
' and its libraries use; members keep state, events can be raised, nothing else.

Namespace DevExpress.XtraReports.UI
    Public Class XRControl
        Inherits System.ComponentModel.Component
        Public Property Name As String
        Public Property [Text] As String
        Public Property LocationF As System.Drawing.PointF
        Public Property WidthF As Single
        Public Property HeightF As Single
        Public Property Tag As Object
        Public ReadOnly Property Controls As XRControlCollection = New XRControlCollection()
        Public ReadOnly Property ExpressionBindings As List(Of ExpressionBinding) = New List(Of ExpressionBinding)()
    End Class
    Public Class XRControlCollection
        Inherits List(Of XRControl)
    End Class
    Public Class XRLabel
        Inherits XRControl
    End Class
    Public Class Band
        Inherits XRControl
    End Class
    Public Class ReportHeaderBand
        Inherits Band
    End Class
    Public Class DetailBand
        Inherits Band
    End Class
    Public Class BandCollection
        Inherits List(Of Band)
    End Class
    Public Class ExpressionBinding
        Public Property EventName As String
        Public Property PropertyName As String
        Public Property Expression As String
        Public Sub New(eventName As String, propertyName As String, expression As String)
            Me.EventName = eventName
            Me.PropertyName = propertyName
            Me.Expression = expression
        End Sub
    End Class
    Public Class XtraReport
        Inherits Band
        Public Property DataSource As Object
        Public Property DataMember As String
        Public ReadOnly Property Parameters As DevExpress.XtraReports.Parameters.ParameterCollection = New DevExpress.XtraReports.Parameters.ParameterCollection()
        Public ReadOnly Property Bands As BandCollection = New BandCollection()
        Public ReadOnly Property PrintingSystem As DevExpress.XtraPrinting.PrintingSystemBase = New DevExpress.XtraPrinting.PrintingSystemBase()
        ''' <summary>
        ''' Ignores stream and loadState and returns an empty report, unlike DevExpress, which
        ''' restores the saved report layout from the stream.
        ''' </summary>
        Public Shared Function FromStream(stream As System.IO.Stream, loadState As Boolean) As XtraReport
            Return New XtraReport()
        End Function
        ''' <summary>
        ''' CreateDocument, Print and ExportToPdf do nothing in this stub, where DevExpress builds
        ''' the pages, sends them to a printer and writes a PDF file.
        ''' </summary>
        Public Sub CreateDocument(Optional buildPagesInBackground As Boolean = False)
        End Sub
        Public Sub Print(Optional printerName As String = "")
        End Sub
        Public Sub ExportToPdf(path As String)
        End Sub
    End Class
    Public Module XtraReportPreviewExtensions
        <System.Runtime.CompilerServices.Extension>
        Public Function PrintDialog(report As XtraReport) As Boolean?
            Return Nothing
        End Function
    End Module
End Namespace

Namespace DevExpress.XtraReports.Parameters
    Public Class Parameter
        Inherits System.ComponentModel.Component
        Public Property Name As String
        Public Property Value As Object
        Public Property Visible As Boolean = True
        Public Property Description As String
        Public Property Type As Type
    End Class
    Public Class ParameterCollection
        Inherits System.Collections.ObjectModel.Collection(Of Parameter)
    End Class
End Namespace
