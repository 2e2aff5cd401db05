' Runs a warranty-reminder program whose work depends on the parsed execution mode: install modes
' register the first scheduled task, scan modes enumerate attached devices and space out their
' tasks, dashboard modes list eligible products, and scheduled modes take one product through
' eligibility, opt-in, entitlement query and timing rules. The methods share CurrentProduct,
' ComputerProductInst and the window fields rather than passing them as parameters. Decisions
' travel as a reason string: empty continues, "postpone" means a later task was requested, and
' other text terminates the product. The process stays up only while a status or dashboard window
' is loaded.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports Microsoft.Win32

Partial Public Class Application
    ''' <summary>
    ''' Opt-in dialog. ExpireOnOptIn creates it for each prompt and sets it back to Nothing after
    ''' closing it. SimulateUI keeps it for the sample UI. ShowWindow and CloseUI with type 0 need
    ''' it to exist already.
    ''' </summary>
    Private OptInDialog As Optin
    ''' <summary>
    ''' Reminder window. Application_Exit treats a non-Nothing value as a reminder shown in this
    ''' session. MainLogic and ExpireOnOptIn set it back to Nothing when a run ends without showing
    ''' it, so that bookkeeping is skipped.
    ''' </summary>
    Public StatusWindow As ReminderStatus
    ''' <summary>
    ''' Last window made current. SimulateUI reads Nothing here as its first call and does the
    ''' one-time setup only then.
    ''' </summary>
    Private CurrentWindow As Window
    ''' <summary>
    ''' Dashboard window. ShowDashboard rebuilds it when it is absent or not loaded. The shutdown
    ''' test at the end of startup also reads it.
    ''' </summary>
    Public DashboardWindow As Dashboard
    ''' <summary>
    ''' Set by QueryAndProcessTimingLogic on a lookup or entitlement error. Nothing in this class
    ''' sets it back to False, so once set it stays set for the rest of the process.
    ''' </summary>
    Private ShowErrorStatus As Boolean = False
    ''' <summary>
    ''' Set by the session-ending handler. MainLogic returns early on it, and Application_Exit then
    ''' skips the reminder count and the backup-task cleanup.
    ''' </summary>
    Public WindowsEnding As Boolean = False
    ''' <summary>
    ''' UpdateStatusWindow raises this when a fresh window shows an offer. Application_Exit adds one
    ''' to ReminderCount on it, so the count grows by at most one per session however often the
    ''' window is refreshed.
    ''' </summary>
    Private ReminderTobeIncremented As Boolean = False

    ''' <summary>
    ''' Stays Nothing when SimulateUI drives the windows, which is why several methods test it
    ''' before use.
    ''' </summary>
    Public MetricsObj As UsageMetrics
    ''' <summary>
    ''' The PC itself. Its AttachedProducts collection holds the devices that device scans, the R6
    ''' batch query and the dashboard iterate.
    ''' </summary>
    Public ComputerProductInst As ComputerProduct
    ''' <summary>
    ''' The product this run handles. It is the PC, or on a device-scheduled run the attached device
    ''' matched by serial. Most methods read it instead of taking a product parameter.
    ''' </summary>
    Public CurrentProduct As GenericProductBase

    ''' <summary>
    ''' Drives the windows for the sample UI without going through startup. The first call
    ''' (CurrentWindow still Nothing) sets registry paths, the connectivity back-reference and the
    ''' given products; later calls only switch windows. windowType 0 prepares the opt-in dialog and
    ''' 1 the status window; any other value leaves CurrentWindow unchanged. Nothing is shown here:
    ''' ShowWindow does that.
    ''' </summary>
    Public Sub SimulateUI(ByRef simulatedProduct As GenericProductBase, ByRef simulatedPC As ComputerProduct, ByVal windowType As Integer)
        If CurrentWindow Is Nothing Then
            Common.SetRegKeyPaths(False, "", False)
            ConnectivityCheck.appRef = Me
            If debugLog.isDebug Then debugLog.debugMessage("============Begin " + Common.AppProductName + " v" + Forms.Application.ProductVersion.ToString + "============", debugLog.IndentType.None)

            ComputerProductInst = simulatedPC
            CurrentProduct = simulatedProduct
        End If

        If windowType = 0 Then
            If OptInDialog Is Nothing Then OptInDialog = New Optin()
            CurrentWindow = OptInDialog
        ElseIf windowType = 1 Then
            If StatusWindow Is Nothing Then StatusWindow = New ReminderStatus()
            CurrentWindow = StatusWindow
        End If

    End Sub
    ''' <summary>
    ''' Entry point for real runs. It hooks session ending, refuses to run as a second instance,
    ''' parses the command line and dispatches on the execution mode. After the mode's work it shuts
    ''' the process down unless a status or dashboard window is loaded, which keeps the process
    ''' alive while a reminder or dashboard is on screen. Any exception lands in the single catch at
    ''' the bottom and is only logged.
    ''' </summary>
    Private Sub Application_Startup(ByVal sender As Object, ByVal e As StartupEventArgs) Handles Me.Startup
        ' In the sample UI, SimulateUI does the setup, and none of the scheduled logic below may
        ' run.
        If Common.IsSimulatedForSampleUI Then Return
        ' Paths are first set without the force flag. Later branches test
        ' Common.WarrantyChecerRegKey for Nothing and call again with True where a key must exist.
        Common.SetRegKeyPaths(False, "", False)
        Try
            ' Hooked first so WindowsEnding is tracked for the whole run. Application_Exit unhooks
            ' the same handler.
            AddHandler SystemEvents.SessionEnding, AddressOf SessionEndingEventHandler

            ConnectivityCheck.appRef = Me
            ' Created before the duplicate-instance check, so Exit can still post metrics when
            ' this process quits early.
            MetricsObj = New UsageMetrics()

            ' A second instance shuts down at once and does none of the scheduling work below.
            If PreInstanceCheck() Then
                If debugLog.isDebug Then debugLog.debugMessage("Running instance detected, quitting", debugLog.IndentType.None)
                Me.Shutdown()
                Return
            End If

            CommandLineOptions.ParseCommandLine(e.Args)

            ' Only the three scheduled modes try a self-update, and they do it before any product
            ' work. Install, dashboard and DORDALIO query modes never update here.
            If CommandLineOptions.ExecutionMode = CommandLineOptions.ExecutionModeType.OnScheduleForDevice Or CommandLineOptions.ExecutionMode = CommandLineOptions.ExecutionModeType.OnScheduleForPC Or CommandLineOptions.ExecutionMode = CommandLineOptions.ExecutionModeType.WeeklyScanForR6 Then PerformUpdateIfAvailable()

            ' Collects reasons to stop in the scan and scheduled branches. Several checks may each
            ' set it, and all of their side effects run before it is tested.
            Dim exitOut As Boolean = False

            Select Case CommandLineOptions.ExecutionMode
                ' Install modes. PreInstall first checks product line and country. Both modes then
                ' create the registry key if it is missing, register the first task and initialise
                ' the PC product.
                Case CommandLineOptions.ExecutionModeType.InstallActivate, CommandLineOptions.ExecutionModeType.PreInstall
                    If debugLog.isDebug Then debugLog.debugMessage("install mode - initializing " + Common.AppProductName, debugLog.IndentType.None)

                    Dim installCheckPassed As Boolean = True
                    If CommandLineOptions.ExecutionMode = CommandLineOptions.ExecutionModeType.PreInstall Then
                        Dim productLineCode As String = ComputerProduct.GetPCProductLine()

                        If debugLog.isDebug Then debugLog.debugMessage("product line=" & productLineCode, debugLog.IndentType.None)

                        ' An ineligible product line or country leaves installCheckPassed False.
                        ' That skips key creation and task registration, so the end-of-startup
                        ' check shuts down with nothing installed.
                        If Not warrantyInfo.IsProductLineEligible(productLineCode) OrElse Not warrantyInfo.IsValidCountryForOffers("") Then
                            If debugLog.isDebug Then debugLog.debugMessage("Invalid product line or country for pre-install activation", debugLog.IndentType.None)
                            installCheckPassed = False
                        End If
                    End If

                    ' Forces the key into existence only when the checks passed. The next test
                    ' then sees whether creation actually produced a key.
                    If Common.WarrantyChecerRegKey Is Nothing And installCheckPassed Then Common.SetRegKeyPaths(True, "", False)

                    If Common.WarrantyChecerRegKey IsNot Nothing And installCheckPassed Then
                        ComputerProductInst = New ComputerProduct()
                        CurrentProduct = ComputerProductInst

                        Dim warrantyTaskName As String = Common.WarrantyTaskName(CurrentProduct)
                        Dim taskDescription As String = Common.AppProductName + ": " + "Initial task"
                        Dim taskParams As String = String.Empty
                        ' The initial task uses a 30-minute span and no fixed date
                        ' (Date.MinValue). Later reminders do the opposite: they pass an exact
                        ' trigger date and no span.
                        Dim taskTriggerSpan As System.TimeSpan = New TimeSpan(0, 30, 0)

                        ' Installed flag, version and product initialisation are written only when
                        ' the task registered. A failed registration leaves Common.IsInstalled
                        ' unset.
                        If TaskCreator.RegisterTask(warrantyTaskName, taskDescription, taskParams, taskTriggerSpan, Date.MinValue, False, False) Then
                            Common.IsInstalled = True
                            Common.Version = Forms.Application.ProductVersion.ToString
                            CurrentProduct.Initialize()

                            If CommandLineOptions.ExecutionMode = CommandLineOptions.ExecutionModeType.PreInstall Then
                                ' Pre-install also sets up the weekly device scan.
                                ' RegisterWeeklyDeviceScan does nothing outside R6 countries or
                                ' when KillR6Offers is set.
                                RegisterWeeklyDeviceScan()
                            End If
                        End If
                    End If
                ' The DORDALIO query modes only need the key and, for the OID query, the PC
                ' product. No window opens, so the end-of-startup check shuts the process down.
                Case CommandLineOptions.ExecutionModeType.GetPCOIDForDORDALIO
                    Common.SetRegKeyPaths(True, "", False)
                    ComputerProductInst = New ComputerProduct()
                Case CommandLineOptions.ExecutionModeType.GetWarrantyForDORDALIO
                    Common.SetRegKeyPaths(True, "", False)
                Case CommandLineOptions.ExecutionModeType.DeviceScanForDORDALIO, CommandLineOptions.ExecutionModeType.WeeklyScanForR6
                    ' Device-scan modes share setup: force the key, drop any pending backup copy
                    ' of the scan task, then decide below whether to scan at all.
                    If debugLog.isDebug Then debugLog.debugMessage("Calling SetRegKeyPaths with forcing to create key", debugLog.IndentType.None)

                    Common.SetRegKeyPaths(True, "", False)

                    TaskCreator.RemoveTask("WarrantyChecker_DeviceScan_backup")

                    ' The weekly scan needs both the global offer setting and an R6 country. The
                    ' DORDALIO-triggered scan only honours the KillGetDevices switch.
                    If CommandLineOptions.ExecutionMode = CommandLineOptions.ExecutionModeType.WeeklyScanForR6 Then
                        If Common.ShowWarrantyOffers Then
                            If Not warrantyInfo.IsCountryForR6() Then
                                exitOut = True
                            End If
                        Else
                            If debugLog.isDebug Then debugLog.debugMessage("User had globally opted out of warranty offers. Quitting", debugLog.IndentType.None)
                            exitOut = True
                        End If
                    Else
                        If Common.KillGetDevices Then exitOut = True
                    End If

                    ' Blocks this thread until the scan ends or its process is killed, then
                    ' schedules devices on the weekly run.
                    If Not exitOut Then PerformDeviceScanAndScheduleTasks()
                ' Dashboard modes build the PC product, which carries the attached devices, and
                ' check whether anything beyond the PC is listable. QueryDashboard only reports:
                ' it opens nothing and leaves the exit code at its default when applicable, or
                ' sets -1 otherwise.
                Case CommandLineOptions.ExecutionModeType.DashboardView, CommandLineOptions.ExecutionModeType.QueryDashboard
                    ComputerProductInst = New ComputerProduct()
                    If IsDashboardApplicable() Then
                        If CommandLineOptions.ExecutionMode = CommandLineOptions.ExecutionModeType.DashboardView Then
                            CurrentProduct = ComputerProductInst
                            ' The registry monitor is attached before the dashboard opens. A
                            ' country change while the dashboard is shown then rebuilds or closes
                            ' it through OnCountryLocationChanged.
                            AddRegMonHandler()

                            ShowDashboard()
                        End If
                    Else
                        Environment.ExitCode = -1
                    End If
                Case CommandLineOptions.ExecutionModeType.OnScheduleForPC, CommandLineOptions.ExecutionModeType.OnScheduleForDevice
                    ' Scheduled runs need an installed key; without it nothing is done. Device
                    ' runs take the product from the serial on the command line, and PC runs use
                    ' the PC itself.
                    If Common.WarrantyChecerRegKey Is Nothing Then
                        exitOut = True
                    Else
                        ComputerProductInst = New ComputerProduct()

                        If CommandLineOptions.ExecutionMode = CommandLineOptions.ExecutionModeType.OnScheduleForDevice Then
                            If CommandLineOptions.DeviceSerial IsNot Nothing Then
                                If debugLog.isDebug Then debugLog.debugMessage("Attempting to create device from serial: " + CommandLineOptions.DeviceSerial, debugLog.IndentType.None)

                                ' Attached products are keyed by serial, so the command-line
                                ' serial is looked up directly.
                                If ComputerProductInst.AttachedProducts.Contains(CommandLineOptions.DeviceSerial) Then
                                    CurrentProduct = CType(ComputerProductInst.AttachedProducts(CommandLineOptions.DeviceSerial), GenericProductBase)
                                End If

                                ' When the full serial finds no device, the tasks named after that
                                ' serial (main and backup) are removed first. Then a match on the
                                ' first 10 characters is tried. Example: a 14-character serial
                                ' with no match deletes its two tasks and retries with characters
                                ' 1 to 10. A serial of 10 or fewer characters gets no retry, and
                                ' the run exits below.
                                If CurrentProduct Is Nothing Then
                                    TaskCreator.RemoveTask(Common.WarrantyTaskName(Nothing) + "_" + CommandLineOptions.DeviceSerial)
                                    TaskCreator.RemoveTask(Common.WarrantyTaskName(Nothing) + "_" + CommandLineOptions.DeviceSerial + "_backup")

                                    If CommandLineOptions.DeviceSerial.Length > 10 Then ' if serial from WMI did not match, try with truncated serial 
                                        Dim serialTruncated As String = CommandLineOptions.DeviceSerial.Substring(0, 10)

                                        If ComputerProductInst.AttachedProducts.Contains(serialTruncated) Then
                                            CurrentProduct = CType(ComputerProductInst.AttachedProducts(serialTruncated), GenericProductBase)
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            CurrentProduct = ComputerProductInst
                        End If

                        If CurrentProduct Is Nothing Then
                            If debugLog.isDebug Then debugLog.debugMessage("CurrentProduct is null, serial number could not be converted to a device", debugLog.IndentType.None)
                            exitOut = True
                        Else
                            ' All of the product's tasks are removed before any decision. Paths
                            ' that should run again register a new task; paths that register none
                            ' end the product's scheduling.
                            CurrentProduct.RemoveTasks()

                            ' The checks below do not short-circuit. A terminated product still
                            ' passes through the KillR6Offers and service-offer branches and their
                            ' side effects.
                            If CurrentProduct.IsTerminated Then
                                If debugLog.isDebug Then debugLog.debugMessage("Warranty checker has been terminated for current product. Quitting", debugLog.IndentType.None)
                                exitOut = True
                            End If

                            If Not Common.ShowWarrantyOffers Then
                                If debugLog.isDebug Then debugLog.debugMessage("User had globally opted out of warranty offers. Quitting", debugLog.IndentType.None)
                                exitOut = True
                            End If

                            ' KillR6Offers drops the R6 tasks but stops the run only for attached
                            ' devices. The PC product goes on to MainLogic.
                            If Common.KillR6Offers Then
                                If debugLog.isDebug Then debugLog.debugMessage("KillR6Offers is set. Quitting", debugLog.IndentType.None)
                                Common.RemoveR6Tasks()
                                If CurrentProduct IsNot ComputerProductInst Then exitOut = True
                            End If

                            ' Opting out of service offers terminates this product, removes both
                            ' weekly scan tasks and marks the weekly scan as disabled.
                            If Not Common.NotifyServiceOffers Then
                                If debugLog.isDebug Then debugLog.debugMessage("User opted out of service offers in DORDALIO. Quitting", debugLog.IndentType.None)
                                TerminateWarrantyForProduct("Opt out of service offers", CurrentProduct)

                                TaskCreator.RemoveTask("WarrantyChecker_DeviceScan_backup")
                                TaskCreator.RemoveTask("WarrantyChecker_DeviceScan")
                                Common.IsWeeklyScanEnabled = False

                                exitOut = True
                            End If
                        End If

                        If debugLog.isDebug Then debugLog.debugMessage("exitOut=" & exitOut.ToString, debugLog.IndentType.None)

                        ' The backup task is registered before MainLogic. If the process ends
                        ' before the cleanup at the end of startup or in Exit, the product still
                        ' runs again after the backup span.
                        If Not exitOut Then
                            SetupBackupTask()
                            MainLogic()
                        End If
                    End If
            End Select

            ' The process stays up only while a status or dashboard window is loaded. Otherwise
            ' the backup task is removed and the process shuts down. When a status window stays
            ' open, Application_Exit removes the backup task later instead.
            If (StatusWindow Is Nothing OrElse StatusWindow.IsLoaded = False) And (DashboardWindow Is Nothing OrElse DashboardWindow.IsLoaded = False) Then
                If CurrentProduct IsNot Nothing Then CurrentProduct.RemoveBackupTask()
                Me.Shutdown()
            End If

            ' The country post is attempted at the end of startup for all modes that get here
            ' without an exception.
            PostCountryCodeInfoToIISLog()
        Catch ex As Exception
            If debugLog.isDebug Then debugLog.debugMessage("Exception in startup : " & ex.Message, debugLog.IndentType.None)
        End Try
    End Sub
    ''' <summary>
    ''' Final bookkeeping on exit: count the reminder shown this session, remove the backup task and
    ''' post metrics. On a Windows logoff or shutdown the first two are skipped, so the backup task
    ''' stays registered. The session handler is unhooked last.
    ''' </summary>
    Private Sub Application_Exit(ByVal sender As Object, ByVal e As ExitEventArgs) Handles Me.[Exit]
        If Common.IsSimulatedForSampleUI Then Return
        If debugLog.isDebug Then debugLog.debugMessage("Application_Exit", debugLog.IndentType.None)

        If WindowsEnding = False AndAlso StatusWindow IsNot Nothing Then
            If ReminderTobeIncremented Then
                ' ReminderTobeIncremented is raised only when an offer window was shown, so
                ' status-only and error windows do not count toward the reminder limit MainLogic
                ' enforces.
                CurrentProduct.ReminderCount += 1
                If debugLog.isDebug Then debugLog.debugMessage("Setting reminder count to " & CurrentProduct.ReminderCount.ToString, debugLog.IndentType.None)
            End If

            If CurrentProduct IsNot Nothing Then CurrentProduct.RemoveBackupTask()
        End If

        ' Metrics are posted whether or not the session is ending.
        PostMetrics()

        RemoveHandler SystemEvents.SessionEnding, AddressOf SessionEndingEventHandler

        If debugLog.isDebug Then debugLog.debugMessage("============End session============" + vbCrLf, debugLog.IndentType.None)
    End Sub
    ''' <summary>
    ''' Only records the session end. MainLogic checks WindowsEnding after the modal opt-in dialog
    ''' and after the internet wait, and returns there without scheduling more.
    ''' </summary>
    Private Sub SessionEndingEventHandler(ByVal sender As Object, ByVal e As SessionEndingEventArgs)
        If debugLog.isDebug Then debugLog.debugMessage("windows logoff/shutdown" + vbCrLf, debugLog.IndentType.None)
        WindowsEnding = True
    End Sub
    ''' <summary>
    ''' Watches the current user's Geo registry key and calls OnCountryLocationChanged on any
    ''' change. It is called once per dashboard or scheduled run, before any window shows.
    ''' </summary>
    Private Sub AddRegMonHandler()
        Dim monitor As New RegistryMonitor(RegistryHive.CurrentUser, "Control Panel\International\Geo")
        AddHandler monitor.RegChanged, AddressOf OnCountryLocationChanged
        monitor.Start()
    End Sub
    ''' <summary>
    ''' Decision chain for one scheduled run. The first part builds a reason to stop from the
    ''' product line, serial and product number, country, call and reminder limits, care pack, and
    ''' obsolete or disabled carepack. Without a reason, a product past its eligibility window gets
    ''' a future campaign task. Otherwise the opt-in state chooses between querying entitlement
    ''' directly or showing the opt-in dialog first. At the end the reason either means postpone,
    ''' with a task already requested, or terminates the product with that text.
    ''' </summary>
    Private Sub MainLogic()
        Dim exitFunction As String
        If debugLog.isDebug Then debugLog.debugMessage("Entered mainLogic", debugLog.IndentType.None)

        AddRegMonHandler()

        exitFunction = String.Empty
        ' An empty product line code skips the eligibility test instead of failing it.
        If Not CurrentProduct.ProductLineCode = String.Empty Then
            If Not warrantyInfo.IsProductLineEligible(CurrentProduct.ProductLineCode) Then exitFunction = "Product line not eligible: " + CurrentProduct.ProductLineCode
        End If

        If exitFunction = String.Empty Then
            If CurrentProduct.IsValidSerial Then
                ' Monitors (group MON) may lack a product number. Any other group without one is
                ' terminated as invalid.
                If CurrentProduct.ProductNumber = String.Empty And CurrentProduct.ProductLineGroup <> "MON" Then exitFunction = "invalid product#"
            Else
                exitFunction = "invalid serial#"
            End If
        End If

        If exitFunction = String.Empty Then
            If exitFunction = String.Empty Then
                ' Attached devices also need an R6 country. Without one the run just returns
                ' without terminating. The startup removals already cleared its tasks, so this run
                ' leaves the device unscheduled.
                If warrantyInfo.IsValidCountryForOffers("") Then
                    If CurrentProduct.IsAttachedProduct Then
                        If Not warrantyInfo.IsCountryForR6() Then
                            If debugLog.isDebug Then debugLog.debugMessage("Not an R6 country, so its not applicable: " & ComputerProduct.CountryCode, debugLog.IndentType.None)
                            Return
                        End If
                    End If
                Else
                    ' This text matches the country case in TerminateWarrantyForProduct because
                    ' both concatenate the same ComputerProduct.CountryCode.
                    exitFunction = "Country: " & ComputerProduct.CountryCode
                End If
            End If
            If exitFunction = String.Empty Then
                ' Hard caps: once more than 20 entitlement queries or more than 20 reminders have
                ' been counted, the product is terminated.
                If CurrentProduct.ESCount > 20 Then
                    exitFunction = "Too many HPWSD calls"
                ElseIf CurrentProduct.ReminderCount > 20 Then
                    exitFunction = "Too many reminders"
                End If
            End If

            If exitFunction = String.Empty Then
                If CurrentProduct.Warranty IsNot Nothing Then
                    ' A care pack ends offers unless the PC is out of warranty. A PC whose start
                    ' date has year 1 (unset) is terminated. A monitor is terminated when the PC
                    ' itself has a care pack.
                    If CurrentProduct.Warranty.carePackFound AndAlso Not CurrentProduct.Warranty.IsPCInOOW Then
                        exitFunction = "Care pack detected"
                    ElseIf CurrentProduct.IsPCProduct Then
                        If CurrentProduct.Warranty.WarrantyStartDate.Year = 1 Then exitFunction = "invalid WSD/BOD"
                    ElseIf CurrentProduct.ProductLineGroup = "MON" AndAlso ComputerProductInst.Warranty.carePackFound Then
                        exitFunction = "PC Care pack detected"
                    End If
                End If
            End If

            If exitFunction = String.Empty Then
                ' These three cases postpone rather than terminate. SetFutureCampaignTask
                ' registers a later run, and the "postpone" text keeps the termination below from
                ' running.
                If CurrentProduct.IsObsolete Then
                    SetFutureCampaignTask(CurrentProduct, "Product Obsolete")
                    exitFunction = "postpone"
                Else
                    ' The missing-link check is skipped for a PC out of warranty.
                    If Not CurrentProduct.Warranty.IsPCInOOW Then
                        If CurrentProduct.IsCarepackNotFound Then
                            SetFutureCampaignTask(CurrentProduct, "No carepack link found")
                            exitFunction = "postpone"
                        End If
                    End If
                    If exitFunction = String.Empty Then
                        If Not CurrentProduct.CarepackEnabled Then
                            SetFutureCampaignTask(CurrentProduct, "Carepack disabled")
                            exitFunction = "postpone"
                        End If
                    End If
                End If
            End If
        End If

        ' "postpone" means a task is already in place. Any other reason terminates the product and
        ' removes its tasks.
        If exitFunction <> String.Empty Then
            If exitFunction = "postpone" Then
                ' do nothing
            Else
                If debugLog.isDebug Then debugLog.debugMessage(exitFunction + ", terminating checker", debugLog.IndentType.None)

                TerminateWarrantyForProduct(exitFunction, CurrentProduct)
            End If
        ElseIf CurrentProduct.Warranty.IsPastEligibilityPeriod Then
            If debugLog.isDebug Then debugLog.debugMessage("Past expiry + " + CurrentProduct.Warranty.EligibilityPeriodDaysAfterExpiryForPW.ToString + "days", debugLog.IndentType.None)
            SetFutureCampaignTask(CurrentProduct, "Past grace period")
        Else ' Part of check on if warrantyinfo-> outofgracePeriod
            Try
                Dim optedIn As Boolean
                optedIn = Common.OptedIn

                ' Attached devices need both the general and the R6 opt-in. The PC needs only the
                ' general one.
                If CurrentProduct.IsAttachedProduct Then optedIn = (Common.R6OptedIn And Common.OptedIn)

                If optedIn Then
                    If debugLog.isDebug Then debugLog.debugMessage("Already opted in", debugLog.IndentType.None)

                    ' Opted-in products skip the dialog: gates are checked, then entitlement is
                    ' queried and the reminder shown.
                    If ConnectivityCheck.isInternetConnected Then
                        ' Without a carepack link the reminder waits; SetupCPLinkUnavailableTask
                        ' retries in one day. A PC out of warranty does not wait.
                        If Not CurrentProduct.Warranty.IsPCInOOW AndAlso CurrentProduct.NeedToPullCarepackLink Then
                            SetupCPLinkUnavailableTask()
                            Return ' skip the current reminder, dialog should show up only when carepack link is available. This is to support purchases from MSN scenario
                        End If

                        If debugLog.isDebug Then debugLog.debugMessage("internet connected", debugLog.IndentType.None)

                        ' Passing true lets the final reminders go ahead even while the GARRIRA
                        ' process runs.
                        exitFunction = CheckGatingConditions(True)
                        If exitFunction = String.Empty Then exitFunction = QueryAndProcessTimingLogic(False)
                    Else
                        ' Offline opted-in runs retry in one hour without showing anything.
                        SetupInternetUnavailableTask(New TimeSpan(1, 0, 0))
                        Return
                    End If
                Else
                    If debugLog.isDebug Then debugLog.debugMessage("Not opted in so far", debugLog.IndentType.None)

                    ' OptIn logic
                    Dim daysAfterBOD As Long = DateDiff(DateInterval.Day, CurrentProduct.Warranty.WarrantyStartDate, Now())

                    If debugLog.isDebug Then debugLog.debugMessage("currentProduct.WarrantyInformation.warrantyStartDate = " & CurrentProduct.Warranty.WarrantyStartDate & "; daysAfterBOD=" & daysAfterBOD.ToString, debugLog.IndentType.None)

                    ' daysAfterBOD counts days from warranty start to now. Example: a start 10
                    ' days ago and a first-reminder threshold of 14 gives 10. That is too early,
                    ' so a task is set for start plus 14 days at the current time of day instead
                    ' of prompting.
                    If daysAfterBOD >= CurrentProduct.Warranty.DaysAfterBODFor1stReminder Then
                        ' Offline at the time of the first reminder: retry in one hour before any
                        ' window is created.
                        If ConnectivityCheck.isInternetConnected Then
                            If Not CurrentProduct.Warranty.IsPCInOOW AndAlso CurrentProduct.NeedToPullCarepackLink Then
                                SetupCPLinkUnavailableTask()
                                Return ' skip the current reminder, dialog should show up only when carepack link is available. This is to support purchases from MSN scenario
                            End If

                            ' Created before the dialog. ExpireOnOptIn sets it back to Nothing
                            ' when it gives up for lack of internet, and a logoff during the modal
                            ' dialog discards it just below.
                            StatusWindow = New ReminderStatus()
                            exitFunction = ExpireOnOptIn()
                            If WindowsEnding Then
                                StatusWindow = Nothing
                                Return
                            End If

                            If exitFunction = String.Empty Then
                                Dim tempTextBlock As New dummy

                                ' The window first shows the loading state. DoEvents lets it paint
                                ' before the blocking query runs.
                                CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.WaitLoading
                                UpdateStatusWindow(True)
                                StatusWindow.Show()
                                Forms.Application.DoEvents()

                                If ConnectivityCheck.isInternetConnected Then
                                    If debugLog.isDebug Then debugLog.debugMessage("internet connected", debugLog.IndentType.None)

                                    exitFunction = QueryAndProcessTimingLogic(True)
                                Else
                                    ' Still offline: wait on the window for up to 60 minutes. If
                                    ' the wait ended through logoff, or because the user closed
                                    ' the window, return with no task. Otherwise retry in one day
                                    ' and turn the open window into an error message.
                                    If WaitForInternetAvailability() Then
                                        If debugLog.isDebug Then debugLog.debugMessage("internet connected", debugLog.IndentType.None)

                                        exitFunction = QueryAndProcessTimingLogic(True)
                                    Else
                                        If WindowsEnding Then
                                            Return
                                        ElseIf StatusWindow IsNot Nothing AndAlso Not StatusWindow.IsLoaded Then
                                            Return
                                        Else
                                            SetupInternetUnavailableTask(New TimeSpan(1, 0, 0, 0))
                                            exitFunction = "postpone"

                                            CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.ErrorMessage
                                            UpdateStatusWindow(True)

                                            If debugLog.isDebug Then debugLog.debugMessage("no internet", debugLog.IndentType.None)
                                        End If
                                    End If
                                End If
                                tempTextBlock = Nothing
                            End If
                        Else
                            SetupInternetUnavailableTask(New TimeSpan(1, 0, 0))
                            Return
                        End If
                    Else
                        ' Too early for the first reminder. Schedule it at the start date plus the
                        ' threshold under the task name OptInTask.
                        SetReminderAfterBOD(CurrentProduct.Warranty.DaysAfterBODFor1stReminder, , "OptInTask")
                        Return
                    End If
                End If
            Catch ex As Exception
                If debugLog.isDebug Then debugLog.debugMessage("Exception in main loop: " & ex.Message, debugLog.IndentType.None)
            End Try

            ' A care pack found by the query in this run still terminates the product, unless the
            ' PC is out of warranty.
            If exitFunction = String.Empty Then
                If CurrentProduct.Warranty.carePackFound AndAlso Not CurrentProduct.Warranty.IsPCInOOW Then
                    exitFunction = "Care pack detected"
                    TerminateWarrantyForProduct(exitFunction, CurrentProduct)
                End If
            Else
                ' A status window the user already closed is dropped, so Application_Exit skips
                ' the reminder count and backup removal for it.
                If StatusWindow IsNot Nothing AndAlso Not StatusWindow.IsLoaded Then StatusWindow = Nothing

                If exitFunction = "postpone" Then
                    If debugLog.isDebug Then debugLog.debugMessage("Check has been postponed, exiting", debugLog.IndentType.None)
                Else
                    TerminateWarrantyForProduct(exitFunction, CurrentProduct)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Worker-thread body that fills the PC's AttachedProducts from the device scan. Exceptions are
    ''' caught here because an unhandled exception on a worker thread would end the whole process.
    ''' </summary>
    Private Sub RunDeviceScan()
        Try
            DeviceEnumerator.GetAttachedProductsListFromDeviceScan(Common.AppPath, ComputerProductInst.AttachedProducts)
        Catch ex As Exception
            If debugLog.isDebug Then debugLog.debugMessage("PerformDeviceScanAndScheduleTasks: exception in GetAttachedProductsListFromDeviceScan: " & ex.Message, debugLog.IndentType.None)
        End Try
    End Sub
    ''' <summary>
    ''' Runs the scan on a worker thread while this thread polls. Then, on the weekly R6 run only,
    ''' it keeps the weekly scan in place and registers one task per eligible printer and monitor,
    ''' each date spaced by GetNextLegitimateDateTimeForProduct. A fresh ComputerProduct is built
    ''' first, and the scan writes into its AttachedProducts.
    ''' </summary>
    Private Sub PerformDeviceScanAndScheduleTasks()
        Dim deviceScanThread As New System.Threading.Thread(AddressOf RunDeviceScan)
        Dim waitMin As Integer = 0

        ComputerProductInst = New ComputerProduct()
        deviceScanThread.Start()

        If debugLog.isDebug Then debugLog.debugMessage("Waiting for device scan to complete...", debugLog.IndentType.None)

        ' The first check comes after two seconds, then one check per second.
        ConnectivityCheck.yieldedDelay(2000)
        If debugLog.isDebug Then debugLog.debugMessage("deviceScanThread.ThreadState after 2 secs=" & deviceScanThread.ThreadState.ToString, debugLog.IndentType.None)

        ' Unstarted, Running and WaitSleepJoin count as still scanning. Any other state, such as
        ' Stopped, ends the wait.
        While (deviceScanThread.ThreadState = System.Threading.ThreadState.Running Or deviceScanThread.ThreadState = System.Threading.ThreadState.Unstarted Or deviceScanThread.ThreadState = System.Threading.ThreadState.WaitSleepJoin)
            ConnectivityCheck.yieldedDelay(1000)
            waitMin += 1
            ' waitMin counts one-second polls, so 600 is about ten minutes. From then on each
            ' further poll tries to kill the device-detection process and waits two more seconds
            ' until the worker thread stops. Kill failures are ignored.
            If waitMin >= 600 Then
                If debugLog.isDebug Then debugLog.debugMessage("Device scan didn't finish within 10 mins, terminating HPDeviceDetection3", debugLog.IndentType.None)
                Try
                    Dim wmiProcesses() As Process
                    wmiProcesses = Process.GetProcessesByName("HPDeviceDetection3")
                    wmiProcesses(0).Kill()
                    Common.AppInstance.MetricsObj.AddErrorInfo(3, "1")
                Catch ex As Exception
                    ' do nothing
                End Try
                ConnectivityCheck.yieldedDelay(2000)
            End If
        End While

        If debugLog.isDebug Then debugLog.debugMessage("After device scan complete", debugLog.IndentType.None)

        If ComputerProductInst.AttachedProducts Is Nothing Then
            If debugLog.isDebug Then debugLog.debugMessage("PerformDeviceScanAndScheduleTasks: No devices detected or error in detection", debugLog.IndentType.None)
        End If

        ' Only the weekly R6 run schedules per-device tasks. The DORDALIO-triggered scan only
        ' enumerates.
        If CommandLineOptions.ExecutionMode = CommandLineOptions.ExecutionModeType.WeeklyScanForR6 And warrantyInfo.IsCountryForR6() Then
            ' With KillR6Offers set, the R6 tasks are removed and no device is scheduled.
            If Common.KillR6Offers Then
                Common.RemoveR6Tasks()
            Else
                ' Keeps the weekly scan task in place before per-device scheduling.
                RegisterWeeklyDeviceScan()
                If ComputerProductInst.AttachedProducts.Count > 0 Then
                    Try
                        If debugLog.isDebug Then debugLog.debugMessage("Checking attached products and scheduling task where appropriate", debugLog.IndentType.Indent)

                        Dim legitimateProductsForOffer As New Collection

                        ' Printers are added before monitors, so the loop below picks dates for
                        ' printers first.
                        AddGroupMatchingProductsToList(legitimateProductsForOffer, "PRN")
                        AddGroupMatchingProductsToList(legitimateProductsForOffer, "MON")

                        For Each product As AttachedDevice In legitimateProductsForOffer
                            ' No preferred date is passed. The result is the next slot at least
                            ' the buffer away from the other products' task dates, or 30 minutes
                            ' from now when none are set.
                            Dim triggerDate As DateTime = GetNextLegitimateDateTimeForProduct(product)
                            Dim taskParamsR6 As String = Common.WarrantyTaskSwitch(product)
                            Dim taskDescriptionR6 As String = Common.AppProductName + ": " + "Initial task"
                            Dim taskTriggerSpan As New System.TimeSpan()

                            If debugLog.isDebug Then debugLog.debugMessage("Next legitimate task date : " & triggerDate, debugLog.IndentType.None)

                            ' Initialize runs only for devices whose task was registered.
                            If TaskCreator.RegisterTask(Common.WarrantyTaskName(product), taskDescriptionR6, taskParamsR6, taskTriggerSpan, triggerDate, False, False) Then product.Initialize()
                        Next

                        If debugLog.isDebug Then debugLog.debugMessage("End of legitimate products loop", debugLog.IndentType.Outdent)
                    Catch ex As Exception
                        If debugLog.isDebug Then debugLog.debugMessage("Exception in PerformDeviceScanAndScheduleTasks: " & ex.Message, debugLog.IndentType.Outdent)
                    End Try
                Else
                    If debugLog.isDebug Then debugLog.debugMessage("No eligible products found for scheduling tasks", debugLog.IndentType.None)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Adds devices of one product line group that are eligible, not terminated and have no task
    ''' date yet (year 1 marks an unset date), keyed by serial. A duplicate serial makes
    ''' Collection.Add throw. The catch logs it, and the rest of that group is skipped.
    ''' </summary>
    Private Sub AddGroupMatchingProductsToList(ByRef legitimateProductsForOffer As Collection, ByVal group As String)
        Try
            For Each prod As GenericProductBase In ComputerProductInst.AttachedProducts
                If prod.ProductLineGroup = group Then
                    If debugLog.isDebug Then debugLog.debugMessage(prod.ProductType + "(" + prod.ProductName + ":" + prod.SerialNumber + "): IsObsolete = " + prod.IsObsolete.ToString + "; IsTerminated = " + prod.IsTerminated.ToString + "; CarepackLink = " + prod.CarepackLink + "; CurrentScheduledTask = " + prod.CurrentScheduledTask + "; warrantyInfo.IsCountryForR6() = " + warrantyInfo.IsCountryForR6.ToString, debugLog.IndentType.None)

                    If prod.IsEligbleForOffers Then
                        If prod.NextScheduledTaskDate.Year = 1 AndAlso Not prod.IsTerminated Then
                            legitimateProductsForOffer.Add(prod, prod.SerialNumber)
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            If debugLog.isDebug Then debugLog.debugMessage("Exception in AddGroupMatchingProductsToList: " & ex.Message, debugLog.IndentType.None)
        End Try
    End Sub
    ''' <summary>
    ''' Adds fromProduct's next task date to the sorted list when it matters for forProduct. With no
    ''' preferred date it is always added; otherwise only when it lies within forProduct's buffer
    ''' days of the preferred date, before or after. Example: buffer 7 and preferred day 20; a task
    ''' on day 15 (5 days off) is added, one on day 30 (10 days off) is not. Products without a
    ''' scheduled date are skipped.
    ''' </summary>
    Private Sub AddToListIfNextScheduledDateIfWithinBuffer(ByRef sortedListOfDates As SortedList, ByVal forProduct As GenericProductBase, ByVal preferredDate As DateTime, ByVal fromProduct As GenericProductBase)
        If fromProduct.NextScheduledTaskDate.Year = 1 Then Exit Sub ' base case

        Dim withinBuffer As Boolean = False
        If preferredDate.Year = 1 Then
            withinBuffer = True
        Else
            Dim daysToPreferredDate As Long = DateDiff(DateInterval.Day, fromProduct.NextScheduledTaskDate, preferredDate)
            ' Absolute value, so dates before and after the preferred date are treated alike.
            If daysToPreferredDate < 0 Then daysToPreferredDate = 0 - daysToPreferredDate

            If daysToPreferredDate <= GetBufferDaysFor(forProduct) Then withinBuffer = True
        End If

        If withinBuffer Then Common.AddToSortedListBasedOnDates(sortedListOfDates, fromProduct.NextScheduledTaskDate, fromProduct.NextScheduledTaskDate)
    End Sub
    ''' <summary>
    ''' Picks a run date for the product that stays at least the buffer (7 or 30 days, from
    ''' GetBufferDaysFor) away from the task dates of the PC and attached devices. It starts from
    ''' the preferred date or, if none is given, 30 minutes from now. Dates are collected before
    ''' that default is applied, so with no preferred date every scheduled date counts. Second holds
    ''' the index of the latest collected date.
    ''' </summary>
    Private Function GetNextLegitimateDateTimeForProduct(ByVal product As GenericProductBase, Optional ByVal preferredEarliestDate As Date = Nothing) As Date
        Dim Second As Integer
        Dim datesListForAllAttachedProducts As New SortedList
        Dim bufferDays As Integer = GetBufferDaysFor(product)

        If debugLog.isDebug Then
            debugLog.debugMessage("GetNextLegitimateDateTimeForProduct: getting nearest next scheduled date for any product", debugLog.IndentType.None)
        End If

        ' The PC's own task date counts too, so devices are spaced from it as well.
        AddToListIfNextScheduledDateIfWithinBuffer(datesListForAllAttachedProducts, product, preferredEarliestDate, ComputerProductInst)

        For Each prod As GenericProductBase In ComputerProductInst.AttachedProducts
            AddToListIfNextScheduledDateIfWithinBuffer(datesListForAllAttachedProducts, product, preferredEarliestDate, prod)
        Next

        If datesListForAllAttachedProducts.Count > 0 Then
            If preferredEarliestDate.Year = 1 Then preferredEarliestDate = Date.Now.Add(New TimeSpan(0, 30, 0))
            Second = datesListForAllAttachedProducts.Count - 1
            ' Example for case 1: buffer 7, preferred day 1 and earliest collected date day 10.
            ' The gap is 9, which is at least 7, so day 1 is returned.
            If DateDiff(DateInterval.Day, preferredEarliestDate, CDate(datesListForAllAttachedProducts.GetByIndex(0))) >= bufferDays Then ' case 1, the preferred date comes before the earliest date in the map; no need to change current date
                ' do nothing
            ElseIf DateDiff(DateInterval.Day, CDate(datesListForAllAttachedProducts.GetByIndex(Second)), preferredEarliestDate) >= bufferDays Then  ' case 2, current date comes after the latest date in the map
                ' Example for case 2: buffer 7, latest collected date day 10 and preferred day 18.
                ' The gap is 8, so the latest date plus 7, day 17, is returned.
                Return datesListForAllAttachedProducts.GetByIndex(Second).Add(New TimeSpan(bufferDays, 0, 0, 0))
            Else ' case 3, current date is somewhere in between. 
                ' Case 3 walks the dates in ascending order. Whenever the candidate is less than
                ' the buffer before a date, or after it, the candidate moves to that date plus the
                ' buffer. Example: buffer 7, preferred day 5, dates on day 3 and day 9. Day 3 is 2
                ' days before, so the candidate becomes day 10. Day 9 is then 1 day before it, so
                ' the result is day 16.
                Dim tempDate As Date = preferredEarliestDate
                For Each entry As DictionaryEntry In datesListForAllAttachedProducts
                    Dim scheduledDate As Date = CType(entry.Value, Date)
                    If DateDiff(DateInterval.Day, tempDate, scheduledDate) < bufferDays Then tempDate = scheduledDate.Add(New TimeSpan(bufferDays, 0, 0, 0))
                Next
                Return tempDate
            End If
        ElseIf preferredEarliestDate.Year = 1 Then
            Return Date.Now.Add(New TimeSpan(0, 30, 0))
        End If

        Return preferredEarliestDate
    End Function
    ''' <summary>
    ''' Spacing between tasks is 7 days when there is no warranty data, when the end date is unknown
    ''' (year 1) or while still in warranty. It is 30 days once the overall end date has passed.
    ''' </summary>
    Private Function GetBufferDaysFor(ByVal product As GenericProductBase) As Integer
        If product.Warranty Is Nothing Then Return 7
        If product.Warranty.overallWarrantyEndDate.Year = 1 OrElse Now() < product.Warranty.overallWarrantyEndDate Then Return 7 Else Return 30
    End Function
    ''' <summary>
    ''' Blocks on the status window until the internet is back, polling every 500 ms. It returns
    ''' False after 60 minutes or when yieldedDelay reports False. The window shows the waiting
    ''' state meanwhile and the loading state afterwards whatever the outcome, so a caller that
    ''' gives up must set the error state itself, as MainLogic does.
    ''' </summary>
    Private Function WaitForInternetAvailability() As Boolean
        Dim isInternetAvailable As Boolean = True

        If debugLog.isDebug Then debugLog.debugMessage("In waitForInternetAvailability", debugLog.IndentType.None)

        Dim internetQueryTimer As New Stopwatch()
        internetQueryTimer.Start()

        CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.WaitInternet
        UpdateStatusWindow(True)
        While Not ConnectivityCheck.isInternetConnected
            If Not ConnectivityCheck.yieldedDelay(500) Then
                isInternetAvailable = False
                Exit While
            End If

            ' Select Case with Case Is >= 60 works as a plain threshold on elapsed minutes.
            Select Case internetQueryTimer.Elapsed.TotalMinutes
                Case Is >= 60
                    If debugLog.isDebug Then debugLog.debugMessage("Timed out after " & internetQueryTimer.Elapsed.TotalSeconds.ToString & " seconds", debugLog.IndentType.None)

                    isInternetAvailable = False
                    Exit While
            End Select
        End While
        CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.WaitLoading
        UpdateStatusWindow(True)

        internetQueryTimer.Stop()
        internetQueryTimer = Nothing

        If debugLog.isDebug Then debugLog.debugMessage("Returning flag isInternetAvailable=" & isInternetAvailable.ToString, debugLog.IndentType.None)

        Return isInternetAvailable
    End Function
    ''' <summary>
    ''' Returns "postpone", after scheduling a retry, while the GARRIRA process runs or the user is in
    ''' a full-screen app; otherwise returns empty. With checkForFinalOfferPeriod, the last
    ''' reminders are not held back by GARRIRA: 30 days before expiry for in-warranty-only countries or
    ''' NA, or after the last post-warranty reminder day.
    ''' </summary>
    Private Function CheckGatingConditions(Optional ByVal checkForFinalOfferPeriod = False) As String
        ' GARRIRA counts as running when at least one process with that name exists.
        If Process.GetProcessesByName("GARRIRA").Length >= 1 Then
            Dim okToPostpone As Boolean = True

            ' The final-period exemption applies only when the caller asks for it and warranty
            ' data exists. It reads CurrentUIType and the status values left by the last timing
            ' calculation.
            If checkForFinalOfferPeriod AndAlso CurrentProduct.Warranty IsNot Nothing Then
                If CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.InWarranty Then
                    If CurrentProduct.Warranty.IsInwarrantyOnlyCountry() Or ComputerProduct.Region = "NA" Then
                        If CurrentProduct.Warranty.CurrentInWarrantyStatus = warrantyInfo.InWarrantyStatus.Day30BeforeED Then okToPostpone = False
                    End If
                ElseIf CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.PostWarranty Then
                    If CurrentProduct.Warranty.CurrentPostWarrantyStatus = warrantyInfo.PostWarrantyStatus.AfterLastReminderDay Then okToPostpone = False
                End If
            End If

            If okToPostpone Then
                If debugLog.isDebug Then debugLog.debugMessage("CurrentProduct.DORDALIOPostponeCount = " & CurrentProduct.DORDALIOPostponeCount.ToString, debugLog.IndentType.None)

                ' At most 5 postponements in a row for GARRIRA. Counts 0 to 4 postpone and become 1
                ' to 5; at 5 the count goes back to 0 and the reminder goes ahead.
                If CurrentProduct.DORDALIOPostponeCount >= 5 Then
                    CurrentProduct.DORDALIOPostponeCount = 0
                Else
                    CurrentProduct.DORDALIOPostponeCount += 1

                    If debugLog.isDebug Then debugLog.debugMessage("CurrentProduct.DORDALIOPostponeCount after incrementing = " & CurrentProduct.DORDALIOPostponeCount.ToString, debugLog.IndentType.None)

                    SetupDORDALIORunningTask()
                    Return "postpone"
                End If
            End If
        End If

        ' The full-screen check also runs when GARRIRA did not postpone. It has no counter, so it
        ' can postpone on every run and retries after one hour each time.
        If FullScreenMode.CheckFullScreen() Then
            SetupUserInFullScreenModeTask()
            Return "postpone"
        End If

        Return String.Empty
    End Function
    ''' <summary>
    ''' Shows the opt-in dialog modally once the gates pass and the internet is up, then turns the
    ''' answer into a reason. The result is "postpone" when the user chose not to send data or
    ''' userCosing is False, and empty otherwise. "Always use" together with userCosing records both
    ''' the general and the R6 opt-in, so later runs skip the dialog.
    ''' </summary>
    Private Function ExpireOnOptIn() As String
        If debugLog.isDebug Then debugLog.debugMessage("In expireOnOptIn", debugLog.IndentType.None)

        Dim exitFunction As String = CheckGatingConditions()

        If exitFunction = String.Empty Then
            If ConnectivityCheck.isInternetConnected Then
                If debugLog.isDebug Then debugLog.debugMessage("internet connected", debugLog.IndentType.None)

                If debugLog.isDebug Then debugLog.debugMessage("Showing optin dialog now", debugLog.IndentType.None)

                OptInDialog = New Optin()
                ' Records dialog 1 as last shown, with today's date and the current program
                ' version.
                SetLastDialog(1)
                CurrentWindow = OptInDialog
                UpdateOptinWindow()
                MetricsObj.AddTracking(1)
                OptInDialog.ShowDialog()

                ' Both postpone branches can apply on one close. The later SetFutureCampaignTask
                ' call then leaves its reason and code on the product.
                If OptInDialog.optDontSendData.IsChecked.GetValueOrDefault() Then
                    SetFutureCampaignTask(CurrentProduct, "User opted out")
                    exitFunction = "postpone"
                ElseIf OptInDialog.chkAlwaysUse.IsChecked.GetValueOrDefault() AndAlso OptInDialog.userCosing Then
                    Common.OptedIn = True
                    Common.R6OptedIn = True
                End If

                If Not OptInDialog.userCosing Then
                    SetFutureCampaignTask(CurrentProduct, "User closed optIn window")
                    exitFunction = "postpone"
                    MetricsObj.AddTracking(48)
                End If
                OptInDialog.Close()
                OptInDialog = Nothing
            Else
                ' Offline: retry in one hour and drop the status window MainLogic created, so
                ' nothing is shown.
                SetupInternetUnavailableTask(New TimeSpan(1, 0, 0))
                exitFunction = "postpone"
                StatusWindow = Nothing
            End If
        End If

        If debugLog.isDebug Then debugLog.debugMessage("returning " & exitFunction & " from expireOnOptIn", debugLog.IndentType.None)

        Return exitFunction
    End Function
    ''' <summary>
    ''' Sample UI helper: 0 opt-in, 1 status, 2 dashboard. Types 0 and 1 need the window that
    ''' SimulateUI created first; type 2 creates the dashboard itself.
    ''' </summary>
    Public Sub ShowWindow(ByVal windowType As Integer)
        If windowType = 0 Then
            OptInDialog.Show()
        ElseIf windowType = 1 Then
            StatusWindow.Show()
        ElseIf windowType = 2 Then
            ShowDashboard()
        End If
    End Sub
    ''' <summary>
    ''' Hides rather than closes, so ShowWindow can show the same window objects again. Type 2 needs
    ''' a dashboard that was already created.
    ''' </summary>
    Public Sub CloseUI(ByVal windowType As Integer)
        If windowType = 0 Then
            OptInDialog.Hide()
        ElseIf windowType = 1 Then
            StatusWindow.Hide()
        ElseIf windowType = 2 Then
            DashboardWindow.Hide()
        End If
    End Sub
    ''' <summary>
    ''' Queries entitlement for the current product (and, on the R6 opt-in path, for other devices
    ''' in one batch), maps errors to a reason, runs the timing rules and decides whether to show
    ''' the status window. followingOptin is True right after the opt-in dialog, when the window is
    ''' already up in the loading state. It is False for opted-in runs, which re-check the gates
    ''' before showing anything.
    ''' </summary>
    Private Function QueryAndProcessTimingLogic(ByVal followingOptin As Boolean) As String
        Dim showStatusNow As Boolean
        Dim exitFunction As String = String.Empty

        If debugLog.isDebug Then debugLog.debugMessage("Entetred QueryAndProcessTimingLogic", debugLog.IndentType.Indent)

        ' A missing product number is looked up once. If it is still empty, the reason is set, but
        ' the query can still run for other serials.
        If CurrentProduct.ProductNumber = String.Empty Then CurrentProduct.PerformProductIDLookup()
        If CurrentProduct.ProductNumber = String.Empty Then
            exitFunction = "ProductNumber not found"
            ShowErrorStatus = True
        End If

        Dim otherSerials As String
        otherSerials = String.Empty
        ' Batch query on the R6 opt-in path. Each other eligible, unterminated device without
        ' entitlement data is appended as a "serial productNumber" line. Devices with serials
        ' longer than 10 characters get a second line with the first 10 characters. The PC gets
        ' its own query first when the current product is a device.
        If warrantyInfo.IsCountryForR6() And followingOptin Then
            If CurrentProduct.IsAttachedProduct AndAlso ComputerProductInst.Warranty IsNot Nothing AndAlso Not ComputerProductInst.IsEntitlementAvailable AndAlso ComputerProductInst.IsEligbleForOffers AndAlso Not ComputerProductInst.IsTerminated Then
                ComputerProductInst.ESCount += 1
                ComputerProductInst.Warranty.RunESQuery("")
                ComputerProductInst.Warranty.parseEntitlement("")
            End If
            For Each prod As AttachedDevice In ComputerProductInst.AttachedProducts
                If prod IsNot CurrentProduct AndAlso Not prod.IsEntitlementAvailable AndAlso prod.IsEligbleForOffers AndAlso Not prod.IsTerminated Then
                    otherSerials = otherSerials & prod.SerialNumber & " " & prod.ProductNumber & vbCrLf
                    If prod.SerialNumber.Length > 10 Then
                        ' Only these long-serial devices have their query count increased here.
                        prod.ESCount += 1
                        otherSerials = otherSerials & prod.SerialNumber.Substring(0, 10) & " " & prod.ProductNumber & vbCrLf
                    End If
                End If
            Next
        End If
        If otherSerials <> String.Empty OrElse CurrentProduct.ProductNumber <> String.Empty Then
            Dim esQueryError As Boolean = False

            ' The current product's query count grows even when only other serials are sent. Past
            ' 20, MainLogic stops offering.
            CurrentProduct.ESCount += 1
            If CurrentProduct.Warranty.RunESQuery(otherSerials) Then
                If debugLog.isDebug Then debugLog.debugMessage("ES query success", debugLog.IndentType.None)

                ' Other devices parse the shared reply only when they were included in the
                ' request.
                If otherSerials <> String.Empty Then
                    For Each prod As AttachedDevice In ComputerProductInst.AttachedProducts
                        If prod IsNot CurrentProduct AndAlso prod.Warranty IsNot Nothing Then prod.Warranty.parseEntitlement("")
                    Next
                End If

                If CurrentProduct.Warranty.parseEntitlement("") Then
                    If debugLog.isDebug Then debugLog.debugMessage("xml parsed successfully", debugLog.IndentType.None)
                    If debugLog.isDebug Then debugLog.debugMessage("warrantyInfo:" + vbCrLf + CurrentProduct.Warranty.ToString, debugLog.IndentType.None)
                    ' A parsed reply can still carry service errors, which ExpireOnESErrors turns
                    ' into a postpone or termination reason.
                    exitFunction = ExpireOnESErrors()
                    If exitFunction <> String.Empty Then ShowErrorStatus = True
                Else
                    esQueryError = True
                End If
            Else
                esQueryError = True
            End If

            If esQueryError Then
                ' A failed query terminates only when a product number was sent. With only other
                ' serials it just raises the error flag.
                If CurrentProduct.ProductNumber <> String.Empty Then exitFunction = "HPWSD failure"
                ShowErrorStatus = True
            End If

            ' Details are posted whenever the error flag is set, including a flag left by an
            ' earlier call in this process.
            If ShowErrorStatus Then PostESFailureInfoToIISLog(CurrentProduct, followingOptin)
        End If

        showStatusNow = True

        ' Timing rules run only when no reason exists yet. They may clear showStatusNow and
        ' register a reminder task.
        If exitFunction = String.Empty Then exitFunction = ExpireOnTimingLogic(followingOptin, showStatusNow)

        If debugLog.isDebug Then debugLog.debugMessage("currentUIType=" & CurrentProduct.Warranty.CurrentUIType.ToString & "; currentInWarrantyStatus=" & CurrentProduct.Warranty.CurrentInWarrantyStatus.ToString & "; currentPostWarrantyStatus=" & CurrentProduct.Warranty.CurrentPostWarrantyStatus.ToString, debugLog.IndentType.None)

        ' Scheduled runs stay silent when a care pack is present and the PC is in warranty.
        If Not followingOptin AndAlso CurrentProduct.Warranty.carePackFound AndAlso Not CurrentProduct.Warranty.IsPCInOOW Then showStatusNow = False

        ' Errors become an error message, but the window is shown only on the opt-in path, where
        ' it is already visible.
        If ShowErrorStatus Then
            CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.ErrorMessage
            If Not followingOptin Then showStatusNow = False
        End If

        If showStatusNow Then
            If Not followingOptin Then
                ' Scheduled runs check GARRIRA and full screen again just before showing; opt-in runs
                ' already passed this gate.
                exitFunction = CheckGatingConditions(True)
                If exitFunction <> String.Empty Then showStatusNow = False
            End If

            If showStatusNow Then
                ' Products with dynamic discounts or a required link refresh their carepack data
                ' when nothing is cached (empty text and unset expiry) or when the campaign
                ' differs from the initial one. PCs with upgrade offers then rerun the timing
                ' rules, which can clear showStatusNow again.
                If CurrentProduct.Warranty.IsForDynamicDiscount OrElse CurrentProduct.MustPullCarepackLink Then
                    If (CurrentProduct.DiscountText = String.Empty AndAlso CurrentProduct.DiscountExpiryDate.Year = 1) OrElse CurrentProduct.Warranty.InitialCampaignCode <> CurrentProduct.Warranty.CampaignCode Then
                        CurrentProduct.UpdateCarepackInfo()
                        If CurrentProduct.Warranty.IsPCForUpgradeOffers Then exitFunction = ExpireOnTimingLogic(followingOptin, showStatusNow)
                    End If
                End If

                ' UpdateStatusWindow returns whether the window is new, or True after opt-in. A
                ' window already open on a scheduled run is refreshed but not shown again or
                ' counted.
                If showStatusNow Then showStatusNow = UpdateStatusWindow(followingOptin)

                If showStatusNow Then
                    StatusWindow.Show()
                    Forms.Application.DoEvents()

                    Try
                        ' Metrics for a shown window: the UI type and an internal status code.
                        ' In-warranty types use the in-warranty status as is; other types use the
                        ' post-warranty status plus 6. Example: a post-warranty status of 2 gives
                        ' code 8 and tracking id 18.
                        If CurrentProduct.Warranty.CurrentUIType >= 1 Then
                            Dim internalStatusCode As Integer = 0
                            If CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.InWarranty Or CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.InWarrantyStatusOnly Then
                                internalStatusCode = CurrentProduct.Warranty.CurrentInWarrantyStatus
                            Else
                                internalStatusCode = CurrentProduct.Warranty.CurrentPostWarrantyStatus + 6
                            End If
                            If MetricsObj IsNot Nothing Then
                                MetricsObj.AddDiagnosticInfo(CurrentProduct.ProductBaseMetricsIndex + 0, CurrentProduct.Warranty.CurrentUIType)
                                ' UI types above 5 fold into two tracking ids, by pairs. Lower
                                ' types use their value plus one.
                                If CurrentProduct.Warranty.CurrentUIType > 5 Then
                                    If CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.SecondCP Or CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.OutOfWarranty Then
                                        MetricsObj.AddTracking(8)
                                    ElseIf CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.SecondCPStatusOnly Or CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.OOWStatusOnly Then
                                        MetricsObj.AddTracking(9)
                                    End If
                                Else
                                    MetricsObj.AddTracking(CurrentProduct.Warranty.CurrentUIType + 1)
                                End If
                                MetricsObj.AddDiagnosticInfo(CurrentProduct.ProductBaseMetricsIndex + 1, internalStatusCode)
                                MetricsObj.AddTracking(10 + internalStatusCode)
                            End If
                        End If
                    Catch ex As Exception
                        If debugLog.isDebug Then debugLog.debugMessage("Exception in queryAndProcessTimingLogic posting metrics : " & ex.Message, debugLog.IndentType.None)
                    End Try
                End If
            End If
        End If

        ' A care pack replaces any earlier reason, including "postpone", unless the PC is out of
        ' warranty.
        If CurrentProduct.Warranty.carePackFound AndAlso Not CurrentProduct.Warranty.IsPCInOOW Then
            exitFunction = "Care pack detected"
        End If

        Return exitFunction
    End Function
    ''' <summary>
    ''' Recomputes warranty period states and applies country and campaign rules for PCs and, in R6
    ''' countries, attached devices; other products pass through with an empty reason. It returns
    ''' "postpone" after registering a future campaign task, a country reason for ineligible
    ''' countries, or empty to continue. Where the rules defer the reminder, it clears the caller's
    ''' showStatusNow. Exceptions are logged, and the reason built so far is returned.
    ''' </summary>
    Private Function ExpireOnTimingLogic(ByVal followingOptin As Boolean, ByRef showStatusNow As Boolean) As String
        Dim exitFunction As String = String.Empty

        Try
            CurrentProduct.Warranty.SetWarrantyPeriodStates()
            ' On the R6 opt-in path the PC and the other devices get fresh states too, after the
            ' batch query above.
            If warrantyInfo.IsCountryForR6() And followingOptin Then
                If CurrentProduct.IsAttachedProduct AndAlso ComputerProductInst.Warranty IsNot Nothing Then ComputerProductInst.Warranty.SetWarrantyPeriodStates()
                For Each prod As AttachedDevice In ComputerProductInst.AttachedProducts
                    If prod IsNot CurrentProduct AndAlso prod.Warranty IsNot Nothing Then prod.Warranty.SetWarrantyPeriodStates()
                Next
            End If

            If CurrentProduct.IsPCProduct OrElse (CurrentProduct.IsAttachedProduct AndAlso warrantyInfo.IsCountryForR6) Then
                If warrantyInfo.IsValidCountryForOffers("") Then
                    ' Before the fourth day after the start date, a scheduled run defers to the
                    ' first-reminder date. The opt-in path still shows the window.
                    If CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.InWarranty And CurrentProduct.Warranty.CurrentInWarrantyStatus = warrantyInfo.InWarrantyStatus.DayBefore4thAfterBOD Then
                        If Not followingOptin Then
                            showStatusNow = False
                            SetReminderAfterBOD(CurrentProduct.Warranty.DaysAfterBODFor1stReminder)
                        End If
                    Else
                        Dim changeInCampaignReason As String = "Unknown"
                        Select Case CurrentProduct.Warranty.CurrentUIType
                            Case WarrantyWindow.StatusType.PostWarranty
                                If CurrentProduct.Warranty.IsLongPostWarrantyCountry AndAlso CurrentProduct.Warranty.CurrentPostWarrantyStatus = warrantyInfo.PostWarrantyStatus.Day15BeforeED Then ' if user opened up browser between 29th and 30th day, and completed entitlement after unqualifying third campaign to qualifying first campaign
                                    ' ok to show the dialog if entitlement wasn't done before.
                                    If Not followingOptin OrElse Not CurrentProduct.IsEntitlementAvailable Then
                                        ' Deferred to the expiry date on scheduled runs, and on
                                        ' the opt-in path when no entitlement data is available.
                                        showStatusNow = False
                                        SetReminderOnExpiry(CurrentProduct, False)
                                    End If
                                End If
                            ' Status-only in warranty: in-warranty-only countries postpone to a
                            ' future campaign; post-warranty-only countries move to 60 days before
                            ' expiry; APJ in-warranty-only countries postpone. Other countries
                            ' continue.
                            Case WarrantyWindow.StatusType.InWarrantyStatusOnly
                                If CurrentProduct.Warranty.IsInwarrantyOnlyCountry Then
                                    changeInCampaignReason = "Too close to expiry"
                                    exitFunction = "postpone"
                                ElseIf CurrentProduct.Warranty.IsPostWarrantyOnlyCountry Then
                                    SetReminderBeforeExpiry(60, CurrentProduct)
                                    If Not followingOptin Then showStatusNow = False
                                ElseIf ComputerProduct.Region.StartsWith("APJ") Then
                                    If CurrentProduct.Warranty.IsInwarrantyOnlyAPJCountry Then
                                        changeInCampaignReason = "No offer within 60d from expiry"
                                        exitFunction = "postpone"
                                    End If
                                End If
                            ' Status-only and later campaigns continue only for printers in those
                            ' campaigns or PCs out of warranty; everything else postpones. The
                            ' reason stays "Unknown" when neither the past-expiry nor the
                            ' grace-period condition matches.
                            Case WarrantyWindow.StatusType.PostWarrantyStatusOnly, WarrantyWindow.StatusType.SecondCP, WarrantyWindow.StatusType.OutOfWarranty, WarrantyWindow.StatusType.SecondCPStatusOnly, WarrantyWindow.StatusType.OOWStatusOnly
                                If Not CurrentProduct.Warranty.IsPrinterInPw2ndCPOrOOW AndAlso Not CurrentProduct.Warranty.IsPCInOOW Then
                                    exitFunction = "postpone"
                                    If CurrentProduct.Warranty.IsInwarrantyOnlyCountry Then
                                        changeInCampaignReason = "Past expiry"
                                    ElseIf CurrentProduct.Warranty.CurrentPostWarrantyStatus = warrantyInfo.PostWarrantyStatus.AfterGracePeriod OrElse CurrentProduct.Warranty.CurrentSecondCPtatus = warrantyInfo.SecondCPStatus.AfterGracePeriod OrElse CurrentProduct.Warranty.CurrentOOWStatus = warrantyInfo.OOWWStatus.AfterGracePeriod Then
                                        changeInCampaignReason = "Past grace period"
                                    End If
                                End If
                        End Select
                        ' The reason picks the PostponeCode in SetFutureCampaignTask, and
                        ' "Unknown" matches none of its cases.
                        If exitFunction = "postpone" Then SetFutureCampaignTask(CurrentProduct, changeInCampaignReason)
                    End If
                Else
                    ' Ineligible country: this text terminates the product in MainLogic and
                    ' UpdateCountryCodeInUI.
                    exitFunction = "Country: " & ComputerProduct.CountryCode
                End If
            End If
            ' Any reason silences a scheduled run. On the opt-in path the window stays visible.
            If exitFunction <> String.Empty AndAlso Not followingOptin Then showStatusNow = False

        Catch ex As Exception
            If debugLog.isDebug Then debugLog.debugMessage("Exception in ExpireOnTimingLogic: " + ex.Message, debugLog.IndentType.None)
        End Try

        Return exitFunction
    End Function
    ''' <summary>
    ''' Sets up the weekly scan in R6 countries when KillR6Offers is off. An already enabled scan
    ''' only goes through TaskCreator.FixDeviceScanBug. Otherwise a 7-day task with /DeviceScanR6 is
    ''' registered, and the enabled flag and task name are stored only if registration succeeded.
    ''' </summary>
    Private Sub RegisterWeeklyDeviceScan()
        If debugLog.isDebug Then debugLog.debugMessage("Entered RegisterWeeklyDeviceScan", debugLog.IndentType.Indent)

        If warrantyInfo.IsCountryForR6 Then
            If Not Common.KillR6Offers Then
                If Common.IsWeeklyScanEnabled Then
                    TaskCreator.FixDeviceScanBug()
                Else
                    If debugLog.isDebug Then debugLog.debugMessage("Scheduling weekly scan", debugLog.IndentType.None)

                    Dim taskName As String = "WarrantyChecker_DeviceScan"
                    Dim taskDescription As String = Common.AppProductName + ": " + "Weekly device scan"
                    Dim taskParams As String = "/DeviceScanR6"
                    Dim taskTriggerSpan As New System.TimeSpan(7, 0, 0, 0)

                    If TaskCreator.RegisterTask(taskName, taskDescription, taskParams, taskTriggerSpan, Date.MinValue, True, False) Then
                        Common.CurrentDeviceScanTask = "WeeklyDeviceScan"
                        Common.IsWeeklyScanEnabled = True
                    End If
                End If
            End If
        Else
            If debugLog.isDebug Then debugLog.debugMessage("Country not applicable for weekly device scan: " & ComputerProduct.CountryCode, debugLog.IndentType.None)
        End If

        If debugLog.isDebug Then debugLog.debugMessage("Exiting RegisterWeeklyDeviceScan", debugLog.IndentType.Outdent)
    End Sub
    ''' <summary>
    ''' Records which dialog was last shown and under which program version; index 0 leaves the
    ''' stored date alone. Callers here pass 1 for opt-in, 2 for status-only, 3 for an offer and 10
    ''' for an error window.
    ''' </summary>
    Private Sub SetLastDialog(ByVal dialogIndex As Integer)
        CurrentProduct.LastDialog = dialogIndex
        If dialogIndex <> 0 Then
            CurrentProduct.LastDialogDate = Date.Now
        End If
        CurrentProduct.LastDialogVersion = Common.Version
    End Sub
    ''' <summary>
    ''' Schedules the product's task at its warranty start date plus daysFromBOD, at today's time of
    ''' day. Example: 14 days and a current time of 09:30 trigger on start plus 14 days at 09:30,
    ''' named Reminder14AfterBODTask by default. Attached devices are then spaced from other tasks.
    ''' CurrentScheduledTask changes only when registration succeeds.
    ''' </summary>
    Private Sub SetReminderAfterBOD(ByVal daysFromBOD As Integer, Optional ByVal productToSchedule As GenericProductBase = Nothing, Optional ByVal taskName As String = "")
        If productToSchedule Is Nothing Then productToSchedule = CurrentProduct
        Dim triggerDate As Date = DateAdd(DateInterval.Day, daysFromBOD, productToSchedule.Warranty.WarrantyStartDate)

        If debugLog.isDebug Then debugLog.debugMessage("SetReminderAfterBOD: firstTriggerdateAfterBOD after adding " & daysFromBOD.ToString & " to BOD of " & productToSchedule.Warranty.WarrantyStartDate.ToString & " is " & triggerDate.ToString, debugLog.IndentType.None)

        triggerDate = triggerDate.Add(Date.Now.TimeOfDay)

        If debugLog.isDebug Then debugLog.debugMessage("SetReminderAfterBOD: firstTriggerdateAfterBOD after adding time fraction of " & Date.Now.TimeOfDay.ToString & " is " & triggerDate.ToString, debugLog.IndentType.None)

        If productToSchedule.IsAttachedProduct Then triggerDate = GetNextLegitimateDateTimeForProduct(productToSchedule, triggerDate)
        If debugLog.isDebug Then debugLog.debugMessage("Setting up reminder task " & productToSchedule.Warranty.DaysAfterBODFor1stReminder.ToString & " days from WSD to trigger on " & triggerDate, debugLog.IndentType.None)

        If taskName = String.Empty Then taskName = "Reminder" + daysFromBOD.ToString + "AfterBODTask"
        If TaskCreator.RegisterTask(Common.WarrantyTaskName(productToSchedule), Common.AppProductName + ": " + taskName, Common.WarrantyTaskSwitch(productToSchedule), Nothing, triggerDate, False, False) Then productToSchedule.CurrentScheduledTask = taskName
    End Sub
    ''' <summary>
    ''' Schedules the product's task daysFromToday from now. For a post-warranty product whose new
    ''' date falls at or beyond the last-reminder start day after expiry, the reset flag goes to
    ''' RegisterTask. Example: last reminders from day 60 after expiry, today day 45, plus 30 gives
    ''' day 75, so the flag is set.
    ''' </summary>
    Private Sub SetNextReminder(ByVal daysFromToday As Integer, ByVal productToSchedule As GenericProductBase)
        Dim resetPreviousWarnings As Boolean = False

        If debugLog.isDebug Then debugLog.debugMessage(ComputerProduct.CountryCode + " - scheduling checker for today+" + daysFromToday.ToString, debugLog.IndentType.None)

        Dim nextScheduleDate As Date = DateAdd(DateInterval.Day, daysFromToday, Date.Now)

        If productToSchedule.Warranty.CurrentUIType = WarrantyWindow.StatusType.PostWarranty Then
            Dim daysFromEndDate As Integer = productToSchedule.Warranty.GetDaysFromExpiryDate(nextScheduleDate)

            If daysFromEndDate >= productToSchedule.Warranty.LastReminderStartDayAfterExpiryForPW Then
                resetPreviousWarnings = True
            End If
        End If

        If TaskCreator.RegisterTask(Common.WarrantyTaskName(productToSchedule), Common.AppProductName + ": " + "Reminder task", Common.WarrantyTaskSwitch(productToSchedule), Nothing, nextScheduleDate, False, resetPreviousWarnings) Then productToSchedule.CurrentScheduledTask = "Reminder" + daysFromToday.ToString + "Task"
    End Sub
    ''' <summary>
    ''' Schedules at the overall end date minus daysBeforeExpiry, at today's time of day. Warnings
    ''' are reset only for the 30-day reminder. Example: 60 gives a task 60 days before expiry named
    ''' Reminder60BeforeEDTask.
    ''' </summary>
    Private Sub SetReminderBeforeExpiry(ByVal daysBeforeExpiry As Integer, ByVal productToSchedule As GenericProductBase)
        Dim resetWarnings As Boolean

        If debugLog.isDebug Then debugLog.debugMessage(ComputerProduct.CountryCode + " - scheduling checker for ED-" + daysBeforeExpiry.ToString, debugLog.IndentType.None)

        Dim triggerDate As Date = DateAdd(DateInterval.Day, 0 - daysBeforeExpiry, productToSchedule.Warranty.overallWarrantyEndDate)

        triggerDate = triggerDate.Add(Date.Now.TimeOfDay)

        resetWarnings = False
        If daysBeforeExpiry = 30 Then resetWarnings = True

        If TaskCreator.RegisterTask(Common.WarrantyTaskName(productToSchedule), Common.AppProductName + ": " + "Reminder task", Common.WarrantyTaskSwitch(productToSchedule), Nothing, triggerDate, False, resetWarnings) Then productToSchedule.CurrentScheduledTask = "Reminder" + daysBeforeExpiry.ToString + "BeforeEDTask"
    End Sub
    ''' <summary>
    ''' Schedules at the overall end date at today's time of day. A date the user picked is kept
    ''' exactly; otherwise attached devices are moved away from other tasks by the buffer.
    ''' </summary>
    Private Sub SetReminderOnExpiry(ByVal productToSchedule As GenericProductBase, ByVal isUserInitiated As Boolean)
        If debugLog.isDebug Then debugLog.debugMessage(ComputerProduct.CountryCode + " - scheduling checker for ED", debugLog.IndentType.None)

        Dim triggerDate As Date = productToSchedule.Warranty.overallWarrantyEndDate.Add(Date.Now.TimeOfDay)

        If Not isUserInitiated AndAlso productToSchedule.IsAttachedProduct Then triggerDate = GetNextLegitimateDateTimeForProduct(productToSchedule, triggerDate)

        If TaskCreator.RegisterTask(Common.WarrantyTaskName(productToSchedule), Common.AppProductName + ": " + "1st Reminder task upon expiry", Common.WarrantyTaskSwitch(productToSchedule), Nothing, triggerDate, False, False) Then productToSchedule.CurrentScheduledTask = "ReminderOnExpiryTask"
    End Sub
    ''' <summary>
    ''' Registers the next run for a postponed product, 30 days from now by default, then stores the
    ''' reason, date and a reason code. In and post warranty, an end date later than that default
    ''' replaces it. After expiry in post warranty, the end date plus the eligibility period is used
    ''' as is. Second-CP printers wait for the EOS date, and out-of-warranty printers or upgradeable
    ''' PCs for the end date plus the OOW eligibility period, whichever is later than the default.
    ''' </summary>
    Private Sub SetFutureCampaignTask(ByVal productToSchedule As GenericProductBase, ByVal postponeReason As String)
        If debugLog.isDebug Then debugLog.debugMessage("Scheduling checker for future campaign", debugLog.IndentType.None)

        Dim triggerDate As Date = Date.Now.Add(New TimeSpan(30, 0, 0, 0))
        Dim scheduledDateAfterGracePeriod As Date

        If debugLog.isDebug Then debugLog.debugMessage("nextScheduleDate after adding 30 days to now is " & triggerDate.ToString, debugLog.IndentType.None)

        Select Case productToSchedule.Warranty.CurrentUIType
            Case WarrantyWindow.StatusType.InWarranty, WarrantyWindow.StatusType.InWarrantyStatusOnly
                If productToSchedule.Warranty.overallWarrantyEndDate > triggerDate Then
                    triggerDate = productToSchedule.Warranty.overallWarrantyEndDate.Add(New TimeSpan(Now.Hour, Now.Minute, Now.Second))
                    If debugLog.isDebug Then debugLog.debugMessage("current state is IW, so scheduling future task to trigger on ED : " & triggerDate.ToString, debugLog.IndentType.None)
                End If
            Case WarrantyWindow.StatusType.PostWarranty, WarrantyWindow.StatusType.PostWarrantyStatusOnly
                If Now > productToSchedule.Warranty.overallWarrantyEndDate Then
                    triggerDate = productToSchedule.Warranty.overallWarrantyEndDate.Add(New TimeSpan(productToSchedule.Warranty.EligibilityPeriodDaysAfterExpiryForPW, Now.Hour, Now.Minute, Now.Second))
                Else
                    If productToSchedule.Warranty.overallWarrantyEndDate > triggerDate Then
                        triggerDate = productToSchedule.Warranty.overallWarrantyEndDate.Add(New TimeSpan(Now.Hour, Now.Minute, Now.Second))
                        If debugLog.isDebug Then debugLog.debugMessage("current state is PW, but still wihin ED, so scheduling future task to trigger on ED : " & triggerDate.ToString, debugLog.IndentType.None)
                    End If
                End If
                If debugLog.isDebug Then debugLog.debugMessage("current state is PW, so scheduling future task to trigger after pw period of " & productToSchedule.Warranty.EligibilityPeriodDaysAfterExpiryForPW.ToString & " days: " & triggerDate.ToString, debugLog.IndentType.None)
            Case WarrantyWindow.StatusType.SecondCP, WarrantyWindow.StatusType.SecondCPStatusOnly
                If productToSchedule.Warranty.IsPrinterForPostwarranty Then
                    scheduledDateAfterGracePeriod = productToSchedule.EOSDate.Add(New TimeSpan(Now.Hour, Now.Minute, Now.Second))
                    If scheduledDateAfterGracePeriod > triggerDate Then triggerDate = scheduledDateAfterGracePeriod
                    If debugLog.isDebug Then debugLog.debugMessage("current state is SecondCP, so scheduling future task to EOS date or 30d from today: " & triggerDate.ToString, debugLog.IndentType.None)
                End If
            Case WarrantyWindow.StatusType.OutOfWarranty, WarrantyWindow.StatusType.OOWStatusOnly
                If productToSchedule.Warranty.IsPrinterForPostwarranty OrElse productToSchedule.Warranty.IsPCForUpgradeOffers Then
                    ' Example: an end date 10 days ago and 60 eligibility days give 50 days from
                    ' now. That is later than the 30-day default, so it is used.
                    scheduledDateAfterGracePeriod = productToSchedule.Warranty.overallWarrantyEndDate.Add(New TimeSpan(productToSchedule.Warranty.EligibilityPeriodDaysAfterExpiryForOOW, DateTime.Now.Hour, DateTime.Now.Minute, DateTime.Now.Second))
                    If scheduledDateAfterGracePeriod > triggerDate Then triggerDate = scheduledDateAfterGracePeriod
                    If debugLog.isDebug Then debugLog.debugMessage("current state is OOW, so scheduling future task to trigger after Eligibility period of " & productToSchedule.Warranty.EligibilityPeriodDaysAfterExpiryForOOW.ToString & " days: " & triggerDate.ToString, debugLog.IndentType.None)
                End If
        End Select

        If TaskCreator.RegisterTask(Common.WarrantyTaskName(productToSchedule), Common.AppProductName + ": " + "Future campaign task", Common.WarrantyTaskSwitch(productToSchedule), Nothing, triggerDate, False, False) Then
            productToSchedule.CurrentScheduledTask = "FutureCampaignTask"

            productToSchedule.PostponeReason = postponeReason
            productToSchedule.PostponeDate = Now

            ' Reason texts must match these cases exactly; any other text keeps whatever
            ' PostponeCode the product already had. PostMetrics sends a nonzero code.
            Select Case postponeReason
                Case "User chose no thanks"
                    productToSchedule.PostponeCode = 1
                Case "User hit Alt+F4"
                    productToSchedule.PostponeCode = 2
                Case "User opted out"
                    productToSchedule.PostponeCode = 3
                Case "User closed optIn window"
                    productToSchedule.PostponeCode = 4
                Case "Product Obsolete"
                    productToSchedule.PostponeCode = 5
                Case "No carepack link found"
                    productToSchedule.PostponeCode = 6
                Case "Campaign: SecondCP"
                    productToSchedule.PostponeCode = 7
                Case "Campaign: OutOfWarranty"
                    productToSchedule.PostponeCode = 8
                Case "Too close to expiry"
                    productToSchedule.PostponeCode = 9
                Case "No offer within 60d from expiry"
                    productToSchedule.PostponeCode = 10
                Case "Past expiry"
                    productToSchedule.PostponeCode = 11
                Case "Past grace period"
                    productToSchedule.PostponeCode = 12
                Case "Carepack disabled"
                    productToSchedule.PostponeCode = 13
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Shows or hides the final-reminder line on the status window; SecondCP and OutOfWarranty use
    ''' the last-chance text. IsFinalReminder is stored for GetContextInfo, which appends "F" to the
    ''' link context.
    ''' </summary>
    Public Sub SetFinalReminder(Optional ByVal isFinal As Boolean = True)
        With StatusWindow
            If isFinal = True Then
                .txtFinalReminder.Text = Localization.GetLocalizedEntry(If(CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.SecondCP OrElse CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.OutOfWarranty, "txtLastChance", "txtFinalReminder"), "")
                .txtFinalReminder.Visibility = Visibility.Visible
                CurrentProduct.IsFinalReminder = True
            Else
                .txtFinalReminder.Visibility = Visibility.Collapsed
                CurrentProduct.IsFinalReminder = False
            End If
        End With
    End Sub
    ''' <summary>
    ''' Alt+F4 on a window without an X button counts as a dismissal and postpones to a future
    ''' campaign. With the X button shown, it does nothing here.
    ''' </summary>
    Public Sub HandleAltF4()
        If StatusWindow.WarrantyWindowInstance.ShowXButton = False Then
            MetricsObj.AddTracking(57)
            SetFutureCampaignTask(CurrentProduct, "User hit Alt+F4")
        End If
    End Sub
    ''' <summary>
    ''' "No thanks" postpones to the next campaign rather than terminating. A visible dashboard is
    ''' rebuilt so its rows reflect the new task.
    ''' </summary>
    Public Sub HandleNoThanks(Optional ByVal productToTerminate As GenericProductBase = Nothing)
        If productToTerminate Is Nothing Then productToTerminate = CurrentProduct
        SetFutureCampaignTask(productToTerminate, "User chose no thanks")

        If DashboardWindow IsNot Nothing AndAlso DashboardWindow.IsVisible Then UpdateDashboard()
    End Sub
    ''' <summary>
    ''' In LA the next reminder depends on the in-warranty stage: 10 days after the 4th-day
    ''' reminder, 60 days before expiry after the 14th- or 34th-day ones, and 30 days otherwise.
    ''' Elsewhere only post-warranty countries get a 30-day reminder; other countries get no task
    ''' here.
    ''' </summary>
    Public Sub HandleRemindMeLater()
        If debugLog.isDebug Then debugLog.debugMessage(ComputerProduct.CountryCode + " - in handleRemindMeLater", debugLog.IndentType.None)

        If ComputerProduct.Region = "LA" Then
            If CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.InWarranty Then
                Select Case CurrentProduct.Warranty.CurrentInWarrantyStatus
                    Case warrantyInfo.InWarrantyStatus.Day4AfterBOD
                        SetNextReminder(10, CurrentProduct)
                    Case warrantyInfo.InWarrantyStatus.Day14AfterBOD, warrantyInfo.InWarrantyStatus.Day34AfterBOD
                        SetReminderBeforeExpiry(60, CurrentProduct)
                    Case Else
                        SetNextReminder(30, CurrentProduct)
                End Select
            Else
                SetNextReminder(30, CurrentProduct)
            End If
        Else
            If CurrentProduct.Warranty.IsCountryForPostWarranty() Then SetNextReminder(30, CurrentProduct)
        End If
    End Sub
    ''' <summary>
    ''' Turns a dropdown choice into a task for the given product. Any choice other than discarding
    ''' the printer first lifts a termination and marks it with resurrection code "Usr", so a
    ''' terminated product can be scheduled again.
    ''' </summary>
    Public Sub SetUserReminder(ByVal userChoice As warrantyInfo.UserOptions, ByVal productToSchedule As GenericProductBase)
        If userChoice = warrantyInfo.UserOptions.INoLongerUseThisPrinter Then
            TerminateWarrantyForProduct("User discarded printer", productToSchedule)
        Else
            If productToSchedule.IsTerminated Then
                ResetTermination(productToSchedule)
                productToSchedule.ResurrectionCode = "Usr"
            End If

            If userChoice = warrantyInfo.UserOptions.NoThanksDontRemindMe Then
                HandleNoThanks(productToSchedule)
            Else
                Select Case userChoice
                    Case warrantyInfo.UserOptions.RemindMeIn10
                        SetNextReminder(10, productToSchedule)
                    Case warrantyInfo.UserOptions.RemindMeIn30
                        ' For a PC out of warranty, "in 30" becomes 7 days.
                        SetNextReminder(If(productToSchedule.Warranty.IsPCInOOW, 7, 30), productToSchedule)
                    Case warrantyInfo.UserOptions.RemindMe30BeforeED
                        SetReminderBeforeExpiry(30, productToSchedule)
                    Case warrantyInfo.UserOptions.RemindMeCloserToED
                        ' APJ in-warranty-only countries use the third after-start reminder
                        ' instead of 60 days before expiry.
                        If productToSchedule.Warranty.IsInwarrantyOnlyAPJCountry Then
                            SetReminderAfterBOD(productToSchedule.Warranty.DaysAfterBODFor3rdReminder, productToSchedule)
                        Else
                            SetReminderBeforeExpiry(60, productToSchedule)
                        End If
                    Case warrantyInfo.UserOptions.RemindMeAfterED
                        SetReminderOnExpiry(productToSchedule, True)
                End Select
                ' Marks that the date came from the user. It is not set for "no thanks".
                productToSchedule.IsUserScheduledReminder = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Applies the reminder window's dropdown choice. The selected item's Key is the UserOptions
    ''' value stored by PopulateUserChoicesDropdown. Upgrade opens the web page and keeps the window
    ''' open with a reminder choice preselected. Other choices hide the window, schedule or
    ''' terminate, then close it.
    ''' </summary>
    Public Sub HandleOKButtonFromReminder()
        Dim userSelectedOption As warrantyInfo.UserOptions
        userSelectedOption = CType(StatusWindow.cboChoices.SelectedItem.Key, warrantyInfo.UserOptions)

        If debugLog.isDebug Then debugLog.debugMessage("User chose: " & userSelectedOption.ToString, debugLog.IndentType.None)

        ' In the sample UI only the upgrade action runs, and nothing is scheduled.
        If Common.IsSimulatedForSampleUI Then
            If userSelectedOption = warrantyInfo.UserOptions.UpgradeOrExtend Then LaunchUpgradeAndSwitchToReminder()
            Return
        Else
            If Not userSelectedOption = warrantyInfo.UserOptions.UpgradeOrExtend Then StatusWindow.Hide()
            Forms.Application.DoEvents() ' let the hide to take place

            If MetricsObj IsNot Nothing Then
                ' The tracking id is 30 plus the option's numeric value.
                MetricsObj.AddTracking(30 + userSelectedOption)
                MetricsObj.AddTracking(60)
                MetricsObj.AddDiagnosticInfo(CurrentProduct.ProductBaseMetricsIndex + 2, userSelectedOption)
            End If

            Select Case userSelectedOption
                Case warrantyInfo.UserOptions.UpgradeOrExtend
                    LaunchUpgradeAndSwitchToReminder()
                    Return
                Case warrantyInfo.UserOptions.NoThanksDontRemindMeAtAll
                    ' Turns offers off globally. The next scheduled run then stops at the
                    ' ShowWarrantyOffers check in startup.
                    TerminateWarrantyForProduct("User chose no thanks for all", CurrentProduct)
                    Common.ShowWarrantyOffers = False
                Case Else
                    SetUserReminder(userSelectedOption, CurrentProduct)
            End Select

            ' The flag is set before Close, so it is already in place while the window closes.
            StatusWindow.UserClosingFromUI = True
            StatusWindow.Close()

            If DashboardWindow IsNot Nothing AndAlso DashboardWindow.IsVisible Then UpdateDashboard()
        End If
    End Sub
    ''' <summary>
    ''' Registers the product's backup task with the same switches as its main task, a 30-minute
    ''' span and a default (year 1) date. Startup removes it when no window stays open, and Exit
    ''' removes it after a status window.
    ''' </summary>
    Private Sub SetupBackupTask()
        Dim taskName As String = Common.WarrantyBackupTaskName(CurrentProduct)
        Dim taskDescription As String = Common.AppProductName + ": " + "Backup task"
        Dim taskParams As String = Common.WarrantyTaskSwitch(CurrentProduct)
        Dim taskTriggerSpan As New System.TimeSpan(0, 30, 0)
        Dim taskTriggerDate As New Date

        If TaskCreator.RegisterTask(taskName, taskDescription, taskParams, taskTriggerSpan, taskTriggerDate, False, False) Then
            CurrentProduct.CurrentScheduledTask = "BackupTask"
        End If
    End Sub
    Private Sub SetupRDCSessionTask()
        If debugLog.isDebug Then debugLog.debugMessage("RDC session detected, setting up a postpone task", debugLog.IndentType.None)
        If debugLog.isDebug Then debugLog.debugMessage("setting checker to trigger after 1 hour", debugLog.IndentType.None)

        Dim taskName As String = "WarrantyChecker_DeviceScan_backup"
        Dim taskDescription As String = Common.AppProductName + ": " + "RDC session postpone"
        Dim taskParams As String = "/DeviceScanR6"
        Dim taskTriggerSpan As New System.TimeSpan(1, 0, 0)

        If TaskCreator.RegisterTask(taskName, taskDescription, taskParams, taskTriggerSpan, Date.MinValue, True, False) Then
            Common.CurrentDeviceScanTask = "RDCPostponeTask"

            If Not Common.IsRDCSessionCodePosted Then
                Common.AppInstance.MetricsObj.AddErrorInfo(2, "1")
                If Common.AppInstance.MetricsObj.CIPSet Then Common.IsRDCSessionCodePosted = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Retries the product's main task after the given delay: one hour for pre-dialog and opted-in
    ''' checks, one day after the on-window wait ran out.
    ''' </summary>
    Private Sub SetupInternetUnavailableTask(ByVal delay As System.TimeSpan)
        If debugLog.isDebug Then debugLog.debugMessage("no internet, setting up a postpone task", debugLog.IndentType.None)
        If debugLog.isDebug Then debugLog.debugMessage("setting checker to trigger after 1 hour", debugLog.IndentType.None)

        If TaskCreator.RegisterTask(Common.WarrantyTaskName(CurrentProduct), Common.AppProductName + ": " + "Internet unavailable task", Common.WarrantyTaskSwitch(CurrentProduct), delay, Date.MinValue, False, False) Then CurrentProduct.CurrentScheduledTask = "InternetUnavailableTask"
    End Sub
    ''' <summary>
    ''' Retries in one day while the carepack link is still missing.
    ''' </summary>
    Private Sub SetupCPLinkUnavailableTask()
        If debugLog.isDebug Then debugLog.debugMessage("no CP link obtained, setting up a postpone task", debugLog.IndentType.None)
        If debugLog.isDebug Then debugLog.debugMessage("setting checker to trigger after 1 day", debugLog.IndentType.None)

        If TaskCreator.RegisterTask(Common.WarrantyTaskName(CurrentProduct), Common.AppProductName + ": " + "Care pack link unavailable task", Common.WarrantyTaskSwitch(CurrentProduct), New System.TimeSpan(1, 0, 0, 0), Date.MinValue, False, False) Then CurrentProduct.CurrentScheduledTask = "CPLinkUnavailableTask"
    End Sub
    ''' <summary>
    ''' Retries in 30 minutes while GARRIRA runs. CheckGatingConditions limits how many times in a
    ''' row this happens.
    ''' </summary>
    Private Sub SetupDORDALIORunningTask()
        If debugLog.isDebug Then debugLog.debugMessage("GARRIRA is running, setting checker to trigger after 30 mins", debugLog.IndentType.None)

        If TaskCreator.RegisterTask(Common.WarrantyTaskName(CurrentProduct), Common.AppProductName + ": " + "DORDALIO running check task", Common.WarrantyTaskSwitch(CurrentProduct), New System.TimeSpan(0, 30, 0), Date.MinValue, False, False) Then CurrentProduct.CurrentScheduledTask = "DORDALIORunningTask"
    End Sub
    ''' <summary>
    ''' Retries in one hour while a full-screen application is in front.
    ''' </summary>
    Private Sub SetupUserInFullScreenModeTask()
        If debugLog.isDebug Then debugLog.debugMessage("User is in full screen mode on currently active application, setting checker to trigger after 60 mins", debugLog.IndentType.None)

        If TaskCreator.RegisterTask(Common.WarrantyTaskName(CurrentProduct), Common.AppProductName + ": " + "Fullscreen check task", Common.WarrantyTaskSwitch(CurrentProduct), New System.TimeSpan(1, 0, 0), Date.MinValue, False, False) Then CurrentProduct.CurrentScheduledTask = "FullscreenCheckTask"
    End Sub
    ''' <summary>
    ''' Fills the status window for CurrentProduct's state and returns whether it counts as a new
    ''' showing. A missing window is created. A closed window is recreated, except in the error
    ''' state, where the method returns False outside the sample UI and nothing is shown. After
    ''' opt-in the result is True. HideAllControls resets the layout first, then one of three
    ''' layouts is turned on: error, waiting, or warranty details with offers.
    ''' </summary>
    Public Function UpdateStatusWindow(ByVal followingOptin As Boolean) As Boolean
        Dim isNewWindow As Boolean = False

        If StatusWindow Is Nothing Then
            StatusWindow = New ReminderStatus()
            isNewWindow = True
        ElseIf Not StatusWindow.IsLoaded AndAlso CurrentProduct.Warranty IsNot Nothing Then
            If CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.ErrorMessage Then
                If Not Common.IsSimulatedForSampleUI Then Return False
            Else
                StatusWindow = New ReminderStatus()
                isNewWindow = True
            End If
        End If
        If followingOptin Then isNewWindow = True

        CurrentWindow = StatusWindow

        HideAllControls()
        Localization.LocalizeUI(StatusWindow)

        With StatusWindow
            .Topmost = True
            .ShowInTaskbar = False
            ' Names of three characters or fewer are treated as missing, and the product number is
            ' shown instead.
            If CurrentProduct.ProductName.Length > 3 Then
                .txtProductName.Text = CurrentProduct.ProductName
                .txtProductName.ToolTip = CurrentProduct.ProductName
                .stpProduct.Visibility = Visibility.Visible
                .txtProductName2.Text = CurrentProduct.ProductName
                .txtProductName2.ToolTip = CurrentProduct.ProductName
            Else
                .txtProductName2.Text = CurrentProduct.ProductNumber
                .txtProductName2.ToolTip = CurrentProduct.ProductNumber
            End If
            .txtProductNumber.Text = CurrentProduct.ProductNumber
            .txtSerialNumber.Text = CurrentProduct.SerialNumber

            Dim errorOccurred As Boolean = False
            ' No warranty data also counts as an error.
            If CurrentProduct.Warranty Is Nothing OrElse CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.ErrorMessage Then
                errorOccurred = True
            End If

            If errorOccurred Then
                .txtErrorMsg.Visibility = Visibility.Visible
                .WarrantyWindowInstance.ShowXButton = True
                If ComputerProduct.Region = "LA" Then .txtPrivacyLink.Visibility = Visibility.Visible

                If Not Common.IsSimulatedForSampleUI Then
                    If Common.WarrantyChecerRegKey IsNot Nothing Then SetLastDialog(10)
                End If
                If IsDashboardApplicable() Then .txtViewHPProducts.Visibility = Visibility.Visible
            Else
                If CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.WaitLoading OrElse CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.WaitInternet Then
                    If CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.WaitInternet Then
                        ' While waiting for internet the window is no longer topmost and appears
                        ' in the taskbar.
                        .Topmost = False
                        .ShowInTaskbar = True
                    End If
                    .stpWait.Visibility = Visibility.Visible
                    If CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.WaitInternet Then .txtWaitMsg.Text = Localization.GetLocalizedEntry("txtWaitMsgForInternet", "")
                Else
                    If debugLog.isDebug Then debugLog.debugMessage("updating status window with ES info", debugLog.IndentType.None)

                    ' update ctls to display in reminder screen according to es info
                    .txtStdWarrantyMsg.Visibility = Visibility.Visible
                    .txtWSD.Visibility = Visibility.Visible
                    .txtWED.Visibility = Visibility.Visible
                    .stpExpiryStatus.Visibility = Visibility.Visible
                    .txtWSD.Text = CurrentProduct.Warranty.WarrantyStartDate.ToShortDateString()
                    .txtWED.Text = CurrentProduct.Warranty.WarrantyEndDate.ToShortDateString()
                    .txtExpireDate.Text = CurrentProduct.Warranty.overallWarrantyEndDate.ToShortDateString()
                    .txtCarePackMsg.Text = Localization.GetLocalizedEntry("txtCarePackMsg", "")

                    If IsDashboardApplicable() Then .txtViewHPProducts.Visibility = Visibility.Visible

                    ' With a care pack, the carepack line shows the start and overall end dates. A
                    ' PC out of warranty also gets the choices and the final-reminder line.
                    If CurrentProduct.Warranty.carePackFound Then
                        .txtCarePackMsg.Visibility = Visibility.Visible
                        .grdCarePackLine.Visibility = Visibility.Visible
                        .rectOrangeLine2.Margin = New Thickness(0, 10, 0, 10)
                        If Not .txtCarePackMsg.Text.EndsWith(":") Then .txtCarePackMsg.Text += ":"
                        .txtCSD.Visibility = Visibility.Visible
                        .txtCED.Visibility = Visibility.Visible
                        .txtCSD.Text = CurrentProduct.Warranty.WarrantyStartDate.ToShortDateString()
                        .txtCED.Text = CurrentProduct.Warranty.overallWarrantyEndDate.ToShortDateString()

                        If CurrentProduct.Warranty.IsPCInOOW Then
                            PopulateUserChoicesDropdown()
                            SetFinalReminder(CurrentProduct.Warranty.IsFinalReminderPeriod)
                        End If
                    Else ' no carepack, offer carepacks
                        ' And binds tighter than Or, so the activation link shows for NA, and for
                        ' APJ regions except JP.
                        If ComputerProduct.Region = "NA" Or ComputerProduct.Region.StartsWith("APJ") And ComputerProduct.CountryCode <> "JP" Then .additionalInfoPopup.txtLaunchCPActivate.Visibility = Visibility.Visible

                        ' In-warranty offers in valid countries: EMEA uses the partner link text,
                        ' LA keeps its default text, other regions use the upgrade text, and all
                        ' of them get the choices dropdown.
                        If (CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.InWarranty Or CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.InWarrantyStatusOnly) AndAlso warrantyInfo.IsValidCountryForOffers("") Then
                            If ComputerProduct.Region = "LA" Then
                                ' do nothing
                            ElseIf ComputerProduct.Region.StartsWith("EMEA") Then
                                .txtCarePackLink.Text = Localization.GetLocalizedEntry("txtCarePackLinkFromPartner", "")
                            Else
                                .txtCarePackLink.Text = Localization.GetLocalizedEntry("txtUpgradeYour", "")
                            End If
                            PopulateUserChoicesDropdown()
                        End If

                        ' Post-warranty and later campaigns show the red post-warranty message,
                        ' except in LA.
                        If CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.PostWarranty OrElse CurrentProduct.Warranty.IsPrinterInPw2ndCPOrOOW OrElse CurrentProduct.Warranty.IsPCInOOW Then
                            If ComputerProduct.Region = "LA" Then
                                ' do nothing
                            Else
                                .txtCarePackLink.Foreground = Media.Brushes.Red
                                .txtCarePackMsg.Text = Localization.GetLocalizedEntry("txtPostWarrantyMsg", "")
                                If ComputerProduct.Region.StartsWith("EMEA") Then
                                    .txtCarePackLink.Text = Localization.GetLocalizedEntry("txtCarePackLinkFromPartner", "")
                                Else
                                    .txtCarePackLink.Text = Localization.GetLocalizedEntry("txtCarePackOneYearLink", "")
                                End If
                            End If

                            PopulateUserChoicesDropdown()
                        End If

                        SetFinalReminder(CurrentProduct.Warranty.IsFinalReminderPeriod())
                    End If

                    ' Status-only types show an X button and record dialog 2. Offer types record
                    ' dialog 3 and may show phone offers and campaign data.
                    If CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.InWarrantyStatusOnly OrElse CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.PostWarrantyStatusOnly OrElse CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.SecondCPStatusOnly OrElse CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.OOWStatusOnly Then
                        .WarrantyWindowInstance.ShowXButton = True
                        If Not Common.IsSimulatedForSampleUI Then
                            If Common.WarrantyChecerRegKey IsNot Nothing Then SetLastDialog(2)
                        End If
                    Else
                        If Not Common.IsSimulatedForSampleUI Then
                            If Common.WarrantyChecerRegKey IsNot Nothing Then SetLastDialog(3)
                        End If

                        ' Phone-only offers turn the link into plain red text with no underline or
                        ' hand cursor and show phone panels. The upgrade image appears only if a
                        ' file for the product line group exists.
                        If CurrentProduct.Warranty.IsPhoneOfferOnly Then
                            .rectOrangeLine2.Visibility = Visibility.Visible
                            .txtCarePackLink.Text = Localization.GetLocalizedEntry("txtNoCarePackDetected", "")
                            .txtCarePackLink.Foreground = Media.Brushes.Red
                            .txtCarePackLink.TextDecorations = Nothing
                            .txtCarePackLink.Cursor = Nothing
                            If ComputerProduct.Region = "LA" Then .stpLAPhones.Visibility = Visibility.Visible
                            If CurrentProduct.Warranty.IsPrinterForPostwarranty Or CurrentProduct.Warranty.IsPCForUpgradeOffers Then
                                .stpPhonesPW.Visibility = Visibility.Visible
                                If CurrentProduct.Warranty.IsPrinterForPostwarranty Then
                                    .txtAdditionalInfo.Text = "*" & .txtAdditionalInfo.Text
                                    .additionalInfoPopup.txtDiscountDisclaimerPrinter.Visibility = Visibility.Visible
                                    .stpPhoneInstructionsPrinter.Visibility = Visibility.Visible
                                    .stpPhoneHeaderTextPrinter.Visibility = Visibility.Visible
                                ElseIf CurrentProduct.Warranty.IsPCForUpgradeOffers Then
                                    .stpPhoneInstructionsPC.Visibility = Visibility.Visible
                                    .stpPhoneHeaderTextPC.Visibility = Visibility.Visible
                                End If
                                Dim imageFileName As String = Common.AppPath & "\Resources\Images\HwUpgrades\Upgrade_" & CurrentProduct.ProductLineGroup & ".png"
                                If System.IO.File.Exists(imageFileName) Then
                                    .upgradeImage.Source = Common.GetBitMapImageFrom(Common.AppPath + "\Resources\Images\HwUpgrades\Upgrade_" & CurrentProduct.ProductLineGroup & ".png", Nothing)
                                    .upgradeImage.Visibility = Visibility.Visible
                                End If
                            End If
                        End If

                        ' The carepack line is hidden only for the in-warranty reminder 15 days
                        ' before expiry outside LA.
                        If CurrentProduct.Warranty.CurrentUIType <> WarrantyWindow.StatusType.InWarranty OrElse CurrentProduct.Warranty.CurrentInWarrantyStatus <> warrantyInfo.InWarrantyStatus.Day15BeforeED OrElse ComputerProduct.Region = "LA" Then
                            .txtCarePackMsg.Visibility = Visibility.Visible
                            .grdCarePackLine.Visibility = Visibility.Visible
                            .rectOrangeLine2.Margin = New Thickness(0, 10, 0, 10)
                            If CurrentProduct.Warranty.carePackFound Then
                                If Not .txtCarePackMsg.Text.EndsWith(":") Then .txtCarePackMsg.Text += ":"
                            Else
                                If CurrentProduct.Warranty.IsPCInOOW Then
                                    .txtCarePackMsg.Visibility = Visibility.Collapsed
                                    .grdCarePackLine.Visibility = Visibility.Collapsed
                                    .rectOrangeLine2.Margin = New Thickness(0, -3, 0, 10)
                                Else
                                    .txtCarePackLink.Visibility = Visibility.Visible
                                End If
                                ' Outside LA, a rebate makes the message end in "*:" and shows the
                                ' rebate panel. In LA the discount line shows whenever rebate text
                                ' exists.
                                Dim rebateText As String = CurrentProduct.Warranty.GetRebateText()
                                If ComputerProduct.Region = "LA" Then
                                    .txtDiscountText.Visibility = If(rebateText = String.Empty, Visibility.Collapsed, Visibility.Visible)
                                Else
                                    If rebateText = String.Empty Then
                                        If Not .txtCarePackMsg.Text.EndsWith(":") Then .txtCarePackMsg.Text += ":"
                                    Else
                                        .txtCarePackMsg.Text += "*:"
                                        .txtRebateText.Text = rebateText
                                        .stpRebate.Visibility = Visibility.Visible
                                    End If
                                End If
                            End If

                            If Not Common.IsSimulatedForSampleUI Then
                                ' The reminder count increase for Application_Exit is flagged only
                                ' for a new window (or right after opt-in), so refreshing an open
                                ' window does not count twice.
                                If isNewWindow Then ReminderTobeIncremented = True
                                If Common.WarrantyChecerRegKey IsNot Nothing Then
                                    ' LastCampaign records 1 to 4 for the four offer campaigns.
                                    ' Status-only types do not reach this code.
                                    Select Case CurrentProduct.Warranty.CurrentUIType
                                        Case WarrantyWindow.StatusType.InWarranty
                                            CurrentProduct.LastCampaign = 1
                                        Case WarrantyWindow.StatusType.PostWarranty
                                            CurrentProduct.LastCampaign = 2
                                        Case WarrantyWindow.StatusType.SecondCP
                                            CurrentProduct.LastCampaign = 3
                                        Case WarrantyWindow.StatusType.OutOfWarranty
                                            CurrentProduct.LastCampaign = 4
                                    End Select
                                End If
                            End If
                        End If
                    End If

                    ' A result of zero or more switches the expiry label to the expired text in
                    ' red. HideAllControls sets the date colour back to blue on the next update.
                    Dim daysFromEndDate As Integer = CurrentProduct.Warranty.GetDaysFromExpiryDate(Date.MinValue)
                    If debugLog.isDebug Then debugLog.debugMessage("daysFromEndDate = " & daysFromEndDate.ToString, debugLog.IndentType.None)
                    If daysFromEndDate >= 0 Then
                        If debugLog.isDebug Then debugLog.debugMessage("Changing expired status to red", debugLog.IndentType.None)

                        .txtExpireMsg.Text = Localization.GetLocalizedEntry("txtExpiredMsg", "")
                        .txtExpireDate.Foreground = New System.Windows.Media.SolidColorBrush(Colors.Red)
                    End If
                End If
            End If
        End With

        Return isNewWindow
    End Function
    ''' <summary>
    ''' Fills the dropdown with DictionaryEntry items whose Key is the option and whose Value is the
    ''' localized text, shown through DisplayMemberPath. The first item is preselected. When
    ''' GetUserChoices returns Nothing, the dropdown stays collapsed from HideAllControls. Errors
    ''' are logged.
    ''' </summary>
    Private Sub PopulateUserChoicesDropdown()
        Try
            With StatusWindow
                .cboChoices.Items.Clear()
                .cboChoices.DisplayMemberPath = "Value"
                Dim validChoices As Collection = CurrentProduct.Warranty.GetUserChoices(True)
                If validChoices IsNot Nothing Then
                    For Each choice As warrantyInfo.UserOptions In validChoices
                        .cboChoices.Items.Add(New DictionaryEntry(choice, Localization.GetLocalizedEntry(Localization.GetTranslationKeyForUserChoice(choice, True, CurrentProduct), "")))
                    Next
                    .cboChoices.SelectedIndex = 0
                    .grdChoices.Visibility = Visibility.Visible
                End If
            End With
        Catch ex As Exception
            If debugLog.isDebug Then debugLog.debugMessage("Exception in PopulateUserChoicesDropdown: " + ex.Message, debugLog.IndentType.None)
        End Try
    End Sub
    ''' <summary>
    ''' Fills the opt-in dialog for CurrentProduct: localized country name, product number (or
    ''' product name when it is missing), serial and image. Tag remembers which product number the
    ''' image belongs to. A new image loads only while the dialog is hidden or in the sample UI, so
    ''' a country change while it is open keeps the current picture. Without an image file the
    ''' arrows show instead.
    ''' </summary>
    Public Sub UpdateOptinWindow()

        Localization.LocalizeUI(OptInDialog)
        With OptInDialog
            .txtCountryCode.Text = LangCountry.GetLocalizedCountryName(ComputerProduct.CountryCode, ComputerProduct.LanguageCode)

            If CurrentProduct.ProductNumber = String.Empty Then
                .txtProductNumberCaption.Text = Localization.GetLocalizedEntry("txtProductNameCaption", "")
                .txtProductNumber.Text = CurrentProduct.ProductName
            Else
                .txtProductNumberCaption.Text = Localization.GetLocalizedEntry("txtProductNumberCaption", "")
                .txtProductNumber.Text = CurrentProduct.ProductNumber
            End If

            .txtSerialNumber.Text = CurrentProduct.SerialNumber
            .WarrantyWindowInstance.ShowXButton = False
            If CurrentProduct.ProductImageFile <> String.Empty Then
                Try
                    If .productImage.Source Is Nothing OrElse .productImage.Tag <> CurrentProduct.ProductNumber Then
                        If Common.IsSimulatedForSampleUI Or Not OptInDialog.IsVisible Then
                            .productImage.Source = CurrentProduct.GetProductBitmapImage(Nothing, Nothing)
                        End If
                        .productImage.Tag = CurrentProduct.ProductNumber
                    End If
                    .productImage.Visibility = Visibility.Visible
                    .arrow1.Visibility = Visibility.Collapsed
                    .arrow2.Visibility = Visibility.Collapsed
                    .arrow3.Visibility = Visibility.Collapsed
                Catch ex As Exception
                    If debugLog.isDebug Then debugLog.debugMessage("Exception obtaining product image: " + ex.Message, debugLog.IndentType.None)
                End Try
            Else
                .productImage.Source = Nothing
                .productImage.Visibility = Visibility.Collapsed
                .arrow1.Visibility = Visibility.Visible
                .arrow2.Visibility = Visibility.Visible
                .arrow3.Visibility = Visibility.Visible
            End If
            ' The two question controls show only when Common.IsDORDALIO72OrHigher is set.
            If Common.IsDORDALIO72OrHigher Then
                .questionAlwaysUse.Visibility = Visibility.Visible
                .questionDontSend.Visibility = Visibility.Visible
            Else
                .questionAlwaysUse.Visibility = Visibility.Collapsed
                .questionDontSend.Visibility = Visibility.Collapsed
            End If
        End With
    End Sub
    ''' <summary>
    ''' Resets the status window's visibility, colours, margins and X button to the baseline that
    ''' UpdateStatusWindow builds on. A control revealed there but not reset here would carry its
    ''' state into the next update, for example after a country change.
    ''' </summary>
    Private Sub HideAllControls()
        With StatusWindow
            .txtFinalReminder.Visibility = Visibility.Collapsed
            .stpRebate.Visibility = Visibility.Collapsed
            .stpWait.Visibility = Visibility.Collapsed

            .rectOrangeLine2.Visibility = Visibility.Collapsed
            .rectOrangeLine2.Margin = New Thickness(0, -3, 0, 10)
            .txtErrorMsg.Visibility = Visibility.Collapsed
            .grdCarePackLine.Visibility = Visibility.Collapsed
            .txtCarePackLink.Visibility = Visibility.Collapsed
            .txtCarePackLink.Cursor = Cursors.Hand
            .txtCarePackMsg.Visibility = Visibility.Collapsed
            .txtCarePackLink.Foreground = Media.Brushes.Blue
            .txtCarePackLink.TextDecorations = TextDecorations.Underline
            .txtCSD.Visibility = Visibility.Collapsed
            .txtCED.Visibility = Visibility.Collapsed

            .additionalInfoPopup.txtLaunchCPActivate.Visibility = Visibility.Collapsed
            .additionalInfoPopup.txtDiscountDisclaimerPrinter.Visibility = Visibility.Collapsed
            .stpExpiryStatus.Visibility = Visibility.Collapsed
            .txtExpireDate.Foreground = New System.Windows.Media.SolidColorBrush(Colors.Blue)

            .txtStdWarrantyMsg.Visibility = Visibility.Collapsed
            .txtWSD.Visibility = Visibility.Collapsed
            .txtWED.Visibility = Visibility.Collapsed
            .txtPrivacyLink.Visibility = Visibility.Collapsed
            .WarrantyWindowInstance.ShowXButton = False

            .grdChoices.Visibility = Visibility.Collapsed
            .txtDiscountText.Visibility = Visibility.Collapsed

            .txtViewHPProducts.Visibility = Visibility.Collapsed

            .stpLAPhones.Visibility = Visibility.Collapsed

            .stpProduct.Visibility = Visibility.Collapsed

            .stpPhonesPW.Visibility = Visibility.Collapsed
            .upgradeImage.Visibility = Visibility.Collapsed
            .stpPhoneHeaderTextPrinter.Visibility = Visibility.Collapsed
            .stpPhoneHeaderTextPC.Visibility = Visibility.Collapsed
            .stpPhoneInstructionsPrinter.Visibility = Visibility.Collapsed
            .stpPhoneInstructionsPC.Visibility = Visibility.Collapsed
        End With
    End Sub
    ''' <summary>
    ''' Maps the entitlement reply's error state to a reason, after sending any error IDs to
    ''' metrics. Severe errors terminate. Recheck errors schedule a retry one day later:
    ''' RecheckCount 0, 1 and 2 postpone and become 1, 2 and 3, and at 3 the product is terminated.
    ''' Other states return empty.
    ''' </summary>
    Private Function ExpireOnESErrors() As String
        Dim exitFunction As String = String.Empty

        If CurrentProduct.Warranty.ErrorIds <> String.Empty Then MetricsObj.AddErrorInfo(CurrentProduct.ProductBaseMetricsIndex, CurrentProduct.Warranty.ErrorIds)
        If CurrentProduct.Warranty.ESReplyState = warrantyInfo.ESErrorType.Severe Then
            exitFunction = "ES error 416/418/214"
        ElseIf CurrentProduct.Warranty.ESReplyState = warrantyInfo.ESErrorType.Recheck Then
            If debugLog.isDebug Then debugLog.debugMessage("ES errors 8000, etc.", debugLog.IndentType.None)
            If CurrentProduct.RecheckCount >= 3 Then
                exitFunction = "ES errors after 3 rechecks"
            Else
                If debugLog.isDebug Then debugLog.debugMessage("scheduling recheck", debugLog.IndentType.None)

                CurrentProduct.RecheckCount += 1
                If TaskCreator.RegisterTask(Common.WarrantyTaskName(CurrentProduct), Common.AppProductName + ": Recheck task", Common.WarrantyTaskSwitch(CurrentProduct), New System.TimeSpan(1, 0, 0, 0), Date.MinValue, False, False) Then CurrentProduct.CurrentScheduledTask = "RecheckOnESErrorTask"
                exitFunction = "postpone"
            End If
        End If

        Return exitFunction
    End Function
    ''' <summary>
    ''' Raised by the registry monitor when the Geo key changes. It reloads language and country and
    ''' the localization source. Unless a wait screen is showing, it also reloads warranty dates for
    ''' all products, passing the current product when it shows an error. The UI update is queued on
    ''' the application's dispatcher with BeginInvoke, so window controls are touched on their own
    ''' thread.
    ''' </summary>
    Public Sub OnCountryLocationChanged(ByVal sender As Object, ByVal e As EventArgs)
        If debugLog.isDebug Then debugLog.debugMessage("OnCountryLocationChanged", debugLog.IndentType.None)

        If ComputerProductInst IsNot Nothing Then
            ComputerProduct.UpdateLangCountry()
            Localization.UpdateLocalizationSource()

            If CurrentProduct IsNot Nothing Then
                If CurrentProduct.Warranty IsNot Nothing AndAlso Not (CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.WaitInternet OrElse CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.WaitLoading) Then ComputerProductInst.UpdateWarrantyDatesForAllProducts(If(CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.ErrorMessage, CurrentProduct, Nothing), Nothing)
            End If

            Me.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Normal, New Action(AddressOf UpdateCountryCodeInUI))
        End If
    End Sub
    ''' <summary>
    ''' Applies a country change to open windows. The opt-in dialog is refilled. A visible status
    ''' window outside the wait and error states has its termination lifted and the timing rules
    ''' rerun; a non-postpone reason terminates it again, and the window is redrawn. Passing the
    ''' literal True as the ByRef showStatusNow discards that output. A visible dashboard is rebuilt
    ''' in R6 countries and closed otherwise.
    ''' </summary>
    Private Sub UpdateCountryCodeInUI()
        If OptInDialog IsNot Nothing Then UpdateOptinWindow()

        If StatusWindow IsNot Nothing AndAlso StatusWindow.IsVisible Then
            Dim updateUIControls As Boolean = False
            If Common.IsSimulatedForSampleUI Then
                updateUIControls = True
            ElseIf CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.WaitInternet OrElse CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.WaitLoading Then
                ' dont take any action
                updateUIControls = True
            Else
                If CurrentProduct.Warranty.CurrentUIType <> WarrantyWindow.StatusType.ErrorMessage Then
                    If CurrentProduct.IsTerminated Then ResetTermination(CurrentProduct)
                    Dim exitFunction As String = ExpireOnTimingLogic(True, True)
                    If Not exitFunction = String.Empty AndAlso Not exitFunction = "postpone" Then TerminateWarrantyForProduct(exitFunction, CurrentProduct)
                End If
                updateUIControls = True
            End If


            If updateUIControls Then UpdateStatusWindow(True)
        End If

        If DashboardWindow IsNot Nothing AndAlso DashboardWindow.IsVisible Then
            If warrantyInfo.IsCountryForR6 Then
                If DashboardWindow.IsSchedulerPopupVisible Then
                    DashboardWindow.IsSchedulerPopupVisible = False
                    DashboardWindow.WarrantyWindowInstance.OverlayVisibility = Visibility.Collapsed
                End If
                UpdateDashboard()
            Else
                DashboardWindow.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Counts processes with this process's name, itself included, so more than one means another
    ''' instance is running. Example: a second launch sees 2 and returns True.
    ''' </summary>
    Private Function PreInstanceCheck() As Boolean
        Dim actualProcessName As String = System.Diagnostics.Process.GetCurrentProcess().ProcessName
        Dim runningProcessesCount As Integer = Process.GetProcessesByName(actualProcessName).Length

        If runningProcessesCount > 1 Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Stops offers for the product. Tasks are removed in every case; the termination flag, reason
    ''' text, code and date are stored only when the registry key exists. The code comes from an
    ''' exact match on the reason text: country cases are rebuilt from the current CountryCode and
    ''' product values, and texts with no case leave TerminationCode unchanged.
    ''' </summary>
    Private Sub TerminateWarrantyForProduct(ByVal reasonText As String, ByVal productToTerminate As GenericProductBase)
        If debugLog.isDebug Then debugLog.debugMessage("Entered TerminateWarrantyForProduct " & productToTerminate.ToString & ": Reason: " & reasonText, debugLog.IndentType.Indent)

        productToTerminate.RemoveTasks()
        If Common.WarrantyChecerRegKey IsNot Nothing Then
            productToTerminate.IsTerminated = True
            productToTerminate.TerminationReason = reasonText

            Select Case reasonText
                Case "Care pack detected"
                    productToTerminate.TerminationCode = 1
                Case "invalid serial#"
                    productToTerminate.TerminationCode = 2
                Case "invalid product#"
                    productToTerminate.TerminationCode = 3
                Case "invalid WSD/BOD"
                    productToTerminate.TerminationCode = 4
                Case "Country: " & ComputerProduct.CountryCode
                    productToTerminate.TerminationCode = 5
                Case ComputerProduct.CountryCode + ": Past grace period"
                    productToTerminate.TerminationCode = 6
                Case ComputerProduct.CountryCode + ": Past " + productToTerminate.AssumedBaseWarrantyPeriod.ToString + "days + grace period"
                    productToTerminate.TerminationCode = 7
                Case "No internet connectivity for 60 mins"
                    productToTerminate.TerminationCode = 8
                Case "User opted out"
                    productToTerminate.TerminationCode = 9
                Case "User closed optIn window"
                    productToTerminate.TerminationCode = 10
                Case "User hit Alt+F4"
                    productToTerminate.TerminationCode = 11
                Case "Unknown category"
                    productToTerminate.TerminationCode = 12
                Case "HPWSD failure"
                    productToTerminate.TerminationCode = 13
                Case "ES error 416/418/214"
                    productToTerminate.TerminationCode = 14
                Case "ES error 214"
                    productToTerminate.TerminationCode = 15
                Case "ES errors after 3 rechecks"
                    productToTerminate.TerminationCode = 16
                Case ComputerProduct.CountryCode + ": Too close to expiry"
                    productToTerminate.TerminationCode = 17
                Case ComputerProduct.CountryCode + ": past expiry"
                    productToTerminate.TerminationCode = 18
                Case "User chose no thanks"
                    productToTerminate.TerminationCode = 19
                Case ComputerProduct.CountryCode + ": No offer within 60d from expiry"
                    productToTerminate.TerminationCode = 20
                Case "User chose no thanks for all"
                    productToTerminate.TerminationCode = 21
                Case "PC Care pack detected"
                    productToTerminate.TerminationCode = 22
                Case "Product Obsolete"
                    productToTerminate.TerminationCode = 23
                Case "No carepack link found"
                    productToTerminate.TerminationCode = 24
                Case "ProductNumber not found"
                    productToTerminate.TerminationCode = 25
                Case "Product line not eligible: " & productToTerminate.ProductLineCode
                    productToTerminate.TerminationCode = 26
                Case "Opt out of service offers"
                    productToTerminate.TerminationCode = 27
            End Select
            productToTerminate.TerminationDate = Date.Now
        End If
        If debugLog.isDebug Then debugLog.debugMessage("Exiting TerminateWarrantyForProduct", debugLog.IndentType.Outdent)
    End Sub
    ''' <summary>
    ''' Lifts a termination only when installed. The current product also gets its backup task back,
    ''' so this run is covered again.
    ''' </summary>
    Public Sub ResetTermination(ByVal forProduct As GenericProductBase)
        If Common.WarrantyChecerRegKey IsNot Nothing Then
            If forProduct Is CurrentProduct Then SetupBackupTask()
            forProduct.ResetTermination()
        End If
    End Sub
    ''' <summary>
    ''' Opens the regional settings control panel at tab index 1. Start errors are ignored.
    ''' </summary>
    Public Sub LaunchCountrySettings()
        Try
            Dim myProcessStartInfo As ProcessStartInfo = New ProcessStartInfo("control.exe")
            myProcessStartInfo.Arguments = "intl.cpl,,1"

            Process.Start(myProcessStartInfo)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Opens the privacy page with the encoded product number, country and language. Errors are
    ''' ignored.
    ''' </summary>
    Public Sub LaunchPrivacy()
        Dim url As String
        Try
            url = "http://privacy.example/helpandsupport/npc/npcRedirectorPage.asp"
            url = url + "?PNumber=" + EncodeURL(CurrentProduct.ProductNumber) + "&PName=&Country=" + ComputerProduct.CountryCode + "&Lang=" + ComputerProduct.LanguageCode + "&Context=hpprivacy"
            Process.Start(url)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Percent-encodes only ?, =, &amp;, +, space and #; other characters, including %, pass
    ''' through unchanged. Example: "A B&amp;C" becomes "A%20B%26C".
    ''' </summary>
    Private Function EncodeURL(ByVal url As String) As String
        url = url.Replace("?", "%3f")
        url = url.Replace("=", "%3d")
        url = url.Replace("&", "%26")
        url = url.Replace("+", "%2b")
        url = url.Replace(" ", "%20")
        url = url.Replace("#", "%23")
        Return url
    End Function
    ''' <summary>
    ''' Builds the redirector link with product line group, encoded product number, country,
    ''' language, context and source. Without a nextURL it goes to the carepack redirector on
    ''' ProductQuery.HSCServerURL; with one it uses Common.RedirectorURL and passes nextURL encoded.
    ''' The status window leaves topmost and shows in the taskbar before the browser starts.
    ''' </summary>
    Private Sub LaunchRedirectURL(ByVal forProduct As GenericProductBase, ByVal contextInfo As String, ByVal nextURL As String)
        Dim source As String = "DORDALIO"
        Dim url As String = String.Empty
        Dim baseURL As String
        baseURL = If(nextURL = String.Empty, ProductQuery.HSCServerURL + "CarepackRedirector.aspx?", Common.RedirectorURL)
        url = baseURL + "GBU=" + forProduct.ProductLineGroup + "&ProductNumber=" + EncodeURL(forProduct.ProductNumber) + "&Country=" + ComputerProduct.CountryCode + "&Lang=" + ComputerProduct.LanguageCode + "&ContextInfo=" + contextInfo + "&Source=" + source + If(nextURL = String.Empty, String.Empty, "&NextURL=" + EncodeURL(nextURL))
        If debugLog.isDebug Then debugLog.debugMessage("Launching url: " + url, debugLog.IndentType.None)
        StatusWindow.Topmost = False
        StatusWindow.ShowInTaskbar = True
        Process.Start(url)
    End Sub
    ''' <summary>
    ''' Context tag for links: app name, campaign code, "R" with the reminder count, and "F" for a
    ''' final reminder. Example: campaign C1, 2 reminders, final gives the app name followed by
    ''' _C1_R2F. Without warranty data the campaign part is Un_C0.
    ''' </summary>
    Private Function GetContextInfo(ByVal forProduct As GenericProductBase) As String
        If forProduct.Warranty Is Nothing Then Return Common.AppProductName + "_Un_C0_R" + forProduct.ReminderCount.ToString

        Return Common.AppProductName + "_" + forProduct.Warranty.CampaignCode + "_R" + forProduct.ReminderCount.ToString + If(forProduct.IsFinalReminder, "F", String.Empty)
    End Function
    ''' <summary>
    ''' Opens the extension offer for a product, the current one by default. The context gets "_L"
    ''' with the link source, plus the resurrection code when set. EMEA regions get a partner
    ''' landing page as nextURL ending in the product's voucher code; other regions pass none and go
    ''' to the carepack redirector. Errors are logged.
    ''' </summary>
    Public Sub LaunchWarrantyExtensionURL(ByVal linkSource As Integer, Optional ByVal relatedProduct As GenericProductBase = Nothing)
        If relatedProduct Is Nothing Then relatedProduct = CurrentProduct
        Try
            Dim contextInfo As String
            Dim nextURL As String

            contextInfo = GetContextInfo(relatedProduct)
            contextInfo += "_L" + linkSource.ToString
            If Not relatedProduct.ResurrectionCode = String.Empty Then contextInfo += "_" + relatedProduct.ResurrectionCode

            nextURL = If(ComputerProduct.Region.StartsWith("EMEA"), "http://partner.example/page/dordalio_landing?type=" + If(relatedProduct.IsPrinter, "IPGWEX", "WEX") + "&hardware_product=" + relatedProduct.ProductNumber + "&localization=" + ComputerProduct.LanguageCode + "_" + ComputerProduct.CountryCode + "&stand=" + relatedProduct.BaseWarrantyPeriod.ToString + "&voucher=", String.Empty)
            If ComputerProduct.Region.StartsWith("EMEA") Then nextURL += relatedProduct.Warranty.EMEAVoucherCode

            LaunchRedirectURL(relatedProduct, contextInfo, nextURL)
        Catch ex As Exception
            If debugLog.isDebug Then debugLog.debugMessage("Error launching url: " + ex.Message, debugLog.IndentType.None)
        End Try
    End Sub
    ''' <summary>
    ''' Shows a message instead when GARRIRA.exe is missing. Start errors are ignored.
    ''' </summary>
    Public Sub LaunchGetAssist()
        If System.IO.File.Exists(Common.DORDALIOPath & "\GARRIRA.exe") Then
            Try
                Dim myProcessStartInfo As ProcessStartInfo = New ProcessStartInfo(Common.DORDALIOPath & "\GARRIRA.exe")
                myProcessStartInfo.Arguments = "/L GetAssist"

                Process.Start(myProcessStartInfo)
            Catch ex As Exception
            End Try
        Else
            MsgBox(Localization.GetLocalizedEntry("txtDORDALIOUninstalledMsg", ""), vbExclamation, Common.AppProductName)
        End If
    End Sub
    ''' <summary>
    ''' Shows a message instead when GARRIRA.exe is missing. Start errors are ignored.
    ''' </summary>
    Public Sub LaunchDORDALIOSettings()
        If System.IO.File.Exists(Common.DORDALIOPath & "\GARRIRA.exe") Then
            Try
                Dim myProcessStartInfo As ProcessStartInfo = New ProcessStartInfo(Common.DORDALIOPath & "\GARRIRA.exe")
                myProcessStartInfo.Arguments = "/L Settings"

                Process.Start(myProcessStartInfo)
            Catch ex As Exception
            End Try
        Else
            MsgBox(Localization.GetLocalizedEntry("txtDORDALIOUninstalledMsg", ""), vbExclamation, Common.AppProductName)
        End If
    End Sub
    ''' <summary>
    ''' Carepack activation link: the context ends with "_Cp" and no nextURL is passed, so it goes
    ''' to the carepack redirector.
    ''' </summary>
    Public Sub LaunchCPActivationURL()
        Dim contextInfo As String = GetContextInfo(CurrentProduct)
        contextInfo += "_Cp"

        Dim nextURL As String = String.Empty
        LaunchRedirectURL(CurrentProduct, contextInfo, nextURL)
    End Sub
    ''' <summary>
    ''' Opens the extension page with link source 2, then preselects the first dropdown option whose
    ''' enum name starts with "Remind", so the still-open window offers a reminder next. The keys
    ''' are UserOptions values, so ToString gives their names.
    ''' </summary>
    Private Sub LaunchUpgradeAndSwitchToReminder()
        Dim optionText As String
        LaunchWarrantyExtensionURL(2)
        With StatusWindow.cboChoices
            For j As Integer = 0 To .Items.Count - 1
                optionText = .Items(j).Key.ToString
                If optionText.StartsWith("Remind") Then .SelectedIndex = j : Exit For
            Next
        End With
    End Sub
    ''' <summary>
    ''' True when an R6 country without KillR6Offers has at least one attached device that is
    ''' eligible and has entitlement data. Example: two such printers give a count of 3 with the PC.
    ''' The count goes to metrics once per process through the Static flag, and not in
    ''' QueryDashboard mode.
    ''' </summary>
    Private Function IsDashboardApplicable() As Boolean
        Static displayedTracking As Boolean = False

        Dim productCounter As Integer = 0

        If warrantyInfo.IsCountryForR6() And Not Common.KillR6Offers AndAlso ComputerProductInst.AttachedProducts.Count > 0 Then
            For Each prod As GenericProductBase In ComputerProductInst.AttachedProducts
                If prod.IsEligbleForOffers AndAlso prod.IsEntitlementAvailable Then productCounter += 1
            Next
        End If

        If productCounter >= 1 Then
            productCounter += 1 ' including the current PC
            If debugLog.isDebug Then debugLog.debugMessage("Dashboard products count: " + productCounter.ToString, debugLog.IndentType.None)

            If Not displayedTracking AndAlso CommandLineOptions.ExecutionMode <> CommandLineOptions.ExecutionModeType.QueryDashboard Then
                If MetricsObj IsNot Nothing Then MetricsObj.AddDiagnosticInfo(8, productCounter)
                displayedTracking = True
            End If
            Return True
        Else
            If debugLog.isDebug Then debugLog.debugMessage("Dashboard is not applicable since no additional valid products to be displayed", debugLog.IndentType.None)
        End If

        Return False
    End Function
    ''' <summary>
    ''' Brings an open dashboard to the front, or creates, shows and fills a new one when there is
    ''' none or it was closed. A visible status window leaves topmost first so the dashboard can
    ''' come forward.
    ''' </summary>
    Public Sub ShowDashboard()
        If StatusWindow IsNot Nothing AndAlso StatusWindow.IsLoaded AndAlso StatusWindow.IsVisible Then
            StatusWindow.Topmost = False
            StatusWindow.ShowInTaskbar = True
        End If

        If DashboardWindow Is Nothing OrElse Not DashboardWindow.IsLoaded Then
            DashboardWindow = Nothing
            DashboardWindow = New Dashboard()
        Else
            DashboardWindow.Show()
            DashboardWindow.Focus()
            Return
        End If
        If Not Common.IsSimulatedForSampleUI Then MetricsObj.AddTracking(7)
        DashboardWindow.Show()
        UpdateDashboard()
    End Sub
    ''' <summary>
    ''' Redraws existing rows without rebuilding them, alternating backgrounds starting with white.
    ''' The loop casts every child of stpProducts to ProductView.
    ''' </summary>
    Public Sub RefreshDashboard()
        If DashboardWindow IsNot Nothing AndAlso DashboardWindow.IsLoaded Then
            Dim tempProductView As ProductView
            Dim useWhiteBkGnd As Boolean = True

            For Each tempProductView In DashboardWindow.stpProducts.Children
                tempProductView.UpdateView(useWhiteBkGnd)
                useWhiteBkGnd = Not useWhiteBkGnd
            Next
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the dashboard rows: the PC first, then each attached device that is eligible and
    ''' has entitlement data, with alternating backgrounds. A printer in a post-warranty, second-CP
    ''' or out-of-warranty campaign turns on the printer disclaimer. The asterisk is prefixed after
    ''' LocalizeUI, and only when the PC is not out of warranty. Nothing happens unless the window
    ''' is loaded.
    ''' </summary>
    Public Sub UpdateDashboard()
        If DashboardWindow IsNot Nothing AndAlso DashboardWindow.IsLoaded Then
            DashboardWindow.stpProducts.Children.Clear()

            Dim isPCInOOW As Boolean = False
            Dim hasValidPrinter As Boolean = False
            Dim tempProductView As New ProductView()

            If ComputerProductInst.Warranty.IsPCInOOW Then isPCInOOW = True
            tempProductView.CreateView(ComputerProductInst, DashboardWindow, False)
            DashboardWindow.stpProducts.Children.Add(tempProductView)

            Dim useWhiteBkGnd As Boolean = True
            For Each prod As AttachedDevice In ComputerProductInst.AttachedProducts
                If prod.IsEligbleForOffers AndAlso prod.IsEntitlementAvailable Then
                    If prod.Warranty.IsPrinterForPostwarranty Then
                        If prod.Warranty.CurrentUIType = WarrantyWindow.StatusType.PostWarranty OrElse prod.Warranty.CurrentUIType = WarrantyWindow.StatusType.SecondCP OrElse prod.Warranty.CurrentUIType = WarrantyWindow.StatusType.OutOfWarranty Then
                            hasValidPrinter = True
                        End If
                    End If
                    tempProductView = New ProductView()
                    tempProductView.CreateView(prod, DashboardWindow, useWhiteBkGnd)
                    useWhiteBkGnd = Not useWhiteBkGnd
                    DashboardWindow.stpProducts.Children.Add(tempProductView)
                End If
            Next

            Localization.LocalizeUI(DashboardWindow)
            If hasValidPrinter Then
                DashboardWindow.additionalInfoPopup.txtDiscountDisclaimerPrinter.Visibility = Visibility.Visible
                If Not isPCInOOW Then DashboardWindow.txtAdditionalInfo.Text = "*" + DashboardWindow.txtAdditionalInfo.Text
            Else
                DashboardWindow.additionalInfoPopup.txtDiscountDisclaimerPrinter.Visibility = Visibility.Collapsed
            End If
            DashboardWindow.additionalInfoPopup.txtCountryCode.Text = LangCountry.GetLocalizedCountryName(ComputerProduct.CountryCode, ComputerProduct.LanguageCode)
            DashboardWindow.additionalInfoPopup.txtLaunchCPActivate.Visibility = If(ComputerProduct.Region = "NA" Or ComputerProduct.Region.StartsWith("APJ"), Visibility.Visible, Visibility.Collapsed)
        End If
    End Sub
    ''' <summary>
    ''' Adds the current product's termination, postpone and resurrection data and sends everything
    ''' collected. Termination data (code, reminder and query counts) goes only with a nonzero code.
    ''' The postpone code uses index (base + 10) * 10, so a base of 20 gives 300. A resurrection
    ''' code is sent once per new value, tracked in LastPostedResurrectionCode.
    ''' </summary>
    Private Sub PostMetrics()
        Try
            If MetricsObj Is Nothing Then
                If debugLog.isDebug Then debugLog.debugMessage("PostMetrics: MetricsObj is not initialized, not sending any data", debugLog.IndentType.None)
                Return
            End If

            If CurrentProduct IsNot Nothing Then
                If CurrentProduct.TerminationCode <> 0 Then
                    MetricsObj.AddDiagnosticInfo(CurrentProduct.ProductBaseMetricsIndex + 3, CurrentProduct.TerminationCode)
                    MetricsObj.AddDiagnosticInfo(CurrentProduct.ProductBaseMetricsIndex + 5, CurrentProduct.ReminderCount)
                    MetricsObj.AddDiagnosticInfo(CurrentProduct.ProductBaseMetricsIndex + 6, CurrentProduct.ESCount)
                End If
                If CurrentProduct.PostponeCode <> 0 Then MetricsObj.AddDiagnosticInfo((CurrentProduct.ProductBaseMetricsIndex + 10) * 10, CurrentProduct.PostponeCode)
                If CurrentProduct.ResurrectionCodeValue <> 0 AndAlso Common.WarrantyChecerRegKey IsNot Nothing AndAlso (CurrentProduct.LastPostedResurrectionCode = 0 Or CurrentProduct.LastPostedResurrectionCode <> CurrentProduct.ResurrectionCodeValue) Then
                    CurrentProduct.LastPostedResurrectionCode = CurrentProduct.ResurrectionCodeValue
                    MetricsObj.AddDiagnosticInfo(CurrentProduct.ProductBaseMetricsIndex + 4, CurrentProduct.ResurrectionCodeValue)
                End If
            End If
            If debugLog.isDebug Then debugLog.debugMessage("Sending metrics", debugLog.IndentType.None)
            MetricsObj.SendData(Common.AppProductName)
        Catch ex As Exception
            If debugLog.isDebug Then debugLog.debugMessage("Exception in postMetrics: " & ex.Message, debugLog.IndentType.None)
        End Try
    End Sub
    ''' <summary>
    ''' Sends one request with product line, user country and OOBE country. It is made only when
    ''' online, when not already posted for this PC, and before a fixed cut-off date. The flag is
    ''' set before the request, so a failed request is not retried. The timeout is 10 seconds, and
    ''' errors are ignored.
    ''' </summary>
    Private Sub PostCountryCodeInfoToIISLog()
        Dim webRequest As System.Net.HttpWebRequest
        Dim webResponse As System.Net.WebResponse
        Try
            If ConnectivityCheck.isInternetConnected Then
                If ComputerProductInst IsNot Nothing AndAlso Not ComputerProductInst.CountryCodePosted AndAlso Date.Today <= #11/30/2013# Then
                    webRequest = System.Net.HttpWebRequest.Create("http://metrics.example/helpandsupport/wc_countryInfo.html?pl=" & ComputerProductInst.ProductLineCode & "&userCountry=" & ComputerProduct.CountryCode & "&oobeCountry=" & ComputerProduct.OOBECountryCode & "&end")
                    webRequest.Timeout = 10000
                    ComputerProductInst.CountryCodePosted = True
                    webResponse = webRequest.GetResponse
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Reports a failed entitlement query with product line, country, product and serial numbers,
    ''' versions and error IDs. It also sends show=1 when the report came from the opt-in path, and
    ''' the first warning text cut to 120 characters. It is sent only when online and before a fixed
    ''' cut-off date, with a 10-second timeout. Errors are ignored.
    ''' </summary>
    Private Sub PostESFailureInfoToIISLog(ByVal productToReport As GenericProductBase, ByVal show As Boolean)
        Dim errorTextMaxLength As Integer = 120
        Dim errorText As String
        Dim webRequest As System.Net.HttpWebRequest
        Dim webResponse As System.Net.WebResponse

        If debugLog.isDebug Then debugLog.debugMessage("Entered PostESFailureInfoToIISLog for " & productToReport.ToString, debugLog.IndentType.None)

        errorText = String.Empty
        Try
            If productToReport.Warranty.Warnings.Count > 0 Then
                If productToReport.Warranty.Warnings.Item(0).errorText.Length > errorTextMaxLength Then
                    errorText = productToReport.Warranty.Warnings.Item(0).errorText.Substring(0, errorTextMaxLength)
                Else
                    errorText = productToReport.Warranty.Warnings.Item(0).errorText
                End If
            End If
            If errorText <> String.Empty Then errorText = "&ErrorText=" + errorText

            If ConnectivityCheck.isInternetConnected Then
                If ComputerProductInst IsNot Nothing AndAlso Date.Today <= #2/28/2014# Then
                    Dim urlParameters As String
                    urlParameters = productToReport.ProductLineCode + "&cc=" + ComputerProduct.CountryCode + "&pn=" + productToReport.ProductNumber + "&sn=" + productToReport.SerialNumber + "&DORDALIOVer=" + Common.HPActiveSupportRegKey.GetValue("Version", String.Empty) + "&HPWSDVer=" + Common.GetFileVersion(Common.DORDALIOPath & "\Warranty\HPWSD.exe") + "&esCodes=" + productToReport.Warranty.ErrorIds + "&show=" + If(show, "1", "0") + errorText + "&end"

                    If debugLog.isDebug Then debugLog.debugMessage("Posting data to wc_esInfo.html : " & urlParameters, debugLog.IndentType.None)
                    webRequest = System.Net.HttpWebRequest.Create("http://metrics.example/helpandsupport/wc_esInfoEx.html?pl=" & urlParameters)
                    webRequest.Timeout = 10000
                    ComputerProductInst.CountryCodePosted = True

                    Try
                        webResponse = webRequest.GetResponse
                    Catch ex As Exception
                    End Try
                End If
            End If
        Catch ex As Exception
            If debugLog.isDebug Then debugLog.debugMessage("Exception in PostESFailureInfoToIISLog: " & ex.Message, debugLog.IndentType.None)
        End Try
    End Sub
    ''' <summary>
    ''' Self-update for the scheduled modes, run only when installed, online and opted in to
    ''' updates. When an update is available or started, the method blocks until download and update
    ''' finish. Errors are logged.
    ''' </summary>
    Private Sub PerformUpdateIfAvailable()
        If Common.WarrantyChecerRegKey IsNot Nothing Then
            Try
                If ConnectivityCheck.isInternetConnected Then
                    Dim updater As New AutoUpdater()

                    If updater.IsUserOptedInForUpdates Then
                        If updater.CheckOrStartUpdateIfAvailable(False) Then updater.WaitForDownloadAndUpdate()
                    Else
                        If debugLog.isDebug Then debugLog.debugMessage("User is not opted in for udpates, not performing updates check", debugLog.IndentType.None)
                    End If

                    updater = Nothing
                Else
                    If debugLog.isDebug Then debugLog.debugMessage("No internet, not performing updates check", debugLog.IndentType.None)
                End If
            Catch ex As Exception
                If debugLog.isDebug Then debugLog.debugMessage("Exception in Startup checking auto updates: " & ex.Message, debugLog.IndentType.None)
            End Try
        End If
    End Sub
End Class
