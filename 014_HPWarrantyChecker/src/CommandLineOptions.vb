''' <summary>
''' Parses the process arguments into shared fields that the rest of the program reads:
''' ExecutionMode, the DORDALIO flag, a device serial and a timeout. Each argument is lowercased and
''' tested against every switch by substring, so one argument can match several tests and the last
''' matching test sets the mode. Across arguments, the last one that sets a mode wins. Fields that
''' no switch touches keep their declared defaults.
''' </summary>
Public Class CommandLineOptions
    Public Shared AllArgs As String = String.Empty
    ''' <summary>
    ''' Only the getdevices, getpcoid and getwarranty switches set this, and the parser never clears
    ''' it.
    ''' </summary>
    Public Shared IsForDORDALIO As Boolean = False
    Public Enum ExecutionModeType
        OnScheduleForPC
        PreInstall
        InstallActivate
        DeviceScanForDORDALIO
        WeeklyScanForR6
        DashboardView
        QueryDashboard
        GetWarrantyForDORDALIO
        GetPCOIDForDORDALIO
        OnScheduleForDevice
    End Enum
    Public Shared Sub ParseCommandLine(ByVal args() As String)
        For Each arg As String In args
            ' AllArgs is shared and only appended to, so a second call adds to the first call's
            ' text; the Trim after the loop drops the final space.
            AllArgs &= arg & " "
            Dim arglower As String = arg.ToLower
            If arglower.Contains("install") Then
                If debugLog.isDebug Then debugLog.debugMessage("Warranty checker called with install switch", debugLog.IndentType.None)
                ExecutionMode = ExecutionModeType.InstallActivate
            End If

            ' Order matters: "preinstall" also contains "install", so such an argument first sets
            ' InstallActivate and is then overridden here to PreInstall.
            If arglower.Contains("preinstall") Then
                If debugLog.isDebug Then debugLog.debugMessage("Warranty checker called with preinstall switch", debugLog.IndentType.None)
                ExecutionMode = ExecutionModeType.PreInstall

            End If

            If arglower.Contains("getdevices") Then
                If debugLog.isDebug Then debugLog.debugMessage("Warranty checker called with getdevices switch", debugLog.IndentType.None)
                ExecutionMode = ExecutionModeType.DeviceScanForDORDALIO
                IsForDORDALIO = True
            End If

            If arglower.Contains("maxtimeout") Then
                If debugLog.isDebug Then debugLog.debugMessage("Warranty checker called with maxtimeout switch", debugLog.IndentType.None)
                If arg.Length > 12 Then
                    ' Skips a 12-character prefix such as "/maxtimeout:", so "/maxtimeout:30"
                    ' gives 30; a non-numeric remainder gives 0.
                    MaxTimeout = If(IsNumeric(arg.Substring(12)), CInt(arg.Substring(12)), 0)
                End If
            End If

            If arglower.Contains("getpcoid") Then
                If debugLog.isDebug Then debugLog.debugMessage("Warranty checker called with getpcoid switch", debugLog.IndentType.None)
                ExecutionMode = ExecutionModeType.GetPCOIDForDORDALIO
                IsForDORDALIO = True
            End If

            ' Unlike the other tests this one includes the leading slash.
            If arglower.Contains("/DeviceScanR6".ToLower) Then
                If debugLog.isDebug Then debugLog.debugMessage("Warranty checker called with devicescanr6 switch", debugLog.IndentType.None)
                ExecutionMode = ExecutionModeType.WeeklyScanForR6
            End If

            ' ElseIf is needed because "querydashboard" also contains "dashboard"; a separate If
            ' would turn it into DashboardView.
            If arglower.Contains("querydashboard") Then
                If debugLog.isDebug Then debugLog.debugMessage("Warranty checker called with querydashboard switch", debugLog.IndentType.None)
                ExecutionMode = ExecutionModeType.QueryDashboard
            ElseIf arglower.Contains("dashboard") Then
                If debugLog.isDebug Then debugLog.debugMessage("Warranty checker called with dashboard switch", debugLog.IndentType.None)
                ExecutionMode = ExecutionModeType.DashboardView
            End If

            If arglower.Contains("getwarranty:") Then
                If debugLog.isDebug Then debugLog.debugMessage("Warranty checker called with getwarranty switch", debugLog.IndentType.None)
                ExecutionMode = ExecutionModeType.GetWarrantyForDORDALIO
                IsForDORDALIO = True
                ' Skips a 13-character prefix such as "/getwarranty:", so "/getwarranty:ABC123"
                ' sets DeviceSerial to "ABC123"; nothing after the prefix leaves DeviceSerial as
                ' it was.
                If arg.Length > 13 Then
                    DeviceSerial = arg.Substring(13)
                End If
            End If

            If arglower.Contains("fordevice:") Then
                ' Unlike getwarranty, this does not set IsForDORDALIO; an 11-character prefix such
                ' as "/fordevice:" is skipped.
                ExecutionMode = ExecutionModeType.OnScheduleForDevice
                If arg.Length > 11 Then
                    DeviceSerial = arg.Substring(11)
                    If debugLog.isDebug Then debugLog.debugMessage("Warranty checker called with fordevice switch for " & DeviceSerial, debugLog.IndentType.None)
                Else
                    If debugLog.isDebug Then debugLog.debugMessage("Warranty checker called with fordevice switch, but no device serial is passed", debugLog.IndentType.None)
                End If
            End If
        Next
        AllArgs = AllArgs.Trim()
    End Sub

    ''' <summary>
    ''' Used when no argument matches any mode switch.
    ''' </summary>
    Public Shared ExecutionMode As ExecutionModeType = ExecutionModeType.OnScheduleForPC
    Public Shared DeviceSerial As String
    Public Shared MaxTimeout As Integer = 0
End Class
