' Compile-level stand-in for DevExpress layout control (DevExpress.Xpf.LayoutControl): only the types and members that VelreRex
' and its libraries use; members keep state, events can be raised, nothing else.

Namespace DevExpress.Xpf.LayoutControl
    ''' <summary>
    ''' Adds no measuring or arranging to Panel, so in this stub the group, and every type built on
    ''' it, reports a zero desired size and lays out none of its children. A DevExpress LayoutGroup
    ''' arranges its items along Orientation and draws the header or tabs chosen by View.
    ''' </summary>
    Public Class LayoutGroup
        Inherits Panel
        Public Shared ReadOnly HeaderProperty As DependencyProperty = DependencyProperty.Register("Header", GetType(Object), GetType(LayoutGroup))
        Public Property Header As Object
            Get
                Return CType(GetValue(HeaderProperty), Object)
            End Get
            Set(value As Object)
                SetValue(HeaderProperty, value)
            End Set
        End Property
        Public Shared ReadOnly HeaderTemplateProperty As DependencyProperty = DependencyProperty.Register("HeaderTemplate", GetType(DataTemplate), GetType(LayoutGroup))
        Public Property HeaderTemplate As DataTemplate
            Get
                Return CType(GetValue(HeaderTemplateProperty), DataTemplate)
            End Get
            Set(value As DataTemplate)
                SetValue(HeaderTemplateProperty, value)
            End Set
        End Property
        Public Shared ReadOnly SeparatorBrushProperty As DependencyProperty = DependencyProperty.Register("SeparatorBrush", GetType(Brush), GetType(LayoutGroup))
        Public Property SeparatorBrush As Brush
            Get
                Return CType(GetValue(SeparatorBrushProperty), Brush)
            End Get
            Set(value As Brush)
                SetValue(SeparatorBrushProperty, value)
            End Set
        End Property
        Public Shared ReadOnly OrientationProperty As DependencyProperty = DependencyProperty.Register("Orientation", GetType(Orientation), GetType(LayoutGroup), New PropertyMetadata(Orientation.Horizontal))
        Public Property Orientation As Orientation
            Get
                Return CType(GetValue(OrientationProperty), Orientation)
            End Get
            Set(value As Orientation)
                SetValue(OrientationProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' View, ItemSpace and the other plain properties from here down are CLR properties in this
        ''' stub, so a XAML binding or style setter aimed at them fails. In DevExpress, View and
        ''' ItemSpace are dependency properties.
        ''' </summary>
        Public Property View As LayoutGroupView
        Public Property ItemSpace As Double = 4.0
        Public Property IsCollapsible As Boolean
        Public Property GroupBoxDisplayMode As GroupBoxDisplayMode
        Public Property ItemLabelsAlignment As LayoutItemLabelsAlignment
        Public Property Padding As Thickness
        Public Property BorderThickness As Thickness
        Public Property BorderBrush As Brush
        Public Property ShowBorder As Boolean = True
        Public Property GroupBoxStyle As Style
        Public Property ItemContainerStyle As Style
        Public Property CaptionLocation As LayoutItemLabelPosition
        Public Property LabelPosition As LayoutItemLabelPosition
        Public Property EntireGroupExpander As Boolean
        Public Property HorizontalHeaderContentAlignment As HorizontalAlignment
        Public Property ScrollBars As ScrollBars
        Public Property SelectedTabIndex As Integer
        Public ReadOnly Property ColumnDefinitions As ObservableCollection(Of ColumnDefinition) = New ObservableCollection(Of ColumnDefinition)()
        Public Event Collapsed As EventHandler
    End Class
    Public Class LayoutControl
        Inherits LayoutGroup
        Public Property AllowItemSizing As Boolean
        Public Property AllowSelection As Boolean = True
        Public Property HorizontalContentAlignment As HorizontalAlignment
        Public Property VerticalContentAlignment As VerticalAlignment
        Public Shared ReadOnly AllowHorizontalSizingProperty As DependencyProperty = DependencyProperty.RegisterAttached("AllowHorizontalSizing", GetType(Boolean), GetType(LayoutControl))
        Public Shared Function GetAllowHorizontalSizing(element As DependencyObject) As Boolean
            Return CType(element.GetValue(AllowHorizontalSizingProperty), Boolean)
        End Function
        Public Shared Sub SetAllowHorizontalSizing(element As DependencyObject, value As Boolean)
            element.SetValue(AllowHorizontalSizingProperty, value)
        End Sub
        Public Shared ReadOnly AllowVerticalSizingProperty As DependencyProperty = DependencyProperty.RegisterAttached("AllowVerticalSizing", GetType(Boolean), GetType(LayoutControl))
        Public Shared Function GetAllowVerticalSizing(element As DependencyObject) As Boolean
            Return CType(element.GetValue(AllowVerticalSizingProperty), Boolean)
        End Function
        Public Shared Sub SetAllowVerticalSizing(element As DependencyObject, value As Boolean)
            element.SetValue(AllowVerticalSizingProperty, value)
        End Sub
        Public Shared ReadOnly ItemHeightProperty As DependencyProperty = DependencyProperty.RegisterAttached("ItemHeight", GetType(String), GetType(LayoutControl))
        Public Shared Function GetItemHeight(element As DependencyObject) As String
            Return CType(element.GetValue(ItemHeightProperty), String)
        End Function
        Public Shared Sub SetItemHeight(element As DependencyObject, value As String)
            element.SetValue(ItemHeightProperty, value)
        End Sub
        Public Shared ReadOnly DockProperty As DependencyProperty = DependencyProperty.RegisterAttached("Dock", GetType(Dock), GetType(LayoutControl))
        Public Shared Function GetDock(element As DependencyObject) As Dock
            Return CType(element.GetValue(DockProperty), Dock)
        End Function
        Public Shared Sub SetDock(element As DependencyObject, value As Dock)
            element.SetValue(DockProperty, value)
        End Sub
        Public Shared ReadOnly FieldNameProperty As DependencyProperty = DependencyProperty.RegisterAttached("FieldName", GetType(String), GetType(LayoutControl))
        Public Shared Function GetFieldName(element As DependencyObject) As String
            Return CType(element.GetValue(FieldNameProperty), String)
        End Function
        Public Shared Sub SetFieldName(element As DependencyObject, value As String)
            element.SetValue(FieldNameProperty, value)
        End Sub
    End Class
    Public Class DockLayoutControl
        Inherits LayoutGroup
        Public Shared ReadOnly DockProperty As DependencyProperty = DependencyProperty.RegisterAttached("Dock", GetType(Dock), GetType(DockLayoutControl))
        Public Shared Function GetDock(element As DependencyObject) As Dock
            Return CType(element.GetValue(DockProperty), Dock)
        End Function
        Public Shared Sub SetDock(element As DependencyObject, value As Dock)
            element.SetValue(DockProperty, value)
        End Sub
        Public Shared ReadOnly AllowHorizontalSizingProperty As DependencyProperty = DependencyProperty.RegisterAttached("AllowHorizontalSizing", GetType(Boolean), GetType(DockLayoutControl))
        Public Shared Function GetAllowHorizontalSizing(element As DependencyObject) As Boolean
            Return CType(element.GetValue(AllowHorizontalSizingProperty), Boolean)
        End Function
        Public Shared Sub SetAllowHorizontalSizing(element As DependencyObject, value As Boolean)
            element.SetValue(AllowHorizontalSizingProperty, value)
        End Sub
        Public Shared ReadOnly AllowVerticalSizingProperty As DependencyProperty = DependencyProperty.RegisterAttached("AllowVerticalSizing", GetType(Boolean), GetType(DockLayoutControl))
        Public Shared Function GetAllowVerticalSizing(element As DependencyObject) As Boolean
            Return CType(element.GetValue(AllowVerticalSizingProperty), Boolean)
        End Function
        Public Shared Sub SetAllowVerticalSizing(element As DependencyObject, value As Boolean)
            element.SetValue(AllowVerticalSizingProperty, value)
        End Sub
    End Class
    Public Class LayoutGroupBox
        Inherits LayoutGroup
    End Class
    Public Class GroupBox
        Inherits System.Windows.Controls.GroupBox
        Public Property State As GroupBoxState
    End Class
    Public Enum GroupBoxState
        Normal
        Minimized
        Maximized
    End Enum
    Public Class LayoutItem
        Inherits ContentControl
        ''' <summary>
        ''' Label is stored but never shown, because this ContentControl's default template displays
        ''' only Content. A DevExpress LayoutItem draws its label beside the content.
        ''' </summary>
        Public Shared ReadOnly LabelProperty As DependencyProperty = DependencyProperty.Register("Label", GetType(Object), GetType(LayoutItem))
        Public Property Label As Object
            Get
                Return CType(GetValue(LabelProperty), Object)
            End Get
            Set(value As Object)
                SetValue(LabelProperty, value)
            End Set
        End Property
        Public Property LabelPosition As LayoutItemLabelPosition
        Public Property LabelHorizontalAlignment As HorizontalAlignment
        Public Property LabelVerticalAlignment As VerticalAlignment = VerticalAlignment.Center
        Public Property ShowLabel As Boolean = True
        Public Shared ReadOnly CaptionTemplateProperty As DependencyProperty = DependencyProperty.RegisterAttached("CaptionTemplate", GetType(DataTemplate), GetType(LayoutItem))
        Public Shared Function GetCaptionTemplate(element As DependencyObject) As DataTemplate
            Return CType(element.GetValue(CaptionTemplateProperty), DataTemplate)
        End Function
        Public Shared Sub SetCaptionTemplate(element As DependencyObject, value As DataTemplate)
            element.SetValue(CaptionTemplateProperty, value)
        End Sub
    End Class
    Public Class EmptySpaceItem
        Inherits Control
    End Class
    Public Class ColumnDefinition
        Inherits DependencyObject
        Public Property Width As GridLength = New GridLength(1, GridUnitType.Star)
        Public Property MinWidth As Double
        Public Property MaxWidth As Double = Double.PositiveInfinity
    End Class
    Public Class LayoutColors
        Public Shared ReadOnly Property SeparatorBrushKey As ComponentResourceKey = New ComponentResourceKey(GetType(LayoutColors), "SeparatorBrush")
        Public Shared ReadOnly Property BackgroundPanelBrushKey As ComponentResourceKey = New ComponentResourceKey(GetType(LayoutColors), "BackgroundPanelBrush")
    End Class
    Public Enum LayoutGroupView
        Group
        GroupBox
        Tabs
    End Enum
    Public Enum GroupBoxDisplayMode
        [Default]
        Light
        Normal
    End Enum
    Public Enum LayoutItemLabelsAlignment
        [Default]
        Local
    End Enum
    Public Enum LayoutItemLabelPosition
        Left
        Top
    End Enum
    Public Enum ScrollBars
        None
        Auto
    End Enum
    Public Enum Dock
        None
        Left
        Top
        Right
        Bottom
        Client
    End Enum
End Namespace
