' Compile-level stand-in for DevExpress docking (DevExpress.Xpf.Docking): only the types and members that VelreRex
' and its libraries use; members keep state, events can be raised, nothing else.

Namespace DevExpress.Xpf.Docking
    Public Class BaseLayoutItem
        Inherits ContentControl
        Public Shared ReadOnly CaptionProperty As DependencyProperty = DependencyProperty.Register("Caption", GetType(Object), GetType(BaseLayoutItem))
        Public Property Caption As Object
            Get
                Return CType(GetValue(CaptionProperty), Object)
            End Get
            Set(value As Object)
                SetValue(CaptionProperty, value)
            End Set
        End Property
        Public Shared ReadOnly CaptionImageProperty As DependencyProperty = DependencyProperty.Register("CaptionImage", GetType(ImageSource), GetType(BaseLayoutItem))
        Public Property CaptionImage As ImageSource
            Get
                Return CType(GetValue(CaptionImageProperty), ImageSource)
            End Get
            Set(value As ImageSource)
                SetValue(CaptionImageProperty, value)
            End Set
        End Property
        Public Shared ReadOnly IsActiveProperty As DependencyProperty = DependencyProperty.Register("IsActive", GetType(Boolean), GetType(BaseLayoutItem))
        Public Property IsActive As Boolean
            Get
                Return CType(GetValue(IsActiveProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(IsActiveProperty, value)
            End Set
        End Property
        Public Property AllowClose As Boolean = True
        Public Property AllowDrag As Boolean = True
        Public Property AllowFloat As Boolean = True
        Public Property AllowAnimation As Boolean
        Public Property AllowGlyphAnimation As Boolean
        Public Property ItemHeight As GridLength = New GridLength(1, GridUnitType.Star)
        Friend _parent As LayoutGroup
        Public Shadows ReadOnly Property Parent As LayoutGroup
            Get
                Return _parent
            End Get
        End Property
        Public Property IsClosed As Boolean
        Public Property CaptionTemplate As DataTemplate
        Public Property Description As String
    End Class
    Public Class ContentItem
        Inherits BaseLayoutItem
    End Class
    Public Class LayoutPanel
        Inherits ContentItem
        Public Property ShowBorder As Boolean = True
    End Class
    Public Class DocumentPanel
        Inherits LayoutPanel
    End Class
    <ContentProperty("Items")>
    Public Class LayoutGroup
        Inherits BaseLayoutItem
        Public Shared ReadOnly OrientationProperty As DependencyProperty = DependencyProperty.Register("Orientation", GetType(Orientation), GetType(LayoutGroup), New PropertyMetadata(Orientation.Horizontal))
        Public Property Orientation As Orientation
            Get
                Return CType(GetValue(OrientationProperty), Orientation)
            End Get
            Set(value As Orientation)
                SetValue(OrientationProperty, value)
            End Set
        End Property
        Public ReadOnly Property Items As BaseLayoutItemCollection
        Public Sub New()
            Items = New BaseLayoutItemCollection(Me)
        End Sub
        Public Property SelectedTabIndex As Integer
        Public Sub Add(item As BaseLayoutItem)
            Items.Add(item)
        End Sub
        Public Function Remove(item As BaseLayoutItem) As Boolean
            Return Items.Remove(item)
        End Function
    End Class
    Public Class TabbedGroup
        Inherits LayoutGroup
    End Class
    Public Class DocumentGroup
        Inherits TabbedGroup
    End Class
    Public Class AutoHideGroup
        Inherits LayoutGroup
        Public Property DockType As Dock
    End Class
    Public Class BaseLayoutItemCollection
        Inherits ObservableCollection(Of BaseLayoutItem)
        Private ReadOnly _owner As LayoutGroup
        Public Sub New(owner As LayoutGroup)
            _owner = owner
        End Sub
        ''' <summary>
        ''' InsertItem and RemoveItem keep each item's Parent pointing at the owning group. Clear is
        ''' not overridden, so it leaves Parent set on the removed items.
        ''' </summary>
        Protected Overrides Sub InsertItem(index As Integer, item As BaseLayoutItem)
            item._parent = _owner
            MyBase.InsertItem(index, item)
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            Me(index)._parent = Nothing
            MyBase.RemoveItem(index)
        End Sub
    End Class
    Public Interface IDockController
        Function Activate(item As BaseLayoutItem) As Boolean
        Function Close(item As BaseLayoutItem) As Boolean
        Function RemovePanel(panel As LayoutPanel) As Boolean
        Function Dock(item As BaseLayoutItem) As Boolean
        Function AddDocumentPanel(group As DocumentGroup) As DocumentPanel
    End Interface
    Public Class DockController
        Implements IDockController
        Public Property Container As DockLayoutManager
        Public Function Activate(item As BaseLayoutItem) As Boolean Implements IDockController.Activate
            item.IsActive = True
            Return True
        End Function
        ''' <summary>
        ''' Close only sets IsClosed. Nothing here raises DockLayoutManager.DockItemClosing or takes
        ''' the item out of its group, whereas in DevExpress closing an item raises DockItemClosing
        ''' and removes the item from the visible layout.
        ''' </summary>
        Public Function Close(item As BaseLayoutItem) As Boolean Implements IDockController.Close
            item.IsClosed = True
            Return True
        End Function
        ''' <summary>
        ''' RemovePanel gives False for a panel with no parent group. Parent is set only through
        ''' BaseLayoutItemCollection, by adding the panel to a LayoutGroup's Items.
        ''' </summary>
        Public Function RemovePanel(panel As LayoutPanel) As Boolean Implements IDockController.RemovePanel
            Return panel.Parent IsNot Nothing AndAlso panel.Parent.Remove(panel)
        End Function
        ''' <summary>
        ''' Dock always returns True and changes nothing in the layout, unlike DevExpress, which
        ''' docks the item into the layout.
        ''' </summary>
        Public Function Dock(item As BaseLayoutItem) As Boolean Implements IDockController.Dock
            Return True
        End Function
        Public Function AddDocumentPanel(group As DocumentGroup) As DocumentPanel Implements IDockController.AddDocumentPanel
            Dim p As New DocumentPanel()
            group.Add(p)
            Return p
        End Function
    End Class
    <ContentProperty("LayoutRoot")>
    Public Class DockLayoutManager
        Inherits Control
        Public Shared ReadOnly LayoutRootProperty As DependencyProperty = DependencyProperty.Register("LayoutRoot", GetType(LayoutGroup), GetType(DockLayoutManager))
        Public Property LayoutRoot As LayoutGroup
            Get
                Return CType(GetValue(LayoutRootProperty), LayoutGroup)
            End Get
            Set(value As LayoutGroup)
                SetValue(LayoutRootProperty, value)
            End Set
        End Property
        Public ReadOnly Property AutoHideGroups As ObservableCollection(Of AutoHideGroup) = New ObservableCollection(Of AutoHideGroup)()
        Public Event DockItemClosing As ItemCancelEventHandler
        Private ReadOnly _dockController As New DockController() With {.Container = Me}
        Public ReadOnly Property DockController As IDockController
            Get
                Return _dockController
            End Get
        End Property
        Public Shared ReadOnly DockLayoutManagerProperty As DependencyProperty = DependencyProperty.RegisterAttached("DockLayoutManager", GetType(DockLayoutManager), GetType(DockLayoutManager))
        Public Shared Function GetDockLayoutManager(element As DependencyObject) As DockLayoutManager
            Return CType(element.GetValue(DockLayoutManagerProperty), DockLayoutManager)
        End Function
        Public Shared Sub SetDockLayoutManager(element As DependencyObject, value As DockLayoutManager)
            element.SetValue(DockLayoutManagerProperty, value)
        End Sub
    End Class
    Public Class ItemCancelEventArgs
        Inherits System.ComponentModel.CancelEventArgs
        Public Property Item As BaseLayoutItem
    End Class
    Public Delegate Sub ItemCancelEventHandler(sender As Object, e As ItemCancelEventArgs)
End Namespace
