Imports System.Windows.Media
Imports Microsoft.Win32

''' <summary>
''' The product model shared by the PC (ComputerProduct) and attached devices (AttachedDevice). What it knows is kept
''' in its registry key: the WarrantyChecker key itself for the PC, WarrantyChecker\Devices\&lt;serial&gt; for a device.
''' </summary>
Public MustInherit Class GenericProductBase
    Protected ProductRegistryKey As RegistryKey
    Protected m_ProductNumber As String = String.Empty
    Protected m_SerialNumber As String = String.Empty
    Protected m_ProductName As String = String.Empty
    Protected m_ProductLineGroup As String = String.Empty
    Protected m_ProductLineCode As String = String.Empty
    Protected m_MFGDate As Date
    Protected m_warrantyInfo As warrantyInfo

    Public MustOverride ReadOnly Property AssumedBaseWarrantyPeriod As Integer

#Region "Registry values"
    Protected Function GetValue(ByVal name As String, ByVal defaultValue As Object) As Object
        If ProductRegistryKey Is Nothing Then Return defaultValue
        Try
            Return ProductRegistryKey.GetValue(name, defaultValue)
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function
    Protected Sub SetValue(ByVal name As String, ByVal value As Object)
        Try
            ProductRegistryKey.SetValue(name, If(TypeOf value Is Date, CDate(value).ToString("o"), value.ToString()))
        Catch ex As Exception
        End Try
    End Sub
    Private Function GetDate(ByVal name As String) As Date
        Dim d As Date
        If Date.TryParse(CStr(GetValue(name, String.Empty)), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind, d) Then Return d
        Return Nothing
    End Function
    Private Function GetInt(ByVal name As String) As Integer
        Return CInt(Val(GetValue(name, "0")))
    End Function
    Private Function GetBool(ByVal name As String) As Boolean
        Return CBool(GetValue(name, "False"))
    End Function
#End Region

    ''' <summary>Reads the stored identity; values already set in the fields stay.</summary>
    Protected Sub PopulateFromRegistry()
        If ProductRegistryKey Is Nothing Then Return
        If m_ProductNumber = String.Empty Then m_ProductNumber = CStr(GetValue("ProductNumber", String.Empty))
        If m_SerialNumber = String.Empty Then m_SerialNumber = CStr(GetValue("SerialNumber", String.Empty))
        If m_ProductName = String.Empty Then m_ProductName = CStr(GetValue("ProductName", String.Empty))
        If m_ProductLineGroup = String.Empty Then m_ProductLineGroup = CStr(GetValue("ProductLineGroup", String.Empty))
        If m_ProductLineCode = String.Empty Then m_ProductLineCode = CStr(GetValue("ProductLineCode", String.Empty))
        If m_MFGDate.Year = 1 Then m_MFGDate = GetDate("MFGDate")
    End Sub

    ''' <summary>Builds the warranty state (entitlement file, else simulated or born-on date) unless one was handed in.</summary>
    Protected Sub InitWarrantyAndProductDetails()
        If m_warrantyInfo Is Nothing Then m_warrantyInfo = New warrantyInfo(Me)
    End Sub

    ''' <summary>Clears everything stored for the product and removes its tasks.</summary>
    Protected Sub ResetProduct()
        RemoveTasks()
        If ProductRegistryKey Is Nothing Then Return
        For Each name As String In {"ReminderCount", "ESCount", "RecheckCount", "DORDALIOPostponeCount", "IsTerminated", "TerminationCode", "TerminationReason", "TerminationDate", "CurrentScheduledTask", "PostponeCode", "PostponeReason", "PostponeDate"}
            Try
                ProductRegistryKey.DeleteValue(name, False)
            Catch ex As Exception
            End Try
        Next
    End Sub
    Public Sub Delete()
        ResetProduct()
    End Sub

    ''' <summary>Starts the product afresh when its first task is registered.</summary>
    Public Sub Initialize()
        ResetTermination()
        SetValue("InitializedDate", Date.Now)
    End Sub

#Region "Identity"
    Public Property ProductNumber As String
        Get
            Return m_ProductNumber
        End Get
        Set(value As String)
            m_ProductNumber = value
            SetValue("ProductNumber", value)
        End Set
    End Property
    Public Property SerialNumber As String
        Get
            Return m_SerialNumber
        End Get
        Set(value As String)
            m_SerialNumber = value
            SetValue("SerialNumber", value)
        End Set
    End Property
    Public Property ProductName As String
        Get
            Return m_ProductName
        End Get
        Set(value As String)
            m_ProductName = value
            SetValue("ProductName", value)
        End Set
    End Property
    ''' <summary>"CPC" desktop, "NPC" notebook, "PRN" printer, "MON" monitor.</summary>
    Public Property ProductLineGroup As String
        Get
            Return m_ProductLineGroup
        End Get
        Set(value As String)
            m_ProductLineGroup = value
            SetValue("ProductLineGroup", value)
        End Set
    End Property
    Public Property ProductLineCode As String
        Get
            Return m_ProductLineCode
        End Get
        Set(value As String)
            m_ProductLineCode = value
            SetValue("ProductLineCode", value)
        End Set
    End Property
    Public Property HardwareFamilyCode As Integer
        Get
            Return GetInt("HardwareFamilyCode")
        End Get
        Set(value As Integer)
            SetValue("HardwareFamilyCode", value)
        End Set
    End Property
    ''' <summary>The product kind used in translation keys (txtPC, txtStdWarrantyMsgPrinter, …).</summary>
    Public ReadOnly Property ProductType As String
        Get
            Select Case m_ProductLineGroup
                Case "PRN" : Return "Printer"
                Case "MON" : Return "Monitor"
                Case "NPC" : Return "Notebook"
                Case Else : Return "PC"
            End Select
        End Get
    End Property
    Public ReadOnly Property IsPCProduct As Boolean
        Get
            Return TypeOf Me Is ComputerProduct
        End Get
    End Property
    Public ReadOnly Property IsAttachedProduct As Boolean
        Get
            Return TypeOf Me Is AttachedDevice
        End Get
    End Property
    Public ReadOnly Property IsPrinter As Boolean
        Get
            Return m_ProductLineGroup = "PRN"
        End Get
    End Property
    Public ReadOnly Property IsNotebook As Boolean
        Get
            Return m_ProductLineGroup = "NPC"
        End Get
    End Property
    Public ReadOnly Property IsValidSerial As Boolean
        Get
            Return m_SerialNumber.Trim().Length >= 10
        End Get
    End Property
    ''' <summary>True once the product's obsolete date (from the product lookup) has passed.</summary>
    Public ReadOnly Property IsObsolete As Boolean
        Get
            Dim d As Date = GetDate("ObsoleteDate")
            Return d.Year <> 1 AndAlso Date.Today > d
        End Get
    End Property
    Public Property MFGDate As Date
        Get
            Return m_MFGDate
        End Get
        Set(value As Date)
            m_MFGDate = value
            SetValue("MFGDate", value)
        End Set
    End Property
    ''' <summary>End of service from the product lookup; far in the future while unknown.</summary>
    Public ReadOnly Property EOSDate As Date
        Get
            Dim d As Date = GetDate("EOSDate")
            Return If(d.Year = 1, New Date(9000, 1, 1), d)
        End Get
    End Property
    Public ReadOnly Property ProductBaseMetricsIndex As Integer
        Get
            Return If(IsPrinter, 30, If(m_ProductLineGroup = "MON", 40, 20))
        End Get
    End Property
#End Region

#Region "Warranty"
    Public ReadOnly Property Warranty As warrantyInfo
        Get
            Return m_warrantyInfo
        End Get
    End Property
    Public Property BaseWarrantyPeriod As Integer
        Get
            Dim p As Integer = GetInt("BaseWarrantyPeriod")
            Return If(p = 0, AssumedBaseWarrantyPeriod, p)
        End Get
        Set(value As Integer)
            SetValue("BaseWarrantyPeriod", value)
        End Set
    End Property
    Public Property UsingAssumedBaseWarranty As Boolean
        Get
            Return CBool(GetValue("UsingAssumedBaseWarranty", "True"))
        End Get
        Set(value As Boolean)
            SetValue("UsingAssumedBaseWarranty", value)
        End Set
    End Property
    ''' <summary>The PC's date from the service ID file (or manufacture + 90 days); a device's manufacture + 90 days.</summary>
    Public ReadOnly Property BornOnDate As Date
        Get
            If IsPCProduct Then Return DirectCast(Me, ComputerProduct).GetBODFromServiceIdOrSerialDecode()
            If m_MFGDate.Year = 1 Then Return Nothing
            Return m_MFGDate.AddDays(90)
        End Get
    End Property
    Public ReadOnly Property SimulatedBOD As String
        Get
            Return CStr(GetValue("SimulatedBOD", String.Empty))
        End Get
    End Property
    Public ReadOnly Property IsEntitlementAvailable As Boolean
        Get
            Return m_warrantyInfo IsNot Nothing AndAlso m_warrantyInfo.IsValidEntitlement
        End Get
    End Property
    ''' <summary>In the sample UI the simulator writes the dates; they are read again here.</summary>
    Public Sub ReadSimulatedValuesFromRegistry()
        If m_warrantyInfo Is Nothing Then Return
        m_warrantyInfo.SetWarrantyDates()
        m_warrantyInfo.SetWarrantyPeriodStates()
    End Sub
#End Region

#Region "Eligibility"
    Public Function IsEligbleForOffers() As Boolean
        Return IneligibilityCode = 0
    End Function
    ''' <summary>0 eligible; 1 no serial; 2 no product number (monitors need none); 3 product line not eligible.</summary>
    Public ReadOnly Property IneligibilityCode As Integer
        Get
            If Not IsValidSerial Then Return 1
            If m_ProductNumber = String.Empty AndAlso m_ProductLineGroup <> "MON" Then Return 2
            If m_ProductLineCode <> String.Empty AndAlso Not warrantyInfo.IsProductLineEligible(m_ProductLineCode) Then Return 3
            Return 0
        End Get
    End Property
    Public ReadOnly Property IneligibilityReason As String
        Get
            Return {"eligible", "invalid serial#", "invalid product#", "product line not eligible: " & m_ProductLineCode}(IneligibilityCode)
        End Get
    End Property
    Public Property IsIneligibilityCodePosted As Boolean
        Get
            Return GetBool("IsIneligibilityCodePosted")
        End Get
        Set(value As Boolean)
            SetValue("IsIneligibilityCodePosted", value)
        End Set
    End Property
#End Region

#Region "Care pack and discount"
    Public Property CarepackLink As String
        Get
            Return CStr(GetValue("CarepackLink", String.Empty))
        End Get
        Set(value As String)
            SetValue("CarepackLink", value)
        End Set
    End Property
    Public Property CarepackEnabled As Boolean
        Get
            Return CBool(GetValue("CarepackEnabled", "True"))
        End Get
        Set(value As Boolean)
            SetValue("CarepackEnabled", value)
        End Set
    End Property
    ''' <summary>The care pack lookup answered without a link.</summary>
    Public Property IsCarepackNotFound As Boolean
        Get
            Return GetBool("IsCarepackNotFound")
        End Get
        Set(value As Boolean)
            SetValue("IsCarepackNotFound", value)
        End Set
    End Property
    ''' <summary>Offers for this product need the care pack link from the server before they are shown.</summary>
    Public ReadOnly Property MustPullCarepackLink As Boolean
        Get
            Return GetBool("MustPullCarepackLink")
        End Get
    End Property
    ''' <summary>A link is needed and none could be had: pulls it once now.</summary>
    Public ReadOnly Property NeedToPullCarepackLink As Boolean
        Get
            If Not MustPullCarepackLink OrElse CarepackLink <> String.Empty Then Return False
            UpdateCarepackInfo()
            Return CarepackLink = String.Empty
        End Get
    End Property
    Public Property DiscountText As String
        Get
            Return CStr(GetValue("DiscountText", String.Empty))
        End Get
        Set(value As String)
            SetValue("DiscountText", value)
        End Set
    End Property
    Public Property DiscountExpiryDate As Date
        Get
            Return GetDate("DiscountExpiryDate")
        End Get
        Set(value As Date)
            SetValue("DiscountExpiryDate", value)
        End Set
    End Property
    ''' <summary>Asks the HSC server for the product's care pack offer and keeps it.</summary>
    Public Sub UpdateCarepackInfo()
        Dim details As CarepackDetails = ProductQuery.GetCarepackDetails(Me)
        If details Is Nothing Then Return
        If debugLog.isDebug Then debugLog.debugMessage("UpdateCarepackInfo: " & details.ToString, debugLog.IndentType.None)
        CarepackLink = If(details.CarepackLink, String.Empty)
        IsCarepackNotFound = (CarepackLink = String.Empty)
        CarepackEnabled = details.Enabled
        DiscountText = If(details.DiscountText, String.Empty)
        DiscountExpiryDate = details.DiscountExpiry
    End Sub
    ''' <summary>Looks the product number (and line, dates) up by serial on the HSC server.</summary>
    Public Sub PerformProductIDLookup()
        Dim info As ProductLookupEx = ProductQuery.LookupProduct(Me)
        If info Is Nothing OrElse info.Status <> "OK" Then Return
        If Not String.IsNullOrEmpty(info.ProductNumber) Then ProductNumber = info.ProductNumber
        If Not String.IsNullOrEmpty(info.ProductLineCode) Then ProductLineCode = info.ProductLineCode
        HardwareFamilyCode = info.HwFamilyCode
        If info.ObsoleteDate.Year <> 1 Then SetValue("ObsoleteDate", info.ObsoleteDate)
        If info.EOSDate.Year <> 1 Then SetValue("EOSDate", info.EOSDate)
    End Sub
#End Region

#Region "Counters and state"
    Public Property ReminderCount As Integer
        Get
            Return GetInt("ReminderCount")
        End Get
        Set(value As Integer)
            SetValue("ReminderCount", value)
        End Set
    End Property
    Public Property ESCount As Integer
        Get
            Return GetInt("ESCount")
        End Get
        Set(value As Integer)
            SetValue("ESCount", value)
        End Set
    End Property
    Public Property RecheckCount As Integer
        Get
            Return GetInt("RecheckCount")
        End Get
        Set(value As Integer)
            SetValue("RecheckCount", value)
        End Set
    End Property
    Public Property DORDALIOPostponeCount As Integer
        Get
            Return GetInt("DORDALIOPostponeCount")
        End Get
        Set(value As Integer)
            SetValue("DORDALIOPostponeCount", value)
        End Set
    End Property
    Public Property LastDialog As Integer
        Get
            Return GetInt("LastDialog")
        End Get
        Set(value As Integer)
            SetValue("LastDialog", value)
        End Set
    End Property
    Public Property LastDialogDate As Date
        Get
            Return GetDate("LastDialogDate")
        End Get
        Set(value As Date)
            SetValue("LastDialogDate", value)
        End Set
    End Property
    Public Property LastDialogVersion As String
        Get
            Return CStr(GetValue("LastDialogVersion", String.Empty))
        End Get
        Set(value As String)
            SetValue("LastDialogVersion", value)
        End Set
    End Property
    Public Property LastCampaign As Integer
        Get
            Return GetInt("LastCampaign")
        End Get
        Set(value As Integer)
            SetValue("LastCampaign", value)
        End Set
    End Property
    Public Property IsFinalReminder As Boolean
        Get
            Return GetBool("IsFinalReminder")
        End Get
        Set(value As Boolean)
            SetValue("IsFinalReminder", value)
        End Set
    End Property
    Public Property IsUserScheduledReminder As Boolean
        Get
            Return GetBool("IsUserScheduledReminder")
        End Get
        Set(value As Boolean)
            SetValue("IsUserScheduledReminder", value)
        End Set
    End Property
    Public Property CountryCodePosted As Boolean
        Get
            Return GetBool("CountryCodePosted")
        End Get
        Set(value As Boolean)
            SetValue("CountryCodePosted", value)
        End Set
    End Property
#End Region

#Region "Scheduling"
    Public Property CurrentScheduledTask As String
        Get
            Return CStr(GetValue("CurrentScheduledTask", String.Empty))
        End Get
        Set(value As String)
            SetValue("CurrentScheduledTask", value)
        End Set
    End Property
    ''' <summary>Next run of the product's task in the Task Scheduler; year 1 when none is scheduled.</summary>
    Public ReadOnly Property NextScheduledTaskDate As Date
        Get
            Dim tasks As Collection = TaskCreator.GetWarrantyTasks(Me)
            If tasks.Count = 0 Then Return Nothing
            Return CDate(CType(tasks(1), DictionaryEntry).Value)
        End Get
    End Property
    Public Sub RemoveTasks()
        TaskCreator.RemoveTask(Common.WarrantyTaskName(Me))
        RemoveBackupTask()
    End Sub
    Public Sub RemoveBackupTask()
        TaskCreator.RemoveTask(Common.WarrantyBackupTaskName(Me))
    End Sub
#End Region

#Region "Termination and postponement"
    Public Property IsTerminated As Boolean
        Get
            Return GetBool("IsTerminated")
        End Get
        Set(value As Boolean)
            SetValue("IsTerminated", value)
        End Set
    End Property
    Public Property TerminationCode As Integer
        Get
            Return GetInt("TerminationCode")
        End Get
        Set(value As Integer)
            SetValue("TerminationCode", value)
        End Set
    End Property
    Public Property TerminationReason As String
        Get
            Return CStr(GetValue("TerminationReason", String.Empty))
        End Get
        Set(value As String)
            SetValue("TerminationReason", value)
        End Set
    End Property
    Public Property TerminationDate As Date
        Get
            Return GetDate("TerminationDate")
        End Get
        Set(value As Date)
            SetValue("TerminationDate", value)
        End Set
    End Property
    Public Sub ResetTermination()
        IsTerminated = False
        TerminationCode = 0
        TerminationReason = String.Empty
    End Sub
    ''' <summary>Why a terminated product was taken up again ("Usr": the user chose a reminder).</summary>
    Public Property ResurrectionCode As String
        Get
            Return CStr(GetValue("ResurrectionCode", String.Empty))
        End Get
        Set(value As String)
            SetValue("ResurrectionCode", value)
        End Set
    End Property
    Public ReadOnly Property ResurrectionCodeValue As Integer
        Get
            Return If(ResurrectionCode = "Usr", 1, If(ResurrectionCode = String.Empty, 0, 2))
        End Get
    End Property
    Public Property LastPostedResurrectionCode As Integer
        Get
            Return GetInt("LastPostedResurrectionCode")
        End Get
        Set(value As Integer)
            SetValue("LastPostedResurrectionCode", value)
        End Set
    End Property
    Public Property PostponeCode As Integer
        Get
            Return GetInt("PostponeCode")
        End Get
        Set(value As Integer)
            SetValue("PostponeCode", value)
        End Set
    End Property
    Public Property PostponeReason As String
        Get
            Return CStr(GetValue("PostponeReason", String.Empty))
        End Get
        Set(value As String)
            SetValue("PostponeReason", value)
        End Set
    End Property
    Public Property PostponeDate As Date
        Get
            Return GetDate("PostponeDate")
        End Get
        Set(value As Date)
            SetValue("PostponeDate", value)
        End Set
    End Property
#End Region

#Region "Image"
    ''' <summary>AppPath\Resources\Images\Products\&lt;product number&gt;.png, else the picture of its group; empty when neither exists.</summary>
    Public ReadOnly Property ProductImageFile As String
        Get
            For Each name As String In {m_ProductNumber, m_ProductLineGroup}
                Dim f As String = Common.AppPath & "\Resources\Images\Products\" & name & ".png"
                If name <> String.Empty AndAlso IO.File.Exists(f) Then Return f
            Next
            Return String.Empty
        End Get
    End Property
    ''' <summary>The product picture; the background colour is taken by the caller's row, so it is not painted in.</summary>
    Public Function GetProductBitmapImage(Optional ByVal backColor As Object = Nothing, Optional ByVal size As Object = Nothing) As ImageSource
        If ProductImageFile = String.Empty Then Return Nothing
        Return Common.GetBitMapImageFrom(ProductImageFile, backColor)
    End Function
#End Region

    Public Overrides Function ToString() As String
        Return ProductType & "(" & m_ProductName & ":" & m_SerialNumber & ")"
    End Function
End Class
