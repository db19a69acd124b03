' Compile-level stand-in for DevExpress editor settings for grid columns (DevExpress.Xpf.Editors.Settings): only the types and members that VelreRex
' and its libraries use; members keep state, events can be raised, nothing else.

Namespace DevExpress.Xpf.Editors.Settings
    <MarkupExtensionReturnType(GetType(ComboBoxEditSettings))>
    Public Class ComboBoxEditSettingsExtension
        Inherits MarkupExtension
        Public Property DisplayMember As String
        Public Property ValueMember As String
        Public Property AutoComplete As Boolean
        Public Property IsTextEditable As Boolean?
        Public Property ItemsSource As Object
        Public Property Name As String
        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            Return New ComboBoxEditSettings() With {.DisplayMember = DisplayMember, .ValueMember = ValueMember, .AutoComplete = AutoComplete, .IsTextEditable = IsTextEditable, .ItemsSource = ItemsSource}
        End Function
    End Class
    Public Class BaseEditSettings
        Inherits FrameworkContentElement
        Public Shared ReadOnly StyleSettingsProperty As DependencyProperty = DependencyProperty.Register("StyleSettings", GetType(DevExpress.Xpf.Editors.BaseEditStyleSettings), GetType(BaseEditSettings))
        Public Property StyleSettings As DevExpress.Xpf.Editors.BaseEditStyleSettings
            Get
                Return CType(GetValue(StyleSettingsProperty), DevExpress.Xpf.Editors.BaseEditStyleSettings)
            End Get
            Set(value As DevExpress.Xpf.Editors.BaseEditStyleSettings)
                SetValue(StyleSettingsProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Apart from StyleSettings and ItemsSource, the settings in this stub are plain properties
        ''' rather than dependency properties, so a XAML Binding set on one of them fails at run
        ''' time, unlike DevExpress.
        ''' </summary>
        Public Property DisplayFormat As String
        Public Property HorizontalContentAlignment As EditSettingsHorizontalAlignment
        Public Property AllowNullInput As Boolean = True
        Public Property NullText As String
        Public Property ValidateOnTextInput As Boolean = True
        Public Property ValidateOnEnterKeyPressed As Boolean
        Public Property DisplayTemplate As ControlTemplate
        Public Property EditTemplate As ControlTemplate
        Public Property ShowBorder As Boolean = True
        Public Property IsReadOnly As Boolean
    End Class
    Public Enum EditSettingsHorizontalAlignment
        [Default]
        Left
        Right
        Center
        Stretch
    End Enum
    Public Class TextEditSettings
        Inherits BaseEditSettings
        Public Property Mask As String
        Public Property MaskType As DevExpress.Xpf.Editors.MaskType
        Public Property MaskUseAsDisplayFormat As Boolean
        Public Property MaxLength As Integer
        Public Property TextWrapping As TextWrapping
        Public Property AcceptsReturn As Boolean
        Public Property CharacterCasing As CharacterCasing
    End Class
    <ContentProperty("Buttons")>
    Public Class ButtonEditSettings
        Inherits TextEditSettings
        Public Property Buttons As DevExpress.Xpf.Editors.ButtonInfoCollection = New DevExpress.Xpf.Editors.ButtonInfoCollection()
        Public Property AllowDefaultButton As Boolean?
        Public Property IsTextEditable As Boolean?
        Public Property ButtonKind As DevExpress.Xpf.Editors.ButtonKind
        Public Property ShowText As Boolean = True
        ''' <summary>
        ''' This event is never raised in this stub, whereas DevExpress raises it when the default
        ''' button of an editor created from these settings is clicked.
        ''' </summary>
        Public Event DefaultButtonClick As RoutedEventHandler
    End Class
    Public Class PopupBaseEditSettings
        Inherits ButtonEditSettings
        Public Property PopupWidth As Double = Double.NaN
        Public Property PopupMaxHeight As Double = Double.PositiveInfinity
        Public Property ShowSizeGrip As Boolean = True
        Public Property IsPopupAutoWidth As Boolean = True
    End Class
    Public Class LookUpEditSettingsBase
        Inherits PopupBaseEditSettings
        Public Shared ReadOnly ItemsSourceProperty As DependencyProperty = DependencyProperty.Register("ItemsSource", GetType(Object), GetType(LookUpEditSettingsBase))
        Public Property ItemsSource As Object
            Get
                Return CType(GetValue(ItemsSourceProperty), Object)
            End Get
            Set(value As Object)
                SetValue(ItemsSourceProperty, value)
            End Set
        End Property
        Public Property DisplayMember As String
        Public Property ValueMember As String
        Public Property AutoComplete As Boolean
        Public Property ImmediatePopup As Boolean
        Public Property IncrementalFiltering As Boolean?
        Public Property ItemTemplate As DataTemplate
        Public Property SeparatorString As String = ", "
        Public Property FilterCondition As DevExpress.Data.Filtering.FilterCondition?
        Public ReadOnly Property Items As DevExpress.Xpf.Editors.ListItemCollection = New DevExpress.Xpf.Editors.ListItemCollection()
    End Class
    Public Class ComboBoxEditSettings
        Inherits LookUpEditSettingsBase
    End Class
    Public Class DateEditSettings
        Inherits PopupBaseEditSettings
        Public Property MinValue As DateTime?
        Public Property MaxValue As DateTime?
    End Class
    Public Class SpinEditSettings
        Inherits TextEditSettings
        Public Property MinValue As Decimal?
        Public Property MaxValue As Decimal?
    End Class
    Public Class CheckEditSettings
        Inherits BaseEditSettings
        Public Shared ReadOnly IsCheckedProperty As DependencyProperty = DependencyProperty.Register("IsChecked", GetType(Boolean?), GetType(CheckEditSettings))
        Public Property IsChecked As Boolean?
            Get
                Return CType(GetValue(IsCheckedProperty), Boolean?)
            End Get
            Set(value As Boolean?)
                SetValue(IsCheckedProperty, value)
            End Set
        End Property
        Public Property Content As Object
    End Class
    Public Class CurrencyEditSettings
        Inherits TextEditSettings
    End Class
End Namespace
