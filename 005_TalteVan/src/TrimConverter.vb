' WPF value converter that displays a bound value as trimmed text and passes null through.
' Converting back returns the edited value unchanged.
Imports System.Globalization
Imports System.Windows.Data

Friend Class TrimConverter
    Implements IValueConverter

    Private Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements _
        IValueConverter.Convert
        If value Is Nothing Then Return Nothing
        Return value.ToString().Trim()
    End Function

    Private Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
        Implements IValueConverter.ConvertBack
        Return value
    End Function
End Class
