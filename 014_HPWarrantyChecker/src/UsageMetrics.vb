''' <summary>
''' Usage metrics of one run: tracking events, error info and diagnostic values, sent once at exit as one GET to the
''' metrics collector when the user takes part in the customer improvement programme (HPActiveSupport\CIP = 1).
''' </summary>
Public Class UsageMetrics
    Private ReadOnly trackings As New List(Of Integer)
    Private ReadOnly errors As New List(Of String)
    Private ReadOnly diagnostics As New List(Of String)

    Public ReadOnly Property CIPSet As Boolean
        Get
            Return Common.HPActiveSupportRegKey IsNot Nothing AndAlso CStr(Common.HPActiveSupportRegKey.GetValue("CIP", "0")) = "1"
        End Get
    End Property

    Public Sub AddTracking(ByVal id As Integer)
        trackings.Add(id)
    End Sub
    Public Sub AddErrorInfo(ByVal index As Integer, ByVal info As String)
        errors.Add(index & ":" & info)
    End Sub
    Public Sub AddDiagnosticInfo(ByVal index As Integer, ByVal value As Integer)
        diagnostics.Add(index & ":" & value)
    End Sub

    ''' <summary>The query string sent: app, tracking ids, error info and diagnostics.</summary>
    Public Function GetData(ByVal appName As String) As String
        Return "app=" & Uri.EscapeDataString(appName) & "&t=" & String.Join(",", trackings) & "&e=" & Uri.EscapeDataString(String.Join(";", errors)) & "&d=" & String.Join(";", diagnostics)
    End Function

    Public Sub SendData(ByVal appName As String)
        Dim data As String = GetData(appName)
        If debugLog.isDebug Then debugLog.debugMessage("Metrics: " & data, debugLog.IndentType.None)
        If Not CIPSet OrElse trackings.Count + errors.Count + diagnostics.Count = 0 Then Return
        Try
            Dim request As Net.WebRequest = Net.WebRequest.Create("http://metrics.example/helpandsupport/wc_usage.html?" & data)
            request.Timeout = 10000
            request.GetResponse().Close()
        Catch ex As Exception
        End Try
    End Sub
End Class

''' <summary>Tracking ids of the additional-info popup.</summary>
Public Enum tracking
    Additional_Info_exit_button = 64
    Additional_Info_Launch_Country_Update_link = 65
    Launched_link_To_Activate_CP = 66
    Launched_link_To_Get_Assist = 67
    Additional_Info_DORDALIO_optout_link = 68
End Enum

Namespace GoogleAnalytics
    ''' <summary>Tracking ids of the dashboard.</summary>
    Public Class Constants
        Public Const CloseDashboard As Integer = 76
        Public Const OpenAdditionalInfo As Integer = 77
    End Class
End Namespace
