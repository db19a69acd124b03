' Compile-level stand-in for DevExpress (DevExpress.Xpf.Core: windows, message box, splash screen, themes, tabs): only the types and members that VelreRex
' and its libraries use; members keep state, events can be raised, nothing else.

Namespace DevExpress.Xpf.Core
    Public Class DXWindow
        Inherits Window
        Public Property SaveWindowPosition As Boolean
        Public Property ShowIcon As Boolean = True
        Public Property ShowTitle As Boolean = True
    End Class
    Public Class ThemedWindow
        Inherits DXWindow
    End Class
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
        Public Shared Property State As Object
        Public Shared Property SplashScreenType As Type
        Private Shared _isActive As Boolean
        Public Shared ReadOnly Property IsActive As Boolean
            Get
                Return _isActive
            End Get
        End Property
        Public Shared Sub Show(Of T)(Optional startupLocation As WindowStartupLocation = WindowStartupLocation.CenterScreen, Optional owner As Object = Nothing, Optional closingMode As SplashScreenClosingMode = SplashScreenClosingMode.Default)
            SplashScreenType = GetType(T)
            _isActive = True
        End Sub
        Public Shared Sub Show(splashScreenType As Type)
            DXSplashScreen.SplashScreenType = splashScreenType
            _isActive = True
        End Sub
        Public Shared Sub Close()
            _isActive = False
        End Sub
        Public Shared Sub SetState(state As Object)
            DXSplashScreen.State = state
        End Sub
        Public Shared Sub Progress(value As Double, Optional maxValue As Double = 100)
        End Sub
    End Class
    Public Class ThemeManager
        Public Shared ReadOnly ThemeNameProperty As DependencyProperty = DependencyProperty.RegisterAttached("ThemeName", GetType(String), GetType(ThemeManager))
        Public Shared Function GetThemeName(element As DependencyObject) As String
            Return CType(element.GetValue(ThemeNameProperty), String)
        End Function
        Public Shared Sub SetThemeName(element As DependencyObject, value As String)
            element.SetValue(ThemeNameProperty, value)
        End Sub
        Public Shared Property ApplicationThemeName As String
    End Class
    Public Class ApplicationThemeHelper
        Public Shared Property ApplicationThemeName As String
        Public Shared Property UseLegacyDefaultTheme As Boolean
    End Class
    Public Class Theme
        Public Shared ReadOnly Property VS2019DarkName As String = "VS2019Dark"
        Public Shared ReadOnly Property Office2016BlackSEName As String = "Office2016BlackSE"
        Public Shared ReadOnly Property Office2019ColorfulName As String = "Office2019Colorful"
    End Class
    Public Class DXTabControl
        Inherits TabControl
        Public Property SelectedTabItem As DXTabItem
        Public Event SelectionChanged As TabControlSelectionChangedEventHandler
    End Class
    Public Class TabControlSelectionChangedEventArgs
        Inherits RoutedEventArgs
        Public Property NewSelectedIndex As Integer
        Public Property OldSelectedIndex As Integer
        Public Property NewSelectedItem As Object
        Public Property OldSelectedItem As Object
    End Class
    Public Delegate Sub TabControlSelectionChangedEventHandler(sender As Object, e As TabControlSelectionChangedEventArgs)
    Public Class DXTabItem
        Inherits TabItem
        Public Property AllowHide As DevExpress.Utils.DefaultBoolean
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
        Public Property IsSplashScreenShown As Boolean?
        Public Property SplashScreenTemplate As DataTemplate
        Public Property OwnerLock As LoadingDecoratorLockMode
    End Class
    Public Enum LoadingDecoratorLockMode
        None
        Full
        InputOnly
    End Enum
    <ContentProperty("Choices")>
    Public Class MultiDataTemplate
        Inherits DataTemplate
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
    <MarkupExtensionReturnType(GetType(ImageSource))>
    Public Class DXImageExtension
        Inherits MarkupExtension
        Public Property Image As String
        Public Sub New()
        End Sub
        Public Sub New(image As String)
            Me.Image = image
        End Sub
        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            Return Nothing
        End Function
    End Class
    <MarkupExtensionReturnType(GetType(ImageSource))>
    Public Class SvgImageSourceExtension
        Inherits MarkupExtension
        Public Property Uri As Uri
        Public Property Size As Size
        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            Return Nothing
        End Function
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
