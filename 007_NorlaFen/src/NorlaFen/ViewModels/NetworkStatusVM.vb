' Turns the network readings held in NetworkCheckObj into display strings, visibility flags and
' commands for a WPF view, and carries out the troubleshooting actions that view triggers. Each
' getter reads NetworkCheckObj at the moment it is called, so its values follow whatever object is
' current. When that object is Nothing, the getters return fixed sample text and every Show flag
' returns Visible. Many getters also send a tracking code through ReportingAgent on every read,
' using a different code for each branch. Help actions go through LaunchHelpTopic, the others
' launch processes with Process.Start, and the URL test runs off the UI thread and feeds passing
' URLs back into the selectable list.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports IXVEVO.SupportFramework.UI.ViewModel
Imports NorlaFen.NorlaFen.Models
Imports NorlaFen.NorlaFen.Models.CommonUtils
Imports NorlaFen.NorlaFen.Models.NetworkDiag
Imports IXVEVO.SupportFramework.Localization
Imports System.IO
Imports System.Threading.Tasks

Namespace NorlaFen.ViewModels
''' <summary>
''' The only properties here that raise OnPropertyChanged are TestUrls, IsURLTestReady,
''' SelectedTestURL and URLTestResult. The read-only network getters raise no notification of their
''' own.
''' </summary>
Public Class NetworkStatusVM
Inherits ViewModelBase

#Region " Common Way to Handle Codes"
    ''' <summary>
    ''' Each of these command properties is assigned a RelayCommand in the constructor. They raise
    ''' no change notification, so assigning a new command later would not reach a binding that
    ''' already exists.
    ''' </summary>
    Public Property connnectToNetworkCommand As ICommand
    Public Property manageWirelessCommand As ICommand
    Public Property adapterSettingsCommand As ICommand
    Public Property changeFirewallCommand As ICommand
    Public Property windowsWNSCCommand As ICommand
    Public Property configureRouterCommand As ICommand
    Public Property resetRouterModemCommand As ICommand
    Public Property contactRouterCompanyCommand As ICommand
    Public Property testURLCommand As ICommand
    Public Property contactISPCommand As ICommand


#End Region

#Region "NetworkStatusVM Properties Getters and Setters"

    Public ReadOnly Property ComputerName() As String
        Get
            If NetworkCheckObj Is Nothing Then
                Return "THISISALONGCOMPUTERNAME"
            End If

            Return NetworkCheckObj.ComputerName
        End Get
    End Property

    Public ReadOnly Property IPAddress() As String
        Get
            If NetworkCheckObj Is Nothing Then
                Return "255.255.255.255"
            End If

            ' An empty IP becomes the translated "unavailable" text and sends one tracking code. A
            ' non-empty IP is returned raw and sends a different code.
            If NetworkCheckObj.IPAddress = "" Then
                ReportingAgent.addTracking(50)
                Return Translations.Instance.GetTranslationFromKey("NC_Information_Unavailable")


            Else
                ReportingAgent.addTracking(60)
                Return NetworkCheckObj.IPAddress

            End If
        End Get

    End Property


    Public ReadOnly Property Networktype() As String
        Get
            If NetworkCheckObj Is Nothing Then

                Return "Wireless"

            End If

            ' Only the three listed connection types produce text and tracking. Any other value
            ' returns an empty string and records nothing.
            Select Case (NetworkCheckObj.NetworkType)

                Case NetworkDiag.connectionType.Wired
                    ReportingAgent.addTracking(51)
                    Return Translations.Instance.GetTranslationFromKey("NC_Information_Connection_TypeWired")

                Case NetworkDiag.connectionType.Wireless
                    ReportingAgent.addTracking(52)
                    Return Translations.Instance.GetTranslationFromKey("NC_Information_Connection_TypeWireless")

                Case NetworkDiag.connectionType.Disconnected
                    ReportingAgent.addTracking(61)
                    Return Translations.Instance.GetTranslationFromKey("NC_Information_Connection_TypeDisconnected")
                Case Else
                    Return ""

            End Select

        End Get

    End Property

    Public ReadOnly Property SignalStrength() As String
        Get
            If NetworkCheckObj Is Nothing Then
                Return "100%"
            End If

            ' A strength of 0 counts as "no reading", not as a real 0%.
            If NetworkCheckObj.SignalStrength = 0 Then

                ReportingAgent.addTracking(70)
                Return Translations.Instance.GetTranslationFromKey("NC_Information_Unavailable")
            Else
                ' The tracking code rises with strength in steps of ten. For example, 65 gives 70
                ' + 6.5 = 76.5, and CInt rounds half to even, so the code is 76. A strength of 100
                ' gives 80.
                ReportingAgent.addTracking(CInt(70 + NetworkCheckObj.SignalStrength / 10))
                Return NetworkCheckObj.SignalStrength.ToString + "%"

            End If
        End Get

    End Property


    Public ReadOnly Property Adapter() As String
        Get
            If NetworkCheckObj Is Nothing Then

                Return "if the adapter name is very long it should wrap"
            End If

            ' Adapter is the one network text getter here that sends no tracking.
            If NetworkCheckObj.Adapter <> "" Then
                Return NetworkCheckObj.Adapter

            Else
                Return Translations.Instance.GetTranslationFromKey("NC_Information_Unavailable")
            End If
        End Get
    End Property

    Public ReadOnly Property MacId() As String
        Get
            If NetworkCheckObj Is Nothing Then

                Return "00:00:00:00:00:00"
            End If

            If NetworkCheckObj.MacAddress = "" Then
                ReportingAgent.addTracking(63)
                Return Translations.Instance.GetTranslationFromKey("NC_Information_Unavailable")


            Else
                ReportingAgent.addTracking(53)
                Return NetworkCheckObj.MacAddress

            End If
        End Get
    End Property

    Public ReadOnly Property RouterName() As String
        Get
            If NetworkCheckObj Is Nothing Then

                Return "Router Name"
            End If

            ' An empty router name is returned unchanged rather than translated. The view can use
            ' IsRouterNameAvailable to tell the two cases apart.
            If (NetworkCheckObj.RouterName = "") Then
                ReportingAgent.addTracking(66)

            Else
                ReportingAgent.addTracking(56)
            End If

            Return NetworkCheckObj.RouterName

        End Get
    End Property

    Public ReadOnly Property IsRouterNameAvailable() As Boolean
        Get
            ' With no NetworkCheckObj this returns True, so the fixed sample router name is
            ' treated as present.
            If NetworkCheckObj Is Nothing Then
                Return True
            End If

            If (NetworkCheckObj.RouterName = "") Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property IsRouterSupportURLAvailable() As Boolean
        Get
            If NetworkCheckObj Is Nothing Then
                Return True
            End If

            ' Each read records whether a router support URL exists. ContactRouterCompany passes
            ' this same URL to Process.Start.
            If (NetworkCheckObj.RouterSupportURL = "") Then
                ReportingAgent.addTracking(67)
                Return False
            Else
                ReportingAgent.addTracking(57)
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property SSID() As String
        Get
            If NetworkCheckObj Is Nothing Then

                Return "SSID"
            End If

            ' Availability here is judged by SignalStrength being 0, not by whether RouterSSID is
            ' empty. A zero strength therefore hides any SSID that is set.
            If NetworkCheckObj.SignalStrength = 0 Then
                Return Translations.Instance.GetTranslationFromKey("NC_Information_Unavailable")
            End If

            Return NetworkCheckObj.RouterSSID
        End Get
    End Property

    Public ReadOnly Property Gateway() As String
        Get
            If NetworkCheckObj Is Nothing Then

                Return "255.255.255.255"
            End If


            If NetworkCheckObj.GatewayIPAddress = "" OrElse NetworkCheckObj.GatewayIPAddress = "0.0.0.0" Then
                ReportingAgent.addTracking(64)
                Return Translations.Instance.GetTranslationFromKey("NC_Information_Unavailable")
            Else
                ReportingAgent.addTracking(54)
                Return NetworkCheckObj.GatewayIPAddress
            End If
        End Get
    End Property

    Public ReadOnly Property Security() As String
        Get
            If NetworkCheckObj Is Nothing Then

                Return "Security"
            End If

            ' This uses the same SignalStrength-is-0 rule as SSID, so Security and SSID always
            ' become unavailable together.
            If NetworkCheckObj.SignalStrength = 0 Then
                Return Translations.Instance.GetTranslationFromKey("NC_Information_Unavailable")
            End If

            Return NetworkCheckObj.Security
        End Get
    End Property


    Public ReadOnly Property RouterMac() As String
        Get
            If NetworkCheckObj Is Nothing Then

                Return "00:00:00:00:00:00"
            End If

            ' Unlike most of the other getters, a missing router MAC sends no tracking code.
            If NetworkCheckObj.RouterMacAddress = "" Then
                Return Translations.Instance.GetTranslationFromKey("NC_Information_Unavailable")
            End If


            Return NetworkCheckObj.RouterMacAddress

        End Get
    End Property

    Public ReadOnly Property InternetIP() As String
        Get
            If NetworkCheckObj Is Nothing Then

                Return "255.255.255.255"
            End If

            If NetworkCheckObj.WanIP = "" Then

                ReportingAgent.addTracking(65)
                Return Translations.Instance.GetTranslationFromKey("NC_Information_Unavailable")
            Else
                ReportingAgent.addTracking(55)
                Return NetworkCheckObj.WanIP
            End If
        End Get
    End Property

    Public ReadOnly Property ISPName() As String
        Get
            If NetworkCheckObj Is Nothing Then

                Return "ISPName"
            End If

            ' An empty ISP returns an empty string instead of the translated text, because ShowISP
            ' tests for exactly that empty value.
            If NetworkCheckObj.ISP = "" Then
                ReportingAgent.addTracking(68)
                Return ""
            Else
                ReportingAgent.addTracking(58)
                Return NetworkCheckObj.ISP
            End If
        End Get
    End Property

    Public ReadOnly Property ShowISP As Visibility
        Get
            ' This reads ISPName through its getter, so each evaluation of ShowISP sends tracking
            ' code 58 or 68 again.
            If ISPName <> "" Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If

        End Get
    End Property


    ''' <summary>
    ''' The collection is keyed, and each entry uses the URL text as both key and value. Keeping one
    ''' entry per URL relies on that key.
    ''' </summary>
    Private _TestUrls As New ObservableCollectionKeys(Of String)
    Public Property TestUrls As ObservableCollectionKeys(Of String)
        Get
            Return _TestUrls
        End Get
        Set(value As ObservableCollectionKeys(Of String))
            _TestUrls = value
            OnPropertyChanged("TestUrls")
        End Set
    End Property

    ''' <summary>
    ''' This starts True and is cleared only while TestURL is waiting on its worker task.
    ''' </summary>
    Private _IsURLTestReady As Boolean = True
    Public Property IsURLTestReady As Boolean
        Get
            Return _IsURLTestReady
        End Get
        Set(value As Boolean)
            _IsURLTestReady = value
            OnPropertyChanged("IsURLTestReady")
        End Set
    End Property

    ''' <summary>
    ''' The help file name is fixed when the object is created. When the OS version string starts
    ''' with "6.2" it is "Cnct2nw_win8.html", otherwise "Cnct2nw.html".
    ''' </summary>
    Private connectToNwFile As String = "Cnct2nw" + If(My.Computer.Info.OSVersion.StartsWith("6.2"), "_win8", "") + ".html"
    Private manageWirelessFile As String = "mngwcn.html"
    Private resetRouterModemFile As String = "pwrcycleMdm.html"
    Private contactISPFile As String = "contactISP.html"

    Public ReadOnly Property ShowConnectToNetwork() As Visibility
        Get
            If NetworkCheckObj IsNot Nothing Then
                ' The path is built by plain concatenation, so HelpPath must end with a directory
                ' separator for the file to be found. A missing help file hides the matching
                ' action.
                If IO.File.Exists(HelpPath & connectToNwFile) = False Then
                    Return Visibility.Collapsed
                End If
            End If
            Return Visibility.Visible
        End Get
    End Property

    Public ReadOnly Property ShowManageWireless() As Visibility
        Get
            If NetworkCheckObj IsNot Nothing Then
                If IO.File.Exists(HelpPath & manageWirelessFile) = False Then
                    Return Visibility.Collapsed
                End If
            End If
            Return Visibility.Visible
        End Get
    End Property

    Public ReadOnly Property ShowConfigureRouter() As Visibility
        Get
            If NetworkCheckObj IsNot Nothing Then
                ' Configure Router needs no help file because it opens the gateway address in a
                ' browser. It is shown only when Gateway would display a real address.
                If NetworkCheckObj.GatewayIPAddress <> "" AndAlso NetworkCheckObj.GatewayIPAddress <> "0.0.0.0" Then
                    Return Visibility.Visible
                End If
                Return Visibility.Collapsed
            End If
            Return Visibility.Visible
        End Get
    End Property

    Public ReadOnly Property ShowResetRouterModem() As Visibility
        Get
            If NetworkCheckObj IsNot Nothing Then
                If IO.File.Exists(HelpPath & resetRouterModemFile) = False Then
                    Return Visibility.Collapsed
                End If
            End If
            Return Visibility.Visible
        End Get
    End Property

    Public ReadOnly Property ShowContactISP() As Visibility
        Get
            If NetworkCheckObj IsNot Nothing Then
                If IO.File.Exists(HelpPath & contactISPFile) = False Then
                    Return Visibility.Collapsed
                End If
            End If
            Return Visibility.Visible
        End Get
    End Property

#End Region

    ''' <summary>
    ''' The commands are wired to the methods below, and the URL list is seeded before the view
    ''' binds to it.
    ''' </summary>
    Sub New()
        connnectToNetworkCommand = New RelayCommand(AddressOf ConnnectToNetwork)
        adapterSettingsCommand = New RelayCommand(AddressOf AdapterSettings)
        manageWirelessCommand = New RelayCommand(AddressOf ManageWireless)
        changeFirewallCommand = New RelayCommand(AddressOf ChangeFirewall)
        windowsWNSCCommand = New RelayCommand(AddressOf WindowsWNSC)
        configureRouterCommand = New RelayCommand(AddressOf ConfigureRouter)
        resetRouterModemCommand = New RelayCommand(AddressOf ResetRouterModem)
        contactRouterCompanyCommand = New RelayCommand(AddressOf ContactRouterCompany)
        testURLCommand = New RelayCommand(AddressOf TestURL)
        contactISPCommand = New RelayCommand(AddressOf ContactISP)



        ' The seed URL is added under its own text as key and then selected, so a test can run
        ' without the user typing a URL.
        TestUrls.Add("www.vendor.example", "www.vendor.example")
        SelectedTestURL = "www.vendor.example"

    End Sub

#Region "Implemented Functions in NetworkStatusVM"

    ''' <summary>
    ''' The help-topic actions (connect, manage wireless, reset router, contact ISP) send no
    ''' tracking here. The actions that launch processes send their own codes.
    ''' </summary>
    Public Sub ConnnectToNetwork(ByVal param As Object)
        If (debugLog.isDebug) Then debugLog.debugMessage("connnectToNetwork clicked")

        LaunchHelpTopic(connectToNwFile)
    End Sub

    Public Sub AdapterSettings(ByVal param As Object)
        If (debugLog.isDebug) Then debugLog.debugMessage("AdapterSettings clicked")
        ReportingAgent.addTracking(16)
        Try
            ' Opening the Control Panel item through the shell shows the network connections list.
            ' Any launch failure is discarded and nothing is shown to the user.
            Process.Start("ncpa.cpl")
        Catch ex As Exception
            'Process Not Started
        End Try
    End Sub

    Public Sub ManageWireless(ByVal param As Object)
        If (debugLog.isDebug) Then debugLog.debugMessage("manageWireless clicked")
        LaunchHelpTopic(manageWirelessFile)
    End Sub

    Public Sub ChangeFirewall(ByVal param As Object)
        If (debugLog.isDebug) Then debugLog.debugMessage("Firewall settings clicked")
        ReportingAgent.addTracking(17)
        Try
            ' control.exe with "/name" opens the named Control Panel page, here the Windows
            ' Firewall settings.
            Process.Start("control.exe", "/name Microsoft.WindowsFirewall")
        Catch ex As Exception
            'Process Not Started
        End Try
    End Sub

    Public Sub WindowsWNSC(ByVal param As Object)
        If (debugLog.isDebug) Then debugLog.debugMessage("NetworkAndSharingCenter clicked")
        ReportingAgent.addTracking(18)
        Try
            Process.Start("control.exe", "/name Microsoft.NetworkAndSharingCenter")
        Catch ex As Exception
            'Process Not Started
        End Try
    End Sub

    Public Sub ConfigureRouter(ByVal param As Object)
        If (debugLog.isDebug) Then debugLog.debugMessage("ConfigureRouter clicked")
        ReportingAgent.addTracking(11)
        Try
            Process.Start("http://" & NetworkCheckObj.GatewayIPAddress)
        Catch ex As Exception
            If (debugLog.isDebug) Then debugLog.debugMessage("Exception in ConfigureRouter: " & ex.Message)
        End Try
    End Sub

    Public Sub ResetRouterModem(ByVal param As Object)
        If (debugLog.isDebug) Then debugLog.debugMessage("ResetModem clicked")
        LaunchHelpTopic(resetRouterModemFile)
    End Sub

    Public Sub ContactRouterCompany(ByVal param As Object)
        If (debugLog.isDebug) Then debugLog.debugMessage("ContactRouterCompany clicked")
        ReportingAgent.addTracking(19)
        Try
            ' Any launch exception, including the one an empty RouterSupportURL causes, is
            ' swallowed.
            Process.Start(NetworkCheckObj.RouterSupportURL)
        Catch ex As Exception
            'Process Not Started
        End Try
    End Sub

    Private _SelectedTestURL As String
    Public Property SelectedTestURL As String
        Get
            Return _SelectedTestURL
        End Get
        Set(value As String)
            _SelectedTestURL = value
            OnPropertyChanged("SelectedTestURL")
        End Set
    End Property

    Private _URLTestResult As String
    Public Property URLTestResult As String
        Get
            Return _URLTestResult
        End Get
        Set(value As String)
            _URLTestResult = value
            OnPropertyChanged("URLTestResult")
        End Set
    End Property

    ''' <summary>
    ''' This is Async Sub because RelayCommand needs a Sub target. Code after the Await resumes on
    ''' the captured UI context, so the property setters and the message box run on the UI thread.
    ''' </summary>
    Public Async Sub TestURL(ByVal param As Object)
        If (debugLog.isDebug) Then debugLog.debugMessage("TestURL clicked")
        ReportingAgent.addTracking(12)

        ' Disables the test control while the call runs. NetworkCheckObj.TestUrl is called
        ' on a worker thread.
        IsURLTestReady = False

        Try
            Dim severity As MessageBoxImage = MessageBoxImage.Information
            ' The URL is copied before the Await, so changing SelectedTestURL during the test does
            ' not change which URL is reported or added.
            Dim url As String = SelectedTestURL

            ' A status not listed below leaves URLTestResult at its previous value and shows it
            ' with the Information icon.
            Select Case Await Task.Run(Function() NetworkCheckObj.TestUrl(url))
                Case testUrlStatus.Failure
                    severity = MessageBoxImage.Error
                    URLTestResult = url & ": " & Translations.Instance.GetTranslationFromKey("NC_Information_testURL_fail")

                Case testUrlStatus.InvalidURL
                    severity = MessageBoxImage.Error
                    URLTestResult = url & ": " & Translations.Instance.GetTranslationFromKey("NC_Information_testURL_invalid")

                Case testUrlStatus.Success
                    URLTestResult = url & ": " & Translations.Instance.GetTranslationFromKey("NC_Information_testURL_pass")
                    ' Only a URL that passes is added to the list, so invalid or failing entries
                    ' never become selectable.
                    addToURLs(url)
            End Select

            ' The icon matches the result: Error for a failed or invalid URL, Information
            ' otherwise.
            IXVEVO.SupportFramework.UI.Utilities.MessageBox.Show(URLTestResult, Translations.Instance.GetTranslationFromKey("NC_AppTitle"), MessageBoxButton.OK, severity)
        Finally
            ' This runs even when TestUrl throws, so the test control is always enabled again.
            IsURLTestReady = True
        End Try

    End Sub

    Private Sub addToURLs(ByVal url As String)
        If Not TestUrls.ContainsKey(url) Then TestUrls.Add(url, url)
    End Sub

    Public Sub ContactISP(ByVal param As Object)
        If (debugLog.isDebug) Then debugLog.debugMessage("ContactISP clicked")
        LaunchHelpTopic(contactISPFile)
    End Sub

#End Region

End Class
End Namespace
