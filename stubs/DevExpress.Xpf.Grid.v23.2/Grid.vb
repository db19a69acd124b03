' Compile-level stand-in for DevExpress grid (DevExpress.Xpf.Grid): only the types and members that VelreRex
' and its libraries use; members keep state, events can be raised, nothing else.

Namespace DevExpress.Xpf.Grid
    Public Class DataControlBase
        Inherits Control
        Public Shared ReadOnly ItemsSourceProperty As DependencyProperty = DependencyProperty.Register("ItemsSource", GetType(Object), GetType(DataControlBase))
        Public Property ItemsSource As Object
            Get
                Return CType(GetValue(ItemsSourceProperty), Object)
            End Get
            Set(value As Object)
                SetValue(ItemsSourceProperty, value)
            End Set
        End Property
        Public Shared ReadOnly CurrentItemProperty As DependencyProperty = DependencyProperty.Register("CurrentItem", GetType(Object), GetType(DataControlBase))
        Public Property CurrentItem As Object
            Get
                Return CType(GetValue(CurrentItemProperty), Object)
            End Get
            Set(value As Object)
                SetValue(CurrentItemProperty, value)
            End Set
        End Property
        Public Shared ReadOnly SelectedItemProperty As DependencyProperty = DependencyProperty.Register("SelectedItem", GetType(Object), GetType(DataControlBase))
        Public Property SelectedItem As Object
            Get
                Return CType(GetValue(SelectedItemProperty), Object)
            End Get
            Set(value As Object)
                SetValue(SelectedItemProperty, value)
            End Set
        End Property
        Public Shared ReadOnly SelectedItemsProperty As DependencyProperty = DependencyProperty.Register("SelectedItems", GetType(IList), GetType(DataControlBase))
        Public Property SelectedItems As IList
            Get
                Return CType(GetValue(SelectedItemsProperty), IList)
            End Get
            Set(value As IList)
                SetValue(SelectedItemsProperty, value)
            End Set
        End Property
        Public Shared ReadOnly ViewProperty As DependencyProperty = DependencyProperty.Register("View", GetType(DataViewBase), GetType(DataControlBase), New PropertyMetadata(Nothing, Sub(d, e) If e.NewValue IsNot Nothing Then CType(e.NewValue, DataViewBase).DataControl = CType(d, DataControlBase)))
        Public Property View As DataViewBase
            Get
                Return CType(GetValue(ViewProperty), DataViewBase)
            End Get
            Set(value As DataViewBase)
                SetValue(ViewProperty, value)
            End Set
        End Property
        Public Shared ReadOnly ColumnsSourceProperty As DependencyProperty = DependencyProperty.Register("ColumnsSource", GetType(IEnumerable), GetType(DataControlBase))
        Public Property ColumnsSource As IEnumerable
            Get
                Return CType(GetValue(ColumnsSourceProperty), IEnumerable)
            End Get
            Set(value As IEnumerable)
                SetValue(ColumnsSourceProperty, value)
            End Set
        End Property
        Public Shared ReadOnly FilterStringProperty As DependencyProperty = DependencyProperty.Register("FilterString", GetType(String), GetType(DataControlBase))
        Public Property FilterString As String
            Get
                Return CType(GetValue(FilterStringProperty), String)
            End Get
            Set(value As String)
                SetValue(FilterStringProperty, value)
            End Set
        End Property
        Public Shared ReadOnly ShowLoadingPanelProperty As DependencyProperty = DependencyProperty.Register("ShowLoadingPanel", GetType(Boolean), GetType(DataControlBase))
        Public Property ShowLoadingPanel As Boolean
            Get
                Return CType(GetValue(ShowLoadingPanelProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(ShowLoadingPanelProperty, value)
            End Set
        End Property
        Public Property VerticalScrollBarVisibility As ScrollBarVisibility
        Public Property HorizontalScrollBarVisibility As ScrollBarVisibility
        Public Property CurrentColumn As GridColumn
        Public Shared ReadOnly AutoGenerateColumnsProperty As DependencyProperty = DependencyProperty.Register("AutoGenerateColumns", GetType(AutoGenerateColumnsMode), GetType(DataControlBase))
        Public Property AutoGenerateColumns As AutoGenerateColumnsMode
            Get
                Return CType(GetValue(AutoGenerateColumnsProperty), AutoGenerateColumnsMode)
            End Get
            Set(value As AutoGenerateColumnsMode)
                SetValue(AutoGenerateColumnsProperty, value)
            End Set
        End Property
        Public Property EnableSmartColumnsGeneration As Boolean
        Public Property SelectionMode As MultiSelectMode
        Public Property ShowBorder As Boolean = True
        Public Property AllowLiveDataShaping As Boolean?
        Public Property DetailDescriptor As DetailDescriptorBase
        Public Property AllowColumnMRUFilterList As Boolean = True
        Public Shared ReadOnly Property NewItemRowHandle As Integer = -2147483647
        Public Shared ReadOnly Property InvalidRowHandle As Integer = -2147483648
        ''' <summary>
        ''' VisibleRowCount is never assigned in this stub, so it always reads 0, unlike the
        ''' DevExpress grid, which reports how many rows are currently visible.
        ''' </summary>
        Public ReadOnly Property VisibleRowCount As Integer
        ''' <summary>
        ''' Nothing in this stub raises CurrentItemChanged, not even setting CurrentItem, unlike the
        ''' DevExpress grid, which raises it whenever the current item changes; SelectionChanged is
        ''' likewise never raised here.
        ''' </summary>
        Public Event CurrentItemChanged As CurrentItemChangedEventHandler
        Public Event SelectionChanged As GridSelectionChangedEventHandler
        ''' <summary>
        ''' RefreshData and RefreshRow do nothing in this stub, while the DevExpress grid re-reads
        ''' the data source or the given row and redraws it.
        ''' </summary>
        Public Sub RefreshData()
        End Sub
        Public Sub RefreshRow(rowHandle As Integer)
        End Sub
        ''' <summary>
        ''' GetRow always returns Nothing in this stub, unlike the DevExpress grid, which returns
        ''' the data object behind the given row handle.
        ''' </summary>
        Public Function GetRow(rowHandle As Integer) As Object
            Return Nothing
        End Function
        ''' <summary>
        ''' This stub returns the list index and the visible index unchanged as row handles, while
        ''' the DevExpress grid maps them through its current sorting, filtering and grouping, where
        ''' group rows get negative handles; code that relies on these being equal works only here.
        ''' </summary>
        Public Function GetRowHandleByListIndex(listIndex As Integer) As Integer
            Return listIndex
        End Function
        Public Function GetRowHandleByVisibleIndex(visibleIndex As Integer) As Integer
            Return visibleIndex
        End Function
        Public Function GetFocusedRow() As Object
            Return CurrentItem
        End Function
        ''' <summary>
        ''' SelectItem, UnselectItem, SelectAll and UnselectAll are empty in this stub, so
        ''' SelectedItems does not change and SelectionChanged is not raised, unlike the DevExpress
        ''' grid, which changes the selection.
        ''' </summary>
        Public Sub SelectItem(rowHandle As Integer)
        End Sub
        Public Sub UnselectItem(rowHandle As Integer)
        End Sub
        Public Sub SelectAll()
        End Sub
        Public Sub UnselectAll()
        End Sub
        ''' <summary>
        ''' Both GetCellValue overloads always return Nothing in this stub, while the DevExpress
        ''' grid returns the value of that cell in the given row.
        ''' </summary>
        Public Function GetCellValue(rowHandle As Integer, fieldName As String) As Object
            Return Nothing
        End Function
        Public Function GetCellValue(rowHandle As Integer, column As GridColumn) As Object
            Return Nothing
        End Function
        ''' <summary>
        ''' Both SetCellValue overloads ignore their arguments in this stub, while the DevExpress
        ''' grid writes the value into the row's data item.
        ''' </summary>
        Public Sub SetCellValue(rowHandle As Integer, fieldName As String, value As Object)
        End Sub
        Public Sub SetCellValue(rowHandle As Integer, column As GridColumn, value As Object)
        End Sub
        ''' <summary>
        ''' SaveLayoutToStream writes nothing to the stream, and RestoreLayoutFromStream reads
        ''' nothing from it, in this stub; the DevExpress grid saves its column and view layout as
        ''' XML and restores it from that XML.
        ''' </summary>
        Public Sub SaveLayoutToStream(stream As System.IO.Stream)
        End Sub
        Public Sub RestoreLayoutFromStream(stream As System.IO.Stream)
        End Sub
    End Class
    <ContentProperty("Children")>
    Public Class GridControl
        Inherits DataControlBase
        Public ReadOnly Property Children As DataControlChildCollection
        Public Sub New()
            Children = New DataControlChildCollection(Me)
        End Sub
        Public ReadOnly Property Columns As GridColumnCollection = New GridColumnCollection()
        Public ReadOnly Property Bands As ObservableCollection(Of GridControlBand) = New ObservableCollection(Of GridControlBand)()
        Public ReadOnly Property TotalSummary As GridSummaryItemCollection = New GridSummaryItemCollection()
        Public ReadOnly Property GroupSummary As GridSummaryItemCollection = New GridSummaryItemCollection()
        Public Property AutoExpandAllGroups As Boolean
        Public Property StyleSettings As Object
        Public Event CustomSummary As DevExpress.Data.CustomSummaryEventHandler
        Friend Sub AddChild(value As Object)
            If TypeOf value Is DataViewBase Then
                View = CType(value, DataViewBase)
            ElseIf TypeOf value Is GridControlBand Then
                Bands.Add(CType(value, GridControlBand))
            ElseIf TypeOf value Is GridColumn Then
                Columns.Add(CType(value, GridColumn))
            End If
        End Sub
        ''' <summary>
        ''' ExpandAllGroups, GroupBy and UngroupBy are empty in this stub, so no rows are grouped
        ''' and a column's GroupIndex stays at whatever was set; the DevExpress grid groups or
        ''' ungroups by the column and updates its GroupIndex.
        ''' </summary>
        Public Sub ExpandAllGroups()
        End Sub
        Public Sub GroupBy(fieldName As String)
        End Sub
        Public Sub GroupBy(column As GridColumn)
        End Sub
        Public Sub UngroupBy(fieldName As String)
        End Sub
        Public Sub UngroupBy(column As GridColumn)
        End Sub
        ''' <summary>
        ''' ExpandMasterRow does nothing in this stub, while the DevExpress grid opens the detail
        ''' view of the given master row.
        ''' </summary>
        Public Sub ExpandMasterRow(rowHandle As Integer)
        End Sub
    End Class
    ' Receives the elements written directly inside a GridControl in XAML (views, bands, columns) and hands each to its property.
    Public Class DataControlChildCollection
        Inherits ObservableCollection(Of Object)
        Private ReadOnly _owner As GridControl
        Friend Sub New(owner As GridControl)
            _owner = owner
        End Sub
        Protected Overrides Sub InsertItem(index As Integer, item As Object)
            _owner.AddChild(item)
            MyBase.InsertItem(index, item)
        End Sub
    End Class
    Public Class BaseColumn
        Inherits FrameworkContentElement
        Public Shared ReadOnly HeaderProperty As DependencyProperty = DependencyProperty.Register("Header", GetType(Object), GetType(BaseColumn))
        Public Property Header As Object
            Get
                Return CType(GetValue(HeaderProperty), Object)
            End Get
            Set(value As Object)
                SetValue(HeaderProperty, value)
            End Set
        End Property
        Public Shared ReadOnly VisibleProperty As DependencyProperty = DependencyProperty.Register("Visible", GetType(Boolean), GetType(BaseColumn), New PropertyMetadata(True))
        Public Property Visible As Boolean
            Get
                Return CType(GetValue(VisibleProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(VisibleProperty, value)
            End Set
        End Property
        Public Shared ReadOnly VisibleIndexProperty As DependencyProperty = DependencyProperty.Register("VisibleIndex", GetType(Integer), GetType(BaseColumn), New PropertyMetadata(-1))
        Public Property VisibleIndex As Integer
            Get
                Return CType(GetValue(VisibleIndexProperty), Integer)
            End Get
            Set(value As Integer)
                SetValue(VisibleIndexProperty, value)
            End Set
        End Property
        Public Shared ReadOnly WidthProperty As DependencyProperty = DependencyProperty.Register("Width", GetType(GridColumnWidth), GetType(BaseColumn), New PropertyMetadata(New GridColumnWidth(Double.NaN)))
        Public Property Width As GridColumnWidth
            Get
                Return CType(GetValue(WidthProperty), GridColumnWidth)
            End Get
            Set(value As GridColumnWidth)
                SetValue(WidthProperty, value)
            End Set
        End Property
        Public Shared ReadOnly HeaderTemplateProperty As DependencyProperty = DependencyProperty.Register("HeaderTemplate", GetType(DataTemplate), GetType(BaseColumn))
        Public Property HeaderTemplate As DataTemplate
            Get
                Return CType(GetValue(HeaderTemplateProperty), DataTemplate)
            End Get
            Set(value As DataTemplate)
                SetValue(HeaderTemplateProperty, value)
            End Set
        End Property
        Public Property HeaderToolTip As Object
        Public Property MinWidth As Double
        Public Property MaxWidth As Double = Double.PositiveInfinity
        Public Property FixedWidth As Boolean
        Public Property AllowResizing As Boolean = True
        Public Shared ReadOnly HorizontalHeaderContentAlignmentProperty As DependencyProperty = DependencyProperty.Register("HorizontalHeaderContentAlignment", GetType(HorizontalAlignment), GetType(BaseColumn))
        Public Property HorizontalHeaderContentAlignment As HorizontalAlignment
            Get
                Return CType(GetValue(HorizontalHeaderContentAlignmentProperty), HorizontalAlignment)
            End Get
            Set(value As HorizontalAlignment)
                SetValue(HorizontalHeaderContentAlignmentProperty, value)
            End Set
        End Property
        Public Property ShowInColumnChooser As Boolean = True
    End Class
    Public Class ColumnBase
        Inherits BaseColumn
        Public Shared ReadOnly FieldNameProperty As DependencyProperty = DependencyProperty.Register("FieldName", GetType(String), GetType(ColumnBase))
        Public Property FieldName As String
            Get
                Return CType(GetValue(FieldNameProperty), String)
            End Get
            Set(value As String)
                SetValue(FieldNameProperty, value)
            End Set
        End Property
        Public Shared ReadOnly EditSettingsProperty As DependencyProperty = DependencyProperty.Register("EditSettings", GetType(DevExpress.Xpf.Editors.Settings.BaseEditSettings), GetType(ColumnBase))
        Public Property EditSettings As DevExpress.Xpf.Editors.Settings.BaseEditSettings
            Get
                Return CType(GetValue(EditSettingsProperty), DevExpress.Xpf.Editors.Settings.BaseEditSettings)
            End Get
            Set(value As DevExpress.Xpf.Editors.Settings.BaseEditSettings)
                SetValue(EditSettingsProperty, value)
            End Set
        End Property
        Public Shared ReadOnly CellTemplateProperty As DependencyProperty = DependencyProperty.Register("CellTemplate", GetType(DataTemplate), GetType(ColumnBase))
        Public Property CellTemplate As DataTemplate
            Get
                Return CType(GetValue(CellTemplateProperty), DataTemplate)
            End Get
            Set(value As DataTemplate)
                SetValue(CellTemplateProperty, value)
            End Set
        End Property
        Public Shared ReadOnly CellStyleProperty As DependencyProperty = DependencyProperty.Register("CellStyle", GetType(Style), GetType(ColumnBase))
        Public Property CellStyle As Style
            Get
                Return CType(GetValue(CellStyleProperty), Style)
            End Get
            Set(value As Style)
                SetValue(CellStyleProperty, value)
            End Set
        End Property
        Public Shared ReadOnly ReadOnlyProperty As DependencyProperty = DependencyProperty.Register("ReadOnly", GetType(Boolean), GetType(ColumnBase))
        Public Property [ReadOnly] As Boolean
            Get
                Return CType(GetValue(ReadOnlyProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(ReadOnlyProperty, value)
            End Set
        End Property
        Public Shared ReadOnly AllowEditingProperty As DependencyProperty = DependencyProperty.Register("AllowEditing", GetType(Boolean), GetType(ColumnBase), New PropertyMetadata(True))
        Public Property AllowEditing As Boolean
            Get
                Return CType(GetValue(AllowEditingProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(AllowEditingProperty, value)
            End Set
        End Property
        Public Property Binding As BindingBase
        Public Property DisplayMemberBinding As BindingBase
        Public Property AllowSorting As Boolean = True
        Public Property AllowAutoFilter As Boolean = True
        Public Property AllowColumnFiltering As Boolean = True
        Public Property AllowFocus As Boolean = True
        Public Property AllowBestFit As Boolean = True
        Public Property AllowAddToFilterEditor As Boolean = True
        Public Property AllowColumnMRUFilterList As Boolean = True
        Public Property SortMode As DevExpress.XtraGrid.ColumnSortMode
        Public Property SortOrder As DevExpress.Data.ColumnSortOrder
        Public Property SortIndex As Integer = -1
        Public Property GroupSortOrder As DevExpress.Data.ColumnSortOrder
        Public Property UnboundType As DevExpress.Data.UnboundColumnType
        Public Property UnboundExpression As String
        Public Property ClipboardMode As ClipboardMode
        Public Property FilterPopupMode As FilterPopupMode
        Public Property HorizontalContentAlignment As HorizontalAlignment
        Public Property IsSmart As Boolean
        Public Property ShowSmartFilters As Boolean
        Public Property ShowTotals As DevExpress.Data.SummaryItemType?
        Public Property Settings As Object
        Public Event Validate As GridCellValidationEventHandler
    End Class
    Public Class GridColumn
        Inherits ColumnBase
        Public Property GroupIndex As Integer = -1
        Public Property AllowGrouping As Boolean = True
        Public Property AllowCellMerge As Boolean?
    End Class
    Public Class GridColumnCollection
        Inherits ObservableCollection(Of GridColumn)
        Public Default Overloads ReadOnly Property Item(fieldName As String) As GridColumn
            Get
                Return Me.FirstOrDefault(Function(c) c.FieldName = fieldName)
            End Get
        End Property
    End Class
    <ContentProperty("Columns")>
    Public Class GridControlBand
        Inherits BaseColumn
        Public ReadOnly Property Columns As GridColumnCollection = New GridColumnCollection()
        Public ReadOnly Property Bands As ObservableCollection(Of GridControlBand) = New ObservableCollection(Of GridControlBand)()
    End Class
    <TypeConverter(GetType(GridColumnWidthConverter))>
    Public Structure GridColumnWidth
        Implements IEquatable(Of GridColumnWidth)
        Public Property Value As Double
        Public Property UnitType As GridColumnUnitType
        Public Sub New(value As Double, Optional unitType As GridColumnUnitType = GridColumnUnitType.Pixel)
            Me.Value = value
            Me.UnitType = unitType
        End Sub
        Public Overloads Function Equals(other As GridColumnWidth) As Boolean Implements IEquatable(Of GridColumnWidth).Equals
            Return Value.Equals(other.Value) AndAlso UnitType = other.UnitType
        End Function
        Public Shared Widening Operator CType(value As Double) As GridColumnWidth
            Return New GridColumnWidth(value)
        End Operator
        Public Shared Widening Operator CType(value As GridColumnWidth) As Double
            Return value.Value
        End Operator
    End Structure
    Public Enum GridColumnUnitType
        Pixel
        Star
    End Enum
    Public Class GridColumnWidthConverter
        Inherits TypeConverter
        Public Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As Type) As Boolean
            Return sourceType Is GetType(String) OrElse sourceType Is GetType(Double)
        End Function
        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object) As Object
            If TypeOf value Is Double Then Return New GridColumnWidth(CDbl(value))
            Dim s = CStr(value).Trim()
            If s.EndsWith("*") Then Return New GridColumnWidth(If(s.Length=1, 1.0, Double.Parse(s.TrimEnd("*"c), System.Globalization.CultureInfo.InvariantCulture)), GridColumnUnitType.Star)
            If s.Equals("Auto", StringComparison.OrdinalIgnoreCase) Then Return New GridColumnWidth(Double.NaN)
            Return New GridColumnWidth(Double.Parse(s, System.Globalization.CultureInfo.InvariantCulture))
        End Function
    End Class
    Public Class SummaryItemBase
        Inherits FrameworkContentElement
        Public Shared ReadOnly FieldNameProperty As DependencyProperty = DependencyProperty.Register("FieldName", GetType(String), GetType(SummaryItemBase))
        Public Property FieldName As String
            Get
                Return CType(GetValue(FieldNameProperty), String)
            End Get
            Set(value As String)
                SetValue(FieldNameProperty, value)
            End Set
        End Property
        Public Shared ReadOnly DisplayFormatProperty As DependencyProperty = DependencyProperty.Register("DisplayFormat", GetType(String), GetType(SummaryItemBase))
        Public Property DisplayFormat As String
            Get
                Return CType(GetValue(DisplayFormatProperty), String)
            End Get
            Set(value As String)
                SetValue(DisplayFormatProperty, value)
            End Set
        End Property
        Public Property SummaryType As DevExpress.Data.SummaryItemType
        Public Property ShowInColumn As String
        Public Property Visible As Boolean = True
    End Class
    Public Class GridSummaryItem
        Inherits SummaryItemBase
        Public Property ShowInGroupColumnFooter As String
        Public Property Alignment As GridSummaryItemAlignment
    End Class
    Public Class GridSummaryItemCollection
        Inherits ObservableCollection(Of GridSummaryItem)
    End Class
    Public Class DetailDescriptorBase
        Inherits FrameworkContentElement
    End Class
    <ContentProperty("DataControl")>
    Public Class DataControlDetailDescriptor
        Inherits DetailDescriptorBase
        Public Property ItemsSourceBinding As BindingBase
        Public Property DataControl As DataControlBase
    End Class
    Public Class DataViewBase
        Inherits Control
        ''' <summary>
        ''' In this stub, setting FocusedRowHandle changes neither FocusedRow nor the grid's
        ''' CurrentItem, and the reverse is also true, unlike the DevExpress view, which keeps them
        ''' in step.
        ''' </summary>
        Public Shared ReadOnly FocusedRowHandleProperty As DependencyProperty = DependencyProperty.Register("FocusedRowHandle", GetType(Integer), GetType(DataViewBase))
        Public Property FocusedRowHandle As Integer
            Get
                Return CType(GetValue(FocusedRowHandleProperty), Integer)
            End Get
            Set(value As Integer)
                SetValue(FocusedRowHandleProperty, value)
            End Set
        End Property
        Public Shared ReadOnly FocusedRowProperty As DependencyProperty = DependencyProperty.Register("FocusedRow", GetType(Object), GetType(DataViewBase))
        Public Property FocusedRow As Object
            Get
                Return CType(GetValue(FocusedRowProperty), Object)
            End Get
            Set(value As Object)
                SetValue(FocusedRowProperty, value)
            End Set
        End Property
        Public Shared ReadOnly AllowEditingProperty As DependencyProperty = DependencyProperty.Register("AllowEditing", GetType(Boolean), GetType(DataViewBase), New PropertyMetadata(True))
        Public Property AllowEditing As Boolean
            Get
                Return CType(GetValue(AllowEditingProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(AllowEditingProperty, value)
            End Set
        End Property
        Public Property NavigationStyle As GridViewNavigationStyle = GridViewNavigationStyle.Cell
        Public Property ShowSearchPanelMode As ShowSearchPanelMode
        Public Property SearchPanelFindFilter As DevExpress.Data.Filtering.FilterCondition
        Public Property SearchPanelNullText As String
        Public Property SearchDelay As Integer
        Public Property ShowSearchPanelCloseButton As Boolean = True
        Public Property ShowSearchPanelFindButton As Boolean
        Public Property ShowSearchPanelMRUButton As Boolean
        Public Property ShowTotalSummary As Boolean
        Public Property ShowFixedTotalSummary As Boolean
        Public Property ShowColumnHeaders As Boolean = True
        Public Property ShowFilterPanelMode As ShowFilterPanelMode
        Public Property AllowColumnFiltering As Boolean = True
        Public Property AllowFilterEditor As Boolean = True
        Public Property AllowSorting As Boolean = True
        Public Property AllowColumnMoving As Boolean = True
        Public Property AllowConditionalFormattingMenu As Boolean
        Public Property IsColumnMenuEnabled As Boolean = True
        Public Property AllowScrollAnimation As Boolean
        Public Property EnableImmediatePosting As Boolean
        Public Property ShowFocusedRectangle As Boolean
        Public Property FadeSelectionOnLostFocus As Boolean = True
        Public Property IsSynchronizedWithCurrentItem As Boolean = True
        Public Property ShowValidationAttributeErrorMessages As Boolean = True
        Public Property AllowPerPixelScrolling As Boolean
        Public Property ColumnChooserTemplate As ControlTemplate
        Public Property ActiveEditor As DevExpress.Xpf.Editors.BaseEdit
        Public Property HasValidationError As Boolean
        Public Property SearchControl As DevExpress.Xpf.Editors.SearchControl
        Public Property DataControl As DataControlBase
        Public Property AllowDragDrop As Boolean
        Public Property TotalSummaryPosition As TotalSummaryPosition = TotalSummaryPosition.Bottom
        Public ReadOnly Property FormatConditions As FormatConditionCollection = New FormatConditionCollection()
        Public ReadOnly Property Grid As GridControl
            Get
                Return TryCast(DataControl, GridControl)
            End Get
        End Property
        Public Event CellValueChanged As CellValueChangedEventHandler
        Public Event CellValueChanging As CellValueChangedEventHandler
        Public Event ShowingEditor As ShowingEditorEventHandler
        Public Event ValidateRow As GridRowValidationEventHandler
        Public Event ValidateCell As GridCellValidationEventHandler
        Public Event RowDoubleClick As RowDoubleClickEventHandler
        ''' <summary>
        ''' PostEditor, CloseEditor and both ShowEditor overloads are empty in this stub, while the
        ''' DevExpress view posts the active editor's value to the cell, closes the editor or opens
        ''' one for the focused cell.
        ''' </summary>
        Public Sub PostEditor()
        End Sub
        Public Sub CloseEditor()
        End Sub
        Public Sub ShowEditor()
        End Sub
        Public Sub ShowEditor(selectAll As Boolean)
        End Sub
        ''' <summary>
        ''' Every CommitEditing overload returns True without doing anything in this stub, unlike
        ''' the DevExpress view, which returns False when row or cell validation fails and keeps the
        ''' row in edit mode.
        ''' </summary>
        Public Function CommitEditing() As Boolean
            Return True
        End Function
        Public Function CommitEditing(forceCommit As Boolean) As Boolean
            Return True
        End Function
        Public Function CommitEditing(forceCommit As Boolean, forceUpdateRow As Boolean) As Boolean
            Return True
        End Function
        Public Sub CancelRowEdit()
        End Sub
        Public Sub MoveNextCell()
        End Sub
        ''' <summary>
        ''' ExportToPdf creates no file at the given path in this stub, while the DevExpress view
        ''' writes the grid's content there as a PDF document.
        ''' </summary>
        Public Sub ExportToPdf(filePath As String)
        End Sub
        ''' <summary>
        ''' Print and ShowSearchPanel are empty in this stub, while the DevExpress view prints its
        ''' content and shows the search panel.
        ''' </summary>
        Public Sub Print()
        End Sub
        Public Sub ShowSearchPanel(selectAll As Boolean)
        End Sub
    End Class
    Public Class GridViewBase
        Inherits DataViewBase
        Public Event CanSelectRow As CanSelectRowEventHandler
        Public Event CanUnselectRow As CanUnselectRowEventHandler
        Public Event RowUpdated As RowEventHandler
        Public Event RowCanceled As RowEventHandler
        Public Property ShowGroupPanel As Boolean = True
        Public Property AllowGrouping As Boolean = True
        Public Property ShowGroupedColumns As Boolean
        Public Property GroupPanelText As String
        Public Property AllowFixedGroups As Boolean?
        Public Property AutoExpandAllGroups As Boolean
        Public Property AllowCascadeUpdate As Boolean
        Public Property ShowGroupFooters As Boolean
        ''' <summary>
        ''' Both AddNewRow overloads do nothing in this stub, so no row is added and InitNewRow is
        ''' never raised, unlike the DevExpress view, which adds a new row and raises InitNewRow for
        ''' it.
        ''' </summary>
        Public Sub AddNewRow()
        End Sub
        Public Sub AddNewRow(focusNewRow As Boolean)
        End Sub
    End Class
    <ContentProperty("Columns")>
    Public Class TableView
        Inherits GridViewBase
        Public Event InitNewRow As InitNewRowEventHandler
        Public ReadOnly Property Columns As GridColumnCollection = New GridColumnCollection()
        Public Property KeyFieldName As String
        Public Property UseDefaultRowAnimation As Boolean
        Public Property AutoWidth As Boolean
        Public Property ShowAutoFilterRow As Boolean
        Public Shared ReadOnly NewItemRowPositionProperty As DependencyProperty = DependencyProperty.Register("NewItemRowPosition", GetType(NewItemRowPosition), GetType(TableView))
        Public Property NewItemRowPosition As NewItemRowPosition
            Get
                Return CType(GetValue(NewItemRowPositionProperty), NewItemRowPosition)
            End Get
            Set(value As NewItemRowPosition)
                SetValue(NewItemRowPositionProperty, value)
            End Set
        End Property
        Public Property ShowIndicator As Boolean = True
        Public Property ShowCheckBoxSelectorColumn As Boolean
        Public Property ShowHorizontalLines As Boolean = True
        Public Property ShowVerticalLines As Boolean = True
        Public Property AllowResizing As Boolean = True
        Public Property AllowBestFit As Boolean = True
        Public Property AllowHorizontalScrollingVirtualization As Boolean = True
        Public Property BestFitArea As BestFitArea
        Public Property BestFitMaxRowCount As Integer = -1
        Public Property BestFitMode As BestFitMode
        Public Property ShowBandsPanel As Boolean = True
        Public Property UseLightweightTemplates As UseLightweightTemplates?
        Public Property ShowFilterInFixedColumn As Boolean
        Public Property MultiSelectMode As TableViewSelectMode
        Public Property RowMinHeight As Double
        Public Property EditFormColumnCount As Integer = 3
        Public Property EditFormShowMode As EditFormShowMode
        Public Property ShowUpdateRowButtons As ShowUpdateRowButtons
        Public Property FixedLineWidth As Double = 1
        Public Property HorizontalScrollbarVisibility As ScrollBarVisibility
        Public Property VerticalScrollbarVisibility As ScrollBarVisibility
        Public Property EnterMoveNextColumn As Boolean
        Public Property AllowDistinctValuesInFilter As Boolean = True
        Public Property DataFetchRowCount As Boolean
        Public Property AllowColumnResizing As Boolean = True
        Public Property AllowFocusedRowChanged As Boolean = True
        Public Property IndicatorWidth As Double = 17
        Public Property AllowDragDropSort As Boolean
    End Class
    Public Class GridTableView
        Inherits TableView
    End Class
    Public Class FormatConditionBase
        Inherits DependencyObject
        Public Property FieldName As String
        Public Property Expression As String
        Public Property ApplyToRow As Boolean
        Public Property PredefinedFormatName As String
        Public Property Format As DevExpress.Xpf.Core.ConditionalFormatting.Format
        Public Property IsEnabled As Boolean = True
    End Class
    <ContentProperty("Format")>
    Public Class FormatCondition
        Inherits FormatConditionBase
        Public Property ValueRule As ConditionRule
        Public Property Background As Brush
        Public Property Foreground As Brush
    End Class
    Public Class FormatConditionCollection
        Inherits ObservableCollection(Of FormatConditionBase)
    End Class
    Public Enum ConditionRule
        None
        Equal
        NotEqual
        Between
        NotBetween
        Less
        Greater
        GreaterOrEqual
        LessOrEqual
        Expression
    End Enum
    Public Class StyleSettings
        Inherits DependencyObject
    End Class
    Public Class StackFilterMVVMBehavior
        Public Shared ReadOnly AssociatedLayoutControlProperty As DependencyProperty = DependencyProperty.RegisterAttached("AssociatedLayoutControl", GetType(Object), GetType(StackFilterMVVMBehavior))
        Public Shared Function GetAssociatedLayoutControl(element As DependencyObject) As Object
            Return CType(element.GetValue(AssociatedLayoutControlProperty), Object)
        End Function
        Public Shared Sub SetAssociatedLayoutControl(element As DependencyObject, value As Object)
            element.SetValue(AssociatedLayoutControlProperty, value)
        End Sub
    End Class
    Public Class RowControl
        Inherits ContentControl
        Public Shared ReadOnly IsSelectedProperty As DependencyProperty = DependencyProperty.Register("IsSelected", GetType(Boolean), GetType(RowControl))
        Public Property IsSelected As Boolean
            Get
                Return CType(GetValue(IsSelectedProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(IsSelectedProperty, value)
            End Set
        End Property
    End Class
    Public Class ColumnHeaderControl
        Inherits ContentControl
    End Class
    Public Class ColumnChooserControl
        Inherits Control
        Public Property DataControl As DataControlBase
    End Class
    Public Class GridRowCommand
        Public Shared ReadOnly Property TOUCH_ShowSearchPanel As RoutedCommand = New RoutedCommand("TOUCH_ShowSearchPanel", GetType(GridRowCommand))
    End Class
    Public Class RowData
        Inherits DependencyObject
        Public Property Row As Object
        Public Property RowHandle As RowHandle
        Public Property IsSelected As Boolean
        Public Property View As DataViewBase
        Public Property Level As Integer
    End Class
    Public Class RowHandle
        Public Property Value As Integer
    End Class
    Public Class GridColumnData
        Inherits DependencyObject
        Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(Object), GetType(GridColumnData))
        Public Property Value As Object
            Get
                Return CType(GetValue(ValueProperty), Object)
            End Get
            Set(value As Object)
                SetValue(ValueProperty, value)
            End Set
        End Property
        Public Property Column As GridColumn
        Public Property Data As Object
        Public Property RowData As RowData
        Public Property View As DataViewBase
    End Class
    Public Class GridCellData
        Inherits GridColumnData
        Public Property IsSelected As Boolean
        Public ReadOnly Property Row As Object
            Get
                Return If(RowData Is Nothing, Nothing, RowData.Row)
            End Get
        End Property
    End Class
    Public Class EditGridCellData
        Inherits GridCellData
        Public Property Editor As DevExpress.Xpf.Editors.BaseEdit
    End Class
    Public Class CellValue
        Public Property Column As GridColumn
        Public Property [Property] As String
        Public Property Value As Object
    End Class
    Public Enum AutoGenerateColumnsMode
        None
        AddNew
        RemoveOld
        KeepOld
    End Enum
    Public Enum MultiSelectMode
        None
        Row
        MultipleRow
        Cell
        MultiRow
    End Enum
    Public Enum TableViewSelectMode
        None
        Row
        Cell
    End Enum
    Public Enum ClipboardMode
        [Default]
        PlainText
        Formatted
        [Text]
    End Enum
    Public Enum NewItemRowPosition
        None
        Top
        Bottom
    End Enum
    Public Enum ShowSearchPanelMode
        [Default]
        Always
        Never
        HotKey
    End Enum
    Public Enum ShowFilterPanelMode
        [Default]
        ShowAlways
        Never
    End Enum
    Public Enum GridViewNavigationStyle
        None
        Row
        Cell
    End Enum
    Public Enum TotalSummaryPosition
        None
        Top
        Bottom
    End Enum
    <Flags>
    Public Enum BestFitArea
        None = 0
        Header = 1
        Rows = 2
        TotalSummary = 4
        GroupSummary = 8
        All = 15
        Both = 3
    End Enum
    Public Enum BestFitMode
        [Default]
        AllRows
        VisibleRows
        DistinctValues
        Smart
        CurrentPageRows
    End Enum
    <Flags>
    Public Enum UseLightweightTemplates
        None = 0
        Row = 1
        GroupRow = 2
        GroupFooterRow = 4
        All = 7
    End Enum
    Public Enum EditFormShowMode
        None
        Dialog
        Inline
        InlineHideRow
    End Enum
    Public Enum ShowUpdateRowButtons
        Never
        OnCellEditorOpen
        OnCellValueChange
        None
    End Enum
    Public Enum GridSummaryItemAlignment
        [Default]
        Left
        Right
        Far
    End Enum
    Public Enum FilterPopupMode
        [Default]
        List
        CheckedList
        Custom
        [Date]
        DateAlt
        DateSmart
        Excel
    End Enum
    Public Class RowEventArgs
        Inherits RoutedEventArgs
        Public Property RowHandle As Integer
        Public Property Row As Object
    End Class
    Public Class CellValueEventArgs
        Inherits RowEventArgs
        Public Property Column As GridColumn
        Public Property Value As Object
        Public Property Cell As CellValue
    End Class
    Public Class CellValueChangedEventArgs
        Inherits CellValueEventArgs
        Public Property OldValue As Object
    End Class
    Public Class CurrentItemChangedEventArgs
        Inherits RoutedEventArgs
    End Class
    Public Class RowDoubleClickEventArgs
        Inherits RoutedEventArgs
    End Class
    Public Class InitNewRowEventArgs
        Inherits RowEventArgs
    End Class
    Public Class ShowingEditorEventArgs
        Inherits CellValueEventArgs
        Public Property Cancel As Boolean
    End Class
    Public Class GridRowValidationEventArgs
        Inherits DevExpress.Xpf.Editors.ValidationEventArgs
        Public Property RowHandle As Integer
        Public Property Row As Object
    End Class
    Public Class GridCellValidationEventArgs
        Inherits GridRowValidationEventArgs
        Public Property Column As GridColumn
        Public Property Cell As CellValue
    End Class
    Public Class GridSelectionChangedEventArgs
        Inherits RoutedEventArgs
        Public Property Action As System.Collections.Specialized.NotifyCollectionChangedAction
    End Class
    Public Class CanSelectRowEventArgs
        Inherits RowEventArgs
        Public Property CanSelectRow As Boolean = True
    End Class
    Public Class CanUnselectRowEventArgs
        Inherits RowEventArgs
        Public Property CanUnselectRow As Boolean = True
    End Class
    Public Delegate Sub CellValueChangedEventHandler(sender As Object, e As CellValueChangedEventArgs)
    Public Delegate Sub CurrentItemChangedEventHandler(sender As Object, e As CurrentItemChangedEventArgs)
    Public Delegate Sub RowDoubleClickEventHandler(sender As Object, e As RowDoubleClickEventArgs)
    Public Delegate Sub InitNewRowEventHandler(sender As Object, e As InitNewRowEventArgs)
    Public Delegate Sub ShowingEditorEventHandler(sender As Object, e As ShowingEditorEventArgs)
    Public Delegate Sub GridRowValidationEventHandler(sender As Object, e As GridRowValidationEventArgs)
    Public Delegate Sub GridCellValidationEventHandler(sender As Object, e As GridCellValidationEventArgs)
    Public Delegate Sub RowEventHandler(sender As Object, e As RowEventArgs)
    Public Delegate Sub GridSelectionChangedEventHandler(sender As Object, e As GridSelectionChangedEventArgs)
    Public Delegate Sub CanSelectRowEventHandler(sender As Object, e As CanSelectRowEventArgs)
    Public Delegate Sub CanUnselectRowEventHandler(sender As Object, e As CanUnselectRowEventArgs)
End Namespace

Namespace DevExpress.Xpf.Grid.LookUp
    Public Class LookUpEdit
        Inherits DevExpress.Xpf.Editors.LookUpEditBase
        Public Property AutoPopulateColumns As Boolean = True
    End Class
End Namespace
