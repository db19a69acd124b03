' Compile-level stand-in for DevExpress (DevExpress.Xpf.Core: windows, message box, splash screen, themes, tabs): only the types and members that VelreRex
' and its libraries use; members keep state, events can be raised, nothing else.

Namespace DevExpress.Xpf.Core
    <MarkupExtensionReturnType(GetType(ImageSource))>
    Public Class SvgImageSourceExtension
        Inherits MarkupExtension
        Public Property Uri As Uri
        Public Property Size As Size
        ''' <summary>
        ''' This stub always gives null, so no image is loaded from Uri. DevExpress returns an
        ''' ImageSource built from the SVG file.
        ''' </summary>
        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            Return Nothing
        End Function
    End Class
    <MarkupExtensionReturnType(GetType(ImageSource))>
    Public Class DXImageExtension
        Inherits MarkupExtension
        Public Property Image As String
        Public Sub New()
        End Sub
        Public Sub New(image As String)
            Me.Image = image
        End Sub
        ''' <summary>
        ''' This always gives null, unlike DevExpress, which resolves the named image to an
        ''' ImageSource.
        ''' </summary>
        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            Return Nothing
        End Function
    End Class
    Public Class DXWindow
        Inherits Window
        Public Property SaveWindowPosition As Boolean
        Public Property ShowIcon As Boolean = True
    End Class
    ''' <summary>
    ''' Every overload returns MessageBoxResult.None at once and shows nothing. DevExpress shows a
    ''' modal message box and returns the button the user pressed, so callers that branch on Yes or
    ''' OK take their other path here.
    ''' </summary>
    Public Class DXMessageBox
        Public Shared Function Show(messageBoxText As String) As MessageBoxResult
            Return MessageBoxResult.None
        End Function
        Public Shared Function Show(messageBoxText As String, caption As String) As MessageBoxResult
            Return MessageBoxResult.None
        End Function
        Public Shared Function Show(messageBoxText As String, caption As String, button As MessageBoxButton) As MessageBoxResult
            Return MessageBoxResult.None
        End Function
        Public Shared Function Show(messageBoxText As String, caption As String, button As MessageBoxButton, icon As MessageBoxImage) As MessageBoxResult
            Return MessageBoxResult.None
        End Function
        Public Shared Function Show(messageBoxText As String, caption As String, button As MessageBoxButton, icon As MessageBoxImage, defaultResult As MessageBoxResult) As MessageBoxResult
            Return MessageBoxResult.None
        End Function
        Public Shared Function Show(owner As FrameworkElement, messageBoxText As String) As MessageBoxResult
            Return MessageBoxResult.None
        End Function
        Public Shared Function Show(owner As FrameworkElement, messageBoxText As String, caption As String) As MessageBoxResult
            Return MessageBoxResult.None
        End Function
        Public Shared Function Show(owner As FrameworkElement, messageBoxText As String, caption As String, button As MessageBoxButton) As MessageBoxResult
            Return MessageBoxResult.None
        End Function
        Public Shared Function Show(owner As FrameworkElement, messageBoxText As String, caption As String, button As MessageBoxButton, icon As MessageBoxImage) As MessageBoxResult
            Return MessageBoxResult.None
        End Function
        Public Shared Function Show(owner As FrameworkElement, messageBoxText As String, caption As String, button As MessageBoxButton, icon As MessageBoxImage, defaultResult As MessageBoxResult) As MessageBoxResult
            Return MessageBoxResult.None
        End Function
    End Class
    Public Enum SplashScreenClosingMode
        [Default]
        OnParentClosed
        ManualOnly
    End Enum
    Public Interface ISplashScreen
        Sub Progress(value As Double)
        Sub Progress(value As Double, maxValue As Double)
        Sub CloseSplashScreen()
        Sub SetProgressState(isIndeterminate As Boolean)
    End Interface
    Public Class DXSplashScreen
        Private Shared _isActive As Boolean
        Private Shared _state As Object
        Private Shared _splashScreenType As Type
        Public Shared ReadOnly Property IsActive As Boolean
            Get
                Return _isActive
            End Get
        End Property
        ''' <summary>
        ''' This only records the type and marks the splash screen active. No window is created, and
        ''' the location, owner and closing mode are ignored, whereas DevExpress creates and shows a
        ''' splash window of type T.
        ''' </summary>
        Public Shared Sub Show(Of T)(Optional windowStartupLocation As WindowStartupLocation = WindowStartupLocation.CenterScreen, Optional owner As Object = Nothing, Optional closingMode As SplashScreenClosingMode = SplashScreenClosingMode.Default)
            _splashScreenType = GetType(T)
            _isActive = True
        End Sub
        Public Shared Sub Show(Of T)(startupLocation As WindowStartupLocation?, Optional owner As Object = Nothing, Optional closingMode As SplashScreenClosingMode = SplashScreenClosingMode.Default)
            Show(Of T)(startupLocation.GetValueOrDefault(WindowStartupLocation.CenterScreen), owner, closingMode)
        End Sub
        Public Shared Sub Show(splashScreenType As Type)
            _splashScreenType = splashScreenType
            _isActive = True
        End Sub
        Public Shared Sub Close()
            _isActive = False
        End Sub
        ''' <summary>
        ''' The state is kept, but no splash window receives it, unlike DevExpress, which passes it
        ''' to the shown splash screen.
        ''' </summary>
        Public Shared Sub SetState(state As Object)
            _state = state
        End Sub
        ''' <summary>
        ''' The body is empty, so progress is discarded, whereas DevExpress forwards it to the open
        ''' splash screen.
        ''' </summary>
        Public Shared Sub Progress(value As Double, Optional maxValue As Double = 100)
        End Sub
    End Class
    Public Class ThemeManager
        Public Shared ReadOnly ThemeNameProperty As DependencyProperty = DependencyProperty.RegisterAttached("ThemeName", GetType(String), GetType(ThemeManager))
        Public Shared Function GetThemeName(element As DependencyObject) As String
            Return CType(element.GetValue(ThemeNameProperty), String)
        End Function
        ''' <summary>
        ''' This only stores the name as an attached value and applies no theme resources. In
        ''' DevExpress, setting ThemeName restyles the element and its children.
        ''' </summary>
        Public Shared Sub SetThemeName(element As DependencyObject, value As String)
            element.SetValue(ThemeNameProperty, value)
        End Sub
    End Class
    Public Class Theme
        Public Shared ReadOnly Property VS2019DarkName As String = "VS2019Dark"
    End Class
    Public Class DXTabControl
        Inherits TabControl
    End Class
    Public Class DXTabItem
        Inherits TabItem
        Public Property Glyph As ImageSource
    End Class
    Public Class SimpleButton
        Inherits Button
        Public Shared ReadOnly GlyphProperty As DependencyProperty = DependencyProperty.Register("Glyph", GetType(ImageSource), GetType(SimpleButton))
        Public Property Glyph As ImageSource
            Get
                Return CType(GetValue(GlyphProperty), ImageSource)
            End Get
            Set(value As ImageSource)
                SetValue(GlyphProperty, value)
            End Set
        End Property
        Public Property ButtonKind As ButtonKind
    End Class
    Public Enum ButtonKind
        Simple
        Repeat
        Toggle
    End Enum
    Public Class LoadingDecorator
        Inherits Decorator
    End Class
    <ContentProperty("Choices")>
    Public Class MultiDataTemplate
        Inherits DataTemplateSelector
        Public ReadOnly Property Choices As Collection(Of DataTemplateChoice) = New Collection(Of DataTemplateChoice)()
    End Class
    Public Class DataTemplateChoice
        Public Property Converter As IValueConverter
        Public Property Template As DataTemplate
    End Class
    Public Class DXSerializer
        Public Shared ReadOnly SerializeDefaultValueProperty As DependencyProperty = DependencyProperty.RegisterAttached("SerializeDefaultValue", GetType(Boolean), GetType(DXSerializer))
        Public Shared Function GetSerializeDefaultValue(element As DependencyObject) As Boolean
            Return CType(element.GetValue(SerializeDefaultValueProperty), Boolean)
        End Function
        Public Shared Sub SetSerializeDefaultValue(element As DependencyObject, value As Boolean)
            element.SetValue(SerializeDefaultValueProperty, value)
        End Sub
        Public Shared ReadOnly SerializeEditValueProperty As DependencyProperty = DependencyProperty.RegisterAttached("SerializeEditValue", GetType(Boolean), GetType(DXSerializer))
        Public Shared Function GetSerializeEditValue(element As DependencyObject) As Boolean
            Return CType(element.GetValue(SerializeEditValueProperty), Boolean)
        End Function
        Public Shared Sub SetSerializeEditValue(element As DependencyObject, value As Boolean)
            element.SetValue(SerializeEditValueProperty, value)
        End Sub
        Public Shared ReadOnly StoreContentProperty As DependencyProperty = DependencyProperty.RegisterAttached("StoreContent", GetType(Boolean), GetType(DXSerializer))
        Public Shared Function GetStoreContent(element As DependencyObject) As Boolean
            Return CType(element.GetValue(StoreContentProperty), Boolean)
        End Function
        Public Shared Sub SetStoreContent(element As DependencyObject, value As Boolean)
            element.SetValue(StoreContentProperty, value)
        End Sub
        Public Shared ReadOnly StoreDefaultValueProperty As DependencyProperty = DependencyProperty.RegisterAttached("StoreDefaultValue", GetType(Boolean), GetType(DXSerializer))
        Public Shared Function GetStoreDefaultValue(element As DependencyObject) As Boolean
            Return CType(element.GetValue(StoreDefaultValueProperty), Boolean)
        End Function
        Public Shared Sub SetStoreDefaultValue(element As DependencyObject, value As Boolean)
            element.SetValue(StoreDefaultValueProperty, value)
        End Sub
        Public Shared ReadOnly StoreEditValueProperty As DependencyProperty = DependencyProperty.RegisterAttached("StoreEditValue", GetType(Boolean), GetType(DXSerializer))
        Public Shared Function GetStoreEditValue(element As DependencyObject) As Boolean
            Return CType(element.GetValue(StoreEditValueProperty), Boolean)
        End Function
        Public Shared Sub SetStoreEditValue(element As DependencyObject, value As Boolean)
            element.SetValue(StoreEditValueProperty, value)
        End Sub
    End Class
    Public Class EditValueSource
        Public Shared ReadOnly DefaultValueProperty As DependencyProperty = DependencyProperty.RegisterAttached("DefaultValue", GetType(Object), GetType(EditValueSource))
        Public Shared Function GetDefaultValue(element As DependencyObject) As Object
            Return CType(element.GetValue(DefaultValueProperty), Object)
        End Function
        Public Shared Sub SetDefaultValue(element As DependencyObject, value As Object)
            element.SetValue(DefaultValueProperty, value)
        End Sub
    End Class
    Public Class FocusManager
        Public Shared ReadOnly IsDefaultElementProperty As DependencyProperty = DependencyProperty.RegisterAttached("IsDefaultElement", GetType(Boolean), GetType(FocusManager))
        Public Shared Function GetIsDefaultElement(element As DependencyObject) As Boolean
            Return CType(element.GetValue(IsDefaultElementProperty), Boolean)
        End Function
        Public Shared Sub SetIsDefaultElement(element As DependencyObject, value As Boolean)
            element.SetValue(IsDefaultElementProperty, value)
        End Sub
    End Class
    Public Class ScrollBarExtensions
        Public Shared ReadOnly HorizontalScrollBarVisibilityProperty As DependencyProperty = DependencyProperty.RegisterAttached("HorizontalScrollBarVisibility", GetType(ScrollBarVisibility), GetType(ScrollBarExtensions))
        Public Shared Function GetHorizontalScrollBarVisibility(element As DependencyObject) As ScrollBarVisibility
            Return CType(element.GetValue(HorizontalScrollBarVisibilityProperty), ScrollBarVisibility)
        End Function
        Public Shared Sub SetHorizontalScrollBarVisibility(element As DependencyObject, value As ScrollBarVisibility)
            element.SetValue(HorizontalScrollBarVisibilityProperty, value)
        End Sub
        Public Shared ReadOnly VerticalScrollBarVisibilityProperty As DependencyProperty = DependencyProperty.RegisterAttached("VerticalScrollBarVisibility", GetType(ScrollBarVisibility), GetType(ScrollBarExtensions))
        Public Shared Function GetVerticalScrollBarVisibility(element As DependencyObject) As ScrollBarVisibility
            Return CType(element.GetValue(VerticalScrollBarVisibilityProperty), ScrollBarVisibility)
        End Function
        Public Shared Sub SetVerticalScrollBarVisibility(element As DependencyObject, value As ScrollBarVisibility)
            element.SetValue(VerticalScrollBarVisibilityProperty, value)
        End Sub
    End Class
    Public Class DXThemeResourceKey
        Inherits ResourceKey
        Public Property ThemeKey As String
        Public Property ThemeName As String
        Public Overrides ReadOnly Property Assembly As System.Reflection.Assembly
            Get
                Return GetType(DXThemeResourceKey).Assembly
            End Get
        End Property
    End Class
End Namespace

Namespace DevExpress.Xpf.Core.ConditionalFormatting
    Public Class Format
        Inherits Freezable
        Public Shared ReadOnly BackgroundProperty As DependencyProperty = DependencyProperty.Register("Background", GetType(Brush), GetType(Format))
        Public Property Background As Brush
            Get
                Return CType(GetValue(BackgroundProperty), Brush)
            End Get
            Set(value As Brush)
                SetValue(BackgroundProperty, value)
            End Set
        End Property
        Public Shared ReadOnly ForegroundProperty As DependencyProperty = DependencyProperty.Register("Foreground", GetType(Brush), GetType(Format))
        Public Property Foreground As Brush
            Get
                Return CType(GetValue(ForegroundProperty), Brush)
            End Get
            Set(value As Brush)
                SetValue(ForegroundProperty, value)
            End Set
        End Property
        Public Property FontWeight As FontWeight?
        Public Property FontStyle As FontStyle?
        Public Property FontSize As Double?
        Public Property TextDecorations As TextDecorationCollection
        Public Property Icon As ImageSource
        Protected Overrides Function CreateInstanceCore() As Freezable
            Return New Format()
        End Function
    End Class
End Namespace

Namespace DevExpress.Xpf.Utils
    Public Class StreamHelper
        Public Shared Function CopyAllBytes(stream As System.IO.Stream) As Byte()
            Using ms As New System.IO.MemoryStream()
                stream.CopyTo(ms)
                Return ms.ToArray()
            End Using
        End Function
    End Class
End Namespace

Namespace DevExpress.Xpf.DXBinding
    <MarkupExtensionReturnType(GetType(Object))>
    Public Class EditBindingExtension
        Inherits MarkupExtension
        Public Property Path As String
        Public Property Mode As BindingMode
        Public Property Converter As IValueConverter
        ''' <summary>
        ''' This always gives null, so the target property gets no binding, whereas DevExpress
        ''' builds a binding from Path.
        ''' </summary>
        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            Return Nothing
        End Function
    End Class
    Public Class BindingHelper
        Public Shared ReadOnly PropertyBindingsProperty As DependencyProperty = DependencyProperty.RegisterAttached("PropertyBindings", GetType(String), GetType(BindingHelper))
        Public Shared Function GetPropertyBindings(element As DependencyObject) As String
            Return CType(element.GetValue(PropertyBindingsProperty), String)
        End Function
        Public Shared Sub SetPropertyBindings(element As DependencyObject, value As String)
            element.SetValue(PropertyBindingsProperty, value)
        End Sub
    End Class
End Namespace
