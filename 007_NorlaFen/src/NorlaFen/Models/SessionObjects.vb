#Region "Imports"

Imports System.Management
Imports System.Reflection
Imports System.Runtime.InteropServices

Imports NorlaFen.SharedWifi.Models
Imports IXVEVO.SupportFramework.UI.ViewModel
Imports System.ComponentModel
Imports IXVEVO.SupportFramework.Common.Enums
Imports IXVEVO.SupportFramework.GARRIRAReporting

#End Region

Namespace NorlaFen.Models

    Class DataReporting

        ''' <summary>
        ''' The session clock starts when this object is built, so the elapsed time sent in
        ''' sendReportData is measured from construction, not from process start.
        ''' </summary>
        Dim sessionStartTime As DateTime = DateTime.Now()

        Public SessionReporting As Reporting
        Private sessionReportingData As ApplicationData

        Private bPropertyCount As Integer = -1
        Private dPropertyCount As Integer = -1
        Private pPropertyCount As Integer = -1

        ''' <summary>
        ''' SessionReporting is created before sessionReportingData, so if New Reporting throws,
        ''' both stay Nothing. If only New ApplicationData throws, just sessionReportingData is
        ''' Nothing. Either failure is logged and swallowed.
        ''' </summary>
        Public Sub New()
            Try
                SessionReporting = New Reporting
                sessionReportingData = New ApplicationData
            Catch ex As Exception
                If debugLog.isDebug Then debugLog.debugMessage("Error instantiating reporting object: " + ex.Message, False)
            End Try
        End Sub

        Public ReadOnly Property IsOpted As Boolean
            Get
                ' A CIP value of 1 means the user opted in. A failed constructor leaves
                ' SessionReporting as Nothing, which reads as not opted.
                Return SessionReporting IsNot Nothing AndAlso SessionReporting.getCIP = 1
            End Get
        End Property

        ''' <summary>
        ''' Adds GARRIRA "b" property (an "b" type property is counted as a tracking event).
        ''' </summary>
        ''' <param name="uiIndex"></param>
        ''' <remarks>b Property: "buttoncount:" The number of times a user explicitly performed an action.
        ''' A button, or command link or gear. Examples include btnBegin, btnDisassembly, and btnReport, etc.</remarks>
        Public Sub addTracking(uiIndex As Integer)
            Dim thisProperty = New _Property
            thisProperty.Value = uiIndex.ToString
            ' The counter starts at -1, so the first "b" property gets index 0 and each later one
            ' gets the next index.
            thisProperty.Index = Math.Max(Threading.Interlocked.Increment(bPropertyCount), bPropertyCount - 1)
            thisProperty.Type = "b"
            If sessionReportingData IsNot Nothing Then sessionReportingData.addProperty(thisProperty)
        End Sub

        ''' <summary>
        ''' Adds GARRIRA "d" property
        ''' </summary>
        ''' <param name="diagCode"></param>
        ''' <remarks>d Property: "diagcode:" The string that identifies application-specific or
        ''' PC-specific character strings. For example, checking if TCPIP stack is good, selects
        ''' just one of the following: TCPIPstackInvalidIPAddress, TCPIPstackInvalidIPGateway,
        ''' TCPIPstackInvalidDNS, TCPIPstackGood.</remarks>
        Public Sub addDiagCode(diagCode As String)
            ' Codes longer than 12 characters are kept in full as a "p" property, and only their
            ' first 12 characters go into the "d" property. For example, "TCPIPstackInvalidDNS"
            ' (20 chars) gives p = "TCPIPstackInvalidDNS" and d = "TCPIPstackIn".
            If diagCode.Length > 12 Then
                Dim diagCodeProperty = New _Property
                diagCodeProperty.Value = diagCode
                ' Truncation happens after the full text is copied into the "p" property, so the
                ' "p" value keeps the whole code.
                diagCode = diagCode.Substring(0, 12)
                ' "p" properties use their own counter, so their indexes run from 0 independently
                ' of the "d" indexes.
                diagCodeProperty.Index = Math.Max(Threading.Interlocked.Increment(pPropertyCount), pPropertyCount - 1)
                diagCodeProperty.Type = "p"
                If sessionReportingData IsNot Nothing Then sessionReportingData.addProperty(diagCodeProperty)
            End If

            Dim thisProperty = New _Property
            thisProperty.Value = diagCode
            thisProperty.Index = Math.Max(Threading.Interlocked.Increment(dPropertyCount), dPropertyCount - 1)
            thisProperty.Type = "d"
            If sessionReportingData IsNot Nothing Then sessionReportingData.addProperty(thisProperty)
        End Sub

        ''' <summary>
        ''' Sends GARRIRA reporting data for:
        ''' * GARRIRA application properties (a_ properties)
        ''' * ReportingTrackEvent property
        ''' * SessionSummary property
        ''' * EventID property
        ''' </summary>
        Public Function sendReportData(appName As String, resultString As String) As String

            ' Return values: this fixed text when no data object exists, an empty string when not
            ' opted in, the exception message on failure, and otherwise whatever getSendError
            ' returns.
            If sessionReportingData Is Nothing Then
                Return "sessionReportingData Is Nothing"
            End If

            ' Reaching this point means sessionReportingData was created, and it is created after
            ' SessionReporting, so SessionReporting is set here too.
            If SessionReporting.getCIP() <> 1 Then
                'CIP not true, (did not opt-in) we are done.
                Return ""
            End If

            Try

                ''Add "a" Properties to reporting object
                Dim propertyAppName = New _Property
                propertyAppName.Value = appName
                ' The "a" properties use fixed indexes 0 to 5: name, version, result, launch
                ' point, elapsed time, scan result.
                propertyAppName.Index = 0
                propertyAppName.Type = "a"

                Dim propertyProVer = New _Property
                propertyProVer.Value = Assembly.GetExecutingAssembly.GetName.Version.ToString
                propertyProVer.Index = 1
                propertyProVer.Type = "a"

                Dim propertyResult = New _Property
                propertyResult.Value = "0"
                propertyResult.Index = 2
                propertyResult.Type = "a"

                Dim propertyLaunchPoint = New _Property
                propertyLaunchPoint.Value = getLaunchPoint()
                propertyLaunchPoint.Index = 3
                propertyLaunchPoint.Type = "a"

                Dim timeElapsedString As String

                Dim elapsedTime As TimeSpan = DateTime.Now() - sessionStartTime
                timeElapsedString = String.Format("{0:00}.{1:00}.{2:00}.{3:00}",
                                               elapsedTime.Days, elapsedTime.Hours, elapsedTime.Minutes, elapsedTime.Seconds)

                Dim propertyTimeElapsed = New _Property
                propertyTimeElapsed.Value = timeElapsedString
                propertyTimeElapsed.Index = 4
                propertyTimeElapsed.Type = "a"

                Dim propertyScanResultString = New _Property
                propertyScanResultString.Value = resultString
                propertyScanResultString.Index = 5
                propertyScanResultString.Type = "a"

                sessionReportingData.addProperty(propertyAppName)
                sessionReportingData.addProperty(propertyProVer)
                sessionReportingData.addProperty(propertyResult)
                sessionReportingData.addProperty(propertyLaunchPoint)
                sessionReportingData.addProperty(propertyTimeElapsed)
                sessionReportingData.addProperty(propertyScanResultString)

                SessionReporting.sendReport(sessionReportingData, 0)

            Catch ex As Exception
                Return ex.Message
            End Try
            Return SessionReporting.getSendError()
        End Function

        'Launch point comes from the /P argument or from the protocol prefix of an argument
        Private Function getLaunchPoint() As String
            ' Stays "0" when no launch point is found, or when the argument after /P is not an
            ' integer.
            Dim LaunchPoint As String = "0"

            'Look at each command-line arg, do case-insensitive compare, if /P exists, next arg should be launch point
            Dim args As String() = Environment.GetCommandLineArgs()
            ' args(0) is the executable path. A drive prefix such as "C:" splits to "C", which
            ' does not match the protocol name.
            For i As Integer = 0 To args.Length - 1
                Dim cmd As String = args(i)

                'Check for launch point specified with /P
                If cmd.ToLower().Equals("/p") Then
                    'we found the "/p", so get next arg, and convert to int and return
                    If (args.Length > i + 1) Then
                        ' If /P is the last argument, nothing is read and any earlier protocol
                        ' match is kept.
                        LaunchPoint = args(i + 1)
                        Dim intLaunchPoint As Integer
                        If Not Int32.TryParse(LaunchPoint, intLaunchPoint) Then
                            LaunchPoint = "0"
                        End If
                    End If
                    'We found "/p", so break out of loop
                    Exit For
                End If

                'Check for launch point specified with the protocol prefix
                Dim clsidArgSplit As String() = cmd.Split({":"c}, 2)
                If (clsidArgSplit.Length > 1) Then
                    ' The comparison trims and ignores case. The loop keeps going after a match,
                    ' so a later /P can still replace the "62".
                    If clsidArgSplit(0).Trim().ToUpper() = "norlafen".ToUpper() Then
                        LaunchPoint = "62"
                    End If
                End If

            Next

            Return LaunchPoint

        End Function
    End Class

    Public Class DiagStep : Inherits ViewModelBase
        Private _displayMember As String
        Private _status As DiagStatus
        Private _IsRepair As Boolean
        Private _RepairDuration As Integer
        Private _CurrentRepairInterval As Integer

        Public Property DisplayMember() As String
            Get
                Return _displayMember
            End Get
            Set(ByVal value As String)
                _displayMember = value
                OnPropertyChanged("DisplayMember")
            End Set
        End Property

        Public Property Status() As DiagStatus
            Get
                Return _status
            End Get
            Set(ByVal value As DiagStatus)
                _status = value
                OnPropertyChanged("Status")
            End Set
        End Property

        Public Property IsRepair() As Boolean
            Get
                Return _IsRepair
            End Get
            Set(ByVal value As Boolean)
                _IsRepair = value
                OnPropertyChanged("IsRepair")
            End Set
        End Property

        Public Property RepairDuration() As Integer
            Get
                Return Me._RepairDuration
            End Get
            Set(ByVal value As Integer)
                Me._RepairDuration = value
                OnPropertyChanged("RepairDuration")
            End Set
        End Property

        Public Property CurrentRepairInterval As Integer
            Get
                Return Me._CurrentRepairInterval
            End Get
            Set(ByVal value As Integer)
                Me._CurrentRepairInterval = value
                OnPropertyChanged("CurrentRepairInterval")
            End Set
        End Property

        Public Sub New(ByVal message As String, ByVal statusType As DiagStatus, Optional ByVal isRepairing As Boolean = False, Optional ByVal duration As Integer = 0)
            ' These two fields are set directly, so no change notification is raised for them.
            ' IsRepair and RepairDuration go through their setters. CurrentRepairInterval stays 0
            ' until set.
            _displayMember = message
            _status = statusType
            IsRepair = isRepairing
            RepairDuration = duration
        End Sub
    End Class

    Public Module NDFInterface

#Region "Enums"

        ''' <summary>
        ''' Values 0 to 4 must match the native enum that HPNDFInterface.dll returns.
        ''' </summary>
        Public Enum UI_INFO_TYPE As Integer
            UIT_INVALID = 0
            UIT_NONE
            UIT_SHELL_COMMAND
            UIT_HELP_PANE
            UIT_DUI
        End Enum

        ''' <summary>
        ''' All fields share offset 0. This is one pointer, and UiInfo.type decides which meaning
        ''' applies.
        ''' </summary>
        <StructLayout(LayoutKind.Explicit)> Public Structure Union
            <FieldOffset(0)> Public pwzNull As System.IntPtr
            <FieldOffset(0)> Public ShellInfo As System.IntPtr
            <FieldOffset(0)> Public pwzHelpURL As System.IntPtr
            <FieldOffset(0)> Public pwzDui As System.IntPtr
        End Structure

        ''' <summary>
        ''' Members are numbered 0, 1, 2 in this order. Reordering them changes the values that are
        ''' marshalled.
        ''' </summary>
        Public Enum REPAIR_RISK As Integer
            ' RR_NO_ROLLBACK: such repair can not be rollbacked to prior state,  
            ' so it is too risky, should put some confirmation before applying it,  
            ' for example, clear registry.  
            RR_NOROLLBACK
            ' RR_ROLLBACK: such repair can be rollbacked, so the risk is lower,  
            ' should still need our confirm,  
            ' for example, replace schannel.dll.   
            RR_ROLLBACK
            ' RR_NORISK: low risk repair, generally applied automatically for user,
            ' for example, restart a service  
            RR_NORISK
        End Enum

        Public Enum REPAIR_SCOPE As Integer
            RS_SYSTEM
            RS_USER
            RS_APPLICATION
            RS_PROCESS
        End Enum

#End Region

#Region "Structures"

        ''' <summary>
        ''' Field order and types define the marshalled layout and must match the native structure.
        ''' pRepairs points to repairCount entries.
        ''' </summary>
        Public Structure RootCauseInfo
            <MarshalAs(UnmanagedType.LPWStr)> Public pwszDescription As String
            Public rootCauseID As GUID
            Public rootCauseFlags As UInteger
            Public networkInterfaceID As GUID
            Public pRepairs As IntPtr
            Public repairCount As UShort
        End Structure

        Public Structure GUID
            Public Data1 As UInteger
            Public Data2 As UShort
            Public Data3 As UShort
            ''' <summary>
            ''' The 8 trailing GUID bytes are held as chars, and each is turned back into a byte
            ''' value with Asc before being printed in hex.
            ''' </summary>
            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public Data4() As Char

            Public Overrides Function ToString() As String
                Dim bGuidHasValue As Boolean
                Dim cGuid As String
                Dim cGuidChar As String

                ' Builds the uppercase "8-4-4-4-12" hex form.
                cGuid = Data1.ToString("X8") + "-" + Data2.ToString("X4") + "-" +
                        Format(Data3, "X4") + "-" + Format(Asc(Data4(0)), "X2") +
                        Format(Asc(Data4(1)), "X2") + "-"

                For i = 2 To 7
                    cGuid = cGuid + Format(Asc(Data4(i)), "X2")
                Next

                bGuidHasValue = False

                For i = 0 To cGuid.Length - 1
                    cGuidChar = cGuid.Substring(i, 1)
                    If cGuidChar <> "-" And cGuidChar <> "0" Then
                        bGuidHasValue = True
                        Exit For
                    End If
                Next

                ' A GUID whose hex digits are all zero returns an empty string, not
                ' "{00000000-...}".
                If bGuidHasValue Then
                    Return "{" + cGuid + "}"
                Else
                    Return ""
                End If

            End Function

        End Structure

        Public Structure RepairInfo
            Public guid As GUID
            <MarshalAs(UnmanagedType.LPWStr)> Public pwszClassName As String
            <MarshalAs(UnmanagedType.LPWStr)> Public pwszDescription As String
            Public sidType As UInteger
            Public cost As UInteger
            Public flags As UInteger
            Public scope As REPAIR_SCOPE
            Public risk As REPAIR_RISK
            Public UiInfo As UiInfo
            Public rootCauseIndex As Integer

            Public Function UserConfirmationNeeded() As Boolean
                ' Tests bit 27 (RF_USER_CONFIRMATION).
                Return (Me.flags And RF_USER_CONFIRMATION) = RF_USER_CONFIRMATION
            End Function

            Public Function UserActionNeeded() As Boolean
                ' Bit 28 is RF_USER_ACTION. Any information-only repair also counts as needing
                ' user action.
                Return (Me.flags And RF_USER_ACTION) = RF_USER_ACTION Or IsInformationOnly()
            End Function

            Public Function IsInformationOnly() As Boolean

                'Empty repair
                'so it will potential cause issue:
                '0 cost
                '0 flag
                'UI_INFO_TYPE. UIT_NONE
                'And Also, there are some rootcauses didn't provied repair detail by purpose,
                'so, if there are countlng 0, it means it is empty repair, skip it and just display root cause 
                If (Me.flags = 0) And (Me.cost = 0) Then
                    Return True
                End If

                If Me.UiInfo.type = UI_INFO_TYPE.UIT_HELP_PANE Then
                    Return True
                End If

                'Extract info from flags if possible
                'RF_USER_ACTION 		0x10000000
                'RF_INFORMATION_ONLY 	0x02000000
                'RF_SHOW_EVENTS 		0x00800000
                'RF_REPRO 				0x00200000   //Information Only
                'RF_VALIDATE_HELPTOPIC	0x00400000	
                'RF_CONTACT_ADMIN		0x00020000

                'RF_USER_CONFIRMATION 	(1<<27)	   -> not Info Only

                If (Me.flags And RF_INFORMATION_ONLY) = RF_INFORMATION_ONLY Or
                    (Me.flags And RF_SHOW_EVENTS) = RF_SHOW_EVENTS Or
                    (Me.flags And RF_REPRO) = RF_REPRO Or
                    (Me.flags And RF_VALIDATE_HELPTOPIC) = RF_VALIDATE_HELPTOPIC Or
                    (Me.flags And RF_CONTACT_ADMIN) = RF_CONTACT_ADMIN Then
                    Return True
                Else
                    Return False
                End If
            End Function

            Public Function isAutoRepair() As Boolean
                ' Only a repair with a positive cost and no user action is automatic. The
                ' confirmation bit (27) is not checked here.
                Return Me.cost > 0UI And Not Me.UserActionNeeded()
            End Function

            Public Function AdditionalInfo() As String
                ' Reads unionInfo as a null-terminated string. Auto means UTF-16 on Windows.
                Return Marshal.PtrToStringAuto(Me.UiInfo.unionInfo)
            End Function
        End Structure

        Public Structure RepairInfoEx
            Public repair As RepairInfo
            Public repairRank As UShort
        End Structure

        Public Structure UiInfo
            Public type As UI_INFO_TYPE
            Public unionInfo As IntPtr
        End Structure

        Public Structure ShellCommandInfo
            <MarshalAs(UnmanagedType.LPWStr)> Public pwszOperation As String
            <MarshalAs(UnmanagedType.LPWStr)> Public pwszFile As String
            <MarshalAs(UnmanagedType.LPWStr)> Public pwszParameters As String
            <MarshalAs(UnmanagedType.LPWStr)> Public pwszDirectory As String
            Public nShowCmd As UInteger
        End Structure

#End Region

#Region "Constants"

        Public Const INFINITE As Integer = -1
        'NDF team come up with a List of flags. Add flags to indicate HPNU not able to recover. Then, FCT checking those flags and log user data for debug
        Public Const RF_WORKAROUND As Integer = 1 << 29
        Public Const RF_USER_ACTION As Integer = 1 << 28
        Public Const RF_USER_CONFIRMATION As Integer = 1 << 27
        Public Const RF_INFORMATION_ONLY As Integer = 1 << 25
        Public Const RF_SHOW_EVENTS As Integer = 1 << 23
        Public Const RF_VALIDATE_HELPTOPIC As Integer = 1 << 22
        Public Const RF_REPRO As Integer = 1 << 21
        Public Const RF_CONTACT_ADMIN As Integer = 1 << 17
        Public Const RF_RESERVED As Integer = 1 << 30
        ''' <summary>
        ''' Bit 31 makes this Integer negative (-2147483648).
        ''' </summary>
        Public Const RF_RESERVED_CA As Integer = 1 << 31
        Public Const RF_RESERVED_LNI As Integer = 1 << 16

#End Region

#Region "NDF methods"

#Region "Diagnose API"

        ''' <summary>
        ''' The Boolean return is marshalled as a 4-byte Win32 BOOL. rootCauseCount is written back
        ''' by the native call.
        ''' </summary>
        <DllImport("HPNDFInterface.dll", EntryPoint:="DiagnoseIncident", CallingConvention:=CallingConvention.StdCall)>
        Public Function DiagnoseIncident(ByVal incidentType As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal additionalInfo As String, ByRef rootCauseCount As Integer, ByVal createNew As Boolean) As Boolean
        End Function

#End Region

#Region "Repair API"

        ''' <summary>
        ''' Returns a native pointer, which the caller must marshal to RootCauseInfo itself.
        ''' </summary>
        Public Declare Function GetRootCauseInfo Lib "HPNDFInterface.dll" (ByVal rootCauseId As Integer) As IntPtr

        ''' <summary>
        ''' repairRank is written back by the native call. The returned pointer must be marshalled
        ''' to RepairInfo.
        ''' </summary>
        Public Declare Function GetRepairInfo Lib "HPNDFInterface.dll" (ByVal rootCauseId As Integer, ByVal repairId As Integer, ByRef repairRank As Integer) As IntPtr

        Public Declare Ansi Function RepairIncident Lib "HPNDFInterface.dll" (ByVal rootCauseId As Integer, ByVal repairId As Integer) As Boolean

        Public Declare Ansi Sub CloseAndCleanupIncident Lib "HPNDFInterface.dll" ()

#End Region

#End Region

    End Module

End Namespace
