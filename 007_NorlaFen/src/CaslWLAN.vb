' Finds the hpCasl library, either as a DLL under the GAC_MSIL folder or through COM ProgIDs, and
' controls the wireless device through reflection. The constructor resolves the Wireless and
' Command types and the static Set method, and raises IsCaslWLanInfoAvailable only when all three
' resolve. GetWLANDeviceInfo reads the static DeviceInfo XML and picks the WLAN device node, which
' isWLANDeviceEnabled and GetPowerSourceForWLAN then query with the casl namespace manager it
' hands back. EnableWLAN builds a SetWirelessStateInput document and passes it to Set, so it
' depends on the constructor having found that method.
Imports System.Management
Imports System.Reflection
Imports NorlaFen.NorlaFen.Models

Public Class CaslWLAN
    ''' <summary>
    ''' Stays False unless the constructor reaches its last step.
    ''' </summary>
    Public IsCaslWLanInfoAvailable As Boolean = False
    Dim caslWireless As System.Type = Nothing
    Dim caslCommand As System.Type = Nothing
    Dim caslSetMethod As System.Reflection.MethodInfo = Nothing

    ''' <summary>
    ''' Searches two directory levels below GAC_MSIL and returns the full path of the first DLL
    ''' whose path contains "hpcasl" (a case-sensitive match), or "" when nothing matches or the
    ''' directory listing throws.
    ''' </summary>
    Private Function getHPCaslAssembly() As String
        Try
            Dim path As String = Environment.ExpandEnvironmentVariables("%windir%\assembly\GAC_MSIL")
            Dim directoriesArray As String() = System.IO.Directory.GetDirectories(path)
            For Each dir As String In directoriesArray
                Dim directoriesArray2 As String() = System.IO.Directory.GetDirectories(dir)
                For Each dir2 As String In directoriesArray2
                    Dim filesArray As String() = System.IO.Directory.GetFiles(dir2, "*.dll")
                    For Each fname As String In filesArray
                        If (fname.Contains("hpcasl")) Then
                            Return fname
                        End If
                    Next
                Next
            Next
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Sub New()
        Try
            Dim asmPath As String = getHPCaslAssembly()
            Dim asm As System.Reflection.Assembly = Nothing
            ' When the search returns "", asm stays Nothing and the types are looked up by COM
            ' ProgID instead.
            If asmPath <> "" Then asm = System.Reflection.Assembly.LoadFrom(asmPath)

            ' GetTypeFromProgID returns Nothing for an unregistered ProgID, and GetType with False
            ' returns Nothing rather than throwing, so both paths end at the same Nothing check.
            If asm Is Nothing Then
                caslWireless = System.Type.GetTypeFromProgID("hpCasl.Wireless")
            Else
                caslWireless = asm.GetType("hpCasl.Wireless", False)
            End If
            If caslWireless Is Nothing Then
                If (debugLog.isDebug) Then debugLog.debugMessage("HP CASL Wireless could not be instantiated")
                Return
            End If

            Dim caslCommand As System.Type = Nothing

            If asm Is Nothing Then
                caslCommand = System.Type.GetTypeFromProgID("hpCasl.Command")
            Else
                caslCommand = asm.GetType("hpCasl.Command", False)
            End If
            If caslCommand Is Nothing Then
                If (debugLog.isDebug) Then debugLog.debugMessage("HP CASL Command could not be instantiated")
                Return
            End If
            caslSetMethod = caslCommand.GetMethod("Set")
            If caslSetMethod Is Nothing Then
                If (debugLog.isDebug) Then debugLog.debugMessage("Set method could not be obtained on casl Command")
                Return
            End If
            ' Set only after Wireless, Command and Set have all been found; each earlier Return
            ' leaves the flag False.
            IsCaslWLanInfoAvailable = True
        Catch ex As Exception
            If (debugLog.isDebug) Then debugLog.debugMessage("Exception getting casl assembly")
        End Try
    End Sub
    ''' <summary>
    ''' Reads the static DeviceInfo property as an XmlDocument and returns the first Device whose
    ''' TechnologyType is WLAN. xmlnsmgr is passed ByRef so that callers can run further casl:
    ''' queries on the returned node. Returns Nothing when the Wireless type is missing, no WLAN
    ''' device exists, or any step throws.
    ''' </summary>
    Private Function GetWLANDeviceInfo(Optional ByRef xmlnsmgr As System.Xml.XmlNamespaceManager = Nothing, Optional ByVal numDevices As Integer = 0) As System.Xml.XmlNode
        Try
            If caslWireless IsNot Nothing Then
                Dim DeviceInfoXml As System.Xml.XmlDocument = CType(caslWireless.GetProperty("DeviceInfo", GetType(Xml.XmlDocument)).GetValue(Nothing, Nothing), System.Xml.XmlDocument)
                xmlnsmgr = New System.Xml.XmlNamespaceManager(DeviceInfoXml.NameTable)
                ' The casl prefix must be bound to this namespace URI, or the XPath queries below
                ' would match nothing.
                xmlnsmgr.AddNamespace("casl", "schemas-hp-com.casl")
                Dim devices As Xml.XmlNode = DeviceInfoXml.DocumentElement.SelectSingleNode("casl:Output/casl:Data/casl:Devices", xmlnsmgr)
                numDevices = devices.SelectNodes("casl:Device", xmlnsmgr).Count
                Return devices.SelectSingleNode("casl:Device[casl:TechnologyType='WLAN']", xmlnsmgr)
            End If
        Catch ex As Exception
            If (debugLog.isDebug) Then debugLog.debugMessage("Exception getting PowerSource from DeviceInfo xml: " & ex.Message)
        End Try
        Return Nothing
    End Function

    Public Function isWLANDeviceEnabled(ByVal switchType As Integer) As Boolean
        Dim xmlnsmgr As System.Xml.XmlNamespaceManager = Nothing
        Dim WlanDevice As System.Xml.XmlNode = GetWLANDeviceInfo(xmlnsmgr)
        ' When no device information can be read, the device is reported as enabled.
        If WlanDevice Is Nothing Then Return True
        ' A soft switch is judged by CurrentState, any other switch type by the HardwareButton
        ' value under LastRequestedState; both are compared case-insensitively with "on".
        If (switchType = WlanSwitchType.SoftSwitch) Then
            Dim status As System.Xml.XmlNode = WlanDevice.SelectSingleNode("casl:CurrentState", xmlnsmgr)
            If status.InnerText.ToLower = "on" Then Return True
        Else
            Dim status As System.Xml.XmlNode = WlanDevice.SelectSingleNode("casl:LastRequestedState/casl:HardwareButton", xmlnsmgr)
            If status.InnerText.ToLower = "on" Then Return True
        End If
        Return False
    End Function
    Private Function GetPowerSourceForWLAN() As String
        ' "0" is returned when no WLAN device node is found.
        Dim powersource As String = "0"
        Dim numDevices As Integer = 0
        Dim xmlnsmgr As System.Xml.XmlNamespaceManager = Nothing
        Dim WlanDevice As System.Xml.XmlNode = GetWLANDeviceInfo(xmlnsmgr, numDevices)
        If WlanDevice IsNot Nothing Then
            powersource = WlanDevice.SelectSingleNode("casl:PowerSource", xmlnsmgr).InnerText
        End If
        Return powersource
    End Function
    Public Function EnableWLAN(ByVal switchType As Integer) As Boolean
        Try
            Dim PowerSource As String
            ' For a soft switch, the device's current PowerSource is sent back unchanged; any
            ' other switch type sends the fixed value "255".
            If (switchType = WlanSwitchType.SoftSwitch) Then
                PowerSource = GetPowerSourceForWLAN()
            Else
                PowerSource = "255"
            End If

            Dim xmlDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument
            ' The default namespace schemas-hp-com.casl marks every element of the request as part
            ' of the casl schema.
            xmlDoc.LoadXml(String.Format("<?xml version=""1.0"" encoding=""utf-8"" ?><SetWirelessStateInput xmlns=""schemas-hp-com.casl""><Input><Data><PowerSource>" & PowerSource & "</PowerSource><RequestedState>on</RequestedState></Data></Input></SetWirelessStateInput>"))
            ' Set is invoked as a static method with the command name and the document. If the
            ' constructor did not find Set, this line throws and the Catch makes the method return
            ' False.
            Dim casl_retval As Integer = caslSetMethod.Invoke(Nothing, New Object() {"Wireless.SetDeviceState", xmlDoc})
            If casl_retval = 0 Then
                ' A return code of 0 counts as success, and the calling thread is blocked for 10
                ' seconds before True is returned.
                System.Threading.Thread.Sleep(10000) 'wait for 10 seconds for the operation to complete
                Return True
            Else
                If (debugLog.isDebug) Then debugLog.debugMessage("Failure return code: " & casl_retval.ToString)
            End If
        Catch ex As Exception
            If (debugLog.isDebug) Then debugLog.debugMessage("Exception in EnableWLAN: " & ex.Message)
        End Try
        ' Reached on any nonzero return code or exception.
        Return False
    End Function

End Class
