' Answers whether the machine is online and supplies a delay loop that keeps the message loop
' running. isInternetConnected asks the system's network list COM object, unless a registry test
' value overrides the answer. checkInternet is a wininet probe that sends GET requests to a fixed
' list of hosts and records its outcome in the shared checkCompleted and internetConnected flags.
' yieldedDelay needs appRef to be set first, and it stops early when the application reports
' Windows ending or its status window unloads.
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Public Class ConnectivityCheck

    Declare Function InternetOpen Lib "wininet.dll" Alias "InternetOpenA" ( _
    ByVal sAgent As String, ByVal lAccessType As Integer, ByVal sProxyName As String, _
    ByVal sProxyBypass As String, ByVal lFlags As Integer) As IntPtr

    Declare Auto Function InternetConnect Lib "wininet.dll" Alias "InternetConnect" ( _
    ByVal hInternetSession As IntPtr, ByVal sServerName As String, ByVal nServerPort As Integer, _
    ByVal sUsername As String, ByVal sPassword As String, ByVal lService As Integer, _
    ByVal lFlags As Integer, ByVal lContext As IntPtr) As IntPtr


    Declare Auto Function HttpOpenRequest Lib "wininet.dll" Alias "HttpOpenRequest" ( _
    ByVal hConnect As IntPtr, ByVal pwszVerb As String, ByVal pwszObjectName As String, _
    ByVal pwszVersion As String, ByVal pwszReferrer As String, ByVal ppwszAcceptTypes As IntPtr, _
    ByVal dwFlags As Integer, ByVal dwContext As Integer) As IntPtr

    Declare Auto Function HttpQueryInfo Lib "wininet.dll" Alias "HttpQueryInfo" ( _
    ByVal hHttpRequest As IntPtr, ByVal lInfoLevel As Integer, ByVal sBuffer As String, _
    ByRef lBufferLength As Integer, ByRef lIndex As Long) As Integer

    Declare Auto Function HttpSendRequest Lib "wininet.dll" Alias "HttpSendRequest" ( _
    ByVal hHttpRequest As IntPtr, ByVal sHeaders As String, ByVal lHeadersLength As Integer, ByVal sOptional As String, ByVal lOptionalLength As Integer) As IntPtr

    Declare Function InternetCloseHandle Lib "wininet.dll" (ByVal hInet As IntPtr) As Integer

    Private Shared internetChecker As New BackgroundWorker
    Private Shared checkCompleted As Boolean = False
    Private Shared internetConnected As Boolean = False
    ''' <summary>
    ''' Late-bound COM object created on the first isInternetConnected call and reused by later
    ''' calls.
    ''' </summary>
    Private Shared networkListManager As Object = Nothing

    Public Shared appRef As Application

    Public Shared Function isInternetConnected() As Boolean
        Try
            ' A non-empty simInternetCheck value in the application's registry key replaces the
            ' real check and is converted to Boolean. Text that cannot be converted throws, ends
            ' in the catch, and returns False.
            If WarrantyChecerRegKey IsNot Nothing AndAlso WarrantyChecerRegKey.GetValue("simInternetCheck", String.Empty) <> String.Empty Then
                Dim result As Boolean = WarrantyChecerRegKey.GetValue("simInternetCheck")
                Return result
            Else
                If networkListManager Is Nothing Then
                    Dim sidNetworkListManager As Guid = New Guid("{DCB00C01-570F-4A9B-8D69-199FDBA5723B}")
                    Dim typeNetworkListManager As Type = Type.GetTypeFromCLSID(sidNetworkListManager)
                    networkListManager = Activator.CreateInstance(typeNetworkListManager)
                End If
                ' IsConnectedToInternet is resolved at run time through late binding, because the
                ' object is held as Object.
                Return networkListManager.IsConnectedToInternet
            End If
        Catch ex As Exception
            If debugLog.isDebug Then debugLog.debugMessage("Exception in isInternetConnected(): " & ex.Message)
        End Try

        Return False

    End Function

    Private Shared Sub checkInternet()
        Dim txtHosts() As String = {"www.microsoft.com", "www.yahoo.com", "www.hp.com"}
        Dim hInternet, hConnect, hRequest As IntPtr
        Dim lBufferLength As Integer
        Dim lIndex As Integer
        Dim sBuffer As String
        ' One session handle serves all hosts. On the success path every handle is closed before
        ' leaving; otherwise the request and connection handles are closed per host and the
        ' session is closed after the loop.
        hInternet = InternetOpen("vb wininet", 0, vbNullString, vbNullString, 0)
        If Not hInternet.Equals(IntPtr.Zero) Then
            For Each hostName In txtHosts
                hConnect = InternetConnect(hInternet, hostName, 80, vbNullString, vbNullString, 3, 67108864, Nothing)
                If Not hConnect.Equals(IntPtr.Zero) Then
                    hRequest = HttpOpenRequest(hConnect, "GET", vbNullString, "HTTP/1.1", vbNullString, Nothing, &H80000000, 0)
                    If Not hRequest.Equals(IntPtr.Zero) Then
                        If CInt(HttpSendRequest(hRequest, vbNullString, 0, vbNullString, 0)) Then
                            lBufferLength = 16
                            sBuffer = Space(16)
                            If HttpQueryInfo(hRequest, 19, sBuffer, lBufferLength, lIndex) Then
                                ' Only the first three characters of the 16-character status
                                ' buffer are compared, so any status text starting with 200 counts
                                ' as success and stops at that host.
                                If sBuffer.Substring(0, 3) = "200" Then
                                    If debugLog.isDebug Then
                                        debugLog.debugMessage("isInternetConnected(): connection to " & hostName & " successful")
                                    End If
                                    InternetCloseHandle(hRequest)
                                    InternetCloseHandle(hConnect)
                                    InternetCloseHandle(hInternet)
                                    checkCompleted = True
                                    internetConnected = True
                                    Exit Sub
                                Else
                                    If debugLog.isDebug Then
                                        debugLog.debugMessage("isInternetConnected(): " & hostName & " : " & sBuffer.Trim)
                                    End If
                                End If
                            End If
                        End If
                        InternetCloseHandle(hRequest)
                    End If
                    InternetCloseHandle(hConnect)
                End If
            Next
            InternetCloseHandle(hInternet)
        End If
        ' Reached when no host answered 200 or the session could not open; only checkCompleted is
        ' set here.
        checkCompleted = True
    End Sub


    Public Shared Function yieldedDelay(ByVal milliSecondsTimeout As Integer) As Boolean
        ' The loop runs timeout / 10 passes of a 10 ms sleep, so 1000 gives 100 passes, with
        ' DoEvents between sleeps to keep the UI responsive. A False result means the wait was cut
        ' short.
        For i As Integer = 1 To milliSecondsTimeout / 10
            System.Threading.Thread.Sleep(10)
            System.Windows.Forms.Application.DoEvents()
            If appRef.WindowsEnding Then
                Return False
            End If
            If appRef.StatusWindow IsNot Nothing AndAlso appRef.StatusWindow.IsLoaded = False Then
                Return False
            End If
        Next
        Return True
    End Function

End Class
