' WPF binding converter that adds the binding parameter, read as a number, to the bound value. It
' keeps the original value whenever the sum would be negative, and ConvertBack returns the value
' unchanged.
Imports System.Globalization
Imports System.Windows.Data

Public Class AddConverter : Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, _
            ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert

        Dim d As Double = CDbl(value)

        Dim factor As Double = If(parameter Is Nothing, 0, System.Convert.ToDouble(parameter))
        Dim amt As Double = d + factor
        'Make sure the difference is positive
        If amt < 0 Then
            amt = d
        End If
        Return amt
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, _
            ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Don't do anything
        Return value
    End Function

End Class
