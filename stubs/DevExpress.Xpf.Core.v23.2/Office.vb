' Compile-level stand-in for DevExpress rich text, PDF viewer, spreadsheet document API and printing (DevExpress.XtraRichEdit, DevExpress.Xpf.RichEdit, DevExpress.Xpf.PdfViewer, DevExpress.Spreadsheet, DevExpress.XtraPrinting): only the types and members that VelreRex
' and its libraries use; members keep state, events can be raised, nothing else.

Namespace DevExpress.XtraRichEdit
    Public Enum DocumentFormat
        Undefined
        PlainText
        Rtf
        Html
        OpenXml
        Mht
        WordML
        OpenDocument
        ePub
        Doc
        Docm
        Dot
        Dotm
        Dotx
        FlatOpc
    End Enum
    Public Class RichEditControlOptions
        Public ReadOnly Property MailMerge As RichEditMailMergeOptions = New RichEditMailMergeOptions()
    End Class
    Public Class RichEditMailMergeOptions
        Public Property DataSource As Object
        Public Property DataMember As String
    End Class
    Public Class RichEditDocumentServer
        Implements IDisposable
        Public ReadOnly Property Document As DevExpress.XtraRichEdit.API.Native.Document = New DevExpress.XtraRichEdit.API.Native.Document()
        ''' <summary>
        ''' LoadDocument reads nothing from the stream, and SaveDocument writes nothing to it, so
        ''' Document never takes on file content here. In DevExpress, these methods parse the stream
        ''' in the given format and write it back out.
        ''' </summary>
        Public Sub LoadDocument(stream As System.IO.Stream, format As DocumentFormat)
        End Sub
        Public Sub SaveDocument(stream As System.IO.Stream, format As DocumentFormat)
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace

Namespace DevExpress.XtraRichEdit.API.Native
    Public Class Document
        ''' <summary>
        ''' This stub appends nothing, unlike DevExpress, where the stream's content is added to the
        ''' end of the document.
        ''' </summary>
        Public Sub AppendDocumentContent(stream As System.IO.Stream, format As DevExpress.XtraRichEdit.DocumentFormat)
        End Sub
        Public Function AppendSection() As Section
            Return New Section()
        End Function
    End Class
    Public Class Section
    End Class
End Namespace

Namespace DevExpress.Xpf.RichEdit
    Public Class RichEditControl
        Inherits Control
        Public ReadOnly Property Options As DevExpress.XtraRichEdit.RichEditControlOptions = New DevExpress.XtraRichEdit.RichEditControlOptions()
        Public Property [ReadOnly] As Boolean
        Public Property Modified As Boolean
        Public Property DocumentSource As Object
        ''' <summary>
        ''' As in the document server above, loading and saving here ignore the stream. DevExpress
        ''' fills and writes the control's document.
        ''' </summary>
        Public Sub LoadDocument(stream As System.IO.Stream, format As DevExpress.XtraRichEdit.DocumentFormat)
        End Sub
        Public Sub SaveDocument(stream As System.IO.Stream, format As DevExpress.XtraRichEdit.DocumentFormat)
        End Sub
    End Class
End Namespace

Namespace DevExpress.Xpf.PdfViewer
    Public Class PdfViewerControl
        Inherits Control
        Public Shared ReadOnly DocumentSourceProperty As DependencyProperty = DependencyProperty.Register("DocumentSource", GetType(Object), GetType(PdfViewerControl))
        Public Property DocumentSource As Object
            Get
                Return CType(GetValue(DocumentSourceProperty), Object)
            End Get
            Set(value As Object)
                SetValue(DocumentSourceProperty, value)
            End Set
        End Property
    End Class
End Namespace

Namespace DevExpress.Spreadsheet
    Public Enum DocumentFormat
        Undefined
        Xlsx
        Xls
        Xlsm
        Xlsb
        Csv
        [Text]
        OpenXml
        Xltx
        Xltm
        Xlt
    End Enum
    Public Class Workbook
        Implements IDisposable
        Public ReadOnly Property Worksheets As WorksheetCollection = New WorksheetCollection()
        ''' <summary>
        ''' Every LoadDocument overload returns True without reading the file, stream or buffer, so
        ''' Worksheets keeps only what code adds to it. In DevExpress, the call loads the workbook
        ''' and reports whether loading succeeded.
        ''' </summary>
        Public Function LoadDocument(fileName As String, format As DocumentFormat) As Boolean
            Return True
        End Function
        Public Function LoadDocument(fileName As String) As Boolean
            Return True
        End Function
        Public Function LoadDocument(stream As System.IO.Stream, format As DocumentFormat) As Boolean
            Return True
        End Function
        Public Function LoadDocument(buffer As Byte(), format As DocumentFormat) As Boolean
            Return True
        End Function
        Public Sub SaveDocument(fileName As String, format As DocumentFormat)
        End Sub
        Public Sub SaveDocument(fileName As String)
        End Sub
        Public Sub SaveDocument(stream As System.IO.Stream, format As DocumentFormat)
        End Sub
        ''' <summary>
        ''' This overload always gives an empty array, where DevExpress returns the workbook encoded
        ''' in the given format.
        ''' </summary>
        Public Function SaveDocument(format As DocumentFormat) As Byte()
            Return New Byte() {}
        End Function
        Public Sub BeginUpdate()
        End Sub
        Public Sub EndUpdate()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
    Public Class WorksheetCollection
        Inherits List(Of Worksheet)
        Public Default Overloads ReadOnly Property Item(name As String) As Worksheet
            Get
                Return Me.FirstOrDefault(Function(w) w.Name = name)
            End Get
        End Property
        Public Overloads Function Add(name As String) As Worksheet
            Dim w As New Worksheet() With {.Name = name}
            Add(w)
            Return w
        End Function
    End Class
    Public Class Worksheet
        Public Property Name As String
        Public ReadOnly Property Cells As CellCollection = New CellCollection()
        Public Default ReadOnly Property Item(reference As String) As CellRange
            Get
                Return Cells(reference)
            End Get
        End Property
        Public ReadOnly Property Range(reference As String) As CellRange
            Get
                Return Cells(reference)
            End Get
        End Property
        ''' <summary>
        ''' Import and Clear do nothing in this stub, so no cell values change. In DevExpress,
        ''' Import writes the source data into the sheet starting at the given indexes, and Clear
        ''' empties the range.
        ''' </summary>
        Public Sub Import(source As Object, firstRowIndex As Integer, firstColumnIndex As Integer)
        End Sub
        Public Sub Clear(range As CellRange)
        End Sub
    End Class
    Public Class CellCollection
        Private ReadOnly _cells As New Dictionary(Of String, Cell)
        Public Default ReadOnly Property Item(reference As String) As Cell
            Get
                Dim c As Cell = Nothing
                If Not _cells.TryGetValue(reference.ToUpperInvariant(), c) Then
                    c = New Cell()
                    _cells(reference.ToUpperInvariant()) = c
                End If
                Return c
            End Get
        End Property
        ''' <summary>
        ''' Cells are keyed by their reference text, so Cells(0, 0) is stored under "R0C0" and is a
        ''' different cell from Cells("A1"). In DevExpress, zero-based Cells(0, 0) is cell A1.
        ''' </summary>
        Public Default ReadOnly Property Item(rowIndex As Integer, columnIndex As Integer) As Cell
            Get
                Return Item("R" & rowIndex & "C" & columnIndex)
            End Get
        End Property
    End Class
    Public Class CellRange
        Public Property Value As CellValue = CellValue.Empty
        Public Function BeginUpdateFormatting() As Formatting
            Return New Formatting()
        End Function
        Public Sub EndUpdateFormatting(formatting As Formatting)
        End Sub
        Public Sub SetValue(value As Object)
            Me.Value = CellValue.FromObject(value)
        End Sub
    End Class
    Public Class Cell
        Inherits CellRange
        ''' <summary>
        ''' DisplayText is never assigned here and stays Nothing, where DevExpress gives the cell's
        ''' formatted text.
        ''' </summary>
        Public ReadOnly Property DisplayText As String
    End Class
    Public Class Formatting
        Public ReadOnly Property Font As SpreadsheetFont = New SpreadsheetFont()
        Public ReadOnly Property Fill As Fill = New Fill()
        Public ReadOnly Property Borders As Borders = New Borders()
        Public ReadOnly Property Alignment As Alignment = New Alignment()
    End Class
    Public Class SpreadsheetFont
        Public Property Bold As Boolean
        Public Property Italic As Boolean
        Public Property Size As Double
        Public Property Name As String
        Public Property Color As System.Drawing.Color
    End Class
    Public Class Fill
        Public Property BackgroundColor As System.Drawing.Color
    End Class
    Public Class Borders
        Public ReadOnly Property LeftBorder As Border = New Border()
        Public ReadOnly Property TopBorder As Border = New Border()
        Public ReadOnly Property RightBorder As Border = New Border()
        Public ReadOnly Property BottomBorder As Border = New Border()
    End Class
    Public Class Border
        Public Property Color As System.Drawing.Color
        Public Property LineStyle As BorderLineStyle
    End Class
    Public Enum BorderLineStyle
        None
        Thin
        Medium
        Dashed
        Dotted
        Thick
        [Double]
        Hair
        MediumDashed
        DashDot
        MediumDashDot
        DashDotDot
        MediumDashDotDot
        SlantDashDot
    End Enum
    Public Class Alignment
        Public Property Horizontal As SpreadsheetHorizontalAlignment
        Public Property Vertical As SpreadsheetVerticalAlignment
    End Class
    Public Enum SpreadsheetHorizontalAlignment
        General
        Left
        Center
        Right
        Fill
        Justify
    End Enum
    Public Enum SpreadsheetVerticalAlignment
        Top
        Center
        Bottom
        Justify
    End Enum
    Public Enum CellValueType
        None
        [Boolean]
        Numeric
        [Text]
        DateTime
        [Error]
    End Enum
    Public Class CellValue
        Public ReadOnly Property Type As CellValueType
        Public ReadOnly Property TextValue As String
        Public ReadOnly Property NumericValue As Double
        Public ReadOnly Property BooleanValue As Boolean
        Public ReadOnly Property DateTimeValue As DateTime
        Public Shared ReadOnly Property Empty As CellValue = New CellValue(CellValueType.None, Nothing)
        Private ReadOnly _value As Object
        Public Sub New(type As CellValueType, value As Object)
            _Type = type
            _value = value
            If type = CellValueType.Text Then _TextValue = CStr(value)
            If type = CellValueType.Numeric Then _NumericValue = CDbl(value)
            If type = CellValueType.Boolean Then _BooleanValue = CBool(value)
            If type = CellValueType.DateTime Then _DateTimeValue = CDate(value)
        End Sub
        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return Type = CellValueType.None
            End Get
        End Property
        Public ReadOnly Property IsNumeric As Boolean
            Get
                Return Type = CellValueType.Numeric
            End Get
        End Property
        Public Shared Function FromObject(value As Object) As CellValue
            If value Is Nothing Then Return Empty
            If TypeOf value Is CellValue Then Return CType(value, CellValue)
            If TypeOf value Is String Then Return New CellValue(CellValueType.Text, value)
            If TypeOf value Is Boolean Then Return New CellValue(CellValueType.Boolean, value)
            If TypeOf value Is DateTime Then Return New CellValue(CellValueType.DateTime, value)
            If Microsoft.VisualBasic.IsNumeric(value) Then Return New CellValue(CellValueType.Numeric, CDbl(value))
            Return New CellValue(CellValueType.Text, value.ToString())
        End Function
        Public Function ToObject() As Object
            Return _value
        End Function
        Public Overrides Function ToString() As String
            Return If(_value Is Nothing, "", _value.ToString())
        End Function
        Public Shared Widening Operator CType(value As String) As CellValue
            Return FromObject(value)
        End Operator
        Public Shared Widening Operator CType(value As Double) As CellValue
            Return FromObject(value)
        End Operator
        Public Shared Widening Operator CType(value As Decimal) As CellValue
            Return FromObject(value)
        End Operator
        Public Shared Widening Operator CType(value As Integer) As CellValue
            Return FromObject(value)
        End Operator
        Public Shared Widening Operator CType(value As DateTime) As CellValue
            Return FromObject(value)
        End Operator
        Public Shared Widening Operator CType(value As Boolean) As CellValue
            Return FromObject(value)
        End Operator
    End Class
End Namespace

Namespace DevExpress.XtraPrinting
    Public Class PrintingSystemBase
        Public Event StartPrint As PrintDocumentEventHandler
    End Class
    Public Class PrintDocumentEventArgs
        Inherits EventArgs
        Public Property PrintDocument As System.Drawing.Printing.PrintDocument
    End Class
    Public Delegate Sub PrintDocumentEventHandler(sender As Object, e As PrintDocumentEventArgs)
End Namespace
