Imports System.IO
Imports System.Xml
Imports BITS
Imports System.Threading
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports System.Net
Imports System.Runtime.InteropServices


''' <summary>
''' Drives the application's self-update. CheckOrStartUpdateIfAvailable compares server resource
''' versions with local ones and queues any newer cab files in a BITS download job. OnTimerCheck
''' tracks that job until it ends. WaitForDownloadAndUpdate waits for the download and runs
''' FinalizeUpdate, which checks signatures, extracts the cabs and hands off to a batch file that
''' replaces files and restarts the app. Status, job id and attempt counters live in the registry so
''' that the restarted executable can finish the work.
''' </summary>
Public Class AutoUpdater
    ''' <summary>
    ''' Negative members are errors. Every place that checks for failure tests for a value below
    ''' zero, so a new error code must stay negative. Downloaded, BeforeUpdate and Updated take the
    ''' implicit values 3, 4 and 5, and these numbers are what gets stored in the registry.
    ''' </summary>
    Public Enum UpdateStatusType
        ServerXmlError = -12
        BITSNotAvailable = -11
        DownloadAttemptsMaxedOut = -10
        UpdateTimedout = -9
        DownloadTimedout = -8
        ExceptionInUpdating = -7
        XCopyError = -6
        ExtractFailed = -5
        CertificateError = -4
        ExceptionInExtraction = -3
        ExceptionInChecking = -2
        DownloadError = -1
        Idle = 0
        Checking = 1
        Downloading = 2
        Downloaded ' file downloaded, now need to extract it
        BeforeUpdate  ' extraction complete, doing necessary tasks before updating (stopping processes, copying pre-start file)
        Updated       ' updated to new version (run by new version exe)
    End Enum

    ''' <summary>
    ''' Stays Nothing when BITS could not be created. The constructor then sets BITSNotAvailable,
    ''' and CheckOrStartUpdateIfAvailable returns before bcm is used.
    ''' </summary>
    Private bcm As BackgroundCopyManager = Nothing
    ''' <summary>
    ''' Shared by CheckOrStartUpdateIfAvailable, which creates or reattaches the job, and
    ''' OnTimerCheck, which polls it and clears it once it is finished.
    ''' </summary>
    Private downloadJob As IBackgroundCopyJob = Nothing
    Private progressCheckTimer As DispatcherTimer = Nothing
    ''' <summary>
    ''' Name prefix that marks a resource as part of this application. Only resources whose names
    ''' start with it are compared, downloaded, signature-checked and extracted.
    ''' </summary>
    Private Const cabNameCheck As String = "HPWarrantyCheck"
    Private GARRIRA_ResourcesFile As String = "GARRIRA_Resources.xml"
    ''' <summary>
    ''' Temp-folder XML file that records status, percentage and error text during a download. It is
    ''' deleted whenever a new job is created and just before files are replaced.
    ''' </summary>
    Private progressXmlFile As String
    ''' <summary>
    ''' Local copy of the resource map. A pending version is kept beside it with a ".tmp" suffix
    ''' until an update is confirmed.
    ''' </summary>
    Private localGARRIRAResourcesFile As String
    ''' <summary>
    ''' Last error message. Many catch blocks set it, and both the progress file and the posted
    ''' status report include it.
    ''' </summary>
    Private ErrorText As String = String.Empty
    ''' <summary>
    ''' Temp file to which the update batch writes the xcopy error level. The restarted executable
    ''' reads it and then deletes it.
    ''' </summary>
    Private xcopyResultCodeFile As String = String.Empty

#Region "Public variables"
    Private m_IsUserOptedInForUpdates As Boolean = False
    Public Property IsUserOptedInForUpdates() As Boolean
        Get
            Return m_IsUserOptedInForUpdates
        End Get
        Set(ByVal value As Boolean)
            ' Writes the value to the registry, so the choice survives restarts. The constructor
            ' assigns the field directly, which means a value it derives is not written back.
            m_IsUserOptedInForUpdates = value
            WarrantyChecerRegKey.SetValue("IsUserOptedInForUpdates", value.ToString())
        End Set
    End Property

    Private m_DownloadPercentage As Integer = 0
    Public Property DownloadPercentage() As Integer
        Get
            Return m_DownloadPercentage
        End Get
        Set(ByVal value As Integer)
            m_DownloadPercentage = value
        End Set
    End Property


    Private m_IsDownloadSuccess As Boolean
    Public Property IsDownloadSuccess() As Boolean
        Get
            Return m_IsDownloadSuccess
        End Get
        Set(ByVal value As Boolean)
            m_IsDownloadSuccess = value
        End Set
    End Property

    Private m_UpdateStatus As UpdateStatusType = UpdateStatusType.Idle
    Public Property UpdateStatus() As UpdateStatusType
        Get
            Return m_UpdateStatus
        End Get
        Set(ByVal value As UpdateStatusType)
            ' Each change is written to the registry and flushed at once. The status must survive
            ' the process being killed and restarted during an update, which is how the
            ' BeforeUpdate case gets handled. Registry failures are ignored, so the in-memory
            ' value still changes.
            m_UpdateStatus = value
            Try
                WarrantyChecerRegKey.SetValue("UpdateStatus", CInt(value).ToString())
                WarrantyChecerRegKey.Flush()
            Catch ae As Exception
            End Try
        End Set
    End Property
#End Region


#Region "Private variables"
    Private Property DownloadJobId() As Guid
        Get
            ' A missing value falls back to Guid.Empty, whose text form parses back to an empty
            ' Guid. Callers therefore treat Empty as "no job".
            Dim storedJobID As New Guid(WarrantyChecerRegKey.GetValue("DownloadJobId", Guid.Empty).ToString())
            Return storedJobID
        End Get
        Set(ByVal value As Guid)
            ' Empty removes the value instead of storing zeros, so the registry holds a job id
            ' only while a job exists.
            If value = Guid.Empty Then
                WarrantyChecerRegKey.DeleteValue("DownloadJobId", False)
            Else
                WarrantyChecerRegKey.SetValue("DownloadJobId", value.ToString())
            End If
            WarrantyChecerRegKey.Flush()
        End Set
    End Property

    Private Property DownloadAttempt() As Integer
        Get
            ' Defaults to 0 when the value is absent. Setting 0 deletes the value, so "absent" and
            ' "zero" mean the same thing.
            Return CInt(WarrantyChecerRegKey.GetValue("DownloadAttempt", "0"))
        End Get
        Set(ByVal value As Integer)
            If value = 0 Then
                WarrantyChecerRegKey.DeleteValue("DownloadAttempt", False)
            Else
                WarrantyChecerRegKey.SetValue("DownloadAttempt", value.ToString())
            End If
            WarrantyChecerRegKey.Flush()
        End Set
    End Property

    Private Property DownloadFailurePosted() As Boolean
        Get
            ' Stored as the text "True". False deletes the value, and a missing value reads back
            ' as False.
            Return CBool(WarrantyChecerRegKey.GetValue("DownloadFailurePosted", "False"))
        End Get

        Set(value As Boolean)
            If value = False Then
                WarrantyChecerRegKey.DeleteValue("DownloadFailurePosted", False)
            Else
                WarrantyChecerRegKey.SetValue("DownloadFailurePosted", "True")
            End If
            WarrantyChecerRegKey.Flush()
        End Set
    End Property
#End Region


#Region "Constructor and Initialization"
    Public Sub New()
        ' All paths are computed once here, and later methods depend on them being set.
        localGARRIRAResourcesFile = DORDALIOResourcesPath & "/" & GARRIRA_ResourcesFile
        xcopyResultCodeFile = Environment.ExpandEnvironmentVariables("%TEMP%" & "\" & AppProductName & "_updateCode.log")
        progressXmlFile = Environment.ExpandEnvironmentVariables("%TEMP%") & "\" & cabNameCheck & "_PartialProgress.xml"

        ' Reads the persisted status straight into the field, so nothing is written back. This is
        ' how the status from a previous run, for example BeforeUpdate set just before a restart,
        ' reaches CheckOrStartUpdateIfAvailable.
        m_UpdateStatus = CInt(WarrantyChecerRegKey.GetValue("UpdateStatus", "0"))

        Try
            ' Creating the BITS manager fails when the service is unusable. The error status is
            ' persisted through the property so that it gets reported on the next check.
            bcm = New BackgroundCopyManager()

        Catch ex As Exception
            UpdateStatus = UpdateStatusType.BITSNotAvailable
            ErrorText = ex.Message
        End Try


        Try
            ' Resolves the opt-in flag in order of priority. A stored registry value wins.
            ' Otherwise the Install value of a subkey under HPActiveSupportRegKey decides, where
            ' "0" means opted out. If that is also missing, an opt-in .ini file is searched for
            ' the text "UpdatesAlerts=1". When none of these exist, the flag stays False.
            Dim userOptedInForUpdates As String = CStr(WarrantyChecerRegKey.GetValue("IsUserOptedInForUpdates", String.Empty))
            If userOptedInForUpdates = String.Empty Then
                If HPActiveSupportRegKey IsNot Nothing Then
                    Dim tempRegKey As RegistryKey
                    Dim SKU As String = String.Empty
                    Dim popupFile As String = String.Empty

                    'HPhc Warranty checker install
                    ' Note that the unchecked setting of the check box "Automatically check for IXVEVO Software updates when I un PC" is overwritten when HPHealthCheck is installed
                    tempRegKey = HPActiveSupportRegKey.OpenSubKey("HPHC")
                    If tempRegKey IsNot Nothing Then
                        SKU = CStr(tempRegKey.GetValue("Install", String.Empty))

                        If SKU <> String.Empty Then
                            m_IsUserOptedInForUpdates = (SKU <> "0")
                        End If
                    End If

                    If SKU = String.Empty Then
                        Dim keyTCSHPHCInstall As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Velvito-Calmelix\TCS")
                        If keyTCSHPHCInstall IsNot Nothing Then
                            ' The .ini path comes from a machine registry value and may contain
                            ' environment variables. If the value is empty, a fixed file under the
                            ' common application data folder is used.
                            popupFile = Environment.ExpandEnvironmentVariables(CStr(keyTCSHPHCInstall.GetValue("ProductOptinFile", String.Empty)))
                        End If
                        If popupFile = String.Empty Then
                            popupFile = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\\Velvito-Calmelix\\productoptinout.ini"
                        End If

                        If File.Exists(popupFile) Then
                            m_IsUserOptedInForUpdates = File.ReadAllText(popupFile).Contains("UpdatesAlerts=1")
                        End If
                    End If
                End If
            Else
                m_IsUserOptedInForUpdates = CBool(userOptedInForUpdates)
            End If
        Catch ex As Exception
            If ErrorText = String.Empty Then ErrorText = ex.Message
            If debugLog.isDebug Then debugLog.debugMessage("Exception in AutoUpdater comparing versions: " & ex.Message, debugLog.IndentType.None)
        End Try
       
    End Sub
#End Region


#Region "Server polling and downloading new update"
    ''' <summary>
    ''' Returns True when an update has been downloaded or a download was started or resumed. With
    ''' checkOnly set, it returns True if any newer resource exists, but it creates no job and
    ''' writes no .tmp map. Without a connection it returns False at once and leaves the status
    ''' unchanged.
    ''' </summary>
    Public Function CheckOrStartUpdateIfAvailable(ByVal checkOnly As Boolean) As Boolean
        If Not ConnectivityCheck.isInternetConnected() Then Return False
        If debugLog.isDebug Then debugLog.debugMessage("CheckOrStartUpdateIfAvailable: entered", debugLog.IndentType.Indent)

        If m_UpdateStatus = UpdateStatusType.BITSNotAvailable Then
            PostErrorLog(m_UpdateStatus)

            ' Lets pending Windows Forms messages run before the method continues.
            System.Windows.Forms.Application.DoEvents()
            If debugLog.isDebug Then debugLog.debugMessage("CheckOrStartUpdateIfAvailable: BITS service is not available, returning false", debugLog.IndentType.Outdent)
            UpdateStatus = UpdateStatusType.Idle
            Return False
        End If

        If debugLog.isDebug Then debugLog.debugMessage("AutoUpdater current UpdateStatus: " & CType(m_UpdateStatus, UpdateStatusType).ToString(), debugLog.IndentType.None)

        ' Handles the status left by the previous run before looking for new updates. After this
        ' block, every error status and every finished-update status has been reset to Idle.
        Select Case m_UpdateStatus
            Case UpdateStatusType.Downloaded
                IsDownloadSuccess = True

            Case UpdateStatusType.Downloading
                ' A Downloading status with no stored job cannot be resumed, so the status is
                ' reset and a fresh check follows.
                If DownloadJobId = Guid.Empty Then
                    UpdateStatus = UpdateStatusType.Idle
                End If

            Case UpdateStatusType.BeforeUpdate
                ' The new version of the checker just started up from within an 
                ' earlier version; finish off the upgrade process
                Try
                    ' The current version being higher than the recorded previous version means
                    ' the restarted executable really is newer, so the update counts as
                    ' successful.
                    If New Version(Version) > New Version(PreviousVersion) Then
                        UpdateStatus = UpdateStatusType.Updated
                        PostErrorLog(m_UpdateStatus)
                    Else
                        Dim xcopyResult As String = String.Empty
                        If File.Exists(xcopyResultCodeFile) Then
                            xcopyResult = File.ReadAllText(xcopyResultCodeFile)
                            DeleteFile(xcopyResultCodeFile)
                        End If

                        If debugLog.isDebug Then debugLog.debugMessage("AutoUpdater Xcopy code=" & xcopyResult, debugLog.IndentType.None)
                        If xcopyResult <> String.Empty Then
                            ' Extract the error level result from Echo " " auto update xcopy result=%xCopyResult% > "...
                            xcopyResult = xcopyResult.Split("=")(1).Trim()
                            If IsNumeric(xcopyResult) Then
                                Dim xcopyResultCode As Integer = CInt(xcopyResult)

                                If xcopyResultCode = 0 Then
                                    UpdateStatus = UpdateStatusType.Updated
                                    If debugLog.isDebug Then debugLog.debugMessage("AutoUpdater Xcopy was successful, but no newer version of warranty checker was downloaded", debugLog.IndentType.None)
                                    PostErrorLog(m_UpdateStatus)
                                Else
                                    UpdateStatus = UpdateStatusType.XCopyError
                                    ' Combines the status and the xcopy error level into a single
                                    ' code. For example, xcopy exit 4 gives -6 × 10 − 4 = -64.
                                    xcopyResultCode = CInt(m_UpdateStatus) * 10 + (-xcopyResultCode)
                                    PostErrorLog(xcopyResultCode)
                                End If
                            End If
                        End If
                    End If

                    ' The pending resource map replaces the live one only after a confirmed
                    ' update. The next comparison then uses the newly installed versions, and a
                    ' failed update gets the same resources offered again.
                    If m_UpdateStatus = UpdateStatusType.Updated AndAlso File.Exists(localGARRIRAResourcesFile & ".tmp") Then
                        DeleteFile(localGARRIRAResourcesFile)
                        File.Move(localGARRIRAResourcesFile & ".tmp", localGARRIRAResourcesFile)
                    End If

                Catch ex As Exception
                    If debugLog.isDebug Then debugLog.debugMessage("Exception in AutoUpdater comparing versions: " & ex.Message, debugLog.IndentType.None)
                    ErrorText = ex.Message
                    PostErrorLog(m_UpdateStatus)
                End Try
                ' Either way, the update was attempted, so set UpdateStatus to Idle and proceed.
                UpdateStatus = UpdateStatusType.Idle

            Case Is < 0
                ' Some error occured; post this to the server, and set UpdateStatus to Idle
                PostErrorLog(m_UpdateStatus)
                UpdateStatus = UpdateStatusType.Idle

            Case UpdateStatusType.Updated
                UpdateStatus = UpdateStatusType.Idle

        End Select
        If debugLog.isDebug Then debugLog.debugMessage("AutoUpdater UpdateStatus after processing it: " & CType(m_UpdateStatus, UpdateStatusType).ToString(), debugLog.IndentType.None)

        ' Downloaded from the last run means the cabs are already in place, so no new check is
        ' made. WaitForDownloadAndUpdate sees 100% and moves straight on to finalizing.
        If IsDownloadSuccess = True Then
            DownloadPercentage = 100
            If debugLog.isDebug Then debugLog.debugMessage("CheckOrStartUpdateIfAvailable: IsDownloadSuccess is true, exiting", debugLog.IndentType.Outdent)
            Return True
        End If

        ' A version increase, whether from an auto update or another install, resets the attempt
        ' counter and the failure-posted flag. PreviousVersion is then set to the current version,
        ' so that the comparison only fires once.
        If New Version(Version) > New Version(PreviousVersion) Then
            If debugLog.isDebug Then debugLog.debugMessage("Upgrade was successful either from DORDALIO or auto update. Resetting attempt counter", debugLog.IndentType.None)
            DownloadAttempt = 0
            DownloadFailurePosted = False
        End If
        PreviousVersion = Version

        ' Stops after five jobs have been created without a version increase. The maxed-out status
        ' is posted only once, through DownloadFailurePosted, and every later call returns False
        ' quietly.
        If DownloadAttempt >= 5 Then
            If Not DownloadFailurePosted Then
                UpdateStatus = UpdateStatusType.DownloadAttemptsMaxedOut
                PostErrorLog(m_UpdateStatus)
                DownloadFailurePosted = True
                UpdateStatus = UpdateStatusType.Idle
            End If
            If debugLog.isDebug Then debugLog.debugMessage("CheckOrStartUpdateIfAvailable: DownloadAttempt=" & DownloadAttempt.ToString() & ", exiting", debugLog.IndentType.Outdent)
            Return False
        End If

        Dim startDirectDownload As Boolean = False
        Try
            ' If any required registry key is missing, the check is skipped entirely and the
            ' method returns False.
            If CPSSRegKey Is Nothing OrElse HPActiveSupportRegKey Is Nothing OrElse GARRIRARegKey Is Nothing Then
                startDirectDownload = False
            Else
                ' Start a background job for the download 
                Dim jobId As Guid = DownloadJobId
                ' Reattaches to a job persisted from an earlier run. If BITS no longer knows the
                ' job, the stored id is cleared and a new check is made.
                If jobId <> Guid.Empty Then
                    Try
                        bcm.GetJob(jobId, downloadJob)
                    Catch ex As Exception
                        If debugLog.isDebug Then debugLog.debugMessage("CheckOrStartUpdateIfAvailable: Exception in getting job: " & ex.Message, debugLog.IndentType.None)
                        downloadJob = Nothing
                        DownloadJobId = Guid.Empty
                    End Try
                End If

                If downloadJob Is Nothing Then
                    UpdateStatus = UpdateStatusType.Checking
                    ' An explicit ACServerUpdatesPath takes precedence. Otherwise the server
                    ' folder is built from the registry values ServerName, ProductLine and
                    ' ConfigVersion. A trailing separator is ensured, so the file names can simply
                    ' be appended.
                    Dim serverLocation As String = If(ACServerUpdatesPath = String.Empty, "http://" + CPSSRegKey.GetValue("ServerName", String.Empty) + "/HPApps/OnlineDiag/ActiveCheck/" + HPActiveSupportRegKey.GetValue("ProductLine", String.Empty) + "/" + GARRIRARegKey.GetValue("ConfigVersion", String.Empty) + "/GARRIRA/", ACServerUpdatesPath)
                    If Not (serverLocation.EndsWith("/") Or serverLocation.EndsWith("\")) Then
                        serverLocation = serverLocation & "/"
                    End If
                    If debugLog.isDebug Then debugLog.debugMessage("CheckOrStartUpdateIfAvailable: serverLocation: " & serverLocation, debugLog.IndentType.None)

                    Dim serverResourcesMap As New XmlDocument()
                    Dim localResourcesMap As New XmlDocument()
                    If debugLog.isDebug Then debugLog.debugMessage("CheckOrStartUpdateIfAvailable: loading serverxml: " & serverLocation & GARRIRA_ResourcesFile, debugLog.IndentType.None)
                    Dim serverXmlLoaded As Boolean = False
                    ' Tries up to three times to load the server map. If all three fail, the
                    ' status becomes ServerXmlError, which is posted and reset near the end of the
                    ' method.
                    For i As Integer = 1 To 3
                        Try
                            serverResourcesMap.Load(serverLocation & GARRIRA_ResourcesFile)
                            serverXmlLoaded = True
                        Catch ex As Exception
                            ErrorText = ex.Message
                            If debugLog.isDebug Then debugLog.debugMessage("CheckOrStartUpdateIfAvailable: error loading server xml:" & ex.Message, debugLog.IndentType.None)
                        End Try
                        If serverXmlLoaded = True Then
                            Exit For
                        End If
                    Next

                    If serverXmlLoaded Then
                        ' compare versions and add resources where the version on server is newer
                        If File.Exists(localGARRIRAResourcesFile) Then
                            Try
                                localResourcesMap.Load(localGARRIRAResourcesFile)
                            Catch ex As Exception
                                If debugLog.isDebug Then debugLog.debugMessage("Exception loading localGARRIRAResourcesFile: " & ex.Message, debugLog.IndentType.None)
                                ErrorText = ex.Message
                            End Try
                        End If

                        If localResourcesMap.DocumentElement Is Nothing Then
                            Dim node As XmlNode = AddOrUpdateXmlNode(localResourcesMap, "GARRIRA_Resources", Nothing, localResourcesMap)
                            AddOrUpdateXmlNode(localResourcesMap, "ResourceVersion", "1.0.0.0", node)
                        End If

                        For Each serverResourceNode As XmlNode In serverResourcesMap.DocumentElement.SelectNodes("Resource")
                            Dim resourceName As String = serverResourceNode.SelectSingleNode("Name").InnerText
                            Dim isNewResourcePresent As Boolean = False

                            If resourceName.StartsWith(cabNameCheck) Then
                                Dim localResourceNode As XmlNode = localResourcesMap.DocumentElement.SelectSingleNode("Resource[Name='" & resourceName & "']")
                                If localResourceNode Is Nothing Then
                                    isNewResourcePresent = True
                                ElseIf New System.Version(serverResourceNode.SelectSingleNode("Version").InnerText) > New Version(localResourceNode.SelectSingleNode("Version").InnerText) Then
                                    If debugLog.isDebug Then debugLog.debugMessage("CheckOrStartUpdateIfAvailable: " & resourceName & " needs to be downloaded from server", debugLog.IndentType.None)
                                    isNewResourcePresent = True
                                    localResourcesMap.DocumentElement.RemoveChild(localResourceNode)
                                End If

                                If isNewResourcePresent = True Then
                                    localResourceNode = localResourcesMap.ImportNode(serverResourceNode, True)
                                    localResourcesMap.DocumentElement.AppendChild(localResourceNode)
                                End If
                            End If

                            If isNewResourcePresent Then
                                startDirectDownload = True

                                If Not checkOnly Then
                                    ' Only the first new resource creates a job. After that
                                    ' downloadJob is set, so later resources are added to the same
                                    ' job and one download carries every newer cab.
                                    If downloadJob Is Nothing Or jobId = Guid.Empty Then
                                        DeleteFile(progressXmlFile)

                                        If debugLog.isDebug Then debugLog.debugMessage("CheckOrStartUpdateIfAvailable: Creating download job using BITS", debugLog.IndentType.None)
                                        ' BITS jobs are created suspended. Files can be added
                                        ' before the Resume call further down starts the transfer.
                                        bcm.CreateJob("Application Update", BG_JOB_TYPE.BG_JOB_TYPE_DOWNLOAD, jobId, downloadJob)
                                        If downloadJob IsNot Nothing Then
                                            downloadJob.SetPriority(BG_JOB_PRIORITY.BG_JOB_PRIORITY_HIGH)
                                            downloadJob.SetMinimumRetryDelay(60)
                                            ' Counts one attempt per job created, not per file or
                                            ' per check. The cap of five above is measured against
                                            ' this counter.
                                            DownloadAttempt += 1
                                        End If
                                    End If

                                    If downloadJob Is Nothing Then
                                        If debugLog.isDebug Then debugLog.debugMessage("jobId is empty, need to start direct download here", debugLog.IndentType.None)
                                    Else
                                        If debugLog.isDebug Then debugLog.debugMessage("CheckOrStartUpdateIfAvailable: jobid=" & jobId.ToString(), debugLog.IndentType.None)
                                        DownloadJobId = jobId
                                        If debugLog.isDebug Then debugLog.debugMessage("CheckOrStartUpdateIfAvailable: adding server file, '" & serverLocation & resourceName & ".cab' and local file " & DORDALIOResourcesPath & "\" & resourceName & ".cab", debugLog.IndentType.None)
                                        ' Each cab is downloaded to the resources folder under the
                                        ' name "<resource>.cab", which is where FinalizeUpdate
                                        ' looks for it.
                                        downloadJob.AddFile(serverLocation & resourceName & ".cab", DORDALIOResourcesPath & "\" & resourceName & ".cab")
                                    End If
                                End If
                            End If
                        Next
                    Else
                        UpdateStatus = UpdateStatusType.ServerXmlError
                    End If

                    If startDirectDownload And Not checkOnly Then
                        ' Saves the merged map as ".tmp". FinalizeUpdate reads it to know which
                        ' cabs to verify, and it is promoted to the live map only after the
                        ' restart confirms the update.
                        localResourcesMap.Save(localGARRIRAResourcesFile & ".tmp")
                    End If
                Else
                    ' An existing job means a download from an earlier run is still pending. It is
                    ' resumed without checking the server again.
                    startDirectDownload = True
                End If

                If startDirectDownload And Not checkOnly Then
                    ' Start the bits job
                    If downloadJob IsNot Nothing Then
                        Dim isSuccess As Boolean = False
                        Try
                            ' Resuming a job that is already running is harmless. If the call
                            ' fails, the stored id is cleared so that the next call starts fresh.
                            downloadJob.Resume()
                            isSuccess = True
                        Catch ex As Exception
                            If debugLog.isDebug Then debugLog.debugMessage("CheckOrStartUpdateIfAvailable: error resuming job:" & ex.Message, debugLog.IndentType.None)
                        End Try

                        If isSuccess Then
                            UpdateStatus = UpdateStatusType.Downloading
                            ' Polls every 100 ms on the dispatcher of the thread that runs this
                            ' method, so OnTimerCheck runs on that thread. The timer is replaced,
                            ' not reused, on each start.
                            progressCheckTimer = New DispatcherTimer()
                            progressCheckTimer.Interval = New TimeSpan(0, 0, 0, 0, 100)
                            AddHandler progressCheckTimer.Tick, AddressOf OnTimerCheck
                            progressCheckTimer.Start()
                        Else
                            DownloadJobId = Guid.Empty
                            startDirectDownload = False
                        End If
                    End If

                End If
            End If
        Catch ex As Exception
            If debugLog.isDebug Then debugLog.debugMessage("Exception in AreUpdatesAvailable: " & ex.Message, debugLog.IndentType.None)
            ErrorText = ex.Message
            UpdateStatus = UpdateStatusType.ExceptionInChecking
        End Try

        ' A check that found nothing to download leaves Checking behind, so it is returned to
        ' Idle.
        If startDirectDownload = False AndAlso m_UpdateStatus = UpdateStatusType.Checking Then
            UpdateStatus = UpdateStatusType.Idle
        End If

        ' Any error raised during this call, such as ServerXmlError or ExceptionInChecking, is
        ' posted and then cleared, so it is not reported again on the next call.
        If m_UpdateStatus < 0 Then
            PostErrorLog(m_UpdateStatus)
            UpdateStatus = UpdateStatusType.Idle
        End If

        If debugLog.isDebug Then debugLog.debugMessage("CheckOrStartUpdateIfAvailable: exiting and returning " & startDirectDownload.ToString(), debugLog.IndentType.Outdent)
        Return startDirectDownload
    End Function

    ''' <summary>
    ''' Never throws. A file that is missing or locked is just left as it is.
    ''' </summary>
    Private Sub DeleteFile(ByVal fileName As String)
        If File.Exists(fileName) Then
            Try
                File.Delete(fileName)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Called by the timer. It maps the BITS job state to UpdateStatus and the percentage. Both
    ''' TRANSFERRED and ERROR end the polling and set the percentage to 100; the two are then told
    ''' apart by IsDownloadSuccess.
    ''' </summary>
    Private Sub OnTimerCheck(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim progress As _BG_JOB_PROGRESS
            Dim state As BG_JOB_STATE
            downloadJob.GetState(state)
            If state = BG_JOB_STATE.BG_JOB_STATE_TRANSFERRED Then
                ' Download has completed
                IsDownloadSuccess = True
                UpdateStatus = UpdateStatusType.Downloaded
                Try
                    ' Complete makes the transferred files available at their local names. Without
                    ' it, BITS keeps the downloads in temporary files.
                    downloadJob.Complete()
                Catch ex As Exception
                End Try
            ElseIf state = BG_JOB_STATE.BG_JOB_STATE_ERROR Then
                ' Errored out
                Try
                    ' Cancelling a failed job discards its partial files. The next check then
                    ' creates a new job and counts another attempt.
                    downloadJob.Cancel()
                Catch ex As Exception
                End Try
                progressCheckTimer.Stop()
                UpdateStatus = UpdateStatusType.DownloadError
            ElseIf state = BG_JOB_STATE.BG_JOB_STATE_TRANSFERRING Then
                downloadJob.GetProgress(progress)
                Try
                    ' Integer percentage of bytes done. For example, 512 of 2048 bytes gives 51200
                    ' \ 2048 = 25. If the total is not yet usable, for instance zero, the
                    ' exception is caught and the previous percentage is kept.
                    DownloadPercentage = Convert.ToInt64(progress.BytesTransferred * 100) \ CLng(progress.BytesTotal)
                Catch ex As Exception
                    If debugLog.isDebug Then debugLog.debugMessage("Exception calculating percentage: " & ex.Message, debugLog.IndentType.None)
                End Try
            End If

            If state = BG_JOB_STATE.BG_JOB_STATE_TRANSFERRED Or state = BG_JOB_STATE.BG_JOB_STATE_ERROR Then
                ' Either way, it's complete (though it may not be complete successfully unless we later check the state)
                ' set the download percentage to 100, so that the download screen in the UI can transition to the next screen
                DownloadPercentage = 100

                ' Clearing both the job and the stored id means a finished or failed job is never
                ' reattached on a later check.
                downloadJob = Nothing
                DownloadJobId = Guid.Empty
                progressCheckTimer.Stop()
                progressCheckTimer = Nothing
            End If

            ' Runs on every tick, including the last one, so the file ends with the final status
            ' and 100%.
            UpdateProgressXmlFile()
        Catch ex As Exception
            If debugLog.isDebug Then debugLog.debugMessage("Exception in OnTimerCheck: " & ex.Message, debugLog.IndentType.None)
            ErrorText = ex.Message
        End Try
    End Sub

    Private Sub UpdateProgressXmlFile()
        Dim progressDocument As New XmlDocument()
        Dim progressNode As XmlNode
        Try
            ' Updates the existing file in place, or creates a new ResourceDownloadProgress root.
            ' Any failure, such as a locked file, is ignored, and the file is simply rewritten on
            ' the next tick.
            If File.Exists(progressXmlFile) Then
                progressDocument.Load(progressXmlFile)
                progressNode = progressDocument.DocumentElement
            Else
                progressNode = AddOrUpdateXmlNode(progressDocument, "ResourceDownloadProgress", Nothing, progressDocument)
            End If

            If progressNode IsNot Nothing Then
                AddOrUpdateXmlNode(progressDocument, "Status", CInt(m_UpdateStatus).ToString(), progressNode)
                AddOrUpdateXmlNode(progressDocument, "Progress", m_DownloadPercentage.ToString(), progressNode)
                AddOrUpdateXmlNode(progressDocument, "ErrorText", ErrorText, progressNode)
            End If

            progressDocument.Save(progressXmlFile)
        Catch ex As Exception
        End Try

    End Sub
#End Region

#Region "Extracting and updating new version of DLLs"

    ''' <summary>
    ''' Blocks, while yielding, until OnTimerCheck sets the percentage to 100, for at most 10800
    ''' one-second waits (about three hours). The extra five seconds come before the outcome is
    ''' judged. On success it runs FinalizeUpdate on a separate thread and watches the shared
    ''' status.
    ''' </summary>
    Public Sub WaitForDownloadAndUpdate()
        Dim counter As Integer = 0
        If debugLog.isDebug Then debugLog.debugMessage("Waiting for download to complete...", debugLog.IndentType.None)
        While DownloadPercentage < 100 AndAlso counter < 3 * 60 * 60
            ConnectivityCheck.yieldedDelay(1000)
            counter += 1
        End While
        ' Just give bits service a little time to complete all
        ConnectivityCheck.yieldedDelay(5000)

        If debugLog.isDebug Then
            debugLog.debugMessage(If(DownloadPercentage = 100, "Download " & If(IsDownloadSuccess, "complete, proceeding with finalizing updates...", "errored out"), If(counter >= 10800, "Waiting timed out after 3 hours", " errored out")), debugLog.IndentType.None)
        End If

        If IsDownloadSuccess Then
            Dim extractThread As New Thread(AddressOf FinalizeUpdate)
            extractThread.Start()

            counter = 0
            ' Ends when FinalizeUpdate or UpdateFiles sets an error status, or after 3600 seconds.
            ' A successful update normally never ends this loop, because the update batch kills
            ' this process by name.
            Do
                ConnectivityCheck.yieldedDelay(1000)
                counter += 1
            Loop While m_UpdateStatus >= 0 AndAlso counter < 60 * 60
            If counter >= 60 * 60 Then
                If debugLog.isDebug Then debugLog.debugMessage("Update timed out after 1 hours", debugLog.IndentType.None)
                UpdateStatus = UpdateStatusType.UpdateTimedout
            End If
            PostErrorLog(m_UpdateStatus)
            UpdateStatus = UpdateStatusType.Idle
        Else
            ' Reaching here with a non-negative status means the download neither finished nor
            ' failed, so it counts as timed out. An error status set by OnTimerCheck is kept as it
            ' is.
            If m_UpdateStatus >= 0 Then
                If debugLog.isDebug Then debugLog.debugMessage("Download timed out after 3 hours", debugLog.IndentType.None)
                UpdateStatus = UpdateStatusType.DownloadTimedout
            End If

            ' Posting and resetting happen only when online. Otherwise the error status stays in
            ' the registry and is posted by the next CheckOrStartUpdateIfAvailable.
            If ConnectivityCheck.isInternetConnected() Then
                PostErrorLog(m_UpdateStatus)
                UpdateStatus = UpdateStatusType.Idle
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the pending ".tmp" map and checks each listed cab that exists in the resources folder.
    ''' It extracts only when every checked cab has a valid signature. It then writes a batch file
    ''' that replaces the installed files and restarts the app with status BeforeUpdate. Every
    ''' failure ends in a negative status, which ends the waiting loop in WaitForDownloadAndUpdate.
    ''' </summary>
    Public Sub FinalizeUpdate()
        Dim isNewResourcePresent As Boolean
        Dim tempFolder As String = Environment.ExpandEnvironmentVariables("%TEMP%" & "\" & AppProductName)
        If debugLog.isDebug Then debugLog.debugMessage("FinalizeUpdate: extracting cab files to temp folder " & tempFolder, debugLog.IndentType.None)

        isNewResourcePresent = False
        Try
            If File.Exists(localGARRIRAResourcesFile & ".tmp") Then
                Dim tempResourceMap As New XmlDocument()
                tempResourceMap.Load(localGARRIRAResourcesFile & ".tmp")
                Dim validSignature As Boolean = True

                Dim filesToExtract As New Collection
                For Each serverResourceNode As XmlNode In tempResourceMap.DocumentElement.SelectNodes("Resource")
                    Dim resourceName As String = serverResourceNode.SelectSingleNode("Name").InnerText
                    If resourceName.StartsWith(cabNameCheck) Then
                        Dim newCabFile As String = DORDALIOResourcesPath & "\" & resourceName & ".cab"

                        If File.Exists(newCabFile) Then
                            If debugLog.isDebug Then debugLog.debugMessage("Validating signaure for " & newCabFile, debugLog.IndentType.None)
                            ' After the first bad signature, each later cab is deleted unchecked,
                            ' and nothing at all is extracted.
                            If validSignature = True Then
                                Try
                                    Dim signature As System.Security.Cryptography.X509Certificates.X509Certificate
                                    signature = System.Security.Cryptography.X509Certificates.X509Certificate.CreateFromSignedFile(newCabFile)

                                    Dim organization As String = GetSubjectOrganization(signature).ToLower
                                    ' Requires a valid Authenticode signature, and the signer's
                                    ' subject organization must start with one of two fixed
                                    ' lowercase prefixes. Either check failing gives
                                    ' CertificateError.
                                    If IsAuthenticodeSignatureValid(newCabFile) AndAlso (organization.StartsWith("velvito-calmelix") Or organization.StartsWith("velvito calmelix")) Then
                                        filesToExtract.Add(newCabFile)
                                    Else
                                        validSignature = False
                                        UpdateStatus = UpdateStatusType.CertificateError
                                        If debugLog.isDebug Then debugLog.debugMessage("FinalizeUpdate: downloaded file has invalid or no certificate", debugLog.IndentType.None)
                                    End If
                                Catch ex As Exception
                                    validSignature = False
                                    UpdateStatus = UpdateStatusType.CertificateError
                                    If debugLog.isDebug Then debugLog.debugMessage("Exception verifying signature: " & ex.Message, debugLog.IndentType.None)
                                    DeleteFile(newCabFile)
                                End Try
                            Else
                                DeleteFile(newCabFile)
                            End If
                        End If
                    End If
                Next

                If validSignature = True Then
                    For Each resourceToExtract As String In filesToExtract
                        If debugLog.isDebug Then debugLog.debugMessage("FinalizeUpdate: extracting " & resourceToExtract, debugLog.IndentType.None)
                        ' Extracts into a per-product temp folder, which becomes the source of the
                        ' xcopy in UpdateFiles. A single successful extraction is enough to
                        ' continue, even if another cab fails.
                        If UnzipResource(resourceToExtract, tempFolder) Then
                            isNewResourcePresent = True
                        Else
                            UpdateStatus = UpdateStatusType.ExtractFailed
                            If debugLog.isDebug Then debugLog.debugMessage("FinalizeUpdate: Extract returned false", debugLog.IndentType.None)
                        End If
                    Next
                End If
                filesToExtract = Nothing

            Else
                ErrorText = "GARRIRA_Resources.xml.tmp was not found"
            End If

            If isNewResourcePresent Then
                If debugLog.isDebug Then debugLog.debugMessage("FinalizeUpdate: Calling UpdateFiles", debugLog.IndentType.None)

                ' Set before the batch runs. The restarted executable reads this status and
                ' finishes the upgrade in CheckOrStartUpdateIfAvailable.
                UpdateStatus = UpdateStatusType.BeforeUpdate

                Dim simulatorExeName As String = "WCTestSimulator"
                Dim hitList As String = AppProductName & ".exe;HPDeviceDetection3.exe"
                ' The batch restarts the currently executing assembly with the same command-line
                ' arguments.
                Dim newExeStartArgsList As String = """" & Reflection.Assembly.GetExecutingAssembly().Location & """ " & CommandLineOptions.AllArgs
                Dim simulatorProcesses() As Process
                simulatorProcesses = Process.GetProcessesByName(simulatorExeName)
                ' A running simulator is added to the kill list and is restarted before the main
                ' executable. Its entry is placed first in the newline-separated start list.
                If simulatorProcesses.Length >= 1 Then
                    hitList = hitList & ";" & simulatorExeName & ".exe"
                    newExeStartArgsList = """" & AppPath & "\" & simulatorExeName & ".exe""" & vbCrLf & newExeStartArgsList
                End If

                DeleteFile(progressXmlFile)
                UpdateFiles(hitList, tempFolder, DORDALIOResourcesPath, newExeStartArgsList)
            Else
                If ErrorText = String.Empty Then ErrorText = "no cab file present to update"
                ' When nothing was extracted, a still non-negative status is turned into an error
                ' so that the waiting loop stops.
                If m_UpdateStatus >= 0 Then UpdateStatus = UpdateStatusType.UpdateTimedout
            End If
        Catch ex As Exception
            DeleteFile(progressXmlFile)
            If debugLog.isDebug Then debugLog.debugMessage("Exception while extracting in FinalizeUpdate: " & ex.Message, debugLog.IndentType.None)
            ErrorText = ex.Message
            UpdateStatus = UpdateStatusType.ExceptionInExtraction
        End Try
    End Sub

    ''' <summary>
    ''' Win32 trust verification. A return value of 0 means the file's signature chain is trusted.
    ''' </summary>
    <DllImport("wintrust.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function WinVerifyTrust(ByVal hwnd As IntPtr, <MarshalAs(UnmanagedType.LPStruct)> ByVal pgActionID As Guid, ByVal pWVTData As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Builds the two WinTrust structures by hand in unmanaged memory, since no managed wrappers
    ''' are declared. The offsets follow pointer size p. On 64-bit, the file info is 32 bytes and
    ''' the trust data 80 bytes. On 32-bit, they are 16 and 48 bytes.
    ''' </summary>
    Private Shared Function IsAuthenticodeSignatureValid(ByVal filePath As String) As Boolean
        Dim p As Integer = IntPtr.Size
        Dim fileInfoSize As Integer = 4 * p
        Dim trustDataSize As Integer = If(p = 8, 80, 48)
        Dim pathPtr As IntPtr = Marshal.StringToHGlobalUni(filePath)
        Dim fileInfo As IntPtr = Marshal.AllocHGlobal(fileInfoSize)
        Dim trustData As IntPtr = Marshal.AllocHGlobal(trustDataSize)
        Try
            ' AllocHGlobal does not clear memory, so both blocks are zero-filled. Every field that
            ' is not written explicitly is then zero or null.
            Marshal.Copy(New Byte(fileInfoSize - 1) {}, 0, fileInfo, fileInfoSize)
            Marshal.Copy(New Byte(trustDataSize - 1) {}, 0, trustData, trustDataSize)
            ' WINTRUST_FILE_INFO: cbStruct, pcwszFilePath
            Marshal.WriteInt32(fileInfo, 0, fileInfoSize)
            Marshal.WriteIntPtr(fileInfo, p, pathPtr)
            ' WINTRUST_DATA: cbStruct, dwUIChoice = WTD_UI_NONE, fdwRevocationChecks = WTD_REVOKE_NONE, dwUnionChoice = WTD_CHOICE_FILE, pFile
            Marshal.WriteInt32(trustData, 0, trustDataSize)
            ' The three DWORD fields follow cbStruct and two pointers, so they start at 3p:
            ' offsets 24, 28 and 32 on 64-bit, or 12, 16 and 20 on 32-bit.
            Marshal.WriteInt32(trustData, 3 * p, 2)
            Marshal.WriteInt32(trustData, 3 * p + 4, 0)
            Marshal.WriteInt32(trustData, 3 * p + 8, 1)
            ' The file-info pointer follows dwUnionChoice and is aligned to the pointer size: 32 +
            ' 4 rounds up to 40 on 64-bit, and 20 + 4 gives 24 on 32-bit.
            Marshal.WriteIntPtr(trustData, If(p = 8, 40, 24), fileInfo)
            ' WINTRUST_ACTION_GENERIC_VERIFY_V2
            Return WinVerifyTrust(IntPtr.Zero, New Guid("00AAC56B-CD44-11d0-8CC2-00C04FC295EE"), trustData) = 0
        Finally
            ' Freed in the finally block, so the unmanaged buffers are released even when
            ' WinVerifyTrust throws.
            Marshal.FreeHGlobal(trustData)
            Marshal.FreeHGlobal(fileInfo)
            Marshal.FreeHGlobal(pathPtr)
        End Try
    End Function

    ''' <summary>
    ''' The organization (O=) of the certificate's subject, or "" when it has none.
    ''' </summary>
    Private Shared Function GetSubjectOrganization(ByVal cert As System.Security.Cryptography.X509Certificates.X509Certificate) As String
        ' The subject is formatted one attribute per line, and the first line starting with "O="
        ' is used. For example, a line O="Example, Inc." yields Example, Inc. once quotes and
        ' spaces are stripped.
        For Each part As String In New System.Security.Cryptography.X509Certificates.X509Certificate2(cert).SubjectName.Format(True).Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            If part.Trim().StartsWith("O=", StringComparison.OrdinalIgnoreCase) Then Return part.Trim().Substring(2).Trim().Trim(""""c).Trim()
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Runs the bundled unzip tool hidden and quiet, extracting into the destination folder.
    ''' Returns True only if it exits with code 0 within five minutes. After a timeout, the exit
    ''' code is not read.
    ''' </summary>
    Private Function UnzipResource(ByVal cabPath As String, ByVal destination As String) As Boolean
        Try
            Dim unzipStartInfo As ProcessStartInfo = New ProcessStartInfo(HPHealthCheckPath & "\Tools\unzip.exe")
            unzipStartInfo.WindowStyle = ProcessWindowStyle.Hidden
            unzipStartInfo.Arguments = "-qq """ & cabPath & """ -d """ & destination & """"
            Dim unzipProc As Process = System.Diagnostics.Process.Start(unzipStartInfo)
            Return unzipProc.WaitForExit(5 * 60 * 1000) AndAlso unzipProc.ExitCode = 0 ' wait for 5 minutes
        Catch ex As Exception
            If debugLog.isDebug Then debugLog.debugMessage("Exception in UnzipResource: " & ex.Message, debugLog.IndentType.None)
            ErrorText = ex.Message
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Writes and starts a temporary batch file that runs after this process has been killed. It
    ''' kills every image in hitList, pauses with a one-packet ping, and copies the extracted tree
    ''' over the destination. It records the xcopy error level for the next run, and in non-debug
    ''' mode removes the source after success. It then pauses again, starts each entry of
    ''' startProcList, and deletes itself. The return value only says whether the batch ended within
    ''' 60 seconds.
    ''' </summary>
    Public Function UpdateFiles(ByVal hitList As String, ByVal sourceFolder As String, ByVal destinationFolder As String, ByVal startProcList As String) As Boolean
        Try
            Dim pingCommand As String = "ping 1.1.1.1 -n 1 -w 500" + vbCrLf
            ' GetTempFileName creates an empty file. That file is deleted, and only its unique
            ' name is reused with a ".bat" suffix.
            Dim batFileName As String = My.Computer.FileSystem.GetTempFileName()
            DeleteFile(batFileName)
            batFileName = batFileName & ".bat"
            Dim batCommand As String = String.Empty

            For Each user As String In hitList.Split(";")
                batCommand = batCommand & "taskkill /f /im " & user & vbCrLf
            Next
            batCommand = batCommand & pingCommand
            batCommand = batCommand & "xcopy """ & sourceFolder & "\*.*"" """ & destinationFolder & """ /S /Y /I" & vbCrLf
            batCommand = batCommand & "set xCopyResult=%errorlevel%" & vbCrLf
            ' Writes the line that CheckOrStartUpdateIfAvailable later splits on "=" to recover
            ' the error level.
            batCommand = batCommand & "echo " & AppProductName & " auto update xcopy result=%xCopyResult% > """ & xcopyResultCodeFile & """" & vbCrLf
            If Not debugLog.isDebug Then
                batCommand = batCommand & "If %xCopyResult%==0 rd """ & sourceFolder & """ /s /q" & vbCrLf
            End If
            batCommand = batCommand & pingCommand

            For Each process As String In startProcList.Split(vbCrLf)
                ' The empty quoted title makes "start" treat the next quoted text as the program
                ' rather than the window title.
                batCommand = batCommand & "start "" "" " & process.Trim() & vbCrLf
            Next

            If Not debugLog.isDebug Then
                batCommand = batCommand & "del %0" & vbCrLf
            End If

            If debugLog.isDebug Then debugLog.debugMessage("Saved batch file at " & batFileName, debugLog.IndentType.None)
            File.WriteAllText(batFileName, batCommand)

            Threading.Thread.Sleep(1000)
            If debugLog.isDebug Then debugLog.debugMessage("=============Just about to perform auto update and resume with new version===================" & vbCrLf, debugLog.IndentType.None)
            Dim autoUpdateStartInfo As ProcessStartInfo = New ProcessStartInfo(batFileName)
            autoUpdateStartInfo.WindowStyle = ProcessWindowStyle.Hidden
            Dim autoUpdateProc As Process = System.Diagnostics.Process.Start(autoUpdateStartInfo)
            ' Returns after the batch ends, or after 60 seconds. In most cases the batch's
            ' taskkill ends this process first.
            Return autoUpdateProc.WaitForExit(60 * 1000) ' Typically, this batch file takes no more than 10 seconds
        Catch ex As Exception
            If debugLog.isDebug Then debugLog.debugMessage("Exception in UpdateFiles: " & ex.Message, debugLog.IndentType.None)
            ErrorText = ex.Message
            UpdateStatus = UpdateStatusType.ExceptionInUpdating
        End Try
        Return False
    End Function
#End Region

#Region "Error and status posting"
    ''' <summary>
    ''' Does nothing once today is past a fixed cutoff date. Otherwise it sends the report on a
    ''' separate thread, so callers never wait on the network. The attempt count is captured at call
    ''' time.
    ''' </summary>
    Public Sub PostErrorLog(ByVal statusCode As Integer)
        If Today() > New Date(2013, 9, 30) Then Exit Sub

        Dim status As New Thread(AddressOf PosterRoutine)
        Dim param() As Object = {statusCode, DownloadAttempt}
        If debugLog.isDebug Then debugLog.debugMessage("Starting poster thread with statuscode=" & statusCode.ToString(), debugLog.IndentType.None)

        status.Start(param)
    End Sub

    Private Sub PosterRoutine(ByVal param As Object)
        ' Takes a copy of the shared error text at thread start. Later changes by the updater do
        ' not alter this report.
        Dim ErrorText As String = Me.ErrorText
        Dim statusCode As Integer = param(0)
        Dim DownloadAttemtCount As Integer = param(1)

        Dim postUrl As String = If(LogServerUrl = String.Empty, "http://updates.example/helpandsupport/WCUpdate.html", LogServerUrl)

        Dim maxErrorTextLength As Integer = 80
        Dim ErrorTextTruncated As String = String.Empty
        Dim request As HttpWebRequest = Nothing

        Try
            ' The error text is cut to 80 characters and omitted entirely when empty. The trailing
            ' "&end" marks the end of the query.
            If ErrorText.Length > maxErrorTextLength Then
                ErrorTextTruncated = ErrorText.Substring(0, maxErrorTextLength)
            Else
                ErrorTextTruncated = ErrorText
            End If
            If ErrorTextTruncated <> String.Empty Then ErrorTextTruncated = "&ErrorText=" & ErrorTextTruncated
            request = CType(HttpWebRequest.Create(postUrl & "?pl=" & ComputerProduct.GetPCProductLine() & "&cc=" & ComputerProduct.CountryCode + "&from=" & PreviousVersion & "&to=" & Version & "&attempt=" & DownloadAttemtCount.ToString() + "&statusCode=" & statusCode.ToString() & ErrorTextTruncated & "&end"), HttpWebRequest)
            ' The request is a GET with a 10-second timeout. The response is closed unread, and
            ' every failure is ignored, so a report is either sent or silently lost.
            request.Timeout = 10000
            request.GetResponse().Close()
        Catch ex As Exception
        End Try
        request = Nothing
    End Sub

#End Region

End Class
