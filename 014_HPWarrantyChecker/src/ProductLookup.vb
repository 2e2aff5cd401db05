''' <summary>
''' Plain result holders for a product lookup; ProductLookupEx adds life-cycle dates and a base
''' warranty period defaulting to 1, and both start with Status "OK".
''' </summary>
Public Class ProductLookup
    Public ProductNumber As String
    Public HwFamilyCode As Integer
    Public ProductLineCode As String
    Public Status As String = "OK"
End Class

Public Class ProductLookupEx
    Public ProductNumber As String
    Public HwFamilyCode As Integer
    Public ProductLineCode As String
    Public LiveDate As DateTime
    Public ObsoleteDate As DateTime
    Public EOSDate As DateTime

    Public BaseWarrantyPeriod As Integer = 1
    Public Status As String = "OK"
End Class
