Imports System.Xml
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Microsoft.Win32

''' <summary>
''' Shared state of the checker: the registry keys and paths it works under, the task names, and the
''' flags kept in the WarrantyChecker key (HKLM\Software\[Wow6432Node\]MellaDor\HPActiveSupport\WarrantyChecker).
''' </summary>
Public Module Common
    Private ReadOnly Wow As String = If(IntPtr.Size = 8, "Wow6432Node\", String.Empty)
    Private ReadOnly ActiveSupportPath As String = "Software\" & Wow & "MellaDor\HPActiveSupport"

    Public WarrantyChecerRegKey As RegistryKey
    Public WarrantyCheckerRegKeyPath As String
    Public HPActiveSupportRegKey As RegistryKey
    Public CPSSRegKey As RegistryKey
    Public GARRIRARegKey As RegistryKey

    ''' <summary>
    ''' Opens the WarrantyChecker key (creating it when forceCreate is set) and the framework's keys, then
    ''' starts the log. An empty regKeyPath means the default key under HPActiveSupport.
    ''' </summary>
    Public Sub SetRegKeyPaths(ByVal forceCreate As Boolean, ByVal regKeyPath As String, ByVal clearLog As Boolean)
        WarrantyCheckerRegKeyPath = If(regKeyPath = String.Empty, ActiveSupportPath & "\WarrantyChecker", regKeyPath)
        Try
            WarrantyChecerRegKey = Registry.LocalMachine.OpenSubKey(WarrantyCheckerRegKeyPath, True)
            If WarrantyChecerRegKey Is Nothing AndAlso forceCreate Then WarrantyChecerRegKey = Registry.LocalMachine.CreateSubKey(WarrantyCheckerRegKeyPath)
            HPActiveSupportRegKey = Registry.LocalMachine.OpenSubKey(ActiveSupportPath, True)
            If HPActiveSupportRegKey IsNot Nothing Then GARRIRARegKey = HPActiveSupportRegKey.OpenSubKey("GARRIRA", True)
            CPSSRegKey = Registry.LocalMachine.OpenSubKey("Software\" & Wow & "MellaDor\CPSS", True)
        Catch ex As Exception
        End Try
        debugLog.Initialize(WarrantyCheckerRegKeyPath, Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\MellaDor\IXVEVO Support Framework", AppProductName, clearLog)
    End Sub

    ''' <summary>
    ''' The running checker (Application), late bound; Nothing in a host without one, also where WPF cannot be
    ''' loaded, so the non-WPF logic runs there too.
    ''' </summary>
    Public ReadOnly Property AppInstance As Object
        Get
            Try
                Return CurrentApplication()
            Catch ex As IO.FileNotFoundException
                Return Nothing
            End Try
        End Get
    End Property
    Private Function CurrentApplication() As Object
        Return TryCast(System.Windows.Application.Current, Application)
    End Function

#Region "Paths"
    Public ReadOnly Property AppProductName As String
        Get
            Return IO.Path.GetFileNameWithoutExtension(Reflection.Assembly.GetExecutingAssembly().Location)
        End Get
    End Property
    Public ReadOnly Property AppPath As String
        Get
            Return IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
        End Get
    End Property
    ''' <summary>The framework's install folder (HPActiveSupport\Path), without a trailing backslash.</summary>
    Public ReadOnly Property DORDALIOPath As String
        Get
            Dim p As String = "C:\Program Files\MellaDor\IXVEVO Support Framework"
            If HPActiveSupportRegKey IsNot Nothing Then p = CStr(HPActiveSupportRegKey.GetValue("Path", p))
            Return p.TrimEnd("\"c)
        End Get
    End Property
    Public ReadOnly Property DORDALIOResourcesPath As String
        Get
            Return DORDALIOPath & "\Resources"
        End Get
    End Property
    ''' <summary>The Health Check folder (HPActiveSupport\HPHC\Path), without a trailing backslash.</summary>
    Public ReadOnly Property HPHealthCheckPath As String
        Get
            Dim p As String = "C:\Program Files\MellaDor\IXVEVO Health Check"
            Dim hphc As RegistryKey = If(HPActiveSupportRegKey Is Nothing, Nothing, HPActiveSupportRegKey.OpenSubKey("HPHC"))
            If hphc IsNot Nothing Then p = CStr(hphc.GetValue("Path", p))
            Return p.TrimEnd("\"c, "/"c)
        End Get
    End Property
    ''' <summary>Overrides of the server addresses, read from the WarrantyChecker key; empty means the built-in one.</summary>
    Public ReadOnly Property ACServerUpdatesPath As String
        Get
            Return GetSetting("ACServerUpdatesPath", String.Empty)
        End Get
    End Property
    Public ReadOnly Property LogServerUrl As String
        Get
            Return GetSetting("LogServerUrl", String.Empty)
        End Get
    End Property
    Public ReadOnly Property RedirectorURL As String
        Get
            Return GetSetting("RedirectorURL", ProductQuery.HSCServerURL & "Redirector.aspx?")
        End Get
    End Property
#End Region

#Region "Task names"
    ''' <summary>"WarrantyChecker" for the PC (or Nothing), "WarrantyChecker_&lt;serial&gt;" for a device.</summary>
    Public Function WarrantyTaskName(ByVal product As GenericProductBase) As String
        Return "WarrantyChecker" & If(product IsNot Nothing AndAlso product.IsAttachedProduct, "_" & product.SerialNumber, String.Empty)
    End Function
    Public Function WarrantyBackupTaskName(ByVal product As GenericProductBase) As String
        Return WarrantyTaskName(product) & "_backup"
    End Function
    Public Function WarrantyTaskSwitch(ByVal product As GenericProductBase) As String
        Return If(product IsNot Nothing AndAlso product.IsAttachedProduct, "/fordevice:" & product.SerialNumber, String.Empty)
    End Function
    ''' <summary>Removes the weekly scan and every device's tasks.</summary>
    Public Sub RemoveR6Tasks()
        TaskCreator.RemoveTask("WarrantyChecker_DeviceScan")
        TaskCreator.RemoveTask("WarrantyChecker_DeviceScan_backup")
        IsWeeklyScanEnabled = False
        If AppInstance IsNot Nothing AndAlso AppInstance.ComputerProductInst IsNot Nothing AndAlso AppInstance.ComputerProductInst.AttachedProducts IsNot Nothing Then
            For Each prod As GenericProductBase In AppInstance.ComputerProductInst.AttachedProducts
                prod.RemoveTasks()
            Next
        End If
    End Sub
#End Region

#Region "Persisted flags"
    Private Function GetSetting(ByVal name As String, ByVal defaultValue As String) As String
        If WarrantyChecerRegKey Is Nothing Then Return defaultValue
        Return CStr(WarrantyChecerRegKey.GetValue(name, defaultValue))
    End Function
    Private Sub PutSetting(ByVal name As String, ByVal value As Object)
        Try
            WarrantyChecerRegKey.SetValue(name, value.ToString())
            WarrantyChecerRegKey.Flush()
        Catch ex As Exception
        End Try
    End Sub

    Public Property IsInstalled As Boolean
        Get
            Return CBool(GetSetting("IsInstalled", "False"))
        End Get
        Set(value As Boolean)
            PutSetting("IsInstalled", value)
        End Set
    End Property
    Public Property Version As String
        Get
            Return GetSetting("Version", System.Windows.Forms.Application.ProductVersion)
        End Get
        Set(value As String)
            PutSetting("Version", value)
        End Set
    End Property
    Public Property PreviousVersion As String
        Get
            Return GetSetting("PreviousVersion", "0.0.0.0")
        End Get
        Set(value As String)
            PutSetting("PreviousVersion", value)
        End Set
    End Property
    Public Property OptedIn As Boolean
        Get
            Return CBool(GetSetting("OptedIn", "False"))
        End Get
        Set(value As Boolean)
            PutSetting("OptedIn", value)
        End Set
    End Property
    Public Property R6OptedIn As Boolean
        Get
            Return CBool(GetSetting("R6OptedIn", "False"))
        End Get
        Set(value As Boolean)
            PutSetting("R6OptedIn", value)
        End Set
    End Property
    Public Property ShowWarrantyOffers As Boolean
        Get
            Return CBool(GetSetting("ShowWarrantyOffers", "True"))
        End Get
        Set(value As Boolean)
            PutSetting("ShowWarrantyOffers", value)
        End Set
    End Property
    ''' <summary>The framework's own "notify me of service offers" setting (HPActiveSupport key).</summary>
    Public ReadOnly Property NotifyServiceOffers As Boolean
        Get
            If HPActiveSupportRegKey Is Nothing Then Return True
            Return CBool(HPActiveSupportRegKey.GetValue("NotifyServiceOffers", "True"))
        End Get
    End Property
    Public Property IsWeeklyScanEnabled As Boolean
        Get
            Return CBool(GetSetting("IsWeeklyScanEnabled", "False"))
        End Get
        Set(value As Boolean)
            PutSetting("IsWeeklyScanEnabled", value)
        End Set
    End Property
    Public Property CurrentDeviceScanTask As String
        Get
            Return GetSetting("CurrentDeviceScanTask", String.Empty)
        End Get
        Set(value As String)
            PutSetting("CurrentDeviceScanTask", value)
        End Set
    End Property
    Public Property IsRDCSessionCodePosted As Boolean
        Get
            Return CBool(GetSetting("IsRDCSessionCodePosted", "False"))
        End Get
        Set(value As Boolean)
            PutSetting("IsRDCSessionCodePosted", value)
        End Set
    End Property
    Public ReadOnly Property KillR6Offers As Boolean
        Get
            Return CBool(GetSetting("KillR6Offers", "False"))
        End Get
    End Property
    Public ReadOnly Property KillGetDevices As Boolean
        Get
            Return CBool(GetSetting("KillGetDevices", "False"))
        End Get
    End Property
    ''' <summary>
    ''' True in the simulation build that the sample-UI simulator hosts (built with the SAMPLEUI constant); it is
    ''' known before the registry is opened, as Application_Startup tests it first.
    ''' </summary>
#If SAMPLEUI Then
    Public Const IsSimulatedForSampleUI As Boolean = True
#Else
    Public Const IsSimulatedForSampleUI As Boolean = False
#End If
    Public ReadOnly Property SimulatePCUpgrade As Boolean
        Get
            Return CBool(GetSetting("SimulatePCUpgrade", "False"))
        End Get
    End Property
    Public ReadOnly Property SimulateR6 As Boolean
        Get
            Return CBool(GetSetting("SimulateR6", "False"))
        End Get
    End Property
    Public ReadOnly Property SavedTimeForSimulation As String
        Get
            Return GetSetting("SavedTimeForSimulation", String.Empty)
        End Get
    End Property
    Public TimeLockForHPWSD As Boolean = False
    ''' <summary>True when the installed framework (HPActiveSupport\Version) is 7.2 or later.</summary>
    Public ReadOnly Property IsDORDALIO72OrHigher As Boolean
        Get
            Try
                Return New System.Version(CStr(HPActiveSupportRegKey.GetValue("Version", "0.0"))) >= New System.Version(7, 2)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property
#End Region

#Region "Helpers"
    Public Function GetFileVersion(ByVal path As String) As String
        Try
            Return FileVersionInfo.GetVersionInfo(path).FileVersion
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>Loads an image file into memory (the file is not kept open); Nothing on error.</summary>
    Public Function GetBitMapImageFrom(ByVal path As String, ByVal backColor As Object) As ImageSource
        Try
            Dim img As New BitmapImage()
            img.BeginInit()
            img.CacheOption = BitmapCacheOption.OnLoad
            img.UriSource = New Uri(path)
            img.EndInit()
            Return img
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>Adds value under the date key; equal dates are moved on by a tick so each stays.</summary>
    Public Sub AddToSortedListBasedOnDates(ByRef list As SortedList, ByVal dateKey As Date, ByVal value As Object)
        While list.ContainsKey(dateKey)
            dateKey = dateKey.AddTicks(1)
        End While
        list.Add(dateKey, value)
    End Sub

    ''' <summary>Finds the child of parentNode named name (or creates it) and sets its text when a value is given.</summary>
    Public Function AddOrUpdateXmlNode(ByRef xmlDoc As XmlDocument, ByVal name As String, ByVal value As String, ByVal parentNode As XmlNode) As XmlNode
        Dim node As XmlNode = If(parentNode Is Nothing, Nothing, parentNode.SelectSingleNode(name))
        Dim found As Boolean = node IsNot Nothing
        If node Is Nothing Then node = xmlDoc.CreateElement(name)
        If Not String.IsNullOrEmpty(value) Then node.InnerText = value
        If parentNode IsNot Nothing AndAlso Not found Then parentNode.AppendChild(node)
        Return node
    End Function
#End Region
End Module
