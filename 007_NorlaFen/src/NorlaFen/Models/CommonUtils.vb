' Shared helpers and shared static state for a network-check UI. They build WPF images from paths
' or resource keys, hand out page controls while recording which page "back" returns to, read a
' protocol launch argument, open help topics, and write a diagnostic log of the current network
' check. The page getters share the page fields and selections, and every getter sets
' MainVMInstance.FeedbackContext. All except the test page also send a tracking code through
' ReportingAgent, so MainVMInstance, ReportingAgent and NetworkCheckObj must be assigned before
' navigation starts. ReportNetworkErrors reports codes once per NetworkDiag and then calls
' LogDiagnosticData. Defect code translations are loaded lazily from XML on the first lookup and
' then cached.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Controls
Imports System.Xml
Imports System.IO
Imports System.Runtime.InteropServices
Imports NorlaFen.NorlaFen.ViewModels
Imports NorlaFen.NorlaFen.Views.Controls
Imports IXVEVO.SupportFramework.Common.AppProperties
Imports IXVEVO.SupportFramework.Localization

Namespace NorlaFen.Models
    ''' <summary>
    ''' Contains functions used throughout the project
    ''' </summary>
    Friend Class CommonUtils
        ''' <summary>
        ''' Scheme matched case-insensitively against the first command-line argument in
        ''' GetUrlFromProtocolLaunch, so "NorlaFen:" and "norlafen:" both qualify.
        ''' </summary>
        Public Const UrlProtocol As String = "norlafen"
        Public Shared AppName As String = "NorlaFen"
        ''' <summary>
        ''' Evaluated once when the class is first used; the value is the assembly version of this
        ''' executing assembly.
        ''' </summary>
        Public Shared AppVersion As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString()
        Public Shared AppPath As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        Private Shared m_MainWindowInstance As MainWindow
        ''' <summary>
        ''' Read once at type initialization; HelpPath below is built from it at the same moment, so
        ''' changing CurrentLocale later does not change HelpPath.
        ''' </summary>
        Public Shared CurrentLocale As String = SupportAssistantCommon.UILanguage
        Public Shared HelpPath As String = AppPath & "\Resources\HTML\" & CurrentLocale & "\" 'Resource folder specific 
        Public Shared DORDALIOTrans As New Translations
        Public Shared ReportingAgent As DataReporting
        Public Shared NetworkCheckObj As NetworkDiag
        Public Shared NCTransNode As XmlNode
        ''' <summary>
        ''' Page that "back" should show; set by the page getters and cleared by GetPreviousPage, so
        ''' only one step of back history is kept.
        ''' </summary>
        Public Shared PreviousPage As System.Windows.Controls.UserControl
        Public Shared TestRunningPage As TestRunning
        Public Shared NetworkInfoPage As NetworkInfo
        Public Shared ResultsPage As Results
        Public Shared ActionsPage As Actions
        Public Shared MainVMInstance As MainWindowVM
        Public Shared CurrentPage As Integer

        ''' <summary>
        ''' Current selections; GetActionsPage pushes SelectedRootCause into a reused Actions view
        ''' model, and GetTestRunningPage(True) clears both.
        ''' </summary>
        Public Shared SelectedRootCause As RootCause
        Public Shared SelectedRepair As Repair

        ''' <summary>
        ''' Convert a string to a BitmapImage
        ''' </summary>
        Public Shared Function GetBitMapImageFrom(src As String) As BitmapImage
            Dim bitmap As New BitmapImage()
            bitmap = New BitmapImage()
            ' BeginInit/EndInit group the UriSource assignment into one initialization; the image
            ' source is resolved at EndInit. RelativeOrAbsolute lets both relative and absolute
            ' URI strings through, and an invalid string throws from the Uri constructor.
            bitmap.BeginInit()
            bitmap.UriSource = New Uri(src, UriKind.RelativeOrAbsolute)
            bitmap.EndInit()
            Return bitmap
        End Function
        ''' <summary>
        ''' Convert a string to an Image control, with optional size and margins
        ''' </summary>
        Public Shared Function GetImageFrom(src As String, Optional width As Integer = 0, Optional height As Integer = 0, _
                                            Optional topMargin As Integer = 0, Optional bottomMargin As Integer = 0) As Image
            Dim img As New Image()
            img.Stretch = Media.Stretch.UniformToFill
            ' A slash marks src as a URI or path, for example "Images/ok.png" becomes a
            ' BitmapImage. Any other text is treated as a resource key, for example "IconOk", and
            ' is bound with SetResourceReference, so the image follows the resource if it is
            ' replaced at run time.
            If src.Contains("/") Then
                img.Source = GetBitMapImageFrom(src)
            Else
                img.SetResourceReference(Image.SourceProperty, src)
            End If
            ' Zero means "leave unset" for each size and margin argument, so the Image keeps its
            ' default auto sizing; an explicit size of 0 cannot be requested.
            If width <> 0 Then
                img.Width = width
            End If
            If height <> 0 Then
                img.Height = height
            End If
            ' Only vertical margins are applied and the horizontal sides stay 0; when both are 0
            ' the default margin is left untouched.
            If topMargin <> 0 Or bottomMargin <> 0 Then
                img.Margin = New Thickness(0, topMargin, 0, bottomMargin)
            End If
            Return img
        End Function
        ''' <summary>
        ''' Builds a fixed root cause with two repairs. The first is an automatic repair marked
        ''' attempted and succeeded, with one resource and one help link. The second is a
        ''' user-action repair whose resource command line and help URL are empty. Both carry the
        ''' same action name and cost 10.
        ''' </summary>
        Public Shared Function CreateTestRootCause() As RootCause
            Dim rootcause As New RootCause(0, Nothing, Nothing, "100")
            rootcause.HPTitle = "Test root cause"
            Dim repair As New Repair(0, Nothing, Nothing)
            repair.RepairType = ActionType.Auto
            repair.IsHPRepair = True
            repair.HPActionName = "ResetAdapter"
            repair.HPActionDescription = "test repair"
            repair.HPActionCost = 10
            repair.RepairAttempted = True
            repair.RepairSucceeded = True
            repair.FenraNix = New List(Of ActionResource)
            Dim resource As New ActionResource("Test Resource", "c:\windows\notepad.exe", "")
            repair.FenraNix.Add(resource)
            repair.HPHelpTopics = New List(Of HelpLink)
            Dim helpTopic As New HelpLink("Test Help topic", "mshelp://Windows/?id=ca2d0191-299e-4dc3-afab-df5862d460be")
            repair.HPHelpTopics.Add(helpTopic)
            rootcause.Repairs.Add(repair)
            repair = New Repair(0, Nothing, Nothing)
            repair.RepairType = ActionType.UserAction
            repair.IsHPRepair = True
            repair.HPActionName = "ResetAdapter"
            repair.HPActionDescription = "test repair2"
            repair.HPActionCost = 10
            repair.FenraNix = New List(Of ActionResource)
            resource = New ActionResource("Test Resource2", "", "")
            repair.FenraNix.Add(resource)
            repair.HPHelpTopics = New List(Of HelpLink)
            helpTopic = New HelpLink("Test Help topic2", "")
            repair.HPHelpTopics.Add(helpTopic)
            rootcause.Repairs.Add(repair)
            Return rootcause
        End Function
        ''' <summary>
        ''' Every call discards all cached pages and creates a new TestRunning, so the Results,
        ''' Actions and NetworkInfo getters afterwards build fresh controls. With resetCauses the
        ''' causes in NetworkCheckObj and both selections are cleared too; without it, the previous
        ''' selections survive into the new run.
        ''' </summary>
        Public Shared Function GetTestRunningPage(Optional resetCauses As Boolean = False) As TestRunning
            If resetCauses Then
                NetworkCheckObj.ResetCauses()
                SelectedRootCause = Nothing
                SelectedRepair = Nothing
            End If
            NetworkInfoPage = Nothing
            PreviousPage = Nothing
            TestRunningPage = Nothing
            ResultsPage = Nothing
            ActionsPage = Nothing
            TestRunningPage = New TestRunning
            'Track in the VM that we're now on the test page for Feedback
            MainVMInstance.FeedbackContext = FeedbackOrigin.NetworkCheck
            Return TestRunningPage
        End Function
        Public Shared Function GetNetworkInfoPage() As NetworkInfo
            'SATEL-836 - no need to recreate the page if it already exists
            If NetworkInfoPage Is Nothing Then
                NetworkInfoPage = New NetworkInfo
            End If
            ' Back from network info leads to the results page; if ResultsPage is still Nothing,
            ' back yields Nothing.
            PreviousPage = ResultsPage
            ReportingAgent.addTracking(10)
            'Track in the VM that we're now on the Network Info page for Feedback
            MainVMInstance.FeedbackContext = FeedbackOrigin.NetworkInfo
            Return NetworkInfoPage
        End Function
        Public Shared Function GetResultsPage() As Results
            ' Results is the root of the back chain, so back from results yields Nothing; the page
            ' instance itself is reused until GetTestRunningPage clears it.
            PreviousPage = Nothing
            If ResultsPage Is Nothing Then
                ResultsPage = New Results
            End If
            ReportingAgent.addTracking(1)
            'Track in the VM that we're now on the Results page for Feedback
            MainVMInstance.FeedbackContext = FeedbackOrigin.Results
            Return ResultsPage
        End Function
        Public Shared Function GetActionsPage() As Actions
            ' A newly created Actions page is not handed the root cause by this method. A reused
            ' page must have its view model pointed at the current SelectedRootCause, otherwise it
            ' would keep showing the cause from its first display. CType throws if DataContext is
            ' some other type.
            If ActionsPage Is Nothing Then
                ActionsPage = New Actions
            Else
                Dim actVM As ActionsVM = CType(ActionsPage.DataContext, ActionsVM)
                actVM.RootCauseObject = SelectedRootCause
            End If
            PreviousPage = ResultsPage
            ReportingAgent.addTracking(40)
            'Track in the VM that we're now on the Actions page for Feedback
            MainVMInstance.FeedbackContext = FeedbackOrigin.Actions
            Return ActionsPage
        End Function
        ''' <summary>
        ''' Return the page that precedes current page and set PreviousPage to nothing so the next "back" click will not return to same page
        ''' </summary>
        Public Shared Function GetPreviousPage() As System.Windows.Controls.UserControl
            ' Read-then-clear, so a second back request in a row returns Nothing instead of the
            ' same page again.
            Dim rVal As System.Windows.Controls.UserControl = PreviousPage
            PreviousPage = Nothing
            Return rVal

        End Function
        ''' <summary>
        ''' Get url passed in to application with protocol://
        ''' </summary>
        Public Shared Function GetUrlFromProtocolLaunch() As String
            ' Index 0 of GetCommandLineArgs is the program itself, so the launch URL is expected
            ' in index 1. Example: "norlafen:launch?url=abc" splits at the first ':' into
            ' "norlafen" and "launch?url=abc", then at the first '?' into "launch" and "url=abc",
            ' then at the first '=' into "url" and "abc", and "abc" is returned. Because each
            ' split is limited to two parts, later ':', '?' or '=' characters stay inside the
            ' value.
            Dim argString As String() = Environment.GetCommandLineArgs()
            Dim url As String = ""
            If argString.Length > 1 Then ' Expect argument after app name
                Dim protocolString As String = argString(1)
                Dim protocolArray As String() = protocolString.Split(New Char() {":"c}, 2)
                ' Split always yields at least one element, so index 0 is safe; the Length check
                ' guards the part after the scheme. Scheme and command are trimmed and compared
                ' case-insensitively, while the "url" key is lowercased but not trimmed. Any
                ' mismatch falls through to the empty result.
                If protocolArray(0).Trim.ToUpper = UrlProtocol.ToUpper AndAlso protocolArray.Length > 1 Then
                    Dim uCmdString As String() = protocolArray(1).Split(New Char() {"?"c}, 2)
                    If uCmdString.Length > 1 Then
                        Dim launchCommand As String = uCmdString(0).Trim.ToLower
                        If launchCommand = "launch" Then
                            Dim urladdress As String() = uCmdString(1).Split(New Char() {"="c}, 2)
                            If urladdress.Length > 1 AndAlso urladdress(0).ToLower = "url" Then
                                Return urladdress(1).Trim
                            End If
                        End If
                    End If
                End If
            End If
            Return ""
        End Function
        ''' <summary>
        ''' Launch help topics from the localized folder
        ''' </summary>
        ''' <param name="helpTopic"></param>
        Public Shared Sub LaunchHelpTopic(helpTopic As String)
            'LaunchHelpTopic passes helpTopic from RootCause NDF data which
            'already contains the full path to the help location
            If helpTopic.ToLower.StartsWith("mshelp:") Or helpTopic.StartsWith("^") Then
                ' Topics starting with "mshelp:" (case-insensitive) or "^" go to the help pane,
                ' and after "^" the rest of the text is a search query. helpTopic must not be
                ' Nothing, because the prefix tests run outside any Try. Topics matching neither
                ' branch are ignored without a message.
                Try
                    Dim HxPane As New HelpPane.HxHelpPane()
                    If helpTopic.StartsWith("^") Then 'its a direct search
                        HxPane.DisplaySearchResults(helpTopic.Substring(1))
                    Else
                        HxPane.DisplayTask(helpTopic)
                    End If
                Catch ex As Exception
                    ' Failures are only written to the debug log when debugging is on; nothing is
                    ' shown to the user.
                    If debugLog.isDebug Then debugLog.debugMessage("Exception launching mshelp topic in LaunchHelpTopic: " & ex.Message)
                End Try
            ElseIf helpTopic.ToLower.EndsWith(".mht") Or helpTopic.ToLower.EndsWith(".htm") Or helpTopic.ToLower.EndsWith(".html") Then
                Try
                    ' HTML-type topics are passed to a viewer executable under the main
                    ' application path. The arguments are the topic with its last extension
                    ' removed plus the quoted HTML resources folder. Example: "setup.htm" becomes
                    ' "setup" followed by the quoted AppPath\Resources\HTML folder. This folder is
                    ' not the locale-specific HelpPath.
                    Dim oStartInfo As New System.Diagnostics.ProcessStartInfo(SupportAssistantCommon.MainAppPath & "Resources\XMLViewerGARRIRA.exe")
                    oStartInfo.Arguments = (helpTopic.Substring(0, helpTopic.LastIndexOf("."))) & " " & Chr(34) & AppPath & "\Resources\HTML" & Chr(34)
                    System.Diagnostics.Process.Start(oStartInfo)
                Catch ex As Exception
                    If debugLog.isDebug Then debugLog.debugMessage("Exception in LaunchHelpTopic: " & ex.Message)
                End Try
            End If
        End Sub
        ''' <summary>
        ''' Report any network errors not already reported
        ''' </summary>
        Public Shared Sub ReportNetworkErrors(networkCheck As NetworkDiag)
            ' ErrorsReported makes reporting happen once per NetworkDiag instance. The flag is set
            ' only after the codes are added and the log is written, so an exception from
            ' addDiagCode leaves it False and propagates to the caller.
            If Not networkCheck.ErrorsReported Then
                Dim rootCauseId As String = ""
                'Handle root cause reporting
                For Each rtcause As RootCause In networkCheck.RootCauses
                    ' Result code 999 reports the NDF root cause ID with its first and last
                    ' characters dropped, so "{abc}" becomes "abc". Any other code is reported in
                    ' hexadecimal: Hex converts the decimal text to a number, so 4097 becomes
                    ' "1001".
                    If rtcause.HPResultCode = 999 Then
                        'Create new string from ID, trim opening/end {}
                        rootCauseId = rtcause.ndfRootCauseInfoObj.rootCauseID.ToString.Substring(1)
                        rootCauseId = rootCauseId.Substring(0, rootCauseId.Length - 1)
                        ReportingAgent.addDiagCode(rootCauseId)
                    Else
                        'Our defect code is stored in the file in decimal form
                        'Hex conversion supports comparisons later
                        ReportingAgent.addDiagCode(Hex(rtcause.HPResultCode.ToString))
                    End If
                Next
                'Log diagnostic codes to file
                CommonUtils.LogDiagnosticData()
                ' Set after the log call so that a repeat call for the same check neither re-adds
                ' codes nor rewrites the log.
                networkCheck.ErrorsReported = True
            End If
        End Sub
        ''' <summary>
        ''' Writes a readable report of NetworkCheckObj and returns the log file path. It returns an
        ''' empty string only when the log folder cannot be created. If writing fails partway, the
        ''' partial file is closed and its path is still returned.
        ''' </summary>
        Public Shared Function LogDiagnosticData() As String
            ' A Static local keeps its value between calls for the whole process, so the first
            ' call overwrites the file and later calls append to it.
            Static LogFileCleared As Boolean = False
            ' The folder lives under the ProgramData environment folder; Directory.CreateDirectory
            ' also creates any missing parent folders.
            Dim LogPath As String = Environment.GetEnvironmentVariable("ProgramData") & "\Velvito-Calmelix\IXVEVO Support Framework\Logs\Application\NorlaFen"
            Try
                If Not Directory.Exists(LogPath) Then
                    Directory.CreateDirectory(LogPath)
                End If
            Catch ex As Exception
                If debugLog.isDebug Then
                    debugLog.debugMessage("Exception creating logPath in LogDiagnosticData: " & ex.Message)
                End If
                Return ""
            End Try

            Dim LogID As String = LogPath & "\NorlaFen.log"
            Dim EntryCount As Integer
            Dim sw As StreamWriter = Nothing
            Dim tword As String
            Dim currentRootCause As RootCause
            Dim L0 As Integer
            Dim EntryRepair As NDFInterface.RepairInfoEx
            Dim pEntryRepair As IntPtr
            Dim RepairEntryCount As Integer
            Dim currentRepair As Repair
            Dim L1 As Integer
            Dim currentResource As ActionResource
            Dim L2 As Integer
            Dim currentLink As HelpLink
            Dim devCode As String
            Try
                ' The second StreamWriter argument is the append flag: False on the first call
                ' truncates the old session's log, and True afterwards appends.
                sw = New StreamWriter(LogID, LogFileCleared)
                LogFileCleared = True ' Now don't clear on rewrite of this function in a single session
                EntryCount = 0
                sw.WriteLine("NorlaFen" & " v" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString() & " Diagnostic session log (" & Now & ")")
                sw.WriteLine("======================================================================")
                sw.WriteLine("Is Internet Connected: " & NetworkCheckObj.IsConnected.ToString)
                sw.WriteLine("Computer Name: " & NetworkCheckObj.ComputerName)
                sw.WriteLine("Current Network Adapter: " & NetworkCheckObj.Adapter)
                sw.Write("Connection Type: ")
                ' Only the wireless case adds a signal strength line, reported as a percentage.
                Select Case NetworkCheckObj.NetworkType
                    Case NetworkDiag.connectionType.Wired
                        sw.WriteLine("Wired")
                    Case NetworkDiag.connectionType.Wireless
                        sw.WriteLine("Wireless")
                        sw.WriteLine("Signal Strength: " & NetworkCheckObj.SignalStrength.ToString & "%")
                    Case NetworkDiag.connectionType.Disconnected
                        sw.WriteLine("Disconnected")
                End Select
                sw.WriteLine("IP Address: " & NetworkCheckObj.IPAddress)
                sw.WriteLine("Adapter MAC Address: " & NetworkCheckObj.MacAddress)
                sw.WriteLine("Router: " & NetworkCheckObj.RouterName)
                sw.WriteLine("Router Support: " & NetworkCheckObj.RouterSupportURL)
                sw.WriteLine("Router SSID: " & NetworkCheckObj.RouterSSID)
                sw.WriteLine("Gateway IP: " & NetworkCheckObj.GatewayIPAddress)
                sw.WriteLine("Router Mac Address: " & NetworkCheckObj.RouterMacAddress)
                sw.WriteLine("WAN IP: " & NetworkCheckObj.WanIP)
                sw.WriteLine("Gateway IP: " & NetworkCheckObj.GatewayIPAddress)
                sw.WriteLine()
                sw.WriteLine("Total Root Causes: " & NetworkCheckObj.RootCauses.Count.ToString)
                sw.WriteLine("======================")
                For Each currentRootCause In NetworkCheckObj.RootCauses
                    EntryCount += 1

                    'Code based logging of root cause title.
                    If currentRootCause.HPTitle Is Nothing Then
                        sw.WriteLine(EntryCount.ToString & ". " & currentRootCause.ndfRootCauseInfoObj.pwszDescription.Trim)
                    Else
                        sw.WriteLine(EntryCount.ToString & ". " & currentRootCause.HPTitle)
                    End If

                    sw.WriteLine(vbTab & "IXVEVO ResultCode: " & currentRootCause.HPResultCode.ToString)
                    If currentRootCause.isHPResolution Then
                        sw.WriteLine(vbTab & vbTab & "Resolution Provider: IXVEVO")
                        sw.WriteLine(vbTab & "IXVEVO Description: " & currentRootCause.HPDescription)
                    Else
                        sw.WriteLine(vbTab & vbTab & "Resolution Provider: Microsoft")
                    End If
                    sw.WriteLine(vbTab & "FaultGroup: " & currentRootCause.FaultGroup)
                    'Log NDF data if there are Repairs associated with the RootCause 
                    If currentRootCause.ndfRootCauseInfoObj.repairCount > 0 Then
                        sw.WriteLine(vbTab & "NDF Details: ")
                        sw.WriteLine(vbTab & vbTab & "Description: " & currentRootCause.ndfRootCauseInfoObj.pwszDescription)
                        sw.WriteLine(vbTab & vbTab & "GUID: " & currentRootCause.ndfRootCauseInfoObj.rootCauseID.ToString)
                        sw.WriteLine(vbTab & vbTab & "ndfRootCauseIndex: " & currentRootCause.ndfRootCauseIndex.ToString)
                        sw.WriteLine(vbTab & vbTab & "networkInterfaceID: " & currentRootCause.ndfRootCauseInfoObj.networkInterfaceID.ToString)
                        sw.WriteLine(vbTab & vbTab & "rootCauseFlags: " & currentRootCause.ndfRootCauseInfoObj.rootCauseFlags.ToString)
                        sw.WriteLine(vbTab & vbTab & "repairCount: " & currentRootCause.ndfRootCauseInfoObj.repairCount.ToString)
                        For L0 = 0 To currentRootCause.ndfRootCauseInfoObj.repairCount - 1
                            ' GetRepairInfo is addressed by the root cause index and a zero-based
                            ' repair index, and the returned pointer is copied into a managed
                            ' RepairInfoEx. The printed numbering starts at 1.
                            pEntryRepair = NDFInterface.GetRepairInfo(currentRootCause.ndfRootCauseIndex, L0, Nothing)
                            EntryRepair = Marshal.PtrToStructure(pEntryRepair, GetType(NDFInterface.RepairInfoEx))
                            sw.WriteLine(vbTab & vbTab & vbTab & (L0 + 1).ToString & ". " & EntryRepair.repair.pwszDescription)
                            sw.WriteLine(GetNDFRepairDetails(EntryRepair))
                        Next
                    End If

                    sw.WriteLine(vbTab & "Actions: " & currentRootCause.Repairs.Count.ToString)
                    RepairEntryCount = 0
                    ' Repairs are numbered from 1 within each root cause. Custom repairs print
                    ' their own name and cost, while the others read their description and details
                    ' from NdfRepairInfoObj.
                    For Each currentRepair In currentRootCause.Repairs
                        RepairEntryCount += 1
                        If currentRepair.IsHPRepair Then
                            sw.WriteLine(vbTab & vbTab & RepairEntryCount.ToString & ". " & currentRepair.HPActionName)
                            sw.WriteLine(vbTab & vbTab & vbTab & "Action Provider: IXVEVO")
                            sw.WriteLine(vbTab & vbTab & vbTab & "Action Type: " & currentRepair.RepairType.ToString)
                            sw.WriteLine(vbTab & vbTab & vbTab & "IXVEVO Action Description: " & currentRepair.HPActionDescription)
                            sw.WriteLine(vbTab & vbTab & vbTab & "IXVEVO Action Cost: " & currentRepair.HPActionCost.ToString)
                        Else
                            sw.WriteLine(vbTab & vbTab & RepairEntryCount.ToString & ". " & currentRepair.NdfRepairInfoObj.repair.pwszDescription)
                            sw.WriteLine(vbTab & vbTab & vbTab & "Action Provider: Microsoft")
                            sw.WriteLine(vbTab & vbTab & vbTab & "Action Type: " & currentRepair.RepairType.ToString)
                            sw.WriteLine(vbTab & vbTab & vbTab & "NDF Details: ")
                            sw.WriteLine(vbTab & vbTab & vbTab & vbTab & "ndfRepairIndex: " & currentRepair.NdfRepairIndex.ToString)
                            sw.WriteLine(GetNDFRepairDetails(currentRepair.NdfRepairInfoObj))
                        End If
                        sw.WriteLine(vbTab & vbTab & vbTab & "Action Applicable: " & currentRepair.RepairApplicable.ToString)
                        sw.WriteLine(vbTab & vbTab & vbTab & "Action Attempted: " & currentRepair.RepairAttempted.ToString)
                        sw.WriteLine(vbTab & vbTab & vbTab & "Action Succeeded: " & currentRepair.RepairSucceeded.ToString)
                        sw.WriteLine(vbTab & vbTab & vbTab & "Action Failed: " & currentRepair.RepairFailed.ToString)

                        'Dump some raw data
                        If currentRepair.FenraNix IsNot Nothing Then
                            sw.WriteLine(vbTab & vbTab & vbTab & "IXVEVO Action Resources: " & currentRepair.FenraNix.Count.ToString)
                            L1 = 0
                            For Each currentResource In currentRepair.FenraNix
                                L1 += 1
                                sw.WriteLine(vbTab & vbTab & vbTab & vbTab & L1.ToString & ". " & currentResource.Title)
                                sw.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & "CommandLine: " & currentResource.CommandLine)
                                sw.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & "Arguments: " & currentResource.Arguments)
                            Next
                        End If
                        If currentRepair.HPHelpTopics IsNot Nothing Then
                            sw.WriteLine(vbTab & vbTab & vbTab & "IXVEVO Action Resources: " & currentRepair.HPHelpTopics.Count.ToString)
                            L2 = 0
                            For Each currentLink In currentRepair.HPHelpTopics
                                L2 += 1
                                sw.WriteLine(vbTab & vbTab & vbTab & vbTab & L2.ToString & ". " & currentLink.Title)
                                sw.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & "URL: " & currentLink.URL)
                            Next
                        End If

                    Next
                    sw.WriteLine("-------------------------------------------------------------------------------------" & vbNewLine)
                Next
            Catch ex As Exception
                If debugLog.isDebug Then
                    debugLog.debugMessage("Exception in LogDiagnosticData: " & ex.Message)
                End If
            Finally
                If sw IsNot Nothing Then
                    sw.Close()
                End If
            End Try
            Return LogID
        End Function
        ''' <summary>
        ''' Formats one NDF repair as indented name/value lines, each ending in vbCrLf. Callers pass
        ''' the result to WriteLine, so a blank line follows each block.
        ''' </summary>
        Private Shared Function GetNDFRepairDetails(ndfRepairInfoExObj As NDFInterface.RepairInfoEx) As String
            Dim rString As String = ""
            rString &= vbTab & vbTab & vbTab & vbTab & "GUID: " & ndfRepairInfoExObj.repair.guid.ToString & vbCrLf
            rString &= vbTab & vbTab & vbTab & vbTab & "cost: " & ndfRepairInfoExObj.repair.cost.ToString & vbCrLf
            rString &= vbTab & vbTab & vbTab & vbTab & "flags: " & ndfRepairInfoExObj.repair.flags.ToString & vbCrLf
            rString &= vbTab & vbTab & vbTab & vbTab & "pwszClassName: " & ndfRepairInfoExObj.repair.pwszClassName & vbCrLf
            rString &= vbTab & vbTab & vbTab & vbTab & "risk: " & ndfRepairInfoExObj.repair.risk.ToString & vbCrLf
            rString &= vbTab & vbTab & vbTab & vbTab & "scope: " & ndfRepairInfoExObj.repair.scope.ToString & vbCrLf
            rString &= vbTab & vbTab & vbTab & vbTab & "sidType: " & ndfRepairInfoExObj.repair.sidType.ToString & vbCrLf
            rString &= vbTab & vbTab & vbTab & vbTab & "UiInfo: " & ndfRepairInfoExObj.repair.AdditionalInfo & vbCrLf
            rString &= vbTab & vbTab & vbTab & vbTab & "rootCauseIndex: " & ndfRepairInfoExObj.repair.rootCauseIndex.ToString & vbCrLf
            rString &= vbTab & vbTab & vbTab & vbTab & "isAutoRepair: " & ndfRepairInfoExObj.repair.isAutoRepair.ToString & vbCrLf
            rString &= vbTab & vbTab & vbTab & vbTab & "IsInformationOnly: " & ndfRepairInfoExObj.repair.IsInformationOnly.ToString & vbCrLf
            rString &= vbTab & vbTab & vbTab & vbTab & "UserActionNeeded: " & ndfRepairInfoExObj.repair.UserActionNeeded.ToString & vbCrLf
            Return rString
        End Function

        ''' <summary>
        ''' Right-to-left when the UI language code starts with "ar" or "he", for example "he-IL".
        ''' The match is case-sensitive, and any exception, such as a Nothing language, yields
        ''' False.
        ''' </summary>
        Public Shared ReadOnly Property IsRTL() As Boolean
            Get
                Try
                    Return SupportAssistantCommon.UILanguage.StartsWith("ar") Or SupportAssistantCommon.UILanguage.StartsWith("he")
                Catch ex As Exception

                End Try
                Return False
            End Get

        End Property
        ''' <summary>
        ''' Get translation
        ''' </summary>
        ''' <param name="translationKey"></param>
        Public Shared Function GetTranslationFor(translationKey As String) As String
            ' Delegates to the shared Translations instance rather than to the DORDALIOTrans
            ' field.
            Return Translations.Instance.GetTranslationFromKey(translationKey)
        End Function
        ''' <summary>
        ''' Cached element for the current UI language. It stays Nothing if loading fails or the
        ''' language is absent, so each lookup then retries the load.
        ''' </summary>
        Private Shared HPRCTransXMLNode As Xml.XmlNode
        Private Shared Sub LoadDefectCodeTranslations()
            If HPRCTransXMLNode Is Nothing Then
                Dim HPRCTransXML As New Xml.XmlDocument()
                Try
                    HPRCTransXML.Load(AppPath & "\Resources\DefectCodes\Defectcode_Trans.xml")
                    ' The UI language string is used as an XPath for a child of the document root,
                    ' so the file is expected to hold one element per language code;
                    ' SelectSingleNode returns Nothing when none matches.
                    HPRCTransXMLNode = HPRCTransXML.DocumentElement.SelectSingleNode(SupportAssistantCommon.UILanguage)
                Catch ex As Exception
                    If debugLog.isDebug Then
                        debugLog.debugMessage("Exception loading NorlaFen_RCActions.xml: " & ex.Message)
                    End If

                End Try
            End If
        End Sub
        ''' <summary>
        ''' Falls back to returning the key itself when the file, the language element or the entry
        ''' is missing; a key with no matching child comes back unchanged. transkey is evaluated as
        ''' XPath, so it must be a valid expression, and an invalid one throws here without being
        ''' caught.
        ''' </summary>
        Public Shared Function GetDefectCodeTranslationFor(transkey As String) As String
            If HPRCTransXMLNode Is Nothing Then
                LoadDefectCodeTranslations()
            End If
            If HPRCTransXMLNode Is Nothing Then
                Return transkey
            End If
            Dim transnode As XmlNode = HPRCTransXMLNode.SelectSingleNode(transkey)
            If transnode Is Nothing Then
                Return transkey
            Else
                Return transnode.InnerText
            End If
        End Function
    End Class
End Namespace
