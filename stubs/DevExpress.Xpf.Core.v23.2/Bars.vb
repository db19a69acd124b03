' Compile-level stand-in for DevExpress bars and menus (DevExpress.Xpf.Bars): only the types and members that VelreRex
' and its libraries use; members keep state, events can be raised, nothing else.

Namespace DevExpress.Xpf.Bars
    Public Class BarItem
        Inherits FrameworkContentElement
        Public Shared ReadOnly ContentProperty As DependencyProperty = DependencyProperty.Register("Content", GetType(Object), GetType(BarItem))
        Public Property Content As Object
            Get
                Return CType(GetValue(ContentProperty), Object)
            End Get
            Set(value As Object)
                SetValue(ContentProperty, value)
            End Set
        End Property
        Public Shared ReadOnly CommandProperty As DependencyProperty = DependencyProperty.Register("Command", GetType(ICommand), GetType(BarItem))
        Public Property Command As ICommand
            Get
                Return CType(GetValue(CommandProperty), ICommand)
            End Get
            Set(value As ICommand)
                SetValue(CommandProperty, value)
            End Set
        End Property
        Public Shared ReadOnly CommandParameterProperty As DependencyProperty = DependencyProperty.Register("CommandParameter", GetType(Object), GetType(BarItem))
        Public Property CommandParameter As Object
            Get
                Return CType(GetValue(CommandParameterProperty), Object)
            End Get
            Set(value As Object)
                SetValue(CommandParameterProperty, value)
            End Set
        End Property
        Public Shared ReadOnly GlyphProperty As DependencyProperty = DependencyProperty.Register("Glyph", GetType(ImageSource), GetType(BarItem))
        Public Property Glyph As ImageSource
            Get
                Return CType(GetValue(GlyphProperty), ImageSource)
            End Get
            Set(value As ImageSource)
                SetValue(GlyphProperty, value)
            End Set
        End Property
        Public Shared ReadOnly IsVisibleProperty As DependencyProperty = DependencyProperty.Register("IsVisible", GetType(Boolean), GetType(BarItem), New PropertyMetadata(True))
        Public Property IsVisible As Boolean
            Get
                Return CType(GetValue(IsVisibleProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(IsVisibleProperty, value)
            End Set
        End Property
        Public Property Description As Object
        Public Property Alignment As BarItemAlignment
        Public Event ItemClick As ItemClickEventHandler
        Public Sub PerformClick()
            ' Only the item's own ItemClick is raised here, with a null link. DevExpress also
            ' raises BarManager.ItemClick for a click on any item of the manager, and this stub
            ' never raises that event.
            RaiseEvent ItemClick(Me, New ItemClickEventArgs(Me, Nothing))
        End Sub
    End Class
    Public Class BarButtonItem
        Inherits BarItem
    End Class
    Public Class BarCheckItem
        Inherits BarButtonItem
        Public Shared ReadOnly IsCheckedProperty As DependencyProperty = DependencyProperty.Register("IsChecked", GetType(Boolean?), GetType(BarCheckItem), New PropertyMetadata(CType(False, Boolean?)))
        Public Property IsChecked As Boolean?
            Get
                Return CType(GetValue(IsCheckedProperty), Boolean?)
            End Get
            Set(value As Boolean?)
                SetValue(IsCheckedProperty, value)
            End Set
        End Property
        Public Property GroupIndex As Integer
        ''' <summary>
        ''' This stub never raises CheckedChanged, because setting IsChecked only stores the value.
        ''' DevExpress raises it when the check state of the item changes.
        ''' </summary>
        Public Event CheckedChanged As ItemClickEventHandler
    End Class
    Public Class BarStaticItem
        Inherits BarItem
        Public Property ShowBorder As Boolean = True
    End Class
    <ContentProperty("Items")>
    Public Class BarSubItem
        Inherits BarItem
        Public ReadOnly Property Items As ObservableCollection(Of Object) = New ObservableCollection(Of Object)()
        Public ReadOnly Property ItemLinks As BarItemLinkCollection = New BarItemLinkCollection()
    End Class
    Public Class BarEditItem
        Inherits BarItem
        Public Shared ReadOnly EditValueProperty As DependencyProperty = DependencyProperty.Register("EditValue", GetType(Object), GetType(BarEditItem))
        Public Property EditValue As Object
            Get
                Return CType(GetValue(EditValueProperty), Object)
            End Get
            Set(value As Object)
                SetValue(EditValueProperty, value)
            End Set
        End Property
        Public Property EditSettings As DevExpress.Xpf.Editors.Settings.BaseEditSettings
        Public Property EditWidth As Double = Double.NaN
        ''' <summary>
        ''' This stub never raises EditValueChanged, because EditValue is a plain dependency
        ''' property with no change callback. DevExpress raises it when the edit value changes.
        ''' </summary>
        Public Event EditValueChanged As RoutedEventHandler
    End Class
    Public Enum BarItemAlignment
        [Default]
        Near
        Far
    End Enum
    Public Class BarItemLinkBase
        Inherits FrameworkContentElement
    End Class
    Public Class BarItemLink
        Inherits BarItemLinkBase
        Public Property BarItemName As String
        Public Property Item As BarItem
    End Class
    Public Class BarButtonItemLink
        Inherits BarItemLink
    End Class
    Public Class BarCheckItemLink
        Inherits BarButtonItemLink
    End Class
    Public Class BarItemLinkCollection
        Inherits ObservableCollection(Of BarItemLinkBase)
    End Class
    Public Class BarItemCollection
        Inherits ObservableCollection(Of Object)
    End Class
    Public Class CommonBarItemCollection
        Inherits ObservableCollection(Of Object)
    End Class
    Public Class ItemClickEventArgs
        Inherits RoutedEventArgs
        Public Property Item As BarItem
        Public Property Link As BarItemLinkBase
        Public Sub New(item As BarItem, link As BarItemLinkBase)
            Me.Item = item
            Me.Link = link
        End Sub
    End Class
    Public Delegate Sub ItemClickEventHandler(sender As Object, e As ItemClickEventArgs)
    <ContentProperty("ItemLinks")>
    Public Class Bar
        Inherits FrameworkContentElement
        Public Shared ReadOnly CaptionProperty As DependencyProperty = DependencyProperty.Register("Caption", GetType(String), GetType(Bar))
        Public Property Caption As String
            Get
                Return CType(GetValue(CaptionProperty), String)
            End Get
            Set(value As String)
                SetValue(CaptionProperty, value)
            End Set
        End Property
        Public Shared ReadOnly VisibleProperty As DependencyProperty = DependencyProperty.Register("Visible", GetType(Boolean), GetType(Bar), New PropertyMetadata(True))
        Public Property Visible As Boolean
            Get
                Return CType(GetValue(VisibleProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(VisibleProperty, value)
            End Set
        End Property
        Public Property DockInfo As BarDockInfo = New BarDockInfo()
        Public Property UseWholeRow As DevExpress.Utils.DefaultBoolean
        Public ReadOnly Property ItemLinks As BarItemLinkCollection = New BarItemLinkCollection()
    End Class
    Public Class BarDockInfo
        Inherits DependencyObject
        Public Property ContainerType As BarContainerType
        Public Property Row As Integer
        Public Property Column As Integer
        Public Property Offset As Double
    End Class
    Public Enum BarContainerType
        None
        Top
        Bottom
        Left
        Right
        Floating
    End Enum
    Public Class BarCollection
        Inherits ObservableCollection(Of Object)
    End Class
    Public Class BarManager
        Inherits ContentControl
        Public ReadOnly Property Bars As BarCollection = New BarCollection()
        Public ReadOnly Property Items As BarItemCollection = New BarItemCollection()
        Public Property CreateStandardLayout As Boolean
        Public Event ItemClick As ItemClickEventHandler
    End Class
    <ContentProperty("Items")>
    Public Class BarContainerControl
        Inherits ItemsControl
        Public Property ContainerType As BarContainerType
        Public Property Orientation As Orientation
    End Class
    <ContentProperty("Items")>
    Public Class ToolBarControl
        Inherits Control
        Public ReadOnly Property Items As BarItemCollection = New BarItemCollection()
        Public ReadOnly Property ItemLinks As BarItemLinkCollection = New BarItemLinkCollection()
        Public Property Caption As String
        Public Property UseWholeRow As Boolean
        Public Property Orientation As Orientation
    End Class
    Public Class ButtonGroup
        Inherits ItemsControl
    End Class
    <ContentProperty("Items")>
    Public Class PopupMenu
        Inherits System.Windows.Controls.Primitives.Popup
        Public ReadOnly Property Items As CommonBarItemCollection = New CommonBarItemCollection()
        Public ReadOnly Property ItemLinks As BarItemLinkCollection = New BarItemLinkCollection()
        Public Event Opening As System.ComponentModel.CancelEventHandler
        ''' <summary>
        ''' This only sets the placement target and opens the popup, and Opening is never raised.
        ''' DevExpress raises Opening before the menu opens and lets a handler cancel it.
        ''' </summary>
        Public Sub ShowPopup(control As UIElement)
            PlacementTarget = control
            IsOpen = True
        End Sub
        Public Sub ClosePopup()
            IsOpen = False
        End Sub
    End Class
End Namespace
