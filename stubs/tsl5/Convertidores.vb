' Working replacement of tsl5's WPF converters that XAML names (clr-namespace:tsl5.Extensiones):
' template choosers by value kind, a style picker and a brush multi-converter; written from their
' callers in VelreRex.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Markup
Imports System.Windows.Media

Namespace tsl5.Extensiones

    ''' <summary>Base of the template choosers: Convert tells whether the value is of their kind.</summary>
    Public MustInherit Class ConvertidorTipo
        Implements IValueConverter
        Protected MustOverride Function EsDelTipo(Valor As Object) As Boolean
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return EsDelTipo(value)
        End Function
        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Binding.DoNothing
        End Function
        Friend Shared Function EsEnlace(Valor As Object) As Boolean
            If TypeOf Valor Is Uri Then Return True
            Dim u As Uri = Nothing
            Return TypeOf Valor Is String AndAlso Uri.TryCreate(CStr(Valor).Trim, UriKind.Absolute, u) AndAlso
                {"http", "https", "ftp", "mailto"}.Contains(u.Scheme)
        End Function
    End Class

    ''' <summary>True for a link (an absolute http, https, ftp or mailto address).</summary>
    Public Class HyperlinkConverter
        Inherits ConvertidorTipo
        Public Shared ReadOnly Property Instance As New HyperlinkConverter
        Protected Overrides Function EsDelTipo(Valor As Object) As Boolean
            Return EsEnlace(Valor)
        End Function
    End Class

    ''' <summary>True for text that is not a link (Nothing counts as text).</summary>
    Public Class StringConverter
        Inherits ConvertidorTipo
        Public Shared ReadOnly Property Instance As New StringConverter
        Protected Overrides Function EsDelTipo(Valor As Object) As Boolean
            Return (Valor Is Nothing OrElse TypeOf Valor Is String) AndAlso Not EsEnlace(Valor)
        End Function
    End Class

    ''' <summary>True for text holding HTML markup.</summary>
    Public Class HtmlContentConverter
        Inherits ConvertidorTipo
        Public Shared ReadOnly Property Instance As New HtmlContentConverter
        Protected Overrides Function EsDelTipo(Valor As Object) As Boolean
            Return TypeOf Valor Is String AndAlso Text.RegularExpressions.Regex.IsMatch(CStr(Valor), "<\s*/?\s*[A-Za-z][A-Za-z0-9]*(\s[^<>]*)?/?\s*>")
        End Function
    End Class

    ''' <summary>True for a date (or text holding one).</summary>
    Public Class DateTimeConverter
        Inherits ConvertidorTipo
        Public Shared ReadOnly Property Instance As New DateTimeConverter
        Protected Overrides Function EsDelTipo(Valor As Object) As Boolean
            Return TypeOf Valor Is Date OrElse TypeOf Valor Is DateTimeOffset OrElse
                (TypeOf Valor Is String AndAlso StringExtensions.FechaStringADate(CStr(Valor)).HasValue)
        End Function
    End Class

    ''' <summary>
    ''' Holds a style (its XAML content). As a template choice it applies whenever it holds a style;
    ''' to any other target it gives the style.
    ''' </summary>
    <ContentProperty("Estilo")>
    Public Class StylePicker
        Implements IValueConverter
        Public Property Estilo As Style
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If targetType Is GetType(Boolean) OrElse targetType Is GetType(Object) Then Return Estilo IsNot Nothing
            Return If(Estilo, DependencyProperty.UnsetValue)
        End Function
        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Binding.DoNothing
        End Function
    End Class

    ''' <summary>
    ''' The brush of the first bound value that names one: a Brush, a Color, or a colour name or
    ''' #code; transparent when none does.
    ''' </summary>
    Public Class BrushesMultiConverter
        Implements IMultiValueConverter
        Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
            For Each v In If(values, New Object() {})
                If TypeOf v Is Brush Then Return v
                If TypeOf v Is Color Then Return New SolidColorBrush(CType(v, Color))
                If TypeOf v Is String AndAlso CStr(v).Trim <> "" Then
                    Try
                        Return New BrushConverter().ConvertFromString(CStr(v).Trim)
                    Catch ex As FormatException
                    End Try
                End If
            Next
            Return Brushes.Transparent
        End Function
        Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            Return Nothing
        End Function
    End Class

End Namespace
