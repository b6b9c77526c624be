' Reduces a bound value's text to the file-name part of its path for one-way WPF bindings, so
' "C:\media\clip.png" displays as "clip.png".
Imports System.Globalization
Imports System.Windows.Data
Imports System.IO

Namespace IxtaFen.Converters
Public Class FilePathToFileNameConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' A null value shows as empty text rather than failing.
        If value Is Nothing Then Return ""
        Return Path.GetFileName(value.ToString())
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
