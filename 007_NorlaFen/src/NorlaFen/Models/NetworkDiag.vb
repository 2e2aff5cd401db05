Imports System.Net
Imports NativeWifi
Imports System.Text


Namespace NorlaFen.Models
''' <summary>
''' Runs network diagnostics: it gathers adapter, router, wireless and Internet facts into cached
''' fields, drives the NDF diagnose-and-repair loop in RunScan, and can run the named repair actions
''' itself. Callers read the results through the read-only properties after RunScan or a status
''' refresh.
''' </summary>
Class NetworkDiag
    
    ''' <summary>
    ''' OnUpdateStatusBegin and OnUpdateStatusEnd bracket every UpdateStatus run, including the
    ''' refresh that RunRepair triggers after a successful repair.
    ''' </summary>
    Public Event OnUpdateStatusBegin()
    Public Event OnUpdateStatusEnd()

    Public Event OnRepairCheck()
    ''' <summary>
    ''' Raised only just before a repair really runs, with its description and cost. Repairs that
    ''' turn out not applicable raise neither this nor OnRepairEnd.
    ''' </summary>
    Public Event OnRepairBegin(ByVal repairDesc As String, ByVal repairCost As Integer)
    Public Event OnRepairEnd(ByVal succes As Boolean)

    ''' <summary>
    ''' The flag is True while the scan still belongs to a new incident, so listeners can tell a
    ''' first diagnosis from a follow-up pass in the same session.
    ''' </summary>
    Public Event OnDiagnoseBegin(ByVal IsFreshDiag As Boolean)
    Public Event OnDiagnoseEnd(ByVal succes As Boolean)

    Public Enum connectionType As Integer
        Wired
        Wireless
        Disconnected
    End Enum

    Public Delegate Sub checkInternetIPDelegate()
    Private _wifi As WlanClient
    Private _mycomputer As Microsoft.VisualBasic.Devices.Computer
    ''' <summary>
    ''' Path relative to HKEY_CURRENT_USER. RunScan and the simulation helpers read it, and
    ''' UpdateStatus also appends it under each InternetRegistry user subkey when it records a
    ''' successful URL test.
    ''' </summary>
    Private _networkCheckRegistryPath As String = "Software\MellaDor\NorlaFen\"
    ''' <summary>
    ''' Set by EnumerateAdapters to the best-ranked adapter that has a usable gateway. It stays
    ''' Nothing when no ranked adapter is online.
    ''' </summary>
    Private _activeOnlineNic As System.Net.NetworkInformation.NetworkInterface = Nothing
    ''' <summary>
    ''' Set by EnumerateAdapters to the last ranked adapter it visited. When an online adapter
    ''' exists, this is that same adapter. Otherwise it is the worst-ranked up adapter, which still
    ''' gives an adapter name and type to report.
    ''' </summary>
    Private _activeNic As System.Net.NetworkInformation.NetworkInterface = Nothing
    ''' <summary>
    ''' True when any non-loopback, non-tunnel adapter looks wireless, whether it is up or not. The
    ''' EnableWLAN repairs are skipped unless this is set.
    ''' </summary>
    Private _wirelessAdapterPresent As Boolean = False
    ''' <summary>
    ''' True until the first diagnosis or simulated cause of an incident has been recorded.
    ''' ResetCauses sets it back so the next RunScan starts a new NDF incident.
    ''' </summary>
    Private _isNewIncident As Boolean = True
    ''' <summary>
    ''' Makes the slow UPnP router lookup run only on the first UpdateStatus after construction or
    ''' ResetCauses.
    ''' </summary>
    Private _isFreshStatusCheck As Boolean = True
    ''' <summary>
    ''' Opened read-only in the constructor and Nothing when the key does not exist. The simulation
    ''' settings SimulateErrorN, PerformRepairs, FirstRepairOnly and NoDelayRepair are read through
    ''' it.
    ''' </summary>
    Private _networkCheckCurrentUserKey As Microsoft.Win32.RegistryKey = Nothing

    Private _computerName As String
    Private _IPAddress As String = ""
    Private _wanIP As String
    Private _ISP As String
    Private _routerName As String = ""
    Private _routerCompany As String = ""
    Private _routerSupportUrl As String = ""
    Private _gatewayIPAddress As String
    Private _routerSSID As String
    Private _signalStrength As Integer = 0
    Private _security As String
    Private _networkType As connectionType
    Private _adapter As String
    Private _adapterGUID As String
    Private _macAddress As String
    Private _routerMac As String
    Private _topImageName As String
    Private _bottomImageName As String
    Private _isInternetConnected As Boolean
    ''' <summary>
    ''' Keyed by SSID and rebuilt from scratch by ScanWirelessForNetworks.
    ''' </summary>
    Private _wirelessNetworks As New Microsoft.VisualBasic.Collection

    ''' <summary>
    ''' Root causes keyed by description text, or by title for simulated causes with no description.
    ''' Repeat scans in one session reuse the same entries instead of adding duplicates.
    ''' </summary>
    Private m_NDFRootCauses As ObservableCollectionKeys(Of RootCause)
    Private m_RepairsDone As Boolean = False

    ''' <summary>
    ''' Set only by RunScan, when registry-configured fake root causes were loaded. While it is
    ''' True, repairs may be simulated and UpdateConnectionStatus leaves _isInternetConnected alone.
    ''' </summary>
    Private _simulateError As Boolean = False
    Public ErrorsReported As Boolean

    ''' <summary>
    ''' Cached WMI objects, filled as side effects of IsAdapterDisabled and IsDHCPEnabled.
    ''' ResetAdapter and RenewDHCP act on these cached objects, and ResetCauses clears them.
    ''' </summary>
    Private _win32_NetworkAdapterObj As System.Management.ManagementObject = Nothing
    Private _win32_NetworkAdapterConfigurationObj As System.Management.ManagementObject = Nothing
    ''' <summary>
    ''' A repair queued by SetRepairToAttempt. The next RunScan runs it in place of a normal status
    ''' update and diagnosis, then clears it.
    ''' </summary>
    Private _repairObjToTry As Repair

    ''' <summary>
    ''' Optional host or URL to check. UpdateStatus reduces it to scheme and host in hostOnlyUrl,
    ''' and RunScan passes that to NDF and forces a diagnosis even when the Internet looks
    ''' connected.
    ''' </summary>
    Public hostOrURLToTest As String = ""

    Public hostOnlyUrl As String = ""
    Public IsUrlTestSuccess As Boolean = False
    ''' <summary>
    ''' Root cause and action definitions. Each RootCause object gets a reference to this document
    ''' when it is built.
    ''' </summary>
    Private HPResolutionXMLDoc As New System.Xml.XmlDocument
    ''' <summary>
    ''' Created lazily by RunScan, so the EnableWLAN repair cases rely on a RunScan having run
    ''' first.
    ''' </summary>
    Private caslAPI As CaslWLAN

    ''' <summary>
    ''' Each dependency is created inside its own Try, so a missing WLAN service, an unreadable XML
    ''' file or an absent registry key leaves only that field unset instead of failing construction.
    ''' </summary>
    Public Sub New()
        If isDebug = True Then

            debugMessage("NetworkDiag inititalization")

        End If
        Try
            _wifi = New WlanClient()
        Catch ex As Exception
            If isDebug = True Then

                debugMessage("Exception instantiating WlanClient: " & ex.Message)
            End If
        End Try

        Try
            _mycomputer = New Microsoft.VisualBasic.Devices.Computer
        Catch ex As Exception
            If isDebug = True Then
                debugMessage("Exception instantiating Computer: " & ex.Message)
            End If
        End Try

        m_NDFRootCauses = New ObservableCollectionKeys(Of RootCause)

        Try
            ' If the file cannot be loaded, the document stays empty and the failure is logged
            ' only in debug mode.
            HPResolutionXMLDoc.Load(CommonUtils.AppPath + "\" + "Resources\DefectCodes\NorlaFen_RCActions.xml")
        Catch e1 As Exception
            If isDebug Then
                debugMessage("Exception loading NorlaFen_RCActions.xml: " & e1.Message)
            End If
        End Try

        _networkCheckCurrentUserKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(_networkCheckRegistryPath, False)
    End Sub

    ''' <summary>
    ''' Returns the object to a fresh-incident state. It empties the root causes and the shared
    ''' unique-repair list, closes the NDF incident, drops the URL under test and the cached WMI
    ''' objects, and re-arms the new-incident and fresh-status flags.
    ''' </summary>
    Public Sub ResetCauses()

        ' Reset cause of connection issue
        If isDebug Then
            debugMessage("ResetCauses begin")
        End If
        Try

            m_NDFRootCauses.Clear()
            RootCause.UniqueHPRepairs.Clear()
            NDFInterface.CloseAndCleanupIncident()
            m_RepairsDone = False

            hostOrURLToTest = ""
            hostOnlyUrl = ""

            _win32_NetworkAdapterObj = Nothing
            _win32_NetworkAdapterConfigurationObj = Nothing
            _isNewIncident = True
            _isFreshStatusCheck = True
            ErrorsReported = False

        Catch ex As Exception

            If isDebug Then
                debugMessage("ResetCauses exception: " & ex.Message)
            End If

        End Try
        If isDebug Then
            debugMessage("ResetCauses end")
        End If
    End Sub


    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'PROPERTIES
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Get laptop name
    Public ReadOnly Property ComputerName() As String
        Get
            Return _computerName
        End Get
    End Property

    'Get IP address
    Public ReadOnly Property IPAddress() As String
        Get
            ' Re-resolves the host name on every read. If resolution throws, the previously cached
            ' value is returned unchanged.
            Try
                _IPAddress = GetIPAddress(Dns.GetHostName)
            Catch ex As Exception
                If isDebug Then
                    debugMessage("Exception in IPAddress: " & ex.Message)
                End If
            End Try
            Return _IPAddress
        End Get
    End Property

    'Get WAN IP address
    Public ReadOnly Property WanIP() As String
        Get
            Return _wanIP
        End Get
    End Property

    ' Get ISP name
    Public ReadOnly Property ISP() As String
        Get
            Return _ISP
        End Get
    End Property

    'Get Router name
    Public ReadOnly Property RouterName() As String
        Get
            Return _routerName
        End Get
    End Property


    'Get Router's company name
    Public ReadOnly Property RouterCompany() As String
        Get
            Return _routerCompany
        End Get
    End Property

    'Get Router's support url
    Public ReadOnly Property RouterSupportURL() As String
        Get
            Return _routerSupportUrl
        End Get
    End Property

    Public ReadOnly Property GatewayIPAddress() As String

        Get
            Return _gatewayIPAddress
        End Get

    End Property
    Public ReadOnly Property RouterSSID() As String
        Get
            Return _routerSSID
        End Get
    End Property

    'Get Signal Strength
    Public ReadOnly Property SignalStrength() As Integer
        Get
            Return _signalStrength
        End Get
    End Property

    'Get Security
    Public ReadOnly Property Security() As String
        Get
            Return _security
        End Get
    End Property

    'Get type of connection
    Public ReadOnly Property NetworkType() As connectionType
        Get
            Return _networkType
        End Get
    End Property

    'Get Adapter
    Public ReadOnly Property Adapter() As String
        Get
            Return _adapter
        End Get
    End Property


    Public ReadOnly Property AdapterGUID() As String
        Get
            Return _adapterGUID
        End Get
    End Property

    Public ReadOnly Property MacAddress() As String
        Get
            Return _macAddress
        End Get
    End Property

    Public ReadOnly Property RouterMacAddress() As String
        Get
            Return _routerMac
        End Get
    End Property

    Public ReadOnly Property TopImageName() As String
        Get
            Return _topImageName
        End Get
    End Property
    Public ReadOnly Property BottomImageName() As String
        Get
            Return _bottomImageName
        End Get
    End Property

    Public ReadOnly Property IsConnected() As Boolean
        Get
            Return _isInternetConnected
        End Get
    End Property

    Public ReadOnly Property WirelessNetworks() As Microsoft.VisualBasic.Collection
        Get
            Return _wirelessNetworks
        End Get
    End Property

    Public ReadOnly Property RootCauses() As ObservableCollectionKeys(Of RootCause)
        Get
            Return m_NDFRootCauses
        End Get
    End Property

    ''' <summary>
    ''' Set by RunRepair after any applicable repair succeeds. Cleared only by ResetCauses.
    ''' </summary>
    Public ReadOnly Property RepairsDone() As Boolean
        Get
            Return m_RepairsDone
        End Get
    End Property

    Public ReadOnly Property SimulateError() As Boolean
        Get
            Return _simulateError
        End Get
    End Property

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Some builtin events
    ' When network status changes
    Private Sub MyComputerNetwork_NetworkAvailabilityChanged(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.Devices.NetworkAvailableEventArgs)

        ' Refreshes every cached status field, passing the new availability so the local IP can be
        ' blanked when the network is gone.
        UpdateStatus(e.IsNetworkAvailable)

    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Work behind the scene
    ''Get IP addresses
    Private Function GetIPAddress(ByVal host As String) As String
        ' Returns the first IPv4 address that is not loopback, in the order DNS lists them. It
        ' returns "" when there is none or the lookup throws, so IPv6-only hosts report an empty
        ' address.
        Dim strIP As String = ""
        Try
            For Each addr As IPAddress In System.Net.Dns.GetHostAddresses(host)
                If addr.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                    If Not System.Net.IPAddress.IsLoopback(addr) Then
                        strIP = addr.ToString
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
            If isDebug = True Then
                debugMessage("Exception in getIPAddress: " & ex.Message)
            End If
        End Try

        Return strIP
    End Function

    ''Get mac addresses
    Private Function GetMacAddress(ByVal remoteIP As String)
        ' Resolves the MAC of a neighbour on the local network through an ARP request. The result
        ' is written as six colon-separated hex pairs, for example bytes 0,17,34,51,68,85 give
        ' "00:11:22:33:44:55".
        Try

            Dim remoteIPAddress As IPAddress
            remoteIPAddress = System.Net.IPAddress.Parse(remoteIP)

            Dim remoteInt, length As Integer
            ' A fresh Byte(5) array holds six zero bytes. Whatever SendARP does not fill stays
            ' zero, and UpdateStatus treats the all-zero string as "no router MAC".
            Dim MacAddary As Byte() = New Byte(5) {}
            Dim result As Integer
            Dim ipAry As Byte() = remoteIPAddress.GetAddressBytes()
            remoteInt = BitConverter.ToInt32(ipAry, 0)
            length = MacAddary.Length

            ' The IPv4 bytes are packed into an Int32 in the byte order the machine uses, which is
            ' the form the native call takes. The result code is not checked, so the buffer
            ' contents decide the outcome.
            result = SendARP(BitConverter.ToInt32(remoteIPAddress.GetAddressBytes(), 0), 0, MacAddary, length)

            Dim macAddress As String = ""
            For Each macByte As Byte In MacAddary
                If macAddress <> "" Then
                    macAddress = macAddress + ":"

                End If
                macAddress = macAddress + macByte.ToString("X2")

            Next
            Return macAddress
        Catch ex As Exception
            If isDebug = True Then
                debugMessage("Exception in getMacAddress: " & ex.Message)
            End If
        End Try
        Return ""

    End Function

    ' Get info about user's wireless connections
    Private Function GetCurrentWirelessConnection() As Wlan.WlanConnectionAttributes

        If isDebug Then

            debugMessage("In GetCurrentWirelessConnection: enumerating wireless interfaces: total: " & _wifi.Interfaces.Length.ToString())
        End If

        ' A default structure is returned when no interface reports a connection. Its profileName
        ' is then Nothing, which callers check for.
        Dim connectionInfo As New Wlan.WlanConnectionAttributes

        For Each wifiInterface As WlanClient.WlanInterface In _wifi.Interfaces
            If isDebug Then

                debugMessage("wifiInterface.InterfaceState : " & wifiInterface.InterfaceState.ToString())
            End If

            Try

                Dim tempConnAttr As Wlan.WlanConnectionAttributes
                tempConnAttr = wifiInterface.CurrentConnection

                If isDebug Then

                    debugMessage("current connection: " & tempConnAttr.profileName & ". isConnected: " & tempConnAttr.isState.ToString)
                End If

                ' Only state value 1 is taken as the live connection. If several interfaces match,
                ' the last one enumerated wins.
                If tempConnAttr.isState = 1 Then
                    connectionInfo = tempConnAttr
                End If
            Catch ex As Exception
                If isDebug = True Then
                    debugMessage("Exception in getCurrentWirelessConnection: " & ex.Message)
                End If
            End Try
        Next
        If isDebug Then

            debugMessage("exiting GetCurrentWirelessConnection")
        End If

        Return connectionInfo
    End Function

    ' Get info about wireless access points within user scope
    Public Sub ScanWirelessForNetworks()

        ' Leaves the previous list untouched when the WLAN client could not be created.
        If _wifi Is Nothing Then
            Exit Sub
        End If
        Try

            ' The old collection is replaced rather than cleared, so a caller still holding the
            ' earlier reference keeps the old snapshot.
            _wirelessNetworks = Nothing
            _wirelessNetworks = New Microsoft.VisualBasic.Collection

            ' Read once before the loop so every network can be compared with the same active
            ' profile name.
            Dim activeProfileName As String = GetCurrentWirelessConnection.profileName

            Dim availableNetworks As Wlan.WlanAvailableNetwork()

            For Each wifiInterface As WlanClient.WlanInterface In _wifi.Interfaces

                availableNetworks = wifiInterface.GetAvailableNetworkList(Wlan.WlanGetAvailableNetworkFlags.IncludeAllAdhocProfiles)

                For Each availableNetwork As Wlan.WlanAvailableNetwork In availableNetworks
                    ' Only the first SSIDLength bytes are decoded, because the SSID buffer is
                    ' fixed-size. Networks with an empty SSID are skipped.
                    Dim ssid As String = Encoding.UTF8.GetString(availableNetwork.dot11Ssid.SSID, 0, CInt(availableNetwork.dot11Ssid.SSIDLength))
                    If ssid = "" Then
                        Continue For
                    End If
                    ' Networks are keyed by SSID. When several interfaces, or several BSS entries,
                    ' report the same SSID, only the first one seen is kept.
                    If Not _wirelessNetworks.Contains(ssid) Then
                        Dim tempAP As New WirelessAccessPoint
                        ' The access point is added before its fields are set. This works because
                        ' the collection holds a reference to the same object.
                        _wirelessNetworks.Add(tempAP, ssid)
                        tempAP._SSID = ssid
                        ' Signal quality is stored as text with a percent sign, for example 72
                        ' becomes "72%".
                        tempAP._signalQuality = availableNetwork.wlanSignalQuality.ToString & "%"
                        Dim authentication As String = availableNetwork.dot11DefaultAuthAlgorithm.ToString
                        If availableNetwork.securityEnabled = True Then
                            tempAP._isSecure = True
                            tempAP._authentication = authentication
                        Else
                            tempAP._isSecure = False
                            tempAP._authentication = "N/A"
                        End If
                        Select Case availableNetwork.dot11BssType
                            Case Wlan.Dot11BssType.Independent
                                tempAP._type = WirelessAccessPoint.wirelessNetworkType.AdHoc
                            Case Wlan.Dot11BssType.Infrastructure
                                tempAP._type = WirelessAccessPoint.wirelessNetworkType.Infrastructure
                            Case Else
                                tempAP._type = WirelessAccessPoint.wirelessNetworkType.Any
                        End Select

                        ' A network is marked connected only when there is an active profile and
                        ' its profile name matches. Nothing or an empty name marks every network
                        ' as not connected.
                        If activeProfileName Is Nothing Then
                            tempAP._isConnected = False
                        ElseIf activeProfileName = "" Then
                            tempAP._isConnected = False
                        Else
                            If availableNetwork.profileName = activeProfileName Then
                                tempAP._isConnected = True
                            Else
                                tempAP._isConnected = False
                            End If
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
            If isDebug = True Then
                debugMessage("Exception in ScanWirelessForNetworks: " & ex.Message)
            End If
        End Try
    End Sub


    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Function IsInternetConnected() As Boolean

        Dim flags As Long
        ' Only the Boolean result is used. The flags output is read into a local variable and then
        ' discarded.
        Return (InternetGetConnectedState(flags, 0))

    End Function

    Private Function IsNicWireless(ByVal nic As System.Net.NetworkInformation.NetworkInterface) As Boolean
        ' Treated as wireless if the name or description mentions "wireless" or "mobile" in any
        ' case, or if the interface type is 802.11 or one of the WWAN types. Mobile broadband is
        ' therefore counted as wireless too.
        Return nic.Description.ToLower.Contains("wireless") Or nic.Name.ToLower.Contains("wireless") Or nic.Description.ToLower.Contains("mobile") Or nic.Name.ToLower.Contains("mobile") Or nic.NetworkInterfaceType = System.Net.NetworkInformation.NetworkInterfaceType.Wireless80211 Or nic.NetworkInterfaceType = System.Net.NetworkInformation.NetworkInterfaceType.Wwanpp Or nic.NetworkInterfaceType = System.Net.NetworkInformation.NetworkInterfaceType.Wwanpp2
    End Function


    ''' <summary>
    ''' Adapter wrapper used only in EnumerateAdapters. It keeps the first gateway and a rank used
    ''' to order candidates; a lower rank is preferred.
    ''' </summary>
    Private Class ExtendedNetworkInterface
        Public adapter As System.Net.NetworkInformation.NetworkInterface = Nothing
        Public isWireless As Boolean = False
        Public gatewayIP As String = Nothing
        ''' <summary>
        ''' Left at 10 for adapters that no branch in EnumerateAdapters re-ranks.
        ''' </summary>
        Public adapterRank As Integer = 10

        Public Sub New(ByVal adapterRef As System.Net.NetworkInformation.NetworkInterface, ByVal isWirelessNic As Boolean)
            adapter = adapterRef
            isWireless = isWirelessNic
        End Sub

        Public ReadOnly Property isOnline()
            Get
                If gatewayIP Is Nothing Then
                    Return False
                End If
                If gatewayIP <> "" And gatewayIP <> "0.0.0.0" Then
                    Return True
                End If
                Return False
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Picks the adapter that status reporting uses. Up adapters, other than loopback and tunnels,
    ''' are ranked, sorted by rank, and walked from best to worst until one with a gateway is found;
    ''' that adapter sets _activeOnlineNic and _gatewayIPAddress.
    ''' </summary>
    Private Sub EnumerateAdapters()
        If isDebug Then
            debugMessage("EnumerateAdapters begin")
        End If
        Dim str As String = ""
        Try
            _gatewayIPAddress = ""

            _wirelessAdapterPresent = False
            Dim wifiInterface As System.Net.NetworkInformation.NetworkInterface = Nothing
            Dim maybeWiredInterface As System.Net.NetworkInformation.NetworkInterface = Nothing
            ' A SortedList keyed by rank holds at most one adapter per rank value, and its keys
            ' come out in ascending order.
            Dim activeAdapters As New SortedList(Of Integer, ExtendedNetworkInterface)
            For Each adapter As System.Net.NetworkInformation.NetworkInterface In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces
                str += "Name=" & adapter.Name + "; Desc=" & adapter.Description & " (" & adapter.NetworkInterfaceType.ToString & ")" & ControlChars.CrLf
                Dim nicIsWireless As Boolean = False
                
                ' Loopback and tunnel interfaces are never candidates and are not checked for
                ' wireless.
                If Not (adapter.NetworkInterfaceType = System.Net.NetworkInformation.NetworkInterfaceType.Loopback) And Not (adapter.NetworkInterfaceType = System.Net.NetworkInformation.NetworkInterfaceType.Tunnel) Then

                    If IsNicWireless(adapter) Then
                        str += " (wireless detected)"
                        _wirelessAdapterPresent = True
                        nicIsWireless = True
                    Else
                        str += " (wireless not detected)"

                    End If
                    If adapter.OperationalStatus = System.Net.NetworkInformation.OperationalStatus.Up Then
                        str += "; OperationalStatus is up"

                        Dim extendedNic As New ExtendedNetworkInterface(adapter, nicIsWireless)
                        
                        Try
                            Dim gatewayAddresses As System.Net.NetworkInformation.GatewayIPAddressInformationCollection = adapter.GetIPProperties.GatewayAddresses
                            If gatewayAddresses.Count > 0 Then
                                extendedNic.gatewayIP = gatewayAddresses(0).Address.ToString
                            End If
                        Catch ex2 As Exception
                            'ignore
                        End Try
                        ' Base rank is 4 when the adapter is online and 10 when it is not. The
                        ' adders below then order adapters within each group.
                        Dim adapterRank As Integer = 4
                        If CBool(extendedNic.isOnline) Then
                            str += "; is online"
                        Else
                            str += "; is not online"
                            adapterRank = 10
                        End If
                        ' Wireless adapters add 2, giving 6 online or 12 offline.
                        If extendedNic.isWireless Then
                            extendedNic.adapterRank = adapterRank + 2
                        Else
                            ' Known wired types add 1 (5 or 11), and ATM, PPP and SLIP links add 3
                            ' (7 or 13). An adapter of type Unknown, unless it is GenericModem,
                            ' skips both branches and keeps the default rank 10. For example,
                            ' online Ethernet at 5 is chosen before online Wi-Fi at 6, while
                            ' offline Ethernet at 11 comes after online Wi-Fi at 6.
                            If Not (extendedNic.adapter.NetworkInterfaceType = System.Net.NetworkInformation.NetworkInterfaceType.Unknown) Or extendedNic.adapter.NetworkInterfaceType = Net.NetworkInformation.NetworkInterfaceType.GenericModem Then
                                If extendedNic.adapter.NetworkInterfaceType = System.Net.NetworkInformation.NetworkInterfaceType.Atm Or extendedNic.adapter.NetworkInterfaceType = System.Net.NetworkInformation.NetworkInterfaceType.IPOverAtm Or extendedNic.adapter.NetworkInterfaceType = System.Net.NetworkInformation.NetworkInterfaceType.Ppp Or extendedNic.adapter.NetworkInterfaceType = System.Net.NetworkInformation.NetworkInterfaceType.Slip Then
                                    extendedNic.adapterRank = adapterRank + 3
                                Else
                                    extendedNic.adapterRank = adapterRank + 1
                                End If
                            End If
                        End If
                        str += "; extendedNic.adapterRank=" & extendedNic.adapterRank.ToString
                        ' A later adapter with an equal rank is dropped, so with two online
                        ' Ethernet cards only the first one enumerated can be chosen.
                        If activeAdapters.ContainsKey(extendedNic.adapterRank) Then
                            If isDebug Then
                                debugMessage(extendedNic.adapter.Description & " is not added to activeadapters as another nic with same rank=" & extendedNic.adapterRank.ToString & " already exists in the list")
                            End If
                        Else
                            activeAdapters.Add(extendedNic.adapterRank, extendedNic)
                        End If

                    End If
                End If
                str += ControlChars.CrLf
            Next

            ' Both results are cleared before ranking, so they stay Nothing when no adapter
            ' qualifies or an exception occurs.
            _activeNic = Nothing

            _activeOnlineNic = Nothing

            str += "prioritizing activeAdapters.Count=" & activeAdapters.Count.ToString & ControlChars.CrLf
            If activeAdapters.Count > 0 Then
                Dim i As Integer
                ' Fixed upper index 10. Past the end of the list, ElementAt throws, the exception
                ' is ignored and that slot is skipped. The rank scheme produces at most seven
                ' distinct keys, so every entry is visited.
                For i = 0 To 10
                    Dim extendedNic As ExtendedNetworkInterface = Nothing
                    Try
                        extendedNic = activeAdapters.ElementAt(i).Value
                    Catch ex As Exception
                        'ignore
                    End Try
                    If extendedNic IsNot Nothing Then
                        _activeNic = extendedNic.adapter
                        str += "k value adapter: " & _activeNic.Description & ", id=" & _activeNic.Id
                        ' The first online adapter in rank order wins and stops the walk. Without
                        ' one, _activeNic ends on the last, worst-ranked entry.
                        If CBool(extendedNic.isOnline) Then
                            str += "; adapter is online, assigning this to _activeOnlineNic"
                            _activeOnlineNic = extendedNic.adapter
                            _gatewayIPAddress = extendedNic.gatewayIP

                            Exit For
                        Else
                            str += "; adapter is not online"
                        End If
                    End If
                    str += ControlChars.CrLf
                Next
            End If

        Catch ex As Exception
            If isDebug = True Then

                debugMessage("EnumerateAdapters exception: " & ex.Message)
            End If


        End Try
        If isDebug Then
            debugMessage("adapters enumerated: " & ControlChars.CrLf & str)
        End If
        If isDebug Then
            debugMessage("EnumerateAdapters end")
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the status snapshot in order: adapters, connection type, local and router MACs,
    ''' wireless details, then the WAN IP, ISP and optional URL test. UPnP router details are
    ''' fetched only on the first call. Later steps depend on earlier ones, for example the router
    ''' MAC needs the gateway found by EnumerateAdapters.
    ''' </summary>
    Private Sub UpdateStatus(ByVal isNetworkAvailable As Boolean)
        If isDebug Then

            debugMessage("entered updateStatus")
        End If
        RaiseEvent OnUpdateStatusBegin()
        Dim hostName As String
        hostName = System.Net.Dns.GetHostName
        _computerName = _mycomputer.Name
        'Set host IP address
        _IPAddress = GetIPAddress(Dns.GetHostName)

        ' Must run before the connection type and MAC steps, because they read _activeOnlineNic,
        ' _activeNic and _gatewayIPAddress set here.
        EnumerateAdapters()
        ' Set connection type
        If _activeOnlineNic Is Nothing Then
            If isDebug Then

                debugLog.debugMessage("_activeOnlineNic is nothing")
            End If
            If _activeNic Is Nothing Then
                If isDebug Then

                    debugMessage("_activeNic is nothing")
                End If

                _networkType = connectionType.Disconnected
                _adapter = ""
                _adapterGUID = ""
            Else

                _adapter = _activeNic.Description
                _adapterGUID = _activeNic.Id
                If isDebug Then

                    debugMessage("activeNic desc: " & _adapter & "; Name=" & _activeNic.Name)
                End If
                If IsNicWireless(_activeNic) Then
                    If isDebug Then

                        debugMessage("activeNic is detected to be wireless")
                    End If
                    _networkType = connectionType.Wireless
                Else
                    If isDebug = True Then
                        debugMessage("activeNic is not detected to be wireless")
                    End If
                    _networkType = connectionType.Wired
                End If

            End If

        Else

            ' The online adapter takes precedence over _activeNic for the name, Id and wired or
            ' wireless type.
            _adapter = _activeOnlineNic.Description
            _adapterGUID = _activeOnlineNic.Id
            If isDebug = True Then
                debugMessage("activeOnlineNic desc: " & _adapter & "; Name=" & _activeOnlineNic.Name)
            End If
            If IsNicWireless(_activeOnlineNic) Then
                If isDebug = True Then
                    debugMessage("_activeOnlineNic is detected to be wireless")
                End If
                _networkType = connectionType.Wireless
            Else
                If isDebug = True Then
                    debugMessage("_activeOnlineNic is not detected to be wireless")
                End If
                _networkType = connectionType.Wired
            End If

        End If

        'Set MAC address
        Dim oldMacAddress As String = _macAddress
        ' Formatted the same way as GetMacAddress. It stays "" when no adapter was chosen or
        ' reading the physical address throws.
        Dim macAddress As String = ""
        Try
            If _activeOnlineNic IsNot Nothing Then
                For Each oneByte As Byte In _activeOnlineNic.GetPhysicalAddress.GetAddressBytes
                    If macAddress <> "" Then
                        macAddress = macAddress & ":"
                    End If
                    macAddress = macAddress & oneByte.ToString("X2")
                Next
            ElseIf _activeNic IsNot Nothing Then
                For Each oneByte As Byte In _activeNic.GetPhysicalAddress.GetAddressBytes
                    If macAddress <> "" Then
                        macAddress = macAddress & ":"
                    End If
                    macAddress = macAddress & oneByte.ToString("X2")
                Next
            End If
        Catch ex As Exception
            If isDebug = True Then
                debugMessage("Exception in updateStatus, while attempting to get mac address of the nic: " & ex.Message)
            End If
        End Try
        _macAddress = macAddress


        Try
            ' Without a gateway there is nothing to ARP. An all-zero reply means the ARP buffer
            ' was not filled and is stored as "".
            If _gatewayIPAddress = "" Then
                _routerMac = ""
            Else
                Dim routerMacString As String = GetMacAddress(_gatewayIPAddress)
                If routerMacString = "00:00:00:00:00:00" Then
                    _routerMac = ""
                Else
                    _routerMac = routerMacString
                End If

            End If
        Catch e As Exception
            If isDebug = True Then
                debugMessage("Exception in updateStatus, while attempting to get mac address of gateway: " & e.Message)
            End If
            _routerMac = ""
        End Try

        ' Wireless fields are blanked first so a wired or disconnected result never shows stale
        ' SSID, signal or security values.
        _signalStrength = 0
        _security = ""
        _routerSSID = ""
        'Set Router, signal strength and security
        If _networkType = connectionType.Wireless Then
            Dim currentWirelessConnection As Wlan.WlanConnectionAttributes
            If isDebug = True Then

                debugMessage("About to get WlanConnectionAttributes since this is a wireless connection")
            End If
            ' The profile name is reported as the SSID. Each attribute is read in its own Try so
            ' one failure keeps the others.
            currentWirelessConnection = GetCurrentWirelessConnection()
            Try
                _routerSSID = currentWirelessConnection.profileName
            Catch ex As Exception
                If isDebug = True Then

                    debugMessage("Exception getting profileName: " & ex.Message)
                End If
                _routerSSID = ""
            End Try
            Try
                ' The signal quality is converted to a string and then assigned to an Integer
                ' field, so it relies on the implicit conversion back to a number.
                _signalStrength = currentWirelessConnection.wlanAssociationAttributes.wlanSignalQuality.ToString
            Catch ex As Exception
                If isDebug = True Then

                    debugMessage("Exception getting wlanSignalQuality: " & ex.Message)
                End If
            End Try
            Try
                _security = currentWirelessConnection.wlanSecurityAttributes.dot11AuthAlgorithm.ToString
            Catch ex As Exception
                If isDebug = True Then

                    debugMessage("Exception getting dot11AuthAlgorithm: " & ex.Message)
                End If
                _security = ""
            End Try
        End If

        If isNetworkAvailable = False Then
            _IPAddress = ""
        End If

        ' WAN IP and ISP are blanked on every call and refilled only when the network is available
        ' and wininet reports a connection.
        _wanIP = ""
        _ISP = ""
        If isNetworkAvailable = True Then
            If IsInternetConnected() Then
                ' Passing False makes CheckInternetIP fetch the WAN IP synchronously instead of
                ' taking its metrics branch.
                CheckInternetIP(False)
                If _wanIP <> "" Then
                    If isDebug = True Then

                        debugMessage("Attempting to get ISP name from hostname")
                    End If
                    Try

                        ' The ISP is guessed from the reverse-DNS name of the WAN IP by keeping
                        ' its last two labels. For example "host1.pool.example.net" gives
                        ' "example.net", and a single-label name is kept whole.
                        Dim result As Net.IPHostEntry = Net.Dns.GetHostEntry(_wanIP)
                        Dim segments As String() = result.HostName.Split(New Char() {"."c}, StringSplitOptions.RemoveEmptyEntries)
                        If segments.Length > 0 Then
                            _ISP = segments(segments.Length - 1)
                            If segments.Length > 1 Then
                                _ISP = segments(segments.Length - 2) & "." & _ISP
                            End If
                        End If
                    Catch ex As Exception
                        If isDebug = True Then

                            debugMessage("Exception in updateStatus, while finding ISP host name: " & ex.Message)
                        End If
                    End Try
                    Dim uriobj As Uri = Nothing
                    If isDebug = True Then

                        debugMessage("hostOrURLToTest=" & hostOrURLToTest)
                    End If
                    If hostOrURLToTest <> "" Then
                        Try
                            uriobj = New Uri(hostOrURLToTest)
                            hostOnlyUrl = uriobj.Scheme + System.Uri.SchemeDelimiter + uriobj.DnsSafeHost
                        Catch ex As Exception
                            If isDebug = True Then

                                debugMessage("Exception parsing url " + hostOrURLToTest + ": " & ex.Message)
                            End If
                        End Try
                    End If

                    If hostOnlyUrl = "" Then
                        If isDebug Then

                            debugMessage("hostOnlyUrl is empty")
                        End If
                    Else
                        If isDebug Then

                            debugMessage("Testing hostOnlyUrl...")
                        End If
                        ' Only a 200 response counts as success. Any other result clears
                        ' IsUrlTestSuccess.
                        If TestUrl(hostOnlyUrl) = testUrlStatus.Success Then
                            If isDebug = True Then

                                debugMessage("hostOnlyUrl " + hostOnlyUrl + " succeeded.")
                            End If
                            IsUrlTestSuccess = True
                            Try
                                ' The success marker is written under HKCU at the tool's key, and
                                ' only when that key already exists.
                                Dim netButtonCurrentUserKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(_networkCheckRegistryPath, True)
                                If netButtonCurrentUserKey IsNot Nothing Then
                                    If isDebug = True Then

                                        debugMessage("Setting UrlTest to success under HKCU")
                                    End If
                                    netButtonCurrentUserKey.SetValue("UrlTest", "Success")
                                    netButtonCurrentUserKey.Close()
                                End If


                                ' The same marker is also written under the matching key inside
                                ' each user subkey of this Internet Explorer registry area. If the
                                ' area is absent, GetSubKeyNames throws and the exception is
                                ' logged, after the HKCU write has already been done.
                                Dim internetRegistrySubKey As String = "Software\Microsoft\Internet Explorer\InternetRegistry\Registry\User\"
                                If isDebug = True Then

                                    debugMessage("Looking for internetregistry")
                                End If
                                Dim internetRegistryKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(internetRegistrySubKey, False)

                                Dim name As String


                                For Each name In internetRegistryKey.GetSubKeyNames()
                                    netButtonCurrentUserKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(internetRegistrySubKey + name + "\" + _networkCheckRegistryPath, True)
                                    If netButtonCurrentUserKey IsNot Nothing Then
                                        If isDebug = True Then

                                            debugMessage("Setting UrlTest to success under InternetRegistry")
                                        End If
                                        netButtonCurrentUserKey.SetValue("UrlTest", "Success")
                                        netButtonCurrentUserKey.Close()
                                    End If


                                Next
                                internetRegistryKey.Close()
                            Catch ex As Exception
                                If isDebug = True Then

                                    debugMessage("Exception setting UrlTest to success: " & ex.Message)
                                End If
                            End Try
                        Else
                            If isDebug = True Then

                                debugMessage("hostOnlyUrl " + hostOnlyUrl + " failed.")
                            End If
                            IsUrlTestSuccess = False
                        End If
                    End If
                End If

            End If
        End If

        ' Router model, maker and support URL come from the UPnP lookup only on the first status
        ' update of an incident. Later updates keep the earlier values.
        If _isFreshStatusCheck Then

            UpdateRouterInfoFromuPnP()
        End If
        RaiseEvent OnUpdateStatusEnd()
        ' Cleared only after the end event, so every later UpdateStatus skips UPnP until
        ' ResetCauses sets the flag again.
        _isFreshStatusCheck = False
        If isDebug Then

            debugMessage("exiting updateStatus")
        End If
    End Sub

    ''' <summary>
    ''' Uses the Windows UPnP device finder COM object through late binding and takes the first
    ''' InternetGatewayDevice it finds. Each property is read in its own Try, so a router that
    ''' reports only some fields still fills those.
    ''' </summary>
    Private Sub UpdateRouterInfoFromuPnP()
        If isDebug Then
            debugMessage("Entered UpdateRouterInfoFromuPnP")
        End If
        Try

            ' Returns Nothing when the COM class is not registered. In that case the router fields
            ' keep their previous values.
            Dim uPnPDeviceFinder As System.Type = System.Type.GetTypeFromProgID("UPNP.UPnPDeviceFinder")


            If uPnPDeviceFinder Is Nothing Then
                If isDebug Then
                    debugMessage("UPNP.UPnPDeviceFinder is nothing")
                End If
            Else
                Dim uPnPDeviceFinderObj As Object = System.Activator.CreateInstance(uPnPDeviceFinder)
                ' A synchronous search, so it blocks while the network is probed for gateway
                ' devices.
                Dim uPnPDevices As Object = uPnPDeviceFinderObj.FindByType("urn:schemas-upnp-org:device:InternetGatewayDevice:1", 0)
                If uPnPDevices.Count > 0 Then
                    Dim uPnPDevice As Object = Nothing
                    For Each item As Object In uPnPDevices
                        uPnPDevice = item
                        Exit For
                    Next
                    If uPnPDevice IsNot Nothing Then
                        Try
                            _routerName = uPnPDevice.ModelName
                        Catch ex As Exception
                            If isDebug = True Then
                                debugMessage("Exception getting router ModelName: " & ex.Message)
                            End If
                        End Try
                        Try
                            ' The model number is appended in parentheses, for example "ModelX
                            ' (123)". It is skipped if reading it throws.
                            _routerName = _routerName + (" (" + uPnPDevice.ModelNumber + ")")
                        Catch ex As Exception
                            If isDebug = True Then
                                debugMessage("Exception getting router ModelNumber: " & ex.Message)
                            End If
                        End Try
                        Try
                            _routerCompany = uPnPDevice.ManufacturerName
                        Catch ex As Exception
                            If isDebug = True Then
                                debugMessage("Exception getting router ManufacturerName: " & ex.Message)
                            End If
                        End Try

                        ' The Uri constructor is used only as a check. A missing or malformed
                        ' model URL leaves _routerSupportUrl as "".
                        Try
                            Dim uriobj As Uri
                            _routerSupportUrl = uPnPDevice.ModelURL
                            uriobj = New Uri(_routerSupportUrl)
                        Catch ex As Exception
                            _routerSupportUrl = ""
                            If isDebug = True Then
                                debugMessage("Exception getting router ModelURL: " & ex.Message)
                            End If

                        End Try
                    End If
                End If
            End If


        Catch e As Exception
            If isDebug = True Then
                debugMessage("UpdateRouterInfoFromuPnP Exception: " & e.Message)
            End If
        End Try
        If isDebug = True Then
            debugMessage("Exiting UpdateRouterInfoFromuPnP with _routerName=" & _routerName & ", _routerSupportUrl=" & _routerSupportUrl)
        End If
    End Sub

    ''' <summary>
    ''' Updates only the connected flag and the IP blanking, using the WAN IP found by the last
    ''' UpdateStatus. It does not probe the network again.
    ''' </summary>
    Private Sub UpdateConnectionStatus()
        'this is called before and when a new status was checked so  no empty strings need to be assigned to the properties 
        'when no connection...

        'Is Network Available?
        Dim isNetworkAvailable As Boolean = _mycomputer.Network.IsAvailable

        'Make sure that no ip address is reported when no connection
        If isNetworkAvailable = False Then
            _IPAddress = ""
        End If

        ' In simulation the connected flag is forced False by RunScan and must not be overwritten
        ' by a real WAN IP.
        If Not _simulateError Then
            'Are you connected to the Internet ?
            _isInternetConnected = Not (_wanIP = "")
        End If

    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Get IP address
    Public Sub CheckInternetIP(Optional ByVal postMetrics As Boolean = True)
        If isDebug = True Then
            debugMessage("entered checkInternetIP")
        End If

        Dim uriString As String = "http://ipcheck.example/networkCheck.asp?"
        uriString = uriString + "fromTool=YOUR_TOOL_ID"
        ' Appends a two-character product line code from WMI, or nothing when WMI yields no value.
        uriString = uriString + "&GBU=" + GetProductLine()
       
        If postMetrics Then
            Try
                Dim uriobj As Uri
                uriobj = New Uri(uriString)
                
            Catch ex As Exception
                If isDebug = True Then
                    debugMessage("Exception in checkInternetIP, while navigating to url on webbrowser1: " & ex.Message)
                End If
            End Try
        Else

            ' Downloads the page and keeps only the text between the body tag and the next CRLF as
            ' the WAN IP.
            Try
                Dim request As HttpWebRequest = CType(HttpWebRequest.Create(uriString), HttpWebRequest)
                Dim response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                Dim reader As New System.IO.StreamReader(response.GetResponseStream)
                _wanIP = reader.ReadToEnd
                response.Close()
                reader.Close()
                Dim startIndex As Integer = _wanIP.IndexOf("<BODY>") + 8
                ' Any exception here, from the request, the substring or the parse check below,
                ' lands in the Catch, which blanks _wanIP. The caller then reads that as no
                ' Internet connection.
                _wanIP = _wanIP.Substring(startIndex, _wanIP.IndexOf(ControlChars.CrLf, startIndex) - startIndex)

                'safety check- format and maybe smth confusing was returned. We are expecting an x.x.x.x 
                System.Net.IPAddress.Parse(_wanIP)
            Catch ex As Exception
                If isDebug = True Then
                    debugMessage("Exception in checkInternetIP, while getting response from webrequest: " & ex.Message)
                End If
                _wanIP = ""

            End Try

        End If

        If isDebug = True Then
            debugLog.debugMessage("exiting checkInternetIP with wanIP=" & _wanIP)
        End If


    End Sub

    ''' <summary>
    ''' Reads SystemFamily from the first MS_SystemInformation instance. If the value has at least
    ''' 11 characters, the two characters at offsets 9 and 10 are returned, for example
    ''' "ABCDEFGHIJK" gives "JK". Shorter values are returned whole, and a failed query gives "".
    ''' </summary>
    Private Function GetProductLine() As String
        Dim productLine As String = ""
        Try
            Dim qstring As String
            Dim searcher As System.Management.ManagementObjectSearcher
            qstring = "Select SystemFamily from MS_SystemInformation"
            searcher = New System.Management.ManagementObjectSearcher("root\wmi", qstring)
            For Each queryObj As System.Management.ManagementObject In searcher.Get
                productLine = queryObj.Item("SystemFamily")
                Exit For
            Next

        Catch ex As Exception
            If isDebug = True Then
                debugMessage("Exception in getProductLine: " & ex.Message)
            End If
        End Try
        If productLine <> "" Then
            If productLine.Length >= 11 Then
                productLine = productLine.Substring(9, 2)
            End If

        End If

        Return productLine
    End Function

    Private Shared Function EscapeWqlValue(ByVal value As String) As String
        If value Is Nothing Then
            Return ""
        End If
        ' Backslashes are doubled before quotes are escaped, so the backslash added for a quote is
        ' not doubled again. For example "a'b" becomes "a\'b".
        Return value.Replace("\", "\\").Replace("'", "\'")
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Shared Function GetAdapterName(ByVal interfaceId As String) As String

        If isDebug Then

            debugMessage("GetAdapterName trying id=" + interfaceId + " in WMI")
        End If

        ' The GUID is escaped because it is placed inside a quoted WQL literal. Only the first
        ' matching adapter's Name is used.
        Dim searcher As New System.Management.ManagementObjectSearcher("root\cimv2", "Select * from Win32_NetworkAdapter where GUID='" + EscapeWqlValue(interfaceId) + "'")
        Dim adapterName As String = ""
        For Each queryObj As System.Management.ManagementObject In searcher.Get
            adapterName = queryObj.Item("Name")
            Exit For
        Next
        ' If WMI has no match, the .NET interface list is searched by Id and its connection name
        ' is returned instead. The result is "" if neither source matches.
        If adapterName = "" Then

            If isDebug Then

                debugMessage("id is not found in WMI, trying it with .net NetworkInterface class")
            End If

            For Each adapter As Net.NetworkInformation.NetworkInterface In Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces
                If adapter.Id = interfaceId Then
                    adapterName = adapter.Name
                    Exit For
                End If
            Next
        End If
        If isDebug Then

            debugMessage("returning " + adapterName)
        End If

        Return adapterName
    End Function
    ''' <summary>
    ''' Also caches the matching WMI adapter object for ResetAdapter. It returns True on the first
    ''' instance whose NetConnectionStatus is 0, and False when nothing matches or the status is
    ''' anything else.
    ''' </summary>
    Private Function IsAdapterDisabled(ByVal adapterId As String) As Boolean

        Dim selectQuery As New System.Management.SelectQuery("Win32_NetworkAdapter", "GUID='" + EscapeWqlValue(adapterId) + "'")
        Dim searcher As New System.Management.ManagementObjectSearcher(selectQuery)


        For Each queryObj As System.Management.ManagementObject In searcher.Get

            _win32_NetworkAdapterObj = queryObj
            'Disabled means status=0
            If CInt(_win32_NetworkAdapterObj("NetConnectionStatus")) = 0 Then
                Return True
            End If

        Next

        ' For any Error
        Return False

    End Function


    ''' <summary>
    ''' Turns the adapter off and on through WMI Disable and Enable. It waits 3 seconds between them
    ''' and 10 seconds afterwards so the adapter can come back. It returns False as soon as either
    ''' call reports a nonzero code, or when no WMI object is found.
    ''' </summary>
    Private Function ResetAdapter(ByVal adapterId As String) As Boolean

        ' The cached object is reused only if its GUID equals the requested Id. Otherwise
        ' IsAdapterDisabled is called to look up and cache the right adapter.
        If _win32_NetworkAdapterObj Is Nothing Then
            ' Set Win32_NetworkAdapterObj for interfaceId 
            IsAdapterDisabled(adapterId)
        ElseIf _win32_NetworkAdapterObj("GUID") <> adapterId Then
            'Reuse object if adapterId is not same ...
            IsAdapterDisabled(adapterId)
        End If

        If _win32_NetworkAdapterObj IsNot Nothing Then
            'We should Disable it first
            Dim inparam As System.Management.ManagementBaseObject = Nothing
            Dim outParams As System.Management.ManagementBaseObject
            outParams = _win32_NetworkAdapterObj.InvokeMethod("Disable", inparam, Nothing)
            If (Convert.ToUInt32(outParams.Properties("ReturnValue").Value)) <> 0 Then
                Return False
            End If
            System.Threading.Thread.Sleep(3000)

            ' Now to Enable it
            outParams = _win32_NetworkAdapterObj.InvokeMethod("Enable", inparam, Nothing)
            If (Convert.ToUInt32(outParams.Properties("ReturnValue").Value)) <> 0 Then
                Return False
            End If

            System.Threading.Thread.Sleep(10000)

            Return True
        End If

        Return False 'Error if reached here
    End Function

    ''' <summary>
    ''' Caches the first matching configuration object for RenewDHCP and returns its DHCPEnabled
    ''' flag. It returns False when no configuration matches.
    ''' </summary>
    Private Function IsDHCPEnabled(ByVal adapterId As String) As Boolean

        Dim selectQuery As New System.Management.SelectQuery("Win32_NetworkAdapterConfiguration", "SettingID='" + EscapeWqlValue(adapterId) + "'")
        Dim searcher As New System.Management.ManagementObjectSearcher(selectQuery)

        For Each queryObj As System.Management.ManagementObject In searcher.Get
            _win32_NetworkAdapterConfigurationObj = queryObj

            If CBool(_win32_NetworkAdapterConfigurationObj("DHCPEnabled")) Then
                Return True
            Else
                Return False
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Works on the configuration object cached by the latest IsDHCPEnabled call, not on adapterId,
    ''' so IsDHCPEnabled must run first, as RunRepair does. It releases the lease, waits 3 seconds,
    ''' renews, then waits 5 seconds. A nonzero return code or an exception gives False.
    ''' </summary>
    Public Function RenewDHCP(ByVal adapterId As String) As Boolean

        If _win32_NetworkAdapterConfigurationObj Is Nothing Then
            Return False
        End If

        Try
            'Here we do not have any input params
            Dim inparam As System.Management.ManagementBaseObject = Nothing
            Dim outParams As System.Management.ManagementBaseObject

            outParams = _win32_NetworkAdapterConfigurationObj.InvokeMethod("ReleaseDHCPLease", inparam, Nothing)
            If (Convert.ToUInt32(outParams.Properties("ReturnValue").Value)) <> 0 Then
                Return False
            End If

            System.Threading.Thread.Sleep(3000)

            outParams = _win32_NetworkAdapterConfigurationObj.InvokeMethod("RenewDHCPLease", inparam, Nothing)
            If (Convert.ToUInt32(outParams.Properties("ReturnValue").Value)) <> 0 Then
                Return False
            End If

            System.Threading.Thread.Sleep(5000)
        Catch ex As Exception
            If isDebug Then

                debugLog.debugMessage("Exception in RenewDHCP: " & ex.Message)
            End If
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Runs one repair and records its outcome. User actions count as successes without doing
    ''' anything. Named actions are run here or simulated. All other repairs go through NDF. After a
    ''' successful applicable repair the whole status is refreshed, so _wanIP and the other fields
    ''' reflect the change before RunScan or PerformHPRepairOn check them.
    ''' </summary>
    Public Function RunRepair(ByVal repairObjToRun As Repair) As Boolean

        If isDebug Then

            debugLog.debugMessage("In RunRepair")
        End If
        Dim isRepairSuccess As Boolean = False
        Dim PerformRepairs As Boolean = True
        ' Outside simulation repairs always run for real. In simulation they run only if the
        ' PerformRepairs registry value says True. _simulateError is set only when the registry
        ' key was opened, so the key is available here.
        If _simulateError Then
            PerformRepairs = CBool(_networkCheckCurrentUserKey.GetValue("PerformRepairs", "False"))
        End If

        If repairObjToRun.RepairType = ActionType.UserAction Then
            'user repairs are always successful...
            isRepairSuccess = True
        Else
            If repairObjToRun.IsHPRepair Then
                Dim targetNetworkInterfaceId As String = ""
                ' Simulated root causes are built from an empty RootCauseInfo (see RunScan), so
                ' the active adapter's Id stands in for the interface.
                If _simulateError Then
                    If _activeNic IsNot Nothing Then
                        targetNetworkInterfaceId = _activeNic.Id
                    End If
                Else
                    targetNetworkInterfaceId = repairObjToRun.RootCauseObj.ndfRootCauseInfoObj.networkInterfaceID.ToString
                End If

                ' Fills the %ws% placeholder in the title with the current SSID, only when one is
                ' known.
                Dim HPTitle As String = repairObjToRun.RootCauseObj.HPTitle
                If HPTitle IsNot Nothing Then
                    If HPTitle.Contains("%ws%") And _routerSSID <> "" Then
                        repairObjToRun.RootCauseObj.HPTitle = HPTitle.Replace("%ws%", _routerSSID)
                    End If
                End If

                ' %InterfaceName% is replaced first, with the adapter's WMI or connection name,
                ' and %ws% is then replaced in that updated text, so a description can carry both
                ' values.
                Dim HPDescription As String = repairObjToRun.RootCauseObj.HPDescription
                If HPDescription IsNot Nothing Then
                    If HPDescription.Contains("%InterfaceName%") And targetNetworkInterfaceId <> "" Then
                        HPDescription = HPDescription.Replace("%InterfaceName%", GetAdapterName(targetNetworkInterfaceId))
                        repairObjToRun.RootCauseObj.HPDescription = HPDescription

                    End If
                    If HPDescription.Contains("%ws%") And _routerSSID <> "" Then
                        repairObjToRun.RootCauseObj.HPDescription = HPDescription.Replace("%ws%", _routerSSID)
                    End If
                End If


                If repairObjToRun.HPActionDescription.Contains("%InterfaceName%") And targetNetworkInterfaceId <> "" Then
                    repairObjToRun.HPActionDescription = repairObjToRun.HPActionDescription.Replace("%InterfaceName%", GetAdapterName(targetNetworkInterfaceId))
                    If isDebug Then

                        debugMessage("RunRepair: HPActionDescription: " & repairObjToRun.HPActionDescription)
                    End If
                End If

                If isDebug Then

                    debugMessage("RunRepair: type of repair: " & repairObjToRun.HPActionName & " for root cause# " & repairObjToRun.RootCauseObj.HPResultCode.ToString & ", networkId=" & targetNetworkInterfaceId)
                End If

                ' Unknown action names match no case, so nothing runs, isRepairSuccess stays False
                ' and the repair is recorded as failed if it is still marked applicable.
                Select Case repairObjToRun.HPActionName

                    Case "EnableWLANHW", "EnableWLANSW"
                        ' Index 0 is passed for the software variant and 1 for the hardware
                        ' variant of the WLAN enable call.
                        Dim index As Integer = -1
                        If repairObjToRun.HPActionName = "EnableWLANSW" Then
                            index = 0
                        Else
                            index = 1
                        End If
                        If _wirelessAdapterPresent Then

                            If caslAPI.IsCaslWLanInfoAvailable Then
                                ' If the device is already enabled, the repair is marked not
                                ' applicable. It is then neither attempted nor reported, and no
                                ' events are raised.
                                If caslAPI.isWLANDeviceEnabled(index) Then
                                    'repairObjToRun.RepairApplicable = false essentially makes it "silent"...
                                    repairObjToRun.RepairApplicable = False
                                Else
                                    RaiseEvent OnRepairBegin(repairObjToRun.HPActionDescription, repairObjToRun.HPActionCost)

                                    If PerformRepairs Then
                                        isRepairSuccess = caslAPI.EnableWLAN(index)
                                    Else
                                        isRepairSuccess = SimulatedRepair(repairObjToRun.HPActionCost)

                                    End If
                                    RaiseEvent OnRepairEnd(isRepairSuccess)

                                End If
                            Else
                                repairObjToRun.RepairApplicable = False
                            End If
                        Else
                            repairObjToRun.RepairApplicable = False
                        End If
                    ' Needs a target interface Id. Without one the repair is marked not
                    ' applicable.
                    Case "ResetAdapter"
                        If targetNetworkInterfaceId = "" Then
                            repairObjToRun.RepairApplicable = False
                        Else

                            RaiseEvent OnRepairBegin(repairObjToRun.HPActionDescription, repairObjToRun.HPActionCost)
                            If PerformRepairs Then
                                isRepairSuccess = ResetAdapter(targetNetworkInterfaceId)
                            Else
                                isRepairSuccess = SimulatedRepair(repairObjToRun.HPActionCost)
                            End If
                            RaiseEvent OnRepairEnd(isRepairSuccess)

                        End If
                    ' Renewing a lease only makes sense for DHCP adapters, so static
                    ' configurations mark the repair not applicable. IsDHCPEnabled also caches the
                    ' object RenewDHCP needs.
                    Case "ResetDHCP"
                        If targetNetworkInterfaceId = "" Then
                            repairObjToRun.RepairApplicable = False
                        Else
                            If IsDHCPEnabled(targetNetworkInterfaceId) Then
                                RaiseEvent OnRepairBegin(repairObjToRun.HPActionDescription, repairObjToRun.HPActionCost)
                                If PerformRepairs Then
                                    isRepairSuccess = RenewDHCP(targetNetworkInterfaceId)
                                Else
                                    isRepairSuccess = SimulatedRepair(repairObjToRun.HPActionCost)
                                End If
                                RaiseEvent OnRepairEnd(isRepairSuccess)
                            Else
                                repairObjToRun.RepairApplicable = False
                            End If
                        End If
                    ' Flushes the local DNS resolver cache, then pauses one second before
                    ' reporting.
                    Case "FlushDNS"
                        RaiseEvent OnRepairBegin(repairObjToRun.HPActionDescription, repairObjToRun.HPActionCost)
                        If PerformRepairs Then
                            isRepairSuccess = DnsFlushResolverCache()
                        Else
                            isRepairSuccess = SimulatedRepair(repairObjToRun.HPActionCost)
                        End If

                        Threading.Thread.Sleep(1000)
                        RaiseEvent OnRepairEnd(isRepairSuccess)

                End Select
            Else

                ' NDF repairs are addressed by the root cause and repair indexes from the latest
                ' diagnosis, which RunScan refreshes on each pass.
                RaiseEvent OnRepairBegin(repairObjToRun.NdfRepairInfoObj.repair.pwszDescription, repairObjToRun.NdfRepairInfoObj.repair.cost)
                If PerformRepairs Then
                    isRepairSuccess = NDFInterface.RepairIncident(repairObjToRun.RootCauseObj.ndfRootCauseIndex, repairObjToRun.NdfRepairIndex)
                Else
                    isRepairSuccess = SimulatedRepair(repairObjToRun.NdfRepairInfoObj.repair.cost)
                End If

                Threading.Thread.Sleep(3000)
                RaiseEvent OnRepairEnd(isRepairSuccess)
            End If
        End If

        ' Repairs marked not applicable above leave no attempted, succeeded or failed flag, so
        ' later passes can still consider them.
        If repairObjToRun.RepairApplicable Then
            repairObjToRun.RepairAttempted = True
            If isRepairSuccess Then
                If isDebug Then

                    debugLog.debugMessage("RunRepair success, updating status")
                End If

                repairObjToRun.RepairSucceeded = True
                m_RepairsDone = True
                ' Refreshes all status fields so callers see the WAN IP and connection state after
                ' the fix.
                UpdateStatus(_mycomputer.Network.IsAvailable)
            Else
                repairObjToRun.RepairFailed = True
            End If
        End If
        If isDebug Then

            debugLog.debugMessage("Exiting RunRepair with isRepairSuccess=" & isRepairSuccess.ToString)
        End If
        Return isRepairSuccess
    End Function

    ''' <summary>
    ''' Stands in for a real repair by waiting the repair's cost in seconds, for example cost 5
    ''' gives 5000 ms, or a fixed 500 ms when NoDelayRepair is True. It always reports success.
    ''' </summary>
    Private Function SimulatedRepair(ByVal repairCost As Integer) As Boolean
        If CBool(_networkCheckCurrentUserKey.GetValue("NoDelayRepair", "False")) Then
            Threading.Thread.Sleep(500)
        Else
            Threading.Thread.Sleep(repairCost * 1000)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Runs the automatic repairs of one root cause in order and stops as soon as the connection is
    ''' flagged as up. User-action repairs are skipped.
    ''' </summary>
    Private Sub PerformHPRepairOn(ByVal rootCauseObj As RootCause, Optional ByVal firstRepairOnly As Boolean = True)
        If isDebug Then

            debugLog.debugMessage("Performing vendor repairs")
        End If
        For Each hpRepairObj As Repair In rootCauseObj.Repairs

            If hpRepairObj.RepairType = ActionType.Auto Then
                If _isInternetConnected Then
                    Exit For
                End If
                If RunRepair(hpRepairObj) Then
                    If isDebug Then

                        debugLog.debugMessage("firstRepairOnly=" & firstRepairOnly.ToString)
                    End If
                    ' In first-repair-only mode a successful repair that left a WAN IP marks the
                    ' Internet as connected, which ends this loop and RunScan's loop over root
                    ' causes.
                    If firstRepairOnly Then
                        If _wanIP <> "" Then
                            If isDebug Then

                                debugLog.debugMessage("No further repairs are done, wanIP is available")
                            End If
                            _isInternetConnected = True
                            Exit For
                        End If
                    End If
                End If

            End If
        Next
        If isDebug Then

            debugLog.debugMessage("Exiting vendor repairs")
        End If
    End Sub

    ''' <summary>
    ''' Queues a repair chosen after user action. It is run by the next RunScan instead of a new
    ''' diagnosis.
    ''' </summary>
    Public Sub SetRepairToAttempt(ByRef repairObj As Repair)

        'when performing a repair after user action e.g. after a datapath prob check...
        _repairObjToTry = repairObj
    End Sub

    ''' <summary>
    ''' A queued user-approved repair runs alone. Otherwise status is refreshed, registry-defined
    ''' fake root causes may be loaded and repaired, and when the Internet is down or a URL is under
    ''' test, NDF diagnosis and automatic repairs loop until the connection is restored or nothing
    ''' more can be fixed.
    ''' </summary>
    Public Sub RunScan()
        If isDebug Then

            debugLog.debugMessage("Entered RunScan")
        End If
        Try

            If caslAPI Is Nothing Then
                caslAPI = New CaslWLAN
            End If

            ' Simulation is decided again on every scan, and only the registry values read below
            ' can turn it on.
            _simulateError = False

            If _repairObjToTry Is Nothing Then
                If isDebug = True Then
                    debugLog.debugMessage("Updating network status")
                End If
                'refresh active nics
                UpdateStatus(_mycomputer.Network.IsAvailable)

                ' Fake root causes are loaded only for a new incident and only when the tool's
                ' registry key exists.
                If _isNewIncident Then
                    If _networkCheckCurrentUserKey IsNot Nothing Then
                        Dim i As Integer = 0
                        Dim rootCauseStr As String = ""
                        ' Reads SimulateError1, SimulateError2 and so on until the first missing
                        ' or empty value. Only numeric codes from 100 to 499 are used. For example
                        ' "205", "abc", "" loads code 205, skips "abc" and stops at the third
                        ' value.
                        Do
                            i += 1
                            rootCauseStr = CStr(_networkCheckCurrentUserKey.GetValue("SimulateError" + i.ToString, ""))
                            If rootCauseStr = "" Then
                                Exit Do
                            End If
                            If IsNumeric(rootCauseStr) Then

                                If CInt(rootCauseStr) >= 100 And CInt(rootCauseStr) < 500 Then
                                    If _isNewIncident Then
                                        RaiseEvent OnDiagnoseBegin(_isNewIncident)
                                    End If
                                    ' A simulated cause is built from its code and the resolution
                                    ' XML, with index 0 and an empty NDF record.
                                    Dim rc As New RootCause(0, New NDFInterface.RootCauseInfo, HPResolutionXMLDoc, rootCauseStr)
                                    ' The same key rule as the collection uses: description, or
                                    ' title when there is no description. An already-present key
                                    ' is skipped.
                                    Dim key As String
                                    If rc.HPDescription Is Nothing Then
                                        key = rc.HPTitle
                                    Else
                                        key = rc.HPDescription
                                    End If

                                    If Not m_NDFRootCauses.ContainsKey(key) Then
                                        m_NDFRootCauses.Add(key, rc)
                                        RootCause.UniqueHPRepairs.Clear()
                                        _simulateError = True

                                        _isNewIncident = False

                                    End If

                                End If
                            End If


                        Loop

                        ' In simulation the real connection state is overridden as disconnected,
                        ' adapters are re-enumerated after a short pause, and each loaded cause's
                        ' repairs run until one restores a WAN IP in first-repair-only mode.
                        If _simulateError Then
                            If isDebug Then

                                debugLog.debugMessage("Simulating root causes")
                            End If
                            _isInternetConnected = False
                            _networkType = connectionType.Disconnected

                            Threading.Thread.Sleep(2000)

                            EnumerateAdapters()

                            ' Defaults to True when the registry value is missing.
                            Dim firstRepairOnly As Boolean = CBool(_networkCheckCurrentUserKey.GetValue("FirstRepairOnly", "True"))
                            If isDebug Then

                                debugLog.debugMessage("Enumerating simulated root causes")
                            End If
                            For Each rootCauseObj As RootCause In m_NDFRootCauses
                                PerformHPRepairOn(rootCauseObj, firstRepairOnly)
                                If firstRepairOnly And _isInternetConnected Then
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                End If ' If isNewIncident
            Else
                If isDebug = True Then
                    debugLog.debugMessage("Running repair to try after user consent")
                End If

                RunRepair(_repairObjToTry)
                _repairObjToTry = Nothing

            End If


            'Are you connected to the Internet ?
            UpdateConnectionStatus()


            ' One NDF iteration for a plain scan and four when a URL is being diagnosed.
            Dim iterationCount As Integer
            If hostOnlyUrl = "" Then
                iterationCount = 1 'only close to the first incident for plain default ndf  scan if no quick repair error... (1 iteration)
            Else
                iterationCount = 4 '(urls usually require 4 iterations to be detected )
            End If

            ' NDF runs when the Internet is down or a URL test was requested, but never during
            ' simulation.
            If (Not _isInternetConnected Or hostOrURLToTest <> "") AndAlso Not _simulateError Then

                Dim attempts As Integer
                Dim repairInfoFlags As Integer
                While True

                    ' A connected machine is still diagnosed once for a URL test on a new
                    ' incident. The loop stops once it is connected and the incident is no longer
                    ' new.
                    If _isInternetConnected And Not _isNewIncident Then
                        Exit While
                    End If
                    RaiseEvent OnDiagnoseBegin(_isNewIncident)


                    If isDebug Then

                        debugLog.debugMessage("Running NDF diags " & If(hostOnlyUrl = "", "...", "on " + hostOnlyUrl + "..."))
                    End If

                    ' attempts receives the number of root causes found. A failed diagnosis raises
                    ' OnDiagnoseEnd(False) and ends the loop.
                    If NDFInterface.DiagnoseIncident(iterationCount, hostOnlyUrl, attempts, _isNewIncident) Then
                        If isDebug Then

                            debugLog.debugMessage("NDF diags root causes: " & attempts.ToString)
                        End If

                        Dim somethingWasFixed As Boolean = False

                        'Enumerate all root causes and run all auto repairs until network connection is restored
                        For i As Integer = 0 To attempts - 1
                            ' Get context for the root cause
                            Dim rootCauseMemPrt As IntPtr = NDFInterface.GetRootCauseInfo(i)

                            'access structure
                            Dim rootCauseInfoObj As NDFInterface.RootCauseInfo = CType(System.Runtime.InteropServices.Marshal.PtrToStructure(rootCauseMemPrt, GetType(NDFInterface.RootCauseInfo)), NDFInterface.RootCauseInfo)

                            Dim rootCauseObj As RootCause = Nothing

                            ' Root causes are matched by description across passes, so a repeat
                            ' diagnosis updates the stored index and NDF record instead of adding
                            ' a duplicate.
                            Dim key As String = rootCauseInfoObj.pwszDescription

                            If m_NDFRootCauses.ContainsKey(key) Then
                                'root cause was somehow already diagnosed previously (in the case of repeated scans in same session)
                                rootCauseObj = m_NDFRootCauses(key)
                                rootCauseObj.ndfRootCauseIndex = i
                                rootCauseObj.ndfRootCauseInfoObj = rootCauseInfoObj
                            Else
                                rootCauseObj = New RootCause(i, rootCauseInfoObj, HPResolutionXMLDoc, "")
                                m_NDFRootCauses.Add(key, rootCauseObj)
                            End If


                            ' NDF repair records are loaded only for root causes where
                            ' isHPResolution is False.
                            If rootCauseObj.isHPResolution Then
                            Else
                                For repairIndex As Integer = 0 To rootCauseInfoObj.repairCount - 1
                                    'get repair info
                                    Dim repairMemPrt As IntPtr = NDFInterface.GetRepairInfo(i, repairIndex, repairInfoFlags)

                                    'access structure
                                    Dim ndfRpairInfoObj As NDFInterface.RepairInfoEx = CType(System.Runtime.InteropServices.Marshal.PtrToStructure(repairMemPrt, GetType(NDFInterface.RepairInfoEx)), NDFInterface.RepairInfoEx)

                                    Dim repairObj As Repair = Nothing

                                    ' Repairs are keyed by their GUID, so a repair seen on an
                                    ' earlier pass keeps its attempted and failed flags while its
                                    ' index and record are refreshed.
                                    Dim guidStr As String = ndfRpairInfoObj.repair.guid.ToString

                                    If rootCauseObj.Repairs.ContainsKey(guidStr) Then
                                        'repair was somehow already recorded in case of repeated scans in same session...
                                        repairObj = rootCauseObj.Repairs(guidStr)
                                        repairObj.NdfRepairIndex = repairIndex
                                        repairObj.NdfRepairInfoObj = ndfRpairInfoObj
                                    Else
                                        repairObj = New Repair(repairIndex, ndfRpairInfoObj, Nothing)
                                        repairObj.RootCauseObj = rootCauseObj
                                        rootCauseObj.Repairs.Add(guidStr, repairObj)
                                    End If
                                Next
                            End If
                        Next


                        ' Every stored root cause is walked, including ones from earlier passes.
                        ' Each automatic, applicable, not yet attempted repair runs once. The
                        ' whole loop ends as soon as one repair restores the connection.
                        For Each rootCauseObj As RootCause In m_NDFRootCauses
                            For Each repairObj As Repair In rootCauseObj.Repairs
                                If repairObj.RepairType = ActionType.Auto And repairObj.RepairApplicable And Not repairObj.RepairAttempted Then
                                    If RunRepair(repairObj) Then
                                        UpdateConnectionStatus()
                                        somethingWasFixed = True
                                        If _isInternetConnected Then
                                            Exit While
                                        End If
                                    End If
                                End If
                            Next
                        Next

                        ' Ends the loop when no repair succeeded on this pass. After a partial
                        ' success the incident is marked as not new and NDF diagnoses again.
                        If Not somethingWasFixed Then
                            Exit While
                        End If
                        _isNewIncident = False

                    Else
                        If isDebug Then

                            debugLog.debugMessage("NDF diags failed!")
                        End If
                        RaiseEvent OnDiagnoseEnd(False)
                        Exit While
                    End If

                End While

            End If
        Catch ex As Exception
            If isDebug = True Then
                debugLog.debugMessage("Exception in RunScan: (" & My.Computer.FileSystem.CurrentDirectory & ") " & ex.Message)
            End If
        End Try
        If isDebug = True Then
            debugLog.debugMessage("Exiting RunScan")
        End If

    End Sub
    ' Test a web site url and returns true if can be reached successfully
    Public Function TestUrl(ByVal url As String) As testUrlStatus

        Dim request As HttpWebRequest


        Dim response As HttpWebResponse

        Dim result As testUrlStatus = testUrlStatus.Failure
        If Not url.ToLower.StartsWith("http") Then
            url = "http://" + url
        End If
        Try
            request = DirectCast(WebRequest.Create(url), HttpWebRequest)

        Catch ex As Exception
            If isDebug = True Then

                debugMessage("Exception in TestUrl: " & ex.Message)
            End If

            Return testUrlStatus.InvalidURL

        End Try
        response = Nothing
        Try
            response = DirectCast(request.GetResponse(), HttpWebResponse)
        Catch ex As Exception
            If isDebug = True Then

                debugMessage("Exception in TestUrl while getting response: " & ex.Message)
            End If

        End Try

        ' Only a 200 OK counts as success. A missing response, a thrown request or any other
        ' status code returns Failure.
        If response Is Nothing Then
            result = testUrlStatus.Failure
        ElseIf response.StatusCode = System.Net.HttpStatusCode.OK Then
            result = testUrlStatus.Success
        End If
        If Not response Is Nothing Then
            response.Close()
        End If
        Return result

    End Function

#Region "Win32 APIs"
    'These win32 APIs are used to check status
    '1. Check Internet connection

    <System.Runtime.InteropServices.DllImport("wininet.dll")> _
    Private Shared Function InternetGetConnectedState(<System.Runtime.InteropServices.Out()> ByRef Description As Integer, ByVal ReservedValue As Integer) As Boolean
    End Function

    '2.  Get MAC address of Default Gateway
    Declare Function SendARP Lib "iphlpapi.dll" (ByVal DestIP As Integer, ByVal SrcIP As Integer, ByVal pMacAddr() As Byte, ByRef PhyAddrLen As Integer) As Integer

    '3.  Flush DNS resolver cache
    <System.Runtime.InteropServices.DllImport("dnsapi.dll")> _
     Private Shared Function DnsFlushResolverCache() As Boolean
    End Function

#End Region
    ''' <summary>
    ''' A snapshot of one scanned wireless network. The fields are filled by ScanWirelessForNetworks
    ''' within the assembly and exposed read-only to callers.
    ''' </summary>
    Public Class WirelessAccessPoint
        Public Enum wirelessNetworkType As Integer
            Infrastructure
            AdHoc
            Any
        End Enum
        ''' <summary>
        ''' SignalQuality holds text such as "72%". Authentication is "N/A" for open networks.
        ''' </summary>
        Protected Friend _SSID As String
        Protected Friend _signalQuality As String
        Protected Friend _isSecure As Boolean
        Protected Friend _authentication As String
        Protected Friend _type As wirelessNetworkType
        Protected Friend _isConnected As Boolean

        Public ReadOnly Property SSID() As String
            Get
                Return _SSID
            End Get
        End Property

        Public ReadOnly Property SignalQuality() As String
            Get
                Return _signalQuality
            End Get
        End Property

        Public ReadOnly Property IsSecure() As Boolean
            Get
                Return _isSecure
            End Get
        End Property

        Public ReadOnly Property Authentication() As String
            Get
                Return _authentication
            End Get
        End Property

        Public ReadOnly Property Type() As wirelessNetworkType
            Get
                Return _type
            End Get
        End Property

        Public ReadOnly Property IsConnected() As Boolean
            Get
                Return _isConnected
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Result of TestUrl: InvalidURL when no request could be created from the text, Failure for
    ''' every other unsuccessful case.
    ''' </summary>
    Public Enum testUrlStatus As Integer
        Success
        InvalidURL
        Failure
    End Enum

End Class
End Namespace
