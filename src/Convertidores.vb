' Converters that the screens' XAML names as resources (declared in Application.xaml).
Imports System.Globalization
Imports System.Windows.Media

''' <summary>Collapsed for a missing or empty list, Visible when it holds something.</summary>
Public Class ObjListVacíoToVisibCol
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim Lista = TryCast(value, IEnumerable)
        If value Is Nothing OrElse (Lista IsNot Nothing AndAlso Not Lista.GetEnumerator.MoveNext) Then Return Visibility.Collapsed
        Return Visibility.Visible
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class

''' <summary>
''' The processing data of a record show once it has a state: no state or the first one (0) gives
''' Collapsed, any other Visible.
''' </summary>
Public Class EstadosToVisibilityConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing OrElse System.Convert.ToInt32(value) = 0 Then Return Visibility.Collapsed
        Return Visibility.Visible
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class

''' <summary>
''' Between a lookup editor's value (its ValueMember) and the bound field: the value in the other
''' side's type (a numeric key to a text field and back); nothing stays nothing.
''' </summary>
Public Class LookUpEditValueConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return AlTipo(value, targetType, culture)
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return AlTipo(value, targetType, culture)
    End Function
    Private Shared Function AlTipo(Valor As Object, Tipo As Type, Cultura As CultureInfo) As Object
        If Valor Is Nothing OrElse TypeOf Valor Is DBNull Then Return Nothing
        Dim Destino = If(Nullable.GetUnderlyingType(Tipo), Tipo)
        If Destino Is GetType(Object) OrElse Destino.IsInstanceOfType(Valor) Then Return Valor
        If Destino.IsEnum Then Return [Enum].ToObject(Destino, Valor)
        Return System.Convert.ChangeType(Valor, Destino, Cultura)
    End Function
End Class

''' <summary>The mail icon for a row with an address, nothing for one without.</summary>
Public Class CorreoToImagenConverter
    Implements IValueConverter
    Private Shared _icono As ImageSource
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If String.IsNullOrWhiteSpace(CStr(value)) Then Return Nothing
        If _icono Is Nothing Then _icono = New BitmapImage(New Uri("pack://application:,,,/VelreRex;component/Imagenes/Correo.png"))
        Return _icono
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class

''' <summary>
''' The kind of text a grid cell holds, for its validation: the last part of its column's field
''' ("Colegiados.RazonSocial" gives "RazonSocial"); nothing outside a grid cell.
''' </summary>
Public Class CeldaColumnaGridToTipo
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim Celda = TryCast(value, DevExpress.Xpf.Grid.GridColumnData)
        If Celda Is Nothing OrElse Celda.Column Is Nothing OrElse String.IsNullOrEmpty(Celda.Column.FieldName) Then Return Nothing
        Return Celda.Column.FieldName.Split("."c).Last
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
