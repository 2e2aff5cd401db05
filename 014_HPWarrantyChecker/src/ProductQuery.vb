Imports System.Xml.Serialization

''' <summary>
''' The HSC server's product services: care pack offer and product lookup by serial. Each answers a GET with the
''' XML of a CarepackDetails or ProductLookupEx; Nothing when the server cannot be reached.
''' </summary>
Public Class ProductQuery
    Public Shared HSCServerURL As String = "http://hsc.example/helpandsupport/"

    Private Shared Function Query(Of T)(ByVal service As String, ByVal product As GenericProductBase) As T
        Try
            Dim url As String = HSCServerURL & service & "?pn=" & Uri.EscapeDataString(product.ProductNumber) & "&sn=" & Uri.EscapeDataString(product.SerialNumber) &
                "&gbu=" & product.ProductLineGroup & "&cc=" & ComputerProduct.CountryCode & "&lang=" & ComputerProduct.LanguageCode
            Dim request As Net.WebRequest = Net.WebRequest.Create(url)
            request.Timeout = 10000
            Using response As Net.WebResponse = request.GetResponse()
                Return CType(New XmlSerializer(GetType(T)).Deserialize(response.GetResponseStream()), T)
            End Using
        Catch ex As Exception
            If debugLog.isDebug Then debugLog.debugMessage("ProductQuery " & service & ": " & ex.Message, debugLog.IndentType.None)
            Return Nothing
        End Try
    End Function

    Public Shared Function GetCarepackDetails(ByVal product As GenericProductBase) As CarepackDetails
        Return Query(Of CarepackDetails)("CarepackDetails.aspx", product)
    End Function

    Public Shared Function LookupProduct(ByVal product As GenericProductBase) As ProductLookupEx
        Return Query(Of ProductLookupEx)("ProductLookup.aspx", product)
    End Function
End Class
