Imports System.Windows.Threading
Imports System.Text
Imports NorlaFen.NorlaFen.Models

Class Application

    ' Application-level events, such as Startup, Exit, and DispatcherUnhandledException
    ' can be handled in this file.

    <System.Runtime.InteropServices.DllImport("user32.dll")>
    Private Shared Function SetForegroundWindow(hWnd As IntPtr) As Boolean
    End Function

    <System.Runtime.InteropServices.DllImport("user32.dll")>
    Private Shared Function ShowWindow(hWnd As IntPtr, nCmdShow As Integer) As Boolean
    End Function

    ''' <summary>
    ''' A second instance exits at once, before the debug flag is read, so it logs nothing.
    ''' </summary>
    Private Sub Application_Startup(sender As Object, e As System.Windows.StartupEventArgs) Handles Me.Startup
        'Proceed with application startup only if there are no issues with single instance startup 
        If IXVEVO.SupportFramework.UI.Utilities.SingleInstance.isTaskRunning() Then
            System.Environment.Exit(0)
        End If
        ' Must run before any isDebug check, because debugging stays off until the flag is read.
        debugLog.debugFlagRegkeyPath = "Software\MellaDor\FendeFen\NorlaFen"
        If (debugLog.isDebug) Then debugLog.debugMessage("============Begin NorlaFen v" & CommonUtils.AppVersion & "============")
    End Sub

    ''' <summary>
    ''' A report is sent only when a network check object exists, with "0" for connected and "1"
    ''' otherwise. Exceptions are logged rather than rethrown, so the end-of-session line is still
    ''' written.
    ''' </summary>
    Private Sub Application_Exit(sender As Object, e As System.Windows.ExitEventArgs) Handles Me.Exit
        Try
            If CommonUtils.NetworkCheckObj IsNot Nothing Then
                CommonUtils.ReportNetworkErrors(CommonUtils.NetworkCheckObj)
                If (debugLog.isDebug) Then debugLog.debugMessage("sending report")
                Dim sendError As String = CommonUtils.ReportingAgent.sendReportData("NorlaFen", If(CommonUtils.NetworkCheckObj.IsConnected, "0", "1"))
                If (debugLog.isDebug AndAlso sendError <> "") Then debugLog.debugMessage("report sendError=" & sendError)
            End If
        Catch ex As Exception
            If (debugLog.isDebug) Then debugLog.debugMessage("Exception in Application_Exit: " & ex.Message)
        End Try
        If (debugLog.isDebug) Then debugLog.debugMessage("============End session============")
    End Sub
    ''' <summary>
    ''' The details are shown only in test mode. e.Handled is left False, so the exception still
    ''' reaches the default handling.
    ''' </summary>
    Private Sub Application_DispatcherUnhandledException(sender As Object, e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        ' Process unhandled exception

        ' Get the exception object
        Dim baseException As Exception = e.Exception.GetBaseException()

        ' Create a message that will be displayed to the user. 
        ' In this case, the message will be the name of the exception
        ' followed by the exception message itself.
        Dim exceptionType As Type = baseException.[GetType]()

        Dim msg As New StringBuilder()
        msg.Append("Exception Details: ")
        msg.Append(exceptionType.FullName)
        msg.Append(": ")
        msg.Append(baseException.Message)

        ' Display exception message
        If (IXVEVO.SupportFramework.Common.AppProperties.SupportAssistantCommon.IsTestMode) Then MsgBox(msg.ToString(), MsgBoxStyle.Critical)
    End Sub


End Class
