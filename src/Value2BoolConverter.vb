' WPF binding converter that turns any value into a Boolean: a Boolean passes through, a database
' null becomes False and anything else becomes True.
Imports System.Globalization
Imports System.Windows.Data

Public Class Value2BoolConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is Boolean Then
            Return value
        ElseIf IsDBNull(value) Then
            Return False
        Else
            ' Nothing also lands here, since only DBNull counts as empty.
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns the value unchanged, so a two-way binding writes back the Boolean itself.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function

End Class
