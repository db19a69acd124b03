' Compile-level stand-in for DevExpress editors (DevExpress.Xpf.Editors): only the types and members that VelreRex
' and its libraries use; members keep state, events can be raised, nothing else.

Namespace DevExpress.Xpf.Editors
    Public Class CommandBindingExtension
        Inherits MarkupExtension
        Public Property Command As Object
        Public Property CommandParameter As Object
        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            Return Nothing
        End Function
    End Class
    <MarkupExtensionReturnType(GetType(IEnumerable))>
    Public Class EnumItemsSourceExtension
        Inherits MarkupExtension
        Public Property EnumType As Type
        Public Property UseNumericEnumValue As Boolean
        Public Property SplitNames As Boolean = True
        Public Property NameConverter As IValueConverter
        ''' <summary>
        ''' Returns Nothing, so an items source built with this extension stays empty in this stub,
        ''' unlike DevExpress, which returns a list of the members of EnumType.
        ''' </summary>
        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            Return Nothing
        End Function
    End Class
    Public Class BaseEdit
        Inherits Control
        Public Shared ReadOnly EditValueProperty As DependencyProperty = DependencyProperty.Register("EditValue", GetType(Object), GetType(BaseEdit))
        ''' <summary>
        ''' None of the dependency properties in this stub have change callbacks, so setting
        ''' EditValue never raises EditValueChanged and never updates DisplayText or values such as
        ''' Text, DateTime, Password, IsChecked or Color; in DevExpress these stay in step with
        ''' EditValue.
        ''' </summary>
        Public Property EditValue As Object
            Get
                Return CType(GetValue(EditValueProperty), Object)
            End Get
            Set(value As Object)
                SetValue(EditValueProperty, value)
            End Set
        End Property
        Public Shared ReadOnly IsReadOnlyProperty As DependencyProperty = DependencyProperty.Register("IsReadOnly", GetType(Boolean), GetType(BaseEdit))
        Public Property IsReadOnly As Boolean
            Get
                Return CType(GetValue(IsReadOnlyProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(IsReadOnlyProperty, value)
            End Set
        End Property
        Public Shared ReadOnly NullTextProperty As DependencyProperty = DependencyProperty.Register("NullText", GetType(String), GetType(BaseEdit))
        Public Property NullText As String
            Get
                Return CType(GetValue(NullTextProperty), String)
            End Get
            Set(value As String)
                SetValue(NullTextProperty, value)
            End Set
        End Property
        Public Shared ReadOnly ShowBorderProperty As DependencyProperty = DependencyProperty.Register("ShowBorder", GetType(Boolean), GetType(BaseEdit), New PropertyMetadata(True))
        Public Property ShowBorder As Boolean
            Get
                Return CType(GetValue(ShowBorderProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(ShowBorderProperty, value)
            End Set
        End Property
        Public Shared ReadOnly StyleSettingsProperty As DependencyProperty = DependencyProperty.Register("StyleSettings", GetType(BaseEditStyleSettings), GetType(BaseEdit))
        Public Property StyleSettings As BaseEditStyleSettings
            Get
                Return CType(GetValue(StyleSettingsProperty), BaseEditStyleSettings)
            End Get
            Set(value As BaseEditStyleSettings)
                SetValue(StyleSettingsProperty, value)
            End Set
        End Property
        Public Property ValidateOnTextInput As Boolean = True
        Public Property ValidateOnEnterKeyPressed As Boolean
        Public Property DisplayFormatString As String
        Public Property AllowNullInput As Boolean = True
        Public Property EditTemplate As ControlTemplate
        Public Property DisplayTemplate As ControlTemplate
        Public Property Header As Object
        Public Property Label As Object
        Public Property LabelPosition As Dock
        Public Property MenuCustomizations As Object
        Public Property HasValidationError As Boolean
        Public Property AcceptsIllegalValue As Boolean
        ''' <summary>
        ''' Always the empty string in this stub, whereas DevExpress fills it with EditValue
        ''' formatted for display.
        ''' </summary>
        Public ReadOnly Property DisplayText As String = ""
        Public Event EditValueChanged As EditValueChangedEventHandler
        Public Event Validate As ValidationEventHandler
        ''' <summary>
        ''' Always returns True without raising Validate or setting HasValidationError, unlike
        ''' DevExpress, which runs validation and returns whether the value passed.
        ''' </summary>
        Public Function DoValidate() As Boolean
            Return True
        End Function
    End Class
    Public Class TextEditBase
        Inherits BaseEdit
        Public Shared ReadOnly TextProperty As DependencyProperty = DependencyProperty.Register("Text", GetType(String), GetType(TextEditBase))
        Public Property [Text] As String
            Get
                Return CType(GetValue(TextProperty), String)
            End Get
            Set(value As String)
                SetValue(TextProperty, value)
            End Set
        End Property
        Public Property MaxLength As Integer
        Public Property TextWrapping As TextWrapping
        Public Property AcceptsReturn As Boolean
        Public Property AcceptsTab As Boolean
        Public Property CharacterCasing As CharacterCasing
        Public Property HorizontalScrollBarVisibility As ScrollBarVisibility
        Public Property VerticalScrollBarVisibility As ScrollBarVisibility
        Public Property EditText As String
        Public Property ShowValidationIcon As Boolean = True
        Public Property SelectAllOnFocus As Boolean
        Public Property SelectAllOnMouseUp As Boolean
        ''' <summary>
        ''' SelectAll and Select do nothing here; in DevExpress they move the text selection in the
        ''' edit box.
        ''' </summary>
        Public Sub SelectAll()
        End Sub
        Public Sub [Select](start As Integer, length As Integer)
        End Sub
    End Class
    Public Class TextEdit
        Inherits TextEditBase
        Public Shared ReadOnly MaskProperty As DependencyProperty = DependencyProperty.Register("Mask", GetType(String), GetType(TextEdit))
        Public Property Mask As String
            Get
                Return CType(GetValue(MaskProperty), String)
            End Get
            Set(value As String)
                SetValue(MaskProperty, value)
            End Set
        End Property
        Public Shared ReadOnly MinLinesProperty As DependencyProperty = DependencyProperty.Register("MinLines", GetType(Integer), GetType(TextEdit), New PropertyMetadata(1))
        Public Property MinLines As Integer
            Get
                Return CType(GetValue(MinLinesProperty), Integer)
            End Get
            Set(value As Integer)
                SetValue(MinLinesProperty, value)
            End Set
        End Property
        Public Property MaskType As MaskType
        Public Property MaskUseAsDisplayFormat As Boolean
        Public Property UseMaskAsDisplayFormat As Boolean
        Public Property AutoHeight As Boolean
        Public Property IsTextEditable As Boolean = True
    End Class
    <ContentProperty("Buttons")>
    Public Class ButtonEdit
        Inherits TextEdit
        Public Shared ReadOnly ShowTextProperty As DependencyProperty = DependencyProperty.Register("ShowText", GetType(Boolean), GetType(ButtonEdit), New PropertyMetadata(True))
        Public Property ShowText As Boolean
            Get
                Return CType(GetValue(ShowTextProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(ShowTextProperty, value)
            End Set
        End Property
        Public ReadOnly Property Buttons As ButtonInfoCollection = New ButtonInfoCollection()
        Public Property AllowDefaultButton As Boolean?
        Public Property ShowTextEditor As Boolean = True
        Public Property ShowTouchUI As Boolean
        Public Property NullValueButtonPlacement As EditorPlacement?
        Public Event DefaultButtonClick As RoutedEventHandler
    End Class
    Public Class PopupBaseEdit
        Inherits ButtonEdit
        Public Property PopupWidth As Double = Double.NaN
        Public Property PopupMaxHeight As Double = Double.PositiveInfinity
        Public Property ShowSizeGrip As Boolean = True
        Public Property IsPopupOpen As Boolean
        Public Property IsPopupAutoWidth As Boolean = True
        Public Property PopupSizeMode As PopupSizeMode
        Public Property PopupContainerStyle As Style
        Public Property PopupContainerTemplate As ControlTemplate
        ''' <summary>
        ''' Only sets IsPopupOpen; no popup is actually shown in this stub, unlike DevExpress.
        ''' </summary>
        Public Sub ShowPopup()
            IsPopupOpen = True
        End Sub
        Public Sub ClosePopup()
            IsPopupOpen = False
        End Sub
    End Class
    Public Class LookUpEditBase
        Inherits PopupBaseEdit
        Public Shared ReadOnly ItemsSourceProperty As DependencyProperty = DependencyProperty.Register("ItemsSource", GetType(Object), GetType(LookUpEditBase))
        Public Property ItemsSource As Object
            Get
                Return CType(GetValue(ItemsSourceProperty), Object)
            End Get
            Set(value As Object)
                SetValue(ItemsSourceProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' SelectedItem is stored on its own and is not kept in step with EditValue, ItemsSource or
        ''' SelectedItems, as DevExpress does.
        ''' </summary>
        Public Shared ReadOnly SelectedItemProperty As DependencyProperty = DependencyProperty.Register("SelectedItem", GetType(Object), GetType(LookUpEditBase))
        Public Property SelectedItem As Object
            Get
                Return CType(GetValue(SelectedItemProperty), Object)
            End Get
            Set(value As Object)
                SetValue(SelectedItemProperty, value)
            End Set
        End Property
        Public Property DisplayMember As String
        Public Property ValueMember As String
        Public Property AutoComplete As Boolean
        Public Property ImmediatePopup As Boolean
        Public Property IncrementalFiltering As Boolean?
        Public Property IncrementalFilteringMode As IncrementalFilteringMode
        Public Property FilterCondition As DevExpress.Data.Filtering.FilterCondition?
        Public Property IsSynchronizedWithCurrentItem As Boolean
        Public Property AllowSpinOnMouseWheel As Boolean = True
        Public Property SeparatorString As String = ", "
        Public Property ItemTemplate As DataTemplate
        Public Property ItemContainerStyle As Style
        Public Property ShowCustomItems As Boolean?
        Public Property AllowEditing As Boolean = True
        Public Property IsTextEditMode As Boolean
        Public Property DropDownRows As Integer
        Public Property DxValueConverter As IValueConverter
        Public Property TextBoxStyle As Style
        Public ReadOnly Property Items As ListItemCollection = New ListItemCollection()
        Public ReadOnly Property SelectedItems As ObservableCollection(Of Object) = New ObservableCollection(Of Object)()
    End Class
    Public Class ComboBoxEdit
        Inherits LookUpEditBase
        Public Property SelectionMode As SelectionMode
    End Class
    Public Class ListItemCollection
        Inherits ObservableCollection(Of Object)
    End Class
    Public Class ComboBoxEditItem
        Inherits ContentControl
        Public Property IsSelected As Boolean
    End Class
    Public Class DateEdit
        Inherits PopupBaseEdit
        ''' <summary>
        ''' DateTime is independent of EditValue in this stub; in DevExpress each follows the other.
        ''' </summary>
        Public Shared ReadOnly DateTimeProperty As DependencyProperty = DependencyProperty.Register("DateTime", GetType(DateTime), GetType(DateEdit))
        Public Property DateTime As DateTime
            Get
                Return CType(GetValue(DateTimeProperty), DateTime)
            End Get
            Set(value As DateTime)
                SetValue(DateTimeProperty, value)
            End Set
        End Property
        Public Property MinValue As DateTime?
        Public Property MaxValue As DateTime?
    End Class
    Public Class MemoEdit
        Inherits PopupBaseEdit
        Public Property ShowIcon As Boolean = True
    End Class
    Public Class PasswordBoxEdit
        Inherits TextEditBase
        ''' <summary>
        ''' Password is independent of Text and EditValue in this stub; in DevExpress they are kept
        ''' in step.
        ''' </summary>
        Public Shared ReadOnly PasswordProperty As DependencyProperty = DependencyProperty.Register("Password", GetType(String), GetType(PasswordBoxEdit))
        Public Property Password As String
            Get
                Return CType(GetValue(PasswordProperty), String)
            End Get
            Set(value As String)
                SetValue(PasswordProperty, value)
            End Set
        End Property
    End Class
    Public Class CheckEdit
        Inherits BaseEdit
        ''' <summary>
        ''' Changing IsChecked here never raises Checked or Unchecked and never executes Command,
        ''' unlike DevExpress.
        ''' </summary>
        Public Shared ReadOnly IsCheckedProperty As DependencyProperty = DependencyProperty.Register("IsChecked", GetType(Boolean?), GetType(CheckEdit), New PropertyMetadata(CType(False, Boolean?)))
        Public Property IsChecked As Boolean?
            Get
                Return CType(GetValue(IsCheckedProperty), Boolean?)
            End Get
            Set(value As Boolean?)
                SetValue(IsCheckedProperty, value)
            End Set
        End Property
        Public Shared ReadOnly ContentProperty As DependencyProperty = DependencyProperty.Register("Content", GetType(Object), GetType(CheckEdit))
        Public Property Content As Object
            Get
                Return CType(GetValue(ContentProperty), Object)
            End Get
            Set(value As Object)
                SetValue(ContentProperty, value)
            End Set
        End Property
        Public Property Command As ICommand
        Public Property CommandParameter As Object
        Public Event Checked As RoutedEventHandler
        Public Event Unchecked As RoutedEventHandler
    End Class
    Public Class ListBoxEdit
        Inherits BaseEdit
        Public Shared ReadOnly ItemsSourceProperty As DependencyProperty = DependencyProperty.Register("ItemsSource", GetType(Object), GetType(ListBoxEdit))
        Public Property ItemsSource As Object
            Get
                Return CType(GetValue(ItemsSourceProperty), Object)
            End Get
            Set(value As Object)
                SetValue(ItemsSourceProperty, value)
            End Set
        End Property
        Public Shared ReadOnly SelectedItemProperty As DependencyProperty = DependencyProperty.Register("SelectedItem", GetType(Object), GetType(ListBoxEdit))
        Public Property SelectedItem As Object
            Get
                Return CType(GetValue(SelectedItemProperty), Object)
            End Get
            Set(value As Object)
                SetValue(SelectedItemProperty, value)
            End Set
        End Property
        Public Property DisplayMember As String
        Public Property ValueMember As String
        Public Property SelectionMode As SelectionMode
        Public Property AllowMultipleSelection As Boolean
        Public Property ItemTemplate As DataTemplate
        Public ReadOnly Property Items As ListItemCollection = New ListItemCollection()
        Public ReadOnly Property SelectedItems As ObservableCollection(Of Object) = New ObservableCollection(Of Object)()
        ''' <summary>
        ''' Does nothing here, so SelectedItems is left unchanged; in DevExpress it selects every
        ''' item when multiple selection is allowed.
        ''' </summary>
        Public Sub SelectAll()
        End Sub
    End Class
    Public Class ImageEdit
        Inherits BaseEdit
        Public Shared ReadOnly SourceProperty As DependencyProperty = DependencyProperty.Register("Source", GetType(ImageSource), GetType(ImageEdit))
        Public Property Source As ImageSource
            Get
                Return CType(GetValue(SourceProperty), ImageSource)
            End Get
            Set(value As ImageSource)
                SetValue(SourceProperty, value)
            End Set
        End Property
        Public Property NullImageSource As ImageSource
        Public Property ShowMenu As Boolean = True
        Public Property Stretch As Stretch = Stretch.Uniform
        Public Property MenuTemplate As ControlTemplate
        ''' <summary>
        ''' Clear, Load and Save are empty in this stub: Source is left unchanged and no file dialog
        ''' opens, whereas DevExpress clears the image or opens a dialog to load or save it.
        ''' </summary>
        Public Sub Clear()
        End Sub
        Public Sub Load()
        End Sub
        Public Sub Save()
        End Sub
    End Class
    Public Class ImageEditToolButton
        Inherits Button
    End Class
    Public Class ColorEdit
        Inherits BaseEdit
        Public Shared ReadOnly ColorProperty As DependencyProperty = DependencyProperty.Register("Color", GetType(Color), GetType(ColorEdit))
        Public Property Color As Color
            Get
                Return CType(GetValue(ColorProperty), Color)
            End Get
            Set(value As Color)
                SetValue(ColorProperty, value)
            End Set
        End Property
    End Class
    Public Class RangeBaseEdit
        Inherits BaseEdit
        Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(Double), GetType(RangeBaseEdit))
        Public Property Value As Double
            Get
                Return CType(GetValue(ValueProperty), Double)
            End Get
            Set(value As Double)
                SetValue(ValueProperty, value)
            End Set
        End Property
        Public Property Maximum As Double = 100.0
    End Class
    Public Class ProgressBarEdit
        Inherits RangeBaseEdit
    End Class
    Public Class SearchControl
        Inherits Control
        Public Property NullText As String
    End Class
    Public Class ButtonInfoBase
        Inherits FrameworkContentElement
        Public Shared ReadOnly VisibilityProperty As DependencyProperty = DependencyProperty.Register("Visibility", GetType(Visibility), GetType(ButtonInfoBase))
        Public Property Visibility As Visibility
            Get
                Return CType(GetValue(VisibilityProperty), Visibility)
            End Get
            Set(value As Visibility)
                SetValue(VisibilityProperty, value)
            End Set
        End Property
        Public Shared ReadOnly PaddingProperty As DependencyProperty = DependencyProperty.Register("Padding", GetType(Thickness), GetType(ButtonInfoBase))
        Public Property Padding As Thickness
            Get
                Return CType(GetValue(PaddingProperty), Thickness)
            End Get
            Set(value As Thickness)
                SetValue(PaddingProperty, value)
            End Set
        End Property
        Public Shared ReadOnly GlyphKindProperty As DependencyProperty = DependencyProperty.Register("GlyphKind", GetType(GlyphKind), GetType(ButtonInfoBase))
        Public Property GlyphKind As GlyphKind
            Get
                Return CType(GetValue(GlyphKindProperty), GlyphKind)
            End Get
            Set(value As GlyphKind)
                SetValue(GlyphKindProperty, value)
            End Set
        End Property
        Public Shared ReadOnly GlyphWidthProperty As DependencyProperty = DependencyProperty.Register("GlyphWidth", GetType(Double), GetType(ButtonInfoBase), New PropertyMetadata(Double.NaN))
        Public Property GlyphWidth As Double
            Get
                Return CType(GetValue(GlyphWidthProperty), Double)
            End Get
            Set(value As Double)
                SetValue(GlyphWidthProperty, value)
            End Set
        End Property
        Public Shared ReadOnly GlyphHeightProperty As DependencyProperty = DependencyProperty.Register("GlyphHeight", GetType(Double), GetType(ButtonInfoBase), New PropertyMetadata(Double.NaN))
        Public Property GlyphHeight As Double
            Get
                Return CType(GetValue(GlyphHeightProperty), Double)
            End Get
            Set(value As Double)
                SetValue(GlyphHeightProperty, value)
            End Set
        End Property
        Public Property IsDefaultButton As Boolean
        Public Property Width As Double = Double.NaN
        Public Property Height As Double = Double.NaN
        Public Property HorizontalContentAlignment As HorizontalAlignment
        Public Property Margin As Thickness
    End Class
    Public Class CommandButtonInfo
        Inherits ButtonInfoBase
        Public Shared ReadOnly CommandProperty As DependencyProperty = DependencyProperty.Register("Command", GetType(ICommand), GetType(CommandButtonInfo))
        Public Property Command As ICommand
            Get
                Return CType(GetValue(CommandProperty), ICommand)
            End Get
            Set(value As ICommand)
                SetValue(CommandProperty, value)
            End Set
        End Property
        Public Shared ReadOnly CommandParameterProperty As DependencyProperty = DependencyProperty.Register("CommandParameter", GetType(Object), GetType(CommandButtonInfo))
        Public Property CommandParameter As Object
            Get
                Return CType(GetValue(CommandParameterProperty), Object)
            End Get
            Set(value As Object)
                SetValue(CommandParameterProperty, value)
            End Set
        End Property
        Public Shared ReadOnly ContentProperty As DependencyProperty = DependencyProperty.Register("Content", GetType(Object), GetType(CommandButtonInfo))
        Public Property Content As Object
            Get
                Return CType(GetValue(ContentProperty), Object)
            End Get
            Set(value As Object)
                SetValue(ContentProperty, value)
            End Set
        End Property
        Public Property Glyph As ImageSource
        Public Property IsDoubleClickEnabled As Boolean
        Public Event Click As RoutedEventHandler
        Public Sub RaiseClick()
            RaiseEvent Click(Me, New RoutedEventArgs())
        End Sub
    End Class
    Public Class ButtonInfo
        Inherits CommandButtonInfo
        Public Property ButtonKind As ButtonKind
        Public Property IsChecked As Boolean?
        Public Property GroupName As String
    End Class
    Public Class ButtonInfoCollection
        Inherits ObservableCollection(Of ButtonInfoBase)
    End Class
    Public Enum ButtonKind
        Simple
        Repeat
        Toggle
    End Enum
    Public Enum GlyphKind
        None
        User
        Custom
        Apply
        Cancel
        DropDown
        Down
        Edit
        [Error]
        Left
        NextPage
        Plus
        Minus
        PrevPage
        Redo
        Refresh
        Right
        Search
        Undo
        Up
        Regular
        Add
        Clear
        Info
        Remove
        SvgImage_services
    End Enum
    Public Enum MaskType
        None
        Simple
        Regular
        RegEx
        DateTime
        DateTimeAdvancingCaret
        DateOnly
        DateOnlyAdvancingCaret
        Numeric
        TimeSpan
        TimeSpanAdvancingCaret
        TimeOnly
        TimeOnlyAdvancingCaret
    End Enum
    Public Enum EditorPlacement
        None
        EditBox
        Popup
    End Enum
    Public Enum PopupSizeMode
        Content
        Fixed
    End Enum
    Public Enum IncrementalFilteringMode
        StartsWith
        Contains
    End Enum
    Public Class EditValueChangedEventArgs
        Inherits RoutedEventArgs
        Public Property OldValue As Object
        Public Property NewValue As Object
        Public Sub New(oldValue As Object, newValue As Object)
            Me.OldValue = oldValue
            Me.NewValue = newValue
        End Sub
        Public Sub New()
        End Sub
    End Class
    Public Delegate Sub EditValueChangedEventHandler(sender As Object, e As EditValueChangedEventArgs)
    Public Class ValidationEventArgs
        Inherits RoutedEventArgs
        Public Property Value As Object
        Public Property IsValid As Boolean = True
        Public Property ErrorContent As Object
        Public Property ErrorType As DevExpress.XtraEditors.DXErrorProvider.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Default
        Public Property Culture As System.Globalization.CultureInfo
        Public Sub SetError(errorContent As Object, Optional errorType As DevExpress.XtraEditors.DXErrorProvider.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Default)
            IsValid = False
            Me.ErrorContent = errorContent
            Me.ErrorType = errorType
        End Sub
    End Class
    Public Delegate Sub ValidationEventHandler(sender As Object, e As ValidationEventArgs)
    Public Class BaseEditStyleSettings
        Inherits DependencyObject
    End Class
    Public Class TextEditStyleSettings
        Inherits BaseEditStyleSettings
    End Class
    Public Class MultilineTextEditStyleSettings
        Inherits TextEditStyleSettings
        Public Property AcceptsTab As Boolean
        Public Property AllowAcceptReturn As Boolean
        Public Property TextWrapping As TextWrapping
        Public Property HorizontalScrollBarVisibility As ScrollBarVisibility
        Public Property VerticalScrollBarVisibility As ScrollBarVisibility
    End Class
    Public Class ButtonEditStyleSettings
        Inherits TextEditStyleSettings
        Public Property IsTextEditable As Boolean = True
    End Class
    Public Class PopupBaseEditStyleSettings
        Inherits ButtonEditStyleSettings
    End Class
    Public Class ComboBoxStyleSettings
        Inherits PopupBaseEditStyleSettings
    End Class
    Public Class CheckedComboBoxStyleSettings
        Inherits ComboBoxStyleSettings
    End Class
    Public Class RadioComboBoxStyleSettings
        Inherits ComboBoxStyleSettings
    End Class
    Public Class ListBoxEditStyleSettings
        Inherits BaseEditStyleSettings
    End Class
    Public Class CheckedListBoxEditStyleSettings
        Inherits ListBoxEditStyleSettings
    End Class
End Namespace
