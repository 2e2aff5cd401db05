' Decides whether the foreground application fills its whole screen. On OS version 6.2 or later,
' CheckFullScreen first enumerates every monitor through EnumDisplayMonitors, handing each
' callback an app-visibility COM interface pointer. The callback sets the shared isMetroAppVisible
' flag when any monitor reports an app visible. CheckFullScreen then rules out the desktop, the
' shell, explorer and that visible-app case, and compares the foreground window's size with the
' bounds of its screen. Any exception is logged and yields False.
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Windows.Forms

Class FullScreenMode

    ''' <summary>
    ''' Return codes of the PreserveSig COM methods below, which are compared directly instead of
    ''' being turned into exceptions.
    ''' </summary>
    Enum HRESULT As Long
        S_FALSE = 1
        S_OK = 0
        E_INVALIDARG = &H80070057L
        E_OUTOFMEMORY = &H8007000EL
    End Enum

    Enum MONITOR_APP_VISIBILITY
        MAV_UNKNOWN = 0
        MAV_NO_APP_VISIBLE = 1
        MAV_APP_VISIBLE = 2
    End Enum

    ''' <summary>
    ''' COM interface declared by GUID. With PreserveSig, each method returns its HRESULT and passes
    ''' its results through ByRef arguments.
    ''' </summary>
    <ComImport()>
    <Guid("2246EA2D-CAEA-4444-A3C4-6DE827E44313")>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Interface IAppVisibility

        <PreserveSig()>
        Function GetAppVisibilityOnMonitor(ByVal hMonitor As IntPtr, ByRef pMode As MONITOR_APP_VISIBILITY) As HRESULT

        <PreserveSig()>
        Function IsLauncherVisible(ByRef pfVisible As Boolean) As HRESULT

        <PreserveSig()>
        Function Advise(ByVal pCallback As IAppVisibilityEvents, ByRef pdwCookie As Integer) As HRESULT

        <PreserveSig()>
        Function Unadvise(ByVal dwCookie As Integer) As HRESULT

    End Interface

    ''' <summary>
    ''' Callback interface declared so that Advise has a parameter type; CheckFullScreen itself only
    ''' calls GetAppVisibilityOnMonitor.
    ''' </summary>
    <ComImport()>
    <Guid("6584CE6B-7D82-49C2-89C9-C6BC02BA8C38")>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Interface IAppVisibilityEvents

        <PreserveSig()>
        Function AppVisibilityOnMonitorChanged(ByVal hMonitor As IntPtr, ByVal previousMode As MONITOR_APP_VISIBILITY, ByVal currentMode As MONITOR_APP_VISIBILITY) As HRESULT

        <PreserveSig()>
        Function LauncherVisibilityChange(ByVal currentVisibleState As Boolean) As HRESULT

    End Interface

    Delegate Function EnumMonitorsDelegate(ByVal hMonitor As IntPtr, ByVal hdcMonitor As IntPtr, ByRef lprcMonitor As RECT, ByVal dwData As IntPtr) As Boolean
    ''' <summary>
    ''' Shared result of the monitor enumeration, reset to False before each enumeration and read
    ''' afterwards in CheckFullScreen.
    ''' </summary>
    Private Shared isMetroAppVisible As Boolean = False

    Private Shared Function EnumMonitorsCallBack(ByVal hMonitor As IntPtr, ByVal hdcMonitor As IntPtr, ByRef lprcMonitor As RECT, ByVal dwData As IntPtr) As Boolean
        ' dwData carries the IAppVisibility pointer passed to EnumDisplayMonitors, and it is
        ' turned back into the interface here. Returning True keeps the enumeration going, so
        ' every monitor is checked and a single visible app is enough to set the flag.
        Dim appVisibilityService As IAppVisibility = CType(Marshal.GetObjectForIUnknown(dwData), IAppVisibility)
        If (Not (appVisibilityService Is Nothing)) Then
            Dim monitorVisibility As MONITOR_APP_VISIBILITY
            Dim hr As HRESULT = appVisibilityService.GetAppVisibilityOnMonitor(hMonitor, monitorVisibility)
            If (hr = HRESULT.S_OK) AndAlso monitorVisibility = MONITOR_APP_VISIBILITY.MAV_APP_VISIBLE Then
                isMetroAppVisible = True
            End If
        End If
        Return True
    End Function

    <DllImport("user32.dll")>
    Private Shared Function GetForegroundWindow() As IntPtr
    End Function

    <DllImport("user32.dll")>
    Private Shared Function GetDesktopWindow() As IntPtr
    End Function

    <DllImport("user32.dll")>
    Private Shared Function GetShellWindow() As IntPtr
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function GetWindowRect(ByVal hwnd As IntPtr, ByRef rc As RECT) As Integer
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function GetWindowThreadProcessId(ByVal hwnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer
    End Function

    Private Declare Function EnumDisplayMonitors Lib "user32.dll" (ByVal hdc As IntPtr, ByVal lprcClip As IntPtr, ByVal lpfnEnum As EnumMonitorsDelegate, ByVal dwData As IntPtr) As Boolean

    Public Shared Function CheckFullScreen() As Boolean
        Dim result As Boolean = False
        Try
            Dim appRect As RECT = Nothing
            'following code to check if current foreground app which is not in full screen mode is DT, sh, or Metro apps which
            'is reporting a full screen size to GetWindowRect()
            Dim hwndDT As IntPtr = GetDesktopWindow()
            Dim hwndSH As IntPtr = GetShellWindow()
            If New Version(My.Computer.Info.OSVersion) >= New Version("6.2.0.0") Then
                Try
                    Dim sid As Guid = New Guid("7E5FE3D9-985F-4908-91F9-EE19F9FD1514")
                    Dim svc As Type = Type.GetTypeFromCLSID(sid)
                    Dim appVisibility As IAppVisibility = CType(Activator.CreateInstance(svc), IAppVisibility)
                    Dim callBack As EnumMonitorsDelegate = AddressOf EnumMonitorsCallBack
                    isMetroAppVisible = False
                    ' An explicit interface pointer is needed to pass the object through the
                    ' IntPtr dwData parameter. The Release in the Finally balances the reference
                    ' that GetComInterfaceForObject adds, even if the enumeration throws.
                    Dim pAppVisibility As IntPtr = Marshal.GetComInterfaceForObject(appVisibility, GetType(IAppVisibility))
                    Try
                        EnumDisplayMonitors(IntPtr.Zero, IntPtr.Zero, callBack, pAppVisibility)
                    Finally
                        Marshal.Release(pAppVisibility)
                    End Try
                Catch ex As Exception
                    If debugLog.isDebug Then
                        debugLog.debugMessage("Exception calling EnumDisplayMonitors: " & ex.Message)
                    End If
                End Try
            End If

            Dim hwndForeground As IntPtr = GetForegroundWindow()
            If Not hwndForeground.Equals(IntPtr.Zero) Then
                Dim foreProcId As Integer
                ' Process.GetProcessById throws if the process has already exited; the outer catch
                ' then returns False.
                GetWindowThreadProcessId(hwndForeground, foreProcId)
                Dim foreProc As Process = Process.GetProcessById(foreProcId)
                If debugLog.isDebug Then debugLog.debugMessage("dt=" & hwndDT.ToString & "; sh=" & hwndSH.ToString & "; hwnd=" & hwndForeground.ToString & "; proc=" & foreProc.ProcessName & vbCrLf)
                ' Or evaluates every operand. The window is measured only when it is not the
                ' desktop or shell window, is not owned by explorer, and no monitor reported an
                ' app visible.
                If (hwndForeground.Equals(hwndDT) _
                        Or hwndForeground.Equals(hwndSH) _
                        Or foreProc.ProcessName = "explorer" _
                        Or isMetroAppVisible) = False Then
                    GetWindowRect(hwndForeground, appRect)

                    ' Only sizes are compared, not position, against the monitor that holds the
                    ' window. On a 1920x1080 screen, a rectangle from (0,0) to (1920,1080) gives
                    ' height 1080 and width 1920 and counts as full screen.
                    Dim scrRect As Rectangle = Screen.FromHandle(hwndForeground).Bounds
                    'Check if screen is in full screen mode
                    If (appRect.Bottom - appRect.Top = scrRect.Height AndAlso appRect.Right - appRect.Left = scrRect.Width) Then
                        If debugLog.isDebug Then debugLog.debugMessage("current app is in full screen mode")
                        result = True
                    End If
                End If
            End If

        Catch ex As Exception
            If debugLog.isDebug Then
                debugLog.debugMessage("Exception in CheckFullScreen: " & ex.Message)
            End If
        End Try
        Return result
    End Function


End Class
