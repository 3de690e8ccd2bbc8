' Stand-in for the ISH.Wpf.ValueConverters library (not served by any registry): the converter that turns
' a Visibility into its opposite.
Imports System.Globalization
Imports System.Windows.Data

Namespace ISH.Wpf.ValueConverters

    ''' <summary>Visible becomes Collapsed; Collapsed and Hidden become Visible. Works the same in both directions.</summary>
    Public Class VisibilityInvertConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return Invert(value)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Invert(value)
        End Function

        Private Shared Function Invert(value As Object) As Object
            If Not TypeOf value Is Visibility Then Return DependencyProperty.UnsetValue
            If DirectCast(value, Visibility) = Visibility.Visible Then Return Visibility.Collapsed
            Return Visibility.Visible
        End Function
    End Class
End Namespace
