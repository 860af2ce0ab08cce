' Converts a bound value to visibility for WPF bindings: only a Boolean True gives Visible. False,
' Nothing or any other type gives Hidden, which keeps the element's layout space instead of
' collapsing it. The conversion is one-way, and ConvertBack throws.
Imports System.Globalization
Imports System.Windows

Public Class BoolToVisibilityConverter
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If TypeOf value Is Boolean Then
            If CType(value, Boolean) = True Then
                Return Visibility.Visible
            Else
                Return Visibility.Hidden
            End If
        Else
            Return Visibility.Hidden
        End If

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function

End Class
