' WPF binding converter that returns the bound value scaled by the parameter read as a percentage.
' It falls back to the original value when the result is negative, and ConvertBack passes the
' value through.
Imports System.Globalization
Imports System.Windows.Data

Public Class PercentConverter : Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object,
            ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert

        Dim d As Double = CDbl(value)

        Dim factor As Double = If(parameter Is Nothing, 0, System.Convert.ToDouble(parameter))
        ' Value 200 with "25" gives 50, and with no parameter the factor is 0, so the result is 0.
        ' Value -200 with "25" gives -50, which is negative, so -200 is returned.
        Dim amt As Double = d * (factor / 100)
        'Make sure the difference is positive
        If amt < 0 Then
            amt = d
        End If
        Return amt
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object,
            ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Don't do anything
        Return value
    End Function

End Class
