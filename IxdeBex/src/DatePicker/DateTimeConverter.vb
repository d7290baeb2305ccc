' Formats a date for one-way display and takes the format string from the binding's converter
' parameter.
Imports System.Windows.Data

Namespace DatePicker
Public Class DateTimeConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' Anything that is not a date gives an empty string. A missing or non-string parameter
        ' gives a null format, which uses the general date pattern.
        If Not IsDate(value) Then Return String.Empty
        Dim dt = CType(value, Date?)
        If Not dt.HasValue Then
            Return String.Empty
        End If
        Dim format As String = TryCast(parameter, String)

        Return dt.Value.ToString(format)

    End Function

    ''' <summary>
    ''' Writing back from target to source always throws, so bindings using this converter must not
    ''' push values back.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New Exception("Not supported!")
    End Function
End Class
End Namespace
