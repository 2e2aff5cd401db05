' Provides Windows helpers for three jobs: copying or renaming registry keys, setting the local
' clock through kernel32, and managing scheduled tasks for the executable. RegistryUtilities
' copies a key's values and subkeys recursively, then deletes the source to simulate a rename.
' TaskCreator keeps every task in one Task Scheduler folder that GetDORDALIOFolder finds or
' creates on each call. RegisterTask, RemoveTask, RenameTask, FixDeviceScanBug and
' GetWarrantyTasks all work through that folder, and RenameTask and FixDeviceScanBug are built
' from RegisterTask and RemoveTask.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Public Class RegistryUtilities
  ''' <summary>
  ''' parentKey must be opened writable, because both CreateSubKey and DeleteSubKeyTree need write
  ''' access. The copy runs before the delete, so if the copy throws, the original tree is left in
  ''' place. The returned key is still open and the caller must close it.
  ''' </summary>
  Public Shared Function RenameSubKey(ByVal parentKey As RegistryKey, ByVal subKeyName As String, ByVal newSubKeyName As String) As RegistryKey
    Dim subKey As Microsoft.Win32.RegistryKey = Nothing
    subKey = CopyKey(parentKey, subKeyName, newSubKeyName)
    parentKey.DeleteSubKeyTree(subKeyName)
    Return subKey
  End Function

  Public Shared Function CopyKey(ByVal parentKey As RegistryKey, ByVal keyNameToCopy As String, ByVal newKeyName As String) As RegistryKey
    ' If newKeyName already exists, CreateSubKey opens it instead of failing, so copied values
    ' overwrite same-named values and any other values are kept.
    Dim destinationKey As Microsoft.Win32.RegistryKey = parentKey.CreateSubKey(newKeyName)
    Dim sourceKey As Microsoft.Win32.RegistryKey = parentKey.OpenSubKey(keyNameToCopy)
    RecurseCopyKey(sourceKey, destinationKey)
    sourceKey.Close()
    Return destinationKey
  End Function

  Private Shared Sub RecurseCopyKey(ByVal sourceKey As RegistryKey, ByVal destinationKey As RegistryKey)
    For Each valueName As String In sourceKey.GetValueNames()
      ' DoNotExpandEnvironmentNames keeps REG_EXPAND_SZ text such as %SystemRoot% unexpanded, and
      ' GetValueKind keeps the original type, so each value is copied exactly.
      Dim objValue As Object = sourceKey.GetValue(valueName, Nothing, RegistryValueOptions.DoNotExpandEnvironmentNames)
      Dim valKind As Microsoft.Win32.RegistryValueKind = sourceKey.GetValueKind(valueName)
      destinationKey.SetValue(valueName, objValue, valKind)
    Next

    For Each sourceSubKeyName As String In sourceKey.GetSubKeyNames()
      ' Each level opens and creates its own child keys in Using blocks, so every nested handle is
      ' closed before the recursion moves to the next sibling.
      Using sourceSubKey As Microsoft.Win32.RegistryKey = sourceKey.OpenSubKey(sourceSubKeyName)
        Using destSubKey As Microsoft.Win32.RegistryKey = destinationKey.CreateSubKey(sourceSubKeyName)
          RecurseCopyKey(sourceSubKey, destSubKey)
        End Using
      End Using
    Next
  End Sub
End Class

Public Class SetDateTime
  Private Declare Function SetLocalTime Lib "kernel32.dll" (ByRef lpSystemTime As SYSTEMTIME) As Boolean
  ''' <summary>
  ''' Sequential layout of eight 16-bit fields matches the Win32 SYSTEMTIME layout, so the field
  ''' order must not change.
  ''' </summary>
  <StructLayout(LayoutKind.Sequential)> Private Structure SYSTEMTIME
    <MarshalAs(UnmanagedType.U2)> Public Year As Short
    <MarshalAs(UnmanagedType.U2)> Public Month As Short
    <MarshalAs(UnmanagedType.U2)> Public DayOfWeek As Short
    <MarshalAs(UnmanagedType.U2)> Public Day As Short
    <MarshalAs(UnmanagedType.U2)> Public Hour As Short
    <MarshalAs(UnmanagedType.U2)> Public Minute As Short
    <MarshalAs(UnmanagedType.U2)> Public Second As Short
    <MarshalAs(UnmanagedType.U2)> Public Milliseconds As Short
  End Structure
  Public Shared Function UpdateSystemTime(ByVal DateObject As DateTime) As Boolean
    Dim SysTime As SYSTEMTIME

    With SysTime
      .Day = DateObject.Day
      ' .NET DayOfWeek and SYSTEMTIME both count Sunday as 0, so the value copies over directly.
      .DayOfWeek = DateObject.DayOfWeek
      .Hour = DateObject.Hour
      .Milliseconds = DateObject.Millisecond
      .Second = DateObject.Second
      .Minute = DateObject.Minute
      .Month = DateObject.Month
      .Year = DateObject.Year
    End With

    ' SetLocalTime reads the structure as local time and returns False when the clock cannot be
    ' set, for example when the process lacks the system-time privilege.
    Dim Res As Boolean = SetLocalTime(SysTime)
    Return Res
  End Function

End Class

Public Class TaskCreator
  Private Shared dordalioName As String = "IXVEVO Support Assistant"
  ''' <summary>
  ''' When True, RegisterTask skips the idle-only settings for every task it creates.
  ''' </summary>
  Public Shared disableIdleSetting As Boolean = False
  ''' <summary>
  ''' Gets a directory for the software name, and creates it if necessary
  ''' </summary>
  Private Shared Function GetDORDALIOFolder() As TaskScheduler.ITaskFolder
    Dim scheduler As TaskScheduler.TaskSchedulerClass = New TaskScheduler.TaskSchedulerClass()
    ' Connect with all Nothing arguments binds to the local machine as the current user.
    scheduler.Connect(Nothing, Nothing, Nothing, Nothing)

    Dim appName As String = System.Windows.Forms.Application.CompanyName
    Dim baseFolder As TaskScheduler.ITaskFolder = Nothing
    Dim scanFolder As TaskScheduler.ITaskFolder = Nothing
    Try
      ' GetFolder throws when the folder does not exist, so the Catch creates it. If creating it
      ' also fails, that exception goes to the caller.
      baseFolder = scheduler.GetFolder("\" & appName)
    Catch ex As Exception
      'Squash error
      baseFolder = scheduler.GetFolder("\").CreateFolder(appName, Nothing)
    End Try
    If baseFolder IsNot Nothing Then
      Try
        ' Tasks live under "\<CompanyName>\IXVEVO Support Assistant".
        scanFolder = scheduler.GetFolder("\" & appName & "\" & dordalioName)
      Catch ex As Exception
        scanFolder = baseFolder.CreateFolder(dordalioName, Nothing)
      End Try
    End If
    Return scanFolder
  End Function

  ''' <summary>
  ''' Register a new Task for this app
  ''' </summary>
  ''' <param name="taskName">Name of new task</param>
  ''' <param name="description">Description of new task</param>
  ''' <param name="commandLineSwitch">Command line argument to start this app with.  It should assume it is running in software update mode.</param>
  ''' <param name="delay">Delay before task starts</param>
  ''' <param name="onTime">Specific time to begin task.</param>
  Public Shared Function RegisterTask(ByVal taskName As String, ByVal description As String, ByVal commandLineSwitch As String, ByVal delay As TimeSpan, Optional ByVal onTime As Date = Nothing, Optional isWeekly As Boolean = False, Optional overrideIdling As Boolean = False) As Boolean
    Try
      Dim scheduler As TaskScheduler.TaskSchedulerClass = New TaskScheduler.TaskSchedulerClass()
      scheduler.Connect(Nothing, Nothing, Nothing, Nothing)
      ' Each call builds a complete task definition from scratch, so settings from any earlier
      ' task with the same name are not kept.
      Dim task As TaskScheduler.ITaskDefinition = scheduler.NewTask(0)
      Dim appName As String = System.Windows.Forms.Application.CompanyName
      task.RegistrationInfo.Author = appName
      task.RegistrationInfo.Description = description
      task.Principal.RunLevel = TaskScheduler._TASK_RUNLEVEL.TASK_RUNLEVEL_HIGHEST
      task.Settings.AllowDemandStart = True
      task.Settings.StartWhenAvailable = True
      task.Settings.DisallowStartIfOnBatteries = False
      task.Settings.StopIfGoingOnBatteries = False
      ' Unless either switch disables it, the task starts only after one minute of idle time and
      ' keeps running when idling ends.
      If Not disableIdleSetting And Not overrideIdling Then
        task.Settings.IdleSettings.IdleDuration = "PT1M"
        task.Settings.IdleSettings.StopOnIdleEnd = False
        task.Settings.IdleSettings.RestartOnIdle = False
        task.Settings.IdleSettings.WaitTimeout = "PT0S"
        task.Settings.RunOnlyIfIdle = True
      End If
      ' PT0S sets no execution time limit. A failed run is retried every 30 minutes up to 1440
      ' times, which spans 1440 × 30 min = 30 days.
      task.Settings.ExecutionTimeLimit = "PT0S"
      task.Settings.AllowHardTerminate = False
      task.Settings.RestartInterval = "PT30M"
      task.Settings.RestartCount = 1440
      task.Settings.RunOnlyIfNetworkAvailable = True

      If isWeekly Then
        Dim schedTrig As TaskScheduler.IWeeklyTrigger = task.Triggers.Create(TaskScheduler._TASK_TRIGGER_TYPE2.TASK_TRIGGER_WEEKLY)
        schedTrig.Id = "WarrantyTrigger"
        ' An omitted onTime is the default Date, whose Year is 1. In that case the start becomes
        ' now plus delay, written as local time without an offset.
        If onTime.Year = 1 Then
          schedTrig.StartBoundary = (Now.Add(delay)).ToString("yyyy-MM-ddTHH:mm:ss")
        Else
          schedTrig.StartBoundary = onTime.ToString("yyyy-MM-ddTHH:mm:ss")
        End If
        schedTrig.EndBoundary = String.Empty
        ' The weekly mask has one bit per day with Sunday as bit 0. On a Wednesday, DayOfWeek is
        ' 3, so 2^3 = 8 selects Wednesday only, and the task repeats on the weekday it was
        ' registered.
        schedTrig.DaysOfWeek = CShort(2 ^ Today().DayOfWeek())
      Else
        Dim schedTrig As TaskScheduler.ITimeTrigger = task.Triggers.Create(TaskScheduler._TASK_TRIGGER_TYPE2.TASK_TRIGGER_TIME)
        schedTrig.Id = "WarrantyTrigger"
        If onTime.Year = 1 Then
          schedTrig.StartBoundary = (Now.Add(delay)).ToString("yyyy-MM-ddTHH:mm:ss")
        Else
          schedTrig.StartBoundary = onTime.ToString("yyyy-MM-ddTHH:mm:ss")
        End If
        schedTrig.EndBoundary = String.Empty
        ' A one-time trigger repeats every 15 minutes from its start boundary. No repetition
        ' duration is set here.
        schedTrig.Repetition.Interval = "PT15M"
      End If

      Dim execAct As TaskScheduler.IExecAction = task.Actions.Create(TaskScheduler._TASK_ACTION_TYPE.TASK_ACTION_EXEC)
      execAct.Id = "LaunchWarranty"
      execAct.Path = System.Windows.Forms.Application.ExecutablePath
      execAct.Arguments = commandLineSwitch

      Dim dordalioFolder As TaskScheduler.ITaskFolder = GetDORDALIOFolder()
      If dordalioFolder IsNot Nothing Then
        Dim newTask As TaskScheduler.IRegisteredTask
        ' The Administrators SID is translated to its account name so the group is resolved
        ' correctly under any Windows display language. TASK_LOGON_GROUP then runs the task for
        ' members of that group.
        Dim builtinUsers As New System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.BuiltinAdministratorsSid, Nothing)
        Dim systemUsersAsAdmin As String = builtinUsers.Translate(GetType(System.Security.Principal.NTAccount)).Value
        ' TASK_CREATE_OR_UPDATE replaces any task with the same name in the folder instead of
        ' failing.
        newTask = dordalioFolder.RegisterTaskDefinition(taskName, task, TaskScheduler._TASK_CREATION.TASK_CREATE_OR_UPDATE, systemUsersAsAdmin, Nothing, TaskScheduler._TASK_LOGON_TYPE.TASK_LOGON_GROUP, String.Empty)
      End If
    Catch ex As Exception
      ' Any failure in building or registering the task is reported only as False. The message is
      ' logged only when debugLog.isDebug is set.
      If debugLog.isDebug Then debugLog.debugMessage("Error creating " & taskName & ": " & ex.Message, debugLog.IndentType.None)
      Return False
    End Try
    Return True
  End Function

  Public Shared Function RemoveTask(ByVal taskName As String) As Boolean
    Try
      Dim dordalioFolder As TaskScheduler.ITaskFolder = GetDORDALIOFolder()
      If dordalioFolder IsNot Nothing Then
        Dim existingTask As TaskScheduler.IRegisteredTask = dordalioFolder.GetTask(taskName)
        ' Any exception raised by the lookup or the delete is caught below and returned as False.
        If existingTask IsNot Nothing Then dordalioFolder.DeleteTask(taskName, 0)
        existingTask = Nothing
      End If
    Catch ex As Exception
      Return False
    End Try
    Return True
  End Function

  Public Shared Function RenameTask(ByVal oldTaskName As String, ByVal product As GenericProductBase) As Boolean
    Try
      Dim dordalioFolder As TaskScheduler.ITaskFolder = GetDORDALIOFolder()
      If dordalioFolder IsNot Nothing Then
        Dim existingTask As TaskScheduler.IRegisteredTask = dordalioFolder.GetTask(oldTaskName)
        If existingTask IsNot Nothing Then
          ' The new task is registered before the old one is removed, so a failed registration
          ' leaves the old task in place. The old NextRunTime becomes onTime, so the schedule
          ' carries over. If NextRunTime is the year-1 default, the zero delay makes the new task
          ' start immediately.
          If Not RegisterTask(Common.WarrantyTaskName(product), existingTask.Definition.RegistrationInfo.Description, Common.WarrantyTaskSwitch(product), Nothing, existingTask.NextRunTime) Then Return False
          existingTask = Nothing
          dordalioFolder = Nothing
          Return RemoveTask(oldTaskName)
        End If
      End If
    Catch ex As Exception
      If debugLog.isDebug Then debugLog.debugMessage("Error renaming task: " & ex.Message, debugLog.IndentType.None)
    End Try
  End Function

  Public Shared Sub FixDeviceScanBug()
    Try
      Dim dordalioFolder As TaskScheduler.ITaskFolder = GetDORDALIOFolder()
      If dordalioFolder IsNot Nothing Then
        Dim existingDevScanTask As TaskScheduler.IRegisteredTask = dordalioFolder.GetTask("WarrantyChecker_DeviceScan")
        If existingDevScanTask IsNot Nothing Then
          ' Task Scheduler trigger collections are 1-based, so index 1 is the first trigger.
          Dim trigger As TaskScheduler.IWeeklyTrigger = CType(existingDevScanTask.Definition.Triggers(1), TaskScheduler.IWeeklyTrigger)
          ' 127 is all seven day bits set (1+2+…+64), meaning the scan fires daily. Such a task is
          ' replaced by a weekly scan on today's weekday, starting seven days from now, and the
          ' backup task is removed as well.
          If trigger.DaysOfWeek = 127 Then
            RemoveTask("WarrantyChecker_DeviceScan")
            RemoveTask("WarrantyChecker_DeviceScan_backup")
            RegisterTask("WarrantyChecker_DeviceScan", Common.AppProductName & ": Weekly device scan", "/DeviceScanR6", New TimeSpan(7, 0, 0, 0), isWeekly:=True)
          End If
        End If

      End If
    Catch ex As Exception

    End Try
  End Sub

  Public Shared Function GetWarrantyTasks(Optional product As GenericProductBase = Nothing, Optional warrantyTaskName As String = "WarrantyChecker", Optional backupTasksAlso As Boolean = False) As Collection
    Dim warrantyTasks As Collection = New Collection
    Try
      ' For an attached product, the match name becomes, for example, WarrantyChecker_ followed by
      ' its serial number. Otherwise it is the bare task name.
      Dim matchName As String = warrantyTaskName & If(product IsNot Nothing AndAlso product.IsAttachedProduct, "_" & product.SerialNumber, String.Empty)
      Dim dordalioFolder As TaskScheduler.ITaskFolder = TaskCreator.GetDORDALIOFolder()
      If dordalioFolder Is Nothing Then
        If debugLog.isDebug Then debugLog.debugMessage("DORDALIO folder not found in task scheduler", debugLog.IndentType.None)
      Else
        ' TASK_ENUM_HIDDEN includes hidden tasks in the enumeration, so hidden warranty tasks are
        ' also matched.
        For Each task As TaskScheduler.IRegisteredTask In dordalioFolder.GetTasks(CInt(TaskScheduler._TASK_ENUM_FLAGS.TASK_ENUM_HIDDEN))
          If task.Name = matchName Or (backupTasksAlso AndAlso task.Name = (matchName & "_backup")) Then
            ' Tasks whose NextRunTime is the year-1 default Date are skipped. Each match is added
            ' as a DictionaryEntry keyed by its description, with the next run time as the value.
            If task.NextRunTime.Year > 1 Then
              warrantyTasks.Add(New DictionaryEntry(task.Definition.RegistrationInfo.Description, task.NextRunTime))
            End If
          End If
        Next
      End If
    Catch ex As Exception
      If debugLog.isDebug Then debugLog.debugMessage("Error enumerating tasks: " & ex.Message, debugLog.IndentType.None)
    End Try
    ' On error, or when no folder is found, the collection returned is empty or holds only the
    ' entries added before the failure.
    Return warrantyTasks
  End Function
End Class
