''' <summary>
''' Holds the details of one care pack offer as public mutable fields, and joins them into a single
''' line of semicolon-separated name=value pairs for output.
''' </summary>
Public Class CarepackDetails
    Public CarepackLink As String
    Public CarepackTitle As String
    Public DiscountText As String
    Public DiscountExpiry As Date
    Public OfferRank As Integer
    Public BaseWarrantyPeriod As Integer
    Public CoverageYears As Integer
    Public CategoryIndex As Integer
    ''' <summary>
    ''' Starts True, while every other field begins at its type's default until a caller sets it.
    ''' </summary>
    Public Enabled As Boolean = True

    ''' <summary>
    ''' Used for logging. BaseWarrantyPeriod is left out, and an unset DiscountExpiry prints the
    ''' default Date.
    ''' </summary>
    Public Overrides Function ToString() As String
        ' Every pair but the last ends with "; ", and the date is formatted with the current
        ' culture's short date pattern.
        Return "CarepackLink=" & CarepackLink & "; " &
            "CarepackTitle=" & CarepackTitle & "; " &
            "DiscountText=" & DiscountText & "; " &
            "DiscountExpiry=" & DiscountExpiry.ToShortDateString & "; " &
            "OfferRank=" & OfferRank.ToString & "; " &
            "CoverageYears=" & CoverageYears.ToString & "; " &
            "CategoryIndex=" & CategoryIndex.ToString & "; " &
            "Enabled=" & Enabled.ToString
    End Function

End Class
