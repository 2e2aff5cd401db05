' Gathers attached devices from two sources: entries cached in the registry under the checker
' key's Devices subkey, and monitors that WMI reports. Both functions return a Collection of
' AttachedDevice keyed by subkey name or serial, swallow exceptions and return whatever was
' collected. Helper routines launch netsh, regsvr32 or an executable's self-registration, then
' block until it exits and wait another half second. A private routine chains a firewall rule
' refresh, registration and COM creation of the detection component.
Imports Microsoft.Win32
Imports System.DateTime
Imports System.Runtime.InteropServices
Imports System.Management

Public Class DeviceEnumerator
    ''' <summary>
    ''' Builds one AttachedDevice per subkey, keyed by subkey name, and lists ineligible devices
    ''' too. Ineligibility codes not yet posted are joined with commas (codes 3 and 7 give '3,7')
    ''' and sent once as error info with id 1 after the scan. A code is marked posted only when
    ''' metrics report CIPSet, so otherwise it is sent again on the next scan. An exception mid-scan
    ''' returns the devices read so far and skips the posting.
    ''' </summary>
    Public Shared Function GetAttachedProductsListFromCache() As Microsoft.VisualBasic.Collection
        If debugLog.isDebug Then debugLog.debugMessage("Entered GetAttachedProductsListFromCache", debugLog.IndentType.Indent)
        Dim attachedProductList As New Microsoft.VisualBasic.Collection
        Try
            Dim errInfo As String = String.Empty
            If Not (Common.WarrantyChecerRegKey Is Nothing) Then
                Using devicesKey As RegistryKey = Common.WarrantyChecerRegKey.OpenSubKey("Devices", False)
                If Not (devicesKey Is Nothing) Then
                    For Each devkeyname As String In devicesKey.GetSubKeyNames()
                        ' Opened writable and handed to the device; it is not closed here.
                        Dim devSerialKey As RegistryKey = devicesKey.OpenSubKey(devkeyname, True)
                        If Not attachedProductList.Contains(devkeyname) Then
                            Dim att As AttachedDevice = New AttachedDevice(devSerialKey)
                            If Not att.IsEligbleForOffers() Then
                                If debugLog.isDebug Then debugLog.debugMessage("Product not eligible for offers. Reason: " & att.IneligibilityReason)
                                If Not Common.AppInstance Is Nothing AndAlso Not Common.AppInstance.MetricsObj Is Nothing AndAlso att.IsIneligibilityCodePosted = False Then
                                    If errInfo <> String.Empty Then
                                        errInfo += ","
                                    End If
                                    errInfo += att.IneligibilityCode.ToString()
                                    If Common.AppInstance.MetricsObj.CIPSet Then att.IsIneligibilityCodePosted = True
                                End If
                            End If
                            attachedProductList.Add(att, devkeyname, Nothing, Nothing)
                        End If
                    Next
                End If
                End Using
            End If
            If errInfo <> String.Empty Then
                Common.AppInstance.MetricsObj.AddErrorInfo(1, errInfo)
            End If
        Catch ex As Exception
            If debugLog.isDebug Then debugLog.debugMessage("Exception in GetAttachedProductsListFromCache: " & ex.Message)
        End Try
        If debugLog.isDebug Then debugLog.debugMessage("Exiting GetAttachedProductsListFromCache", debugLog.IndentType.Outdent)
        Return attachedProductList
    End Function

    ''' <summary>
    ''' The firewall rule is deleted and then re-added, so repeated calls leave a single rule rather
    ''' than copies; if that step throws, nothing is registered and Nothing is returned.
    ''' Registration runs before the COM object is created, and a failure to create it is logged and
    ''' also yields Nothing.
    ''' </summary>
    Private Shared Function InstantiateBasicDetection(ByVal AppPath As String) As Object

        Dim exePath As String = AppPath + "\HPDeviceDetection3.exe"

        Try
            If debugLog.isDebug Then debugLog.debugMessage("Disabling and enabling firewall")
            AllowFirewall(False, "IXVEVO Device Detection", exePath)
            AllowFirewall(True, "IXVEVO Device Detection", exePath)
        Catch ex As Exception
            If debugLog.isDebug Then debugLog.debugMessage("Allow firewall command exception: " & ex.Message)
            If debugLog.isDebug Then debugLog.debugMessage("Exiting GetAttachedProductsListFromDeviceScan", debugLog.IndentType.Outdent)
            Return Nothing
        End Try
        Dim devd As Object = Nothing
        If debugLog.isDebug Then debugLog.debugMessage("Registering HPDeviceDetection3.exe from app path")
        RegisterEXE(AppPath + "\HPDeviceDetection3.exe")
        Try
            devd = New DeviceDetectionCOMLib.DeviceDetectionClass
            If debugLog.isDebug Then debugLog.debugMessage("Successfully registered dll and instantiated DeviceDetection")
        Catch ex As Exception
            If debugLog.isDebug Then debugLog.debugMessage("Error instantiating even after registering: " & ex.Message)
        End Try

        Return devd

    End Function
    ''' <summary>
    ''' Runs the executable with '/regserver' and returns only after it exits plus 500 ms; launch
    ''' errors are logged and not passed on.
    ''' </summary>
    Public Shared Sub RegisterEXE(ByVal exeFile As String)
        Try
            Dim p As Process
            Dim startInfo As ProcessStartInfo = New ProcessStartInfo(exeFile)
            startInfo.Arguments = "/regserver"
            If debugLog.isDebug Then debugLog.debugMessage("Registering with command: " + startInfo.FileName + " " + startInfo.Arguments)
            p = Process.Start(startInfo)
            p.WaitForExit()
            Threading.Thread.Sleep(500)
            If debugLog.isDebug Then debugLog.debugMessage("Done. Exit code: " + p.ExitCode.ToString())
        Catch ex As Exception
            If debugLog.isDebug Then debugLog.debugMessage("Error in RegisterEXE: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs regsvr32 from the Windows system32 folder in silent mode; quotes inside the path are
    ''' removed and the whole path is wrapped in quotes, so a path with spaces passes as one
    ''' argument.
    ''' </summary>
    Public Shared Sub RegisterDLL(ByVal dllFile As String)
        Try
            Dim p As Process
            Dim strWindowsFolder As String = System.Environment.GetEnvironmentVariable("WinDir")
            Dim regsvr = (strWindowsFolder & "\system32\regsvr32.exe")

            Dim startInfo As ProcessStartInfo = New ProcessStartInfo(regsvr)
            startInfo.Arguments = """" + dllFile.Replace("""", "") + """ /s "
            If debugLog.isDebug Then debugLog.debugMessage("Registering with command: " + startInfo.FileName + " " + startInfo.Arguments)
            p = Process.Start(startInfo)
            p.WaitForExit()
            Threading.Thread.Sleep(500)
            If debugLog.isDebug Then debugLog.debugMessage("Done. Exit code: " + p.ExitCode.ToString())
        Catch ex As Exception
            If debugLog.isDebug Then debugLog.debugMessage("Error in RegisterDLL: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the registration helpers, this routine does not catch exceptions, so a failed launch
    ''' reaches the caller. Quotes are stripped from the rule name and path so they cannot end the
    ''' quoted netsh arguments early. The delete form matches on both name and program.
    ''' </summary>
    Private Shared Sub AllowFirewall(ByVal allow As Boolean, ByVal ruleName As String, ByVal exeFile As String)
        Dim p As Process
        Dim startInfo As ProcessStartInfo = New ProcessStartInfo(System.Environment.GetFolderPath(Environment.SpecialFolder.System) + "\netsh.exe")
        ruleName = ruleName.Replace("""", "")
        exeFile = exeFile.Replace("""", "")
        If allow Then
            startInfo.Arguments = "advfirewall firewall add rule name=""" + ruleName + """ dir=in action=allow program=""" + exeFile + """ enable=yes"
        Else
            startInfo.Arguments = "advfirewall firewall delete rule name=""" + ruleName + """ program=""" + exeFile + """"
        End If

        If debugLog.isDebug Then debugLog.debugMessage("Running firewall command: " + startInfo.FileName + " " + startInfo.Arguments)
        startInfo.CreateNoWindow = True
        startInfo.WindowStyle = ProcessWindowStyle.Hidden
        p = Process.Start(startInfo)
        p.WaitForExit()
        Threading.Thread.Sleep(500)
        If debugLog.isDebug Then debugLog.debugMessage("addFireWallProc allow=" & allow.ToString() & ": Done. Exit code: " + p.ExitCode.ToString())
    End Sub
    Private Shared Sub OnDevDetectError(ByVal err As Integer)
        If debugLog.isDebug Then debugLog.debugMessage("OnDevDetectError: " & err.ToString())
    End Sub

    ''' <summary>
    ''' Treats each element as a character code and trims trailing NUL padding, so {65, 66, 0, 0}
    ''' gives 'AB'.
    ''' </summary>
    Private Shared Function ConvertArrayToString(ByVal source As System.Array) As String
        Dim sb As New System.Text.StringBuilder
        Dim num As Integer
        For Each num In source
            sb.Append(Chr(num))
        Next
        Return sb.ToString().TrimEnd(Chr(0))

    End Function
    ''' <summary>
    ''' Keeps a monitor only if its manufacturer code matches the literal, its manufacture date is
    ''' 2009 week 37 or later (2009 week 36 is skipped, any week of 2010 passes) and its serial has
    ''' at least 10 characters. Serials are cut to their first 10 characters, and only eligible
    ''' monitors are added, keyed by serial.
    ''' </summary>
    Public Overloads Shared Function GetHPMonitorsList() As Microsoft.VisualBasic.Collection
        If debugLog.isDebug Then debugLog.debugMessage("Entered GetHPMonitorsList", debugLog.IndentType.Indent)
        Dim monitorList As New Microsoft.VisualBasic.Collection
        Try
            If debugLog.isDebug Then debugLog.debugMessage("GetHPMonitorsList: Running wmi query for WmiMonitorID")
            Dim monitorSearcher As New ManagementObjectSearcher("root\wmi", "Select * from WmiMonitorID")
            For Each mgtInstance As ManagementObject In monitorSearcher.Get
                If ConvertArrayToString(mgtInstance("ManufacturerName")) = "HWP" Then
                    Dim mfgYear As Integer
                    Dim mfgWeek As Integer
                    ' A failure for one monitor, including a duplicate serial key in Add, is
                    ' logged and the loop moves on to the next; a failed query leaves the list
                    ' empty.
                    Try
                        mfgYear = CType(mgtInstance("YearOfManufacture"), Integer)
                        mfgWeek = CType(mgtInstance("WeekOfManufacture"), Integer)
                        If mfgYear >= 2010 Or (mfgYear = 2009 And mfgWeek >= 37) Then
                            Dim serialNo As String = ConvertArrayToString(mgtInstance("SerialNumberID"))
                            If serialNo.Length >= 10 Then
                                Dim productName As String = ConvertArrayToString(mgtInstance("UserFriendlyName"))
                                If debugLog.isDebug Then debugLog.debugMessage("GetHPMonitorsList: Monitor detected - " & productName & ": " & serialNo)
                                Dim mon As New AttachedDevice("MON", String.Empty, If(serialNo.Length > 10, serialNo.Substring(0, 10), serialNo), productName, False, False)
                                If mon.IsEligbleForOffers Then
                                    If debugLog.isDebug Then debugLog.debugMessage("Adding following eligible monitor to the list: " & mon.ToString)
                                    monitorList.Add(mon, mon.SerialNumber, Nothing, Nothing)
                                    ' The first of January plus that many weeks, so week 10 gives 70 days
                                    ' later. It is set after Add on the same object, so the listed
                                    ' entry receives it.
                                    mon.MFGDate = DateAdd(DateInterval.WeekOfYear, mfgWeek, New Date(mfgYear, 1, 1))
                                Else
                                    If debugLog.isDebug Then debugLog.debugMessage("The monitor " & productName & "(" & serialNo & ") is not eligible since: " & mon.IneligibilityReason)
                                    mon = Nothing
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        If debugLog.isDebug Then debugLog.debugMessage("Exception in GetHPMonitorsList: : " & ex.Message)
                    End Try
                End If
            Next
        Catch ex As Exception
            If debugLog.isDebug Then debugLog.debugMessage("Exception querying WmiMonitorID in GetHPMonitorsList: " & ex.Message)
        End Try
        If debugLog.isDebug Then debugLog.debugMessage("Exiting GetHPMonitorsList", debugLog.IndentType.Outdent)
        Return monitorList
    End Function
End Class
