' Compile-level stand-in for DevExpress data and utility types (DevExpress.Data, DevExpress.Data.Filtering, DevExpress.Utils, DevExpress.XtraEditors.DXErrorProvider): only the types and members that VelreRex
' and its libraries use; members keep state, events can be raised, nothing else.

Namespace DevExpress.Data
    Public Enum ColumnSortOrder
        None
        Ascending
        Descending
    End Enum
    Public Enum SummaryItemType
        Sum
        Min
        Max
        Count
        Average
        Custom
        None
    End Enum
    ''' <summary>
    ''' Nothing in this stub ever raises a summary event or fills these properties, and every
    ''' property here can be set, whereas in DevExpress the grid supplies SummaryProcess, FieldValue
    ''' and RowHandle read-only.
    ''' </summary>
    Public Class CustomSummaryEventArgs
        Inherits EventArgs
        Public Property SummaryProcess As CustomSummaryProcess
        Public Property FieldValue As Object
        Public Property TotalValue As Object
        Public Property Row As Object
        Public Property RowHandle As Integer
        Public Property Item As Object
        Public Property TotalValueReady As Boolean
    End Class
    Public Enum CustomSummaryProcess
        Start
        Calculate
        Finalize
    End Enum
    Public Delegate Sub CustomSummaryEventHandler(sender As Object, e As CustomSummaryEventArgs)
    Public Enum UnboundColumnType
        Bound
        [Integer]
        [Decimal]
        DateTime
        [String]
        [Boolean]
        [Object]
    End Enum
End Namespace

Namespace DevExpress.XtraGrid
    Public Enum ColumnSortMode
        [Default]
        Value
        DisplayText
        Custom
    End Enum
End Namespace

Namespace DevExpress.Data.Filtering
    Public Enum FilterCondition
        [Default]
        Contains
        StartsWith
        [Like]
        Equals
    End Enum
End Namespace

Namespace DevExpress.Utils
    Public Enum DefaultBoolean
        [True]
        [False]
        [Default]
    End Enum
End Namespace

Namespace DevExpress.XtraEditors.DXErrorProvider
    Public Enum ErrorType
        None
        [Default]
        Information
        Warning
        Critical
        User1
        User2
        User3
        User4
        User5
        User6
        User7
        User8
        User9
    End Enum
End Namespace
