''' <summary>
''' Turns a size counted in KB into text, dividing by 1000 to show MB or by 1000000 to show GB, with
''' more decimals kept for larger units.
''' </summary>
Public Class General
    Public Shared Function FormatSize(size As Double) As String
        Dim returnValue As String = ""
        ' The limits are strict, so 1000 stays "1000 KB" while 1500 becomes "1.5 MB".
        If size > 1000 Then
            If size > 1000000 Then
                returnValue = Math.Round(size / 1000000, 3).ToString + " GB"
            Else
                returnValue = Math.Round(size / 1000, 2).ToString + " MB"
            End If
        Else
            returnValue = Math.Round(size, 1).ToString + " KB"
        End If
        Return returnValue
    End Function
End Class
