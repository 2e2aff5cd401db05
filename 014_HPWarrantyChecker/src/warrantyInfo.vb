' Works out a product's warranty dates, its current reminder phase, and the offers and reminder
' choices to show. The dates come from an entitlement XML reply or, failing that, from the
' product's born-on date. Construction calls Initialize, which runs SetWarrantyDates (through
' parseEntitlement) and then SetWarrantyPeriodStates. SetWarrantyPeriodStates fills the day limits
' through SetReminderLimitsForCurrentCountry, then sorts the product into the status enums and
' CurrentUIType. GetUserChoices, GetRebateText, CampaignCode and IsFinalReminderPeriod read that
' state afterwards, so their answers follow whatever the states were last set to. RunESQuery runs
' an external query program and stands apart from this path; region and country checks read the
' shared ComputerProduct values, while product checks read AssociatedProduct.
Imports System.Xml
Imports System.Management
Imports Microsoft.Win32

Public Class warrantyInfo
    ''' <summary>
    ''' Member order matters because values are compared with &lt; elsewhere: anything below
    ''' Day60BeforeED is one of the early, born-on-date phases. None is -1, which puts
    ''' DayBefore4thAfterBOD at 0, so a field of this type that was never assigned reads as
    ''' DayBefore4thAfterBOD.
    ''' </summary>
    Public Enum InWarrantyStatus
        None = -1
        DayBefore4thAfterBOD
        Day4AfterBOD
        Day14AfterBOD
        Day34AfterBOD
        Day60BeforeED
        Day30BeforeED
        Day15BeforeED
    End Enum

    ''' <summary>
    ''' Members after AfterGracePeriod are pre-expiry phases. GetUserChoices relies on this order by
    ''' treating any value below Day60BeforeED, None included, as a post-expiry state.
    ''' </summary>
    Public Enum PostWarrantyStatus
        None
        AfterExpiry
        AfterLastReminderDay
        AfterGracePeriod
        Day60BeforeED
        Day30BeforeED
        Day15BeforeED
    End Enum

    Public Enum SecondCPStatus
        None
        AfterExpiry
        AfterLastReminderDay
        AfterGracePeriod
    End Enum

    Public Enum OOWWStatus
        None
        AfterExpiry
        AfterLastReminderDay
        AfterGracePeriod
    End Enum

    ''' <summary>
    ''' Numbering starts at 1. GetUserChoices adds these values to a Collection in the order they
    ''' are to be shown.
    ''' </summary>
    Public Enum UserOptions
        UpgradeOrExtend = 1
        RemindMeIn10
        RemindMeCloserToED
        RemindMe30BeforeED
        RemindMeAfterED
        NoThanksDontRemindMe
        RemindMeIn30
        NoThanksDontRemindMeAtAll
        INoLongerUseThisPrinter
    End Enum

    ''' <summary>
    ''' Day thresholds counted from the warranty start, which split the first weeks into the
    ''' DayBefore4thAfterBOD, Day4AfterBOD and Day14AfterBOD phases in SetWarrantyPeriodStates. For
    ''' example, day 20 falls in Day14AfterBOD because it is at least 14 but below 34.
    ''' </summary>
    Public DaysAfterBODFor1stReminder As Integer = 4
    Public DaysAfterBODFor2ndReminder As Integer = 14
    Public DaysAfterBODFor3rdReminder As Integer = 34
    ''' <summary>
    ''' Day limits counted from the overall warranty end. SetReminderLimitsForCurrentCountry resets
    ''' all six to 0 and refills them. An eligibility limit of 0 leaves no last-reminder window, so
    ''' once the reminder start is reached the phase goes straight to AfterGracePeriod.
    ''' </summary>
    Public EligibilityPeriodDaysAfterExpiryForPW As Integer = 0
    Public LastReminderStartDayAfterExpiryForPW As Integer = 0
    Public EligibilityPeriodDaysAfterExpiryForSecondCP As Integer = 0
    Public LastReminderStartDayAfterExpiryForSecondCP As Integer = 0
    Public EligibilityPeriodDaysAfterExpiryForOOW As Integer = 0
    Public LastReminderStartDayAfterExpiryForOOW As Integer = 0
    Public ShipToCountryCode As String = String.Empty
    Public ShipFromCountryCode As String = String.Empty
    Public ProductDescFromEntitlement As String = String.Empty
    Private m_WarrantyStartDate As DateTime
    ''' <summary>
    ''' WarrantyEndDate is the end date read from the reply or derived from the base period.
    ''' overallWarrantyEndDate is the later of that and the contract end, and it is the date that
    ''' all day-from-expiry arithmetic uses.
    ''' </summary>
    Public WarrantyEndDate As DateTime
    Public overallWarrantyEndDate As DateTime
    ''' <summary>
    ''' Stays at the default Date (year 1) when the reply has no contract end. The serial comparison
    ''' in parseEntitlement treats year 1 as having no contract.
    ''' </summary>
    Public ContractEndDate As Date
    ''' <summary>
    ''' Set by parseEntitlement when a care pack is detected. SetWarrantyPeriodStates then turns the
    ''' two main offer screens into their status-only forms.
    ''' </summary>
    Public carePackFound As Boolean = False
    Public Category As String = String.Empty
    Public CategoryNumber As Integer
    Public Warnings As New List(Of warning)
    ''' <summary>
    ''' Comma-separated warning IDs collected by ParseWarningNode; ESReplyState classifies the reply
    ''' from this string.
    ''' </summary>
    Public ErrorIds As String = String.Empty
    Public PrioritizationReason As String = String.Empty
    Public ESRunning As Boolean = False
    Public EntitlementXmlFile As String = String.Empty
    Public EMEAVoucherCode As String = "dordalio1"
    ''' <summary>
    ''' The screen type chosen by SetWarrantyPeriodStates. CampaignCode and most of the Is... checks
    ''' read it, so they depend on the states having been set first.
    ''' </summary>
    Public CurrentUIType As WarrantyWindow.StatusType
    Public CurrentInWarrantyStatus As InWarrantyStatus
    Public CurrentPostWarrantyStatus As PostWarrantyStatus
    Public CurrentSecondCPtatus As SecondCPStatus
    Public CurrentOOWStatus As OOWWStatus
    Public AssociatedProduct As GenericProductBase = Nothing
    Public IsValidEntitlement As Boolean = False
    Public InitialCampaignCode As String = String.Empty

    ''' <summary>
    ''' Non-simulated PCs use one fixed file name. Every other product uses its serial number as the
    ''' file name, in the same folder under the user's local application data.
    ''' </summary>
    Public ReadOnly Property EntitlementXmlFileName() As String
        Get
            If AssociatedProduct.IsPCProduct AndAlso Not DirectCast(AssociatedProduct, ComputerProduct).IsSimulatedSKU Then
                Return Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\MellaDor\IXVEVO Support Framework\Warranty\Entitlement.xml"
            End If
            Return Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\MellaDor\IXVEVO Support Framework\Warranty\" + AssociatedProduct.SerialNumber + ".xml"
        End Get
    End Property

    ''' <summary>
    ''' Maps the screen type to a two-letter campaign tag. The offer variant and the status-only
    ''' variant of each post-expiry phase share a tag, and every in-warranty type falls to the
    ''' default.
    ''' </summary>
    Public ReadOnly Property CampaignCode() As String
        Get
            Select Case CurrentUIType
                Case WarrantyWindow.StatusType.PostWarranty, WarrantyWindow.StatusType.PostWarrantyStatusOnly
                    Return "Pw"
                Case WarrantyWindow.StatusType.SecondCP, WarrantyWindow.StatusType.SecondCPStatusOnly
                    Return "2w"
                Case WarrantyWindow.StatusType.OutOfWarranty, WarrantyWindow.StatusType.OOWStatusOnly
                    Return "Ow"
                Case Else
                    Return "Iw"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Returns True for any of the sixteen listed product line codes by exact, case-sensitive
    ''' string equality. Two further codes qualify only while Common.R6OptedIn is set.
    ''' </summary>
    Public Shared Function IsProductLineEligible(ByVal plCode As String) As Boolean
        Dim eligibleCodes() As String = {"6J", "KV", "6V", "7S", "4T", "2N", "5M", "7T", "C2", "DL", "DU", "83", "T4", "K5", "4H", "2Q"}
        For Each eligibleCode As String In eligibleCodes
            If plCode = eligibleCode Then Return True
        Next
        If (plCode = "2B" Or plCode = "SB") AndAlso Common.R6OptedIn Then Return True
        Return False
    End Function

    ''' <summary>
    ''' An empty argument means the running machine's country. NA, LA and EMEA qualify, and so does
    ''' APJ, or the simulated APJ region while sample UI simulation is on.
    ''' </summary>
    Public Shared Function IsValidCountryForOffers(Optional ByVal countryCode As String = "") As Boolean
        If countryCode = String.Empty Then countryCode = ComputerProduct.CountryCode
        Dim region As String = LangCountry.GetRegion(countryCode)
        If region = "NA" Or region = "LA" Or region = "EMEA" Or IsAPJCountry(region) Then
            Return True
        End If
        Return False
    End Function

    Public Function IsPrinterForPostwarranty() As Boolean
        ' Only US printers qualify. A printer with no product line code and hardware family 0
        ' counts as eligible, so an unidentified printer is not excluded; any other printer must
        ' have its product line on the eligible list.
        If AssociatedProduct.IsPrinter AndAlso ComputerProduct.CountryCode = "US" Then
            If AssociatedProduct.ProductLineCode = "" And AssociatedProduct.HardwareFamilyCode = 0 Then Return True
            Return IsProductLineEligible(AssociatedProduct.ProductLineCode)
        End If
        Return False
    End Function

    Public Function IsPrinterInPw2ndCPOrOOW() As Boolean
        ' True only for an eligible printer whose screen is one of the three post-expiry offer
        ' types; the status-only variants do not count.
        If IsPrinterForPostwarranty() AndAlso (CurrentUIType = WarrantyWindow.StatusType.PostWarranty OrElse CurrentUIType = WarrantyWindow.StatusType.SecondCP OrElse CurrentUIType = WarrantyWindow.StatusType.OutOfWarranty) Then
            Return True
        End If
        Return False
    End Function

    Public Function IsPCForUpgradeOffers() As Boolean
        Dim upgradeProductNumbers() As String = {"AW009AV", "AW010AV", "AW011AV", "AW012AV", "AW013AV", "AW014AV", "AW015AV", "AW016AV", _
            "AW017AV", "AW018AV", "AW019AV", "AW020AV", "AW023AV", "AX300AV", "AY018AA", "AY022AA", "AY581AA", "AY587AA", "AY748AA", _
            "AZ210AV", "AZ211AV", "AZ212AV", "AZ214AV", "AZ215AV", "AZ218AV", "AZ220AV", "AZ221AV", "AZ222AV", "AZ237AV", "BK139AA", _
            "BK170AA", "BK482AA", "BN405AV", "BN474AV", "BN496AV", "BN515AV", "NY536AA", "NY537AA", "NY542AA", "NY544AA", "NY549AA", _
            "NY607AA", "NY644AA", "NY646AA", "VT493AA"}
        ' Matching the list is not enough on its own: the product must also be a PC in the US.
        ' Common.SimulatePCUpgrade can stand in for the list match, but not for the PC and country
        ' checks.
        Dim productFound As Boolean = False
        For Each upgradeProductNumber As String In upgradeProductNumbers
            If AssociatedProduct.ProductNumber = upgradeProductNumber Then
                productFound = True
                Exit For
            End If
        Next
        If AssociatedProduct.IsPCProduct AndAlso ComputerProduct.CountryCode = "US" AndAlso (productFound OrElse Common.SimulatePCUpgrade) Then
            Return True
        End If
        Return False
    End Function

    Public Function IsPCInOOW() As Boolean
        If CurrentUIType = WarrantyWindow.StatusType.OutOfWarranty AndAlso IsPCForUpgradeOffers() Then
            Return True
        End If
        Return False
    End Function

    Public Function IsCountryForPostWarranty() As Boolean
        ' The region is checked first, then the product. PCs always qualify in an eligible region;
        ' printers qualify only through IsPrinterForPostwarranty, which also requires the US.
        If ComputerProduct.Region = "NA" Or ComputerProduct.Region = "LA" Or IsAPJCountryForPostWarranty() Or IsEMEACountryForPostWarranty() Then
            If AssociatedProduct.IsPCProduct Then Return True
            If IsPrinterForPostwarranty() Then Return True
            Return False
        End If
        Return False
    End Function

    Public Function IsLongPostWarrantyCountry() As Boolean
        ' Long countries get the 395/150-day post-warranty limits in
        ' SetReminderLimitsForCurrentCountry, while short ones get 60/30. A US printer matches
        ' neither and is given the long limits there by its own check.
        If AssociatedProduct.IsPCProduct AndAlso (ComputerProduct.Region = "NA" Or IsEMEACountryForPostWarranty()) Then
            Return True
        End If
        Return False
    End Function

    Public Function IsShortPostWarrantyCountry() As Boolean
        Return IsAPJCountryForPostWarranty() Or ComputerProduct.Region = "LA"
    End Function

    Public Shared Function IsCountryForEarlyPostWarranty() As Boolean
        Return IsAPJCountry()
    End Function

    Public Shared Function IsEMEACountryForPostWarranty() As Boolean
        ' Finland is the one EMEA country excluded; IsInwarrantyOnlyCountry also treats it as
        ' in-warranty only.
        Return ComputerProduct.Region = "EMEA" And Not ComputerProduct.CountryCode = "FI"
    End Function

    Public Shared Function IsAPJCountry(Optional ByVal region As String = "") As Object
        ' And binds tighter than Or, so the result is True for APJ, or for APJ_SIM only while
        ' Common.IsSimulatedForSampleUI is set.
        If region = "" Then region = ComputerProduct.Region
        Return region = "APJ" Or Common.IsSimulatedForSampleUI And region = "APJ_SIM"
    End Function

    Public Function IsAPJCountryForPostWarranty() As Boolean
        Return IsAPJCountry() And Not IsInwarrantyOnlyAPJCountry()
    End Function

    Public Function IsInwarrantyOnlyAPJCountry() As Boolean
        ' HK, CN and JP are APJ countries that get in-warranty screens only.
        ' IsAPJCountryForPostWarranty excludes them for that reason.
        Return ComputerProduct.CountryCode = "HK" Or ComputerProduct.CountryCode = "CN" Or ComputerProduct.CountryCode = "JP"
    End Function

    Public Function IsInwarrantyOnlyCountry() As Boolean
        ' Checks run in this order: the four fixed countries are always in-warranty only;
        ' otherwise PCs and eligible printers are not, and any other product is.
        If IsInwarrantyOnlyAPJCountry() Or ComputerProduct.CountryCode = "FI" Then Return True
        If AssociatedProduct.IsPCProduct OrElse IsPrinterForPostwarranty() Then Return False
        Return True
    End Function

    Public Function IsPostWarrantyOnlyCountry() As Boolean
        ' BR is treated as post-warranty only. SetWarrantyPeriodStates therefore shows the early
        ' in-warranty phases there as status only.
        Return ComputerProduct.CountryCode = "BR"
    End Function

    Public Shared Function IsCountryForR6() As Boolean
        ' R6 covers the US and all of EMEA, or any country while Common.SimulateR6 is set. Non-PC
        ' products outside it lose their offers in SetWarrantyPeriodStates.
        If ComputerProduct.CountryCode = "US" OrElse ComputerProduct.Region = "EMEA" OrElse Common.SimulateR6 Then
            Return True
        End If
        Return False
    End Function

    Public Function IsPhoneOfferOnly() As Boolean
        ' Phone-only offers apply to all of LA, to eligible printers on a post-expiry offer
        ' screen, and to listed PCs out of warranty. For these, GetUserChoices leaves out the
        ' UpgradeOrExtend choice.
        If ComputerProduct.Region = "LA" OrElse _
            (IsPrinterForPostwarranty() AndAlso (CurrentUIType = WarrantyWindow.StatusType.PostWarranty OrElse CurrentUIType = WarrantyWindow.StatusType.SecondCP OrElse CurrentUIType = WarrantyWindow.StatusType.OutOfWarranty)) OrElse _
            IsPCInOOW() Then
            Return True
        End If
        Return False
    End Function

    Public Function IsForDynamicDiscount() As Boolean
        ' Dynamic discount applies only in the US, either on the post-warranty offer screen or for
        ' a listed PC out of warranty.
        If ComputerProduct.CountryCode = "US" AndAlso (CurrentUIType = WarrantyWindow.StatusType.PostWarranty OrElse IsPCInOOW()) Then
            Return True
        End If
        Return False
    End Function

    Public Shared Function IsValidWSDStr(ByVal dateStr As String) As Boolean
        ' Expects an eight-character yyyymmdd string whose three parts are numeric. Any other
        ' length, a non-numeric part, or a year outside 2000 to 2019 gives False; a year part of
        ' 1999, for instance, fails.
        If dateStr.Length <> 8 Then Return False
        Dim yearStr As String = dateStr.Substring(0, 4)
        Dim monthStr As String = dateStr.Substring(4, 2)
        Dim dayStr As String = dateStr.Substring(6)
        If Not IsNumeric(yearStr) Or Not IsNumeric(monthStr) Or Not IsNumeric(dayStr) Then Return False
        Dim yearValue As Integer = CInt(yearStr)
        If yearValue < 2000 Or yearValue > 2019 Then Return False
        Return True
    End Function

    Private Sub Initialize(ByVal isForParsing As Boolean)
        ' Registry paths must exist before anything else reads them, so they are set with default
        ' arguments when not yet done.
        If Common.WarrantyCheckerRegKeyPath Is Nothing Then
            Common.SetRegKeyPaths(False, "", False)
        End If
        If debugLog.isDebug Then debugLog.debugMessage("Entered warrantyInfo.Initialize", debugLog.IndentType.Indent)
        ' Parsing-only instances stop here. Otherwise the order matters: the period states need
        ' the dates, and InitialCampaignCode captures CampaignCode right after the states first
        ' set CurrentUIType.
        If Not isForParsing Then
            SetWarrantyDates()
            SetWarrantyPeriodStates()
            InitialCampaignCode = CampaignCode
        End If
        If debugLog.isDebug Then debugLog.debugMessage("Exiting warrantyInfo.Initialize", debugLog.IndentType.Outdent)

    End Sub

    Public Sub New(ByVal DORDALIOWarrantyRegKeyPath As String, ByRef wcKeyPassed As RegistryKey, Optional ByVal pLine As String = "", Optional ByVal isSimulated As Boolean = False)
        ' The ComputerProduct is created with a reference back to this object before Initialize
        ' runs.
        AssociatedProduct = New ComputerProduct(Me)

        If pLine <> String.Empty Then AssociatedProduct.ProductLineGroup = pLine

        ' Supplying a product line makes this a parsing-only instance, so no dates or states are
        ' computed.
        Initialize(pLine <> String.Empty)
    End Sub

    ''' <summary>
    ''' parseEntitlement uses this overload for the shorter-serial comparison, passing isForParsing
    ''' True so that only the parsed reply fields are filled.
    ''' </summary>
    Public Sub New(ByVal attachedProductRef As GenericProductBase, Optional ByVal isForParsing As Boolean = False)
        AssociatedProduct = attachedProductRef
        Initialize(isForParsing)

    End Sub

    Public Property WarrantyStartDate() As DateTime
        Get
            Return m_WarrantyStartDate
        End Get
        Set(ByVal value As DateTime)
            m_WarrantyStartDate = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        Dim s As String = String.Empty


        ' Builds one name=value line per value, each ending in CRLF. The opt-in entry is the
        ' shared Common setting rather than a field of this object.
        s += "carePackFound" + "=" + carePackFound.ToString + vbCrLf
        s += "category" + "=" + Category.ToString + vbCrLf
        s += "contractEndDate" + "=" + ContractEndDate.ToString + vbCrLf
        s += "entitlementXmlFile" + "=" + EntitlementXmlFile.ToString + vbCrLf
        s += "errorIds" + "=" + ErrorIds.ToString + vbCrLf

        s += "optedIn" + "=" + Common.OptedIn.ToString + vbCrLf

        s += "overallWarrantyEndDate" + "=" + overallWarrantyEndDate.ToString + vbCrLf


        s += "productDesc" + "=" + ProductDescFromEntitlement.ToString + vbCrLf
        s += "productNumber" + "=" + AssociatedProduct.ProductNumber.ToString + vbCrLf

        s += "serialNumber" + "=" + AssociatedProduct.SerialNumber.ToString + vbCrLf



        s += "warrantyEndDate" + "=" + WarrantyEndDate.ToString + vbCrLf
        s += "warrantyStartDate" + "=" + WarrantyStartDate.ToString + vbCrLf


        Return s

    End Function

    Public Sub SetWarrantyDates()
        If debugLog.isDebug Then debugLog.debugMessage("SetWarrantyDates, parsing entitlement if available", debugLog.IndentType.None)

        ' Entitlement data wins when it parses. Otherwise a simulated born-on date string is used
        ' if present, and only then the product's own born-on date. In both fallbacks the end is
        ' the start plus BaseWarrantyPeriod years, and the overall end equals it because no
        ' contract date is known.
        If parseEntitlement() Then
            If debugLog.isDebug Then debugLog.debugMessage("ES xml was parsed in warrantyInfo new object", debugLog.IndentType.None)
        Else
            If debugLog.isDebug Then debugLog.debugMessage("Entitlement is not available, looking for SimulatedBOD=" + AssociatedProduct.SimulatedBOD, debugLog.IndentType.None)
            If AssociatedProduct.SimulatedBOD <> String.Empty Then
                If debugLog.isDebug Then debugLog.debugMessage("Using SimulatedBOD of " + AssociatedProduct.SimulatedBOD + " as WSD", debugLog.IndentType.None)
                WarrantyStartDate = DateTime.Parse(AssociatedProduct.SimulatedBOD)
                WarrantyEndDate = WarrantyStartDate.AddYears(AssociatedProduct.BaseWarrantyPeriod)
                overallWarrantyEndDate = WarrantyEndDate
            Else
                WarrantyStartDate = AssociatedProduct.BornOnDate
                If debugLog.isDebug Then debugLog.debugMessage("Using BOD of the product: " & WarrantyStartDate & " as WSD", debugLog.IndentType.None)
                'There are two cases, where this is possible: 
                '1. If the script is checking warranty on a PC that doesn't have a BOD
                '2. If the script is checking warranty on a peripheral 
                'Hence same code works only if condition works in both the cases
                If WarrantyStartDate.Year = 1 Then
                    ' A year-1 start means no born-on date, so the end becomes the minimum date
                    ' too. IsPastEligibilityPeriod then returns False through its year-1 check.
                    WarrantyEndDate = Date.MinValue
                Else
                    WarrantyEndDate = WarrantyStartDate.AddYears(AssociatedProduct.BaseWarrantyPeriod)
                End If
                overallWarrantyEndDate = WarrantyEndDate
            End If
        End If
    End Sub

    Public Function RunESQuery(Optional ByVal otherProductsSKUList As String = "") As Boolean
        ' ESRunning stays True for the whole run and is cleared on both the success path and the
        ' exception path.
        ESRunning = True
        If debugLog.isDebug Then debugLog.debugMessage("About to run HPWSD", debugLog.IndentType.None)
        Try
            Dim HPWSDPath As String = Common.DORDALIOPath + "\Warranty\HPWSD.exe"

            Dim billProcessInfo As ProcessStartInfo = New ProcessStartInfo(HPWSDPath)
            billProcessInfo.Arguments = String.Empty


            ' A file of serial and product-number lines is passed with /f for simulated-SKU PCs
            ' and for attached products. Any other product jumps to the run with no file argument.
            If AssociatedProduct.IsPCProduct AndAlso DirectCast(AssociatedProduct, ComputerProduct).IsSimulatedSKU Then

            ElseIf Not AssociatedProduct.IsAttachedProduct Then
                GoTo RunHPWSD
            End If

            Dim simSNFile As String = Environ("TEMP") + "\wcSimPnSn.txt"
            billProcessInfo.Arguments = "/f """ + simSNFile + """"
            Dim tempSnPnStream As New System.IO.StreamWriter(simSNFile)
            ' Each line holds a serial and a product number separated by a space. A serial longer
            ' than ten characters also gets a line with its first ten characters, so replies exist
            ' for both forms and parseEntitlement can compare them. The extra SKU list is appended
            ' exactly as given.
            If AssociatedProduct.ProductNumber <> String.Empty Then
                tempSnPnStream.WriteLine(AssociatedProduct.SerialNumber + " " + AssociatedProduct.ProductNumber)
                If AssociatedProduct.SerialNumber.Length > 10 Then
                    tempSnPnStream.WriteLine(AssociatedProduct.SerialNumber.Substring(0, 10) + " " + AssociatedProduct.ProductNumber)
                End If
            End If
            If otherProductsSKUList <> String.Empty Then
                tempSnPnStream.Write(otherProductsSKUList)
            End If
            tempSnPnStream.Flush()
            tempSnPnStream.Close()

RunHPWSD:
            ' The tool's major version is read from the first character of its file version.
            ' Version 4 or lower gets /u only when there is no file argument; newer versions
            ' always get the user switch appended after any file argument.
            If CInt(Common.GetFileVersion(HPWSDPath).Substring(0, 1)) <= 4 Then
                If billProcessInfo.Arguments = String.Empty Then billProcessInfo.Arguments += "/u"
            Else
                billProcessInfo.Arguments += " /u HPWC"
            End If

            Dim simTime As String = Common.SavedTimeForSimulation

            Dim prevTime As DateTime = Now
            Dim xx As Stopwatch = New Stopwatch
            ' When a simulated time is saved, the system clock is set to it for the run and the
            ' shared time-lock flag is raised. A stopwatch starts at the same moment so the real
            ' time can be restored later.
            If simTime <> String.Empty Then
                xx.Start()
                Common.TimeLockForHPWSD = True

                SetDateTime.UpdateSystemTime(DateTime.Parse(simTime))
                SetDateTime.UpdateSystemTime(DateTime.Parse(simTime))
            End If

            ' Opt-in is forced on for the run and put back afterwards, but only when it was off to
            ' begin with.
            Dim originalOptInSetting As Boolean = Common.OptedIn
            If Not originalOptInSetting Then
                If debugLog.isDebug Then debugLog.debugMessage("temporarily setting Optin before running HPWSD", debugLog.IndentType.None)
                Common.OptedIn = True
            End If
            If debugLog.isDebug Then debugLog.debugMessage("Running " + billProcessInfo.FileName + " " + billProcessInfo.Arguments + " ...", debugLog.IndentType.None)
            Dim billProcess As Process = Process.Start(billProcessInfo)

            ' Polls every 100 ms and pumps Windows messages so the UI keeps responding while the
            ' process runs; the loop has no timeout.
            While Not billProcess.HasExited
                System.Threading.Thread.Sleep(100)
                System.Windows.Forms.Application.DoEvents()
            End While

            If Not originalOptInSetting Then
                If debugLog.isDebug Then debugLog.debugMessage("Resetting Optin after running HPWSD to " + originalOptInSetting.ToString, debugLog.IndentType.None)
                Common.OptedIn = originalOptInSetting
            End If

            ' Sets the clock back to the real time at the start of the run plus the measured
            ' duration, then releases the time lock.
            If simTime <> String.Empty Then
                SetDateTime.UpdateSystemTime(prevTime.Add(xx.Elapsed))
                Common.TimeLockForHPWSD = False
            End If

        Catch ex As Exception
            If debugLog.isDebug Then debugLog.debugMessage("Error running HPWSD: " + ex.Message, debugLog.IndentType.None)
            ESRunning = False
            Return False
        End Try

        ESRunning = False
        Return True
    End Function

    ''' <summary>
    ''' Reads the ErrorID, ErrorLevel and ErrorText children into a warning and appends its ID to
    ''' ErrorIds, comma-separated. If any child is missing, the exception is logged and that node
    ''' adds nothing to either Warnings or ErrorIds.
    ''' </summary>
    Private Sub ParseWarningNode(ByVal warningNode As XmlNode)
        Try
            Dim newWarning As warning = New warning
            newWarning.errorID = warningNode.SelectSingleNode("ErrorID").InnerText
            newWarning.errorLevel = warningNode.SelectSingleNode("ErrorLevel").InnerText
            newWarning.errorText = warningNode.SelectSingleNode("ErrorText").InnerText
            Warnings.Add(newWarning)
            If ErrorIds <> String.Empty Then ErrorIds += ","
            ErrorIds += newWarning.errorID

        Catch ex As Exception
            If debugLog.isDebug Then debugLog.debugMessage("Error in ParseWarningNode: " + ex.Message, debugLog.IndentType.None)
        End Try

    End Sub

    ''' <summary>
    ''' Returns IsValidEntitlement, which becomes True only when the reply has a usable overall
    ''' start date and an end date from either the warranty or a contract. A missing file, a load
    ''' failure, an EIAError root or a missing start node each leave it False. An empty argument
    ''' uses EntitlementXmlFileName.
    ''' </summary>
    Public Function parseEntitlement(Optional ByVal xmlFile As String = "") As Boolean
        If debugLog.isDebug Then debugLog.debugMessage("Entered parseEntitlement for " + AssociatedProduct.ToString + " xmlFile=" + xmlFile, debugLog.IndentType.Indent)

        Dim latestDate As Date
        Try
            If xmlFile = String.Empty Then
                EntitlementXmlFile = EntitlementXmlFileName
            Else
                EntitlementXmlFile = xmlFile
            End If
            If debugLog.isDebug Then debugLog.debugMessage("Looking for EntitlementXmlFile, " + EntitlementXmlFile, debugLog.IndentType.None)

            IsValidEntitlement = False ' To start with.

            Dim xmlFileFound As Boolean = False
            Dim offerEntitlementExists As Boolean = False
            ' If the default file is missing, a per-serial file in a fixed logs folder on C: is
            ' tried. If both are missing, EntitlementXmlFile is left empty.
            If System.IO.File.Exists(EntitlementXmlFile) Then
                xmlFileFound = True
            Else
                EntitlementXmlFile = "C:\HPWSDLogs\" & AssociatedProduct.SerialNumber & ".xml"
                If System.IO.File.Exists(EntitlementXmlFile) Then
                    xmlFileFound = True
                Else
                    EntitlementXmlFile = String.Empty
                    If debugLog.isDebug Then debugLog.debugMessage("entitlementXmlFile, " + EntitlementXmlFile + " doesn't exist", debugLog.IndentType.None)
                End If
            End If

            If xmlFileFound Then
                Dim offerEntitlementStream As New XmlDocument
                ' With no resolver, loading does not fetch external DTDs or entities that the file
                ' may reference.
                offerEntitlementStream.XmlResolver = Nothing

                Try
                    offerEntitlementStream.Load(EntitlementXmlFile)
                    offerEntitlementExists = True
                Catch ex As Exception
                    If debugLog.isDebug Then debugLog.debugMessage("error loading entitlementXmlFile, " + EntitlementXmlFile + ": " + ex.Message, debugLog.IndentType.None)

                End Try

                If offerEntitlementExists Then
                    If debugLog.isDebug Then debugLog.debugMessage("parsing entitlementXmlFile, " + EntitlementXmlFile, debugLog.IndentType.None)
                    ' ErrorIds is cleared before the header warnings are collected, so
                    ' ESReplyState reflects only this reply.
                    Dim warningNode As XmlNode = offerEntitlementStream.DocumentElement.SelectSingleNode("EsHeader/Warnings")
                    ErrorIds = String.Empty
                    If Not warningNode Is Nothing Then
                        For Each errorIdNode As XmlNode In warningNode.ChildNodes
                            ParseWarningNode(errorIdNode)
                        Next errorIdNode
                    End If

                    ' An EIAError root carries the error fields itself, so the root is parsed as a
                    ' warning and no dates are read, which leaves the entitlement invalid.
                    If offerEntitlementStream.DocumentElement.Name = "EIAError" Then
                        ParseWarningNode(offerEntitlementStream.DocumentElement)
                    Else
                        Dim overallWarrantyStartDateNode As XmlNode = offerEntitlementStream.DocumentElement.SelectSingleNode("CombinedUnitEntitlement/OverallWarrantyStartDate")
                        If overallWarrantyStartDateNode Is Nothing Then
                            If debugLog.isDebug Then debugLog.debugMessage("OverallwarrantyStartDate doesn't exist", debugLog.IndentType.None)
                        Else
                            ' A malformed date comes back as year 1, which the check further down
                            ' treats as missing.
                            Dim esWarrantyStartDate As Date = Me.GetDateFromESString(overallWarrantyStartDateNode.InnerText)

                            If debugLog.isDebug Then debugLog.debugMessage("Looking for carepacks", debugLog.IndentType.None)
                            ' Care-pack detection, where the first match wins: a warranty comment
                            ' that does not mention refurbish; else an HS contract with an
                            ' active-contract flag of true; else an HS contract together with a
                            ' care-pack serial number node.
                            Dim warrantyCommentNode As XmlNode = offerEntitlementStream.DocumentElement.SelectSingleNode("CombinedUnitEntitlement/Warranty/WarrantyComment")
                            If Not warrantyCommentNode Is Nothing Then
                                If Not warrantyCommentNode.InnerText.ToLower().Contains("refurbish") Then carePackFound = True
                            End If

                            If Not carePackFound Then
                                Dim HSContractNode As XmlNode = offerEntitlementStream.DocumentElement.SelectSingleNode("CombinedUnitEntitlement/Contract[SvcProductType='HS']")
                                Dim ActiveContractEntitlementNode As XmlNode = offerEntitlementStream.DocumentElement.SelectSingleNode("CombinedUnitEntitlement/ActiveContractEntitlement")
                                If Not ActiveContractEntitlementNode Is Nothing AndAlso ActiveContractEntitlementNode.InnerText.ToLower = "true" AndAlso Not HSContractNode Is Nothing Then carePackFound = True

                                If Not carePackFound Then
                                    Dim HPCarePackSerialNumberNode As XmlNode = offerEntitlementStream.DocumentElement.SelectSingleNode("CombinedUnitEntitlement/Contract/HPCarePackSerialNumber")
                                    If Not HPCarePackSerialNumberNode Is Nothing AndAlso Not HSContractNode Is Nothing Then carePackFound = True
                                End If

                            End If

                            If debugLog.isDebug Then debugLog.debugMessage("carePackFound = " + carePackFound.ToString, debugLog.IndentType.None)
                            Dim overallWarrantyEndDateNode As XmlNode = offerEntitlementStream.DocumentElement.SelectSingleNode("CombinedUnitEntitlement/OverallWarrantyEndDate")
                            If Not overallWarrantyEndDateNode Is Nothing Then
                                ' A missing end node leaves WarrantyEndDate as it was and
                                ' latestDate at year 1 unless a contract end follows.
                                WarrantyEndDate = Me.GetDateFromESString(overallWarrantyEndDateNode.InnerText)
                                ' latestDate takes the warranty end here. The contract end below
                                ' replaces it only when it is later.
                                latestDate = WarrantyEndDate
                            End If
                            Dim contractEndDateNode As XmlNode = offerEntitlementStream.DocumentElement.SelectSingleNode("CombinedUnitEntitlement/OverallContractEndDate")
                            If Not contractEndDateNode Is Nothing Then
                                ContractEndDate = GetDateFromESString(contractEndDateNode.InnerText)
                                If ContractEndDate > latestDate Then latestDate = ContractEndDate
                            End If

                            If debugLog.isDebug Then debugLog.debugMessage("Calculating base warranty", debugLog.IndentType.None)

                            If Not carePackFound Then
                                ' Without a care pack the reply's end date reflects only the base
                                ' warranty, so its length sets the base period: more than 913 days
                                ' is 3 years, more than 548 is 2, anything else is 1. For example,
                                ' 730 days gives 2 and 1095 gives 3.
                                Select Case DateDiff(DateInterval.Day, esWarrantyStartDate, WarrantyEndDate)
                                    Case Is > 913
                                        AssociatedProduct.BaseWarrantyPeriod = 3
                                    Case Is > 548
                                        AssociatedProduct.BaseWarrantyPeriod = 2
                                    Case Else
                                        AssociatedProduct.BaseWarrantyPeriod = 1
                                End Select
                                AssociatedProduct.UsingAssumedBaseWarranty = False
                            End If

                            Dim shipToCodeNode As XmlNode = offerEntitlementStream.DocumentElement.SelectSingleNode("CombinedUnitEntitlement/OOS/ShipToCountry")
                            If Not shipToCodeNode Is Nothing Then ShipToCountryCode = shipToCodeNode.InnerText

                            Dim shipFromCodeNode As XmlNode = offerEntitlementStream.DocumentElement.SelectSingleNode("CombinedUnitEntitlement/OOS/ShipFromCountry")
                            If Not shipFromCodeNode Is Nothing Then ShipFromCountryCode = shipFromCodeNode.InnerText

                            Dim oosProductDescNode As XmlNode = offerEntitlementStream.DocumentElement.SelectSingleNode("CombinedUnitEntitlement/OOS/Product/ProductDescription")
                            ' Category is reset to Unknown on every parse that reaches this point;
                            ' nothing in this method sets another value.
                            Category = "Unknown"
                            Dim lowerCaseProductDesc As String
                            If Not oosProductDescNode Is Nothing Then
                                ProductDescFromEntitlement = oosProductDescNode.InnerText
                                lowerCaseProductDesc = ProductDescFromEntitlement.ToLower()
                            End If


                            ' A real start and a real latest end are both required. Otherwise the
                            ' dates are not applied and the result stays False, so
                            ' SetWarrantyDates falls back to the born-on date.
                            If esWarrantyStartDate.Year <> 1 AndAlso latestDate.Year <> 1 Then
                                WarrantyStartDate = esWarrantyStartDate
                                overallWarrantyEndDate = latestDate
                                ' A serial longer than ten characters may also have a reply under
                                ' its first ten characters, written by RunESQuery. The two replies
                                ' are compared and the preferred one kept.
                                If AssociatedProduct.SerialNumber.Length > 10 Then
                                    If debugLog.isDebug Then debugLog.debugMessage("Serial number is greater than 10, entering Corwin logic", debugLog.IndentType.None)
                                    Dim oldSerialNumber As String = AssociatedProduct.SerialNumber.Substring(0, 10)
                                    Dim subEntXmlFile As String = EntitlementXmlFile.Substring(0, EntitlementXmlFile.LastIndexOf("\") + 1) + oldSerialNumber + ".xml"

                                    ' The parsing-only instance reads the shorter reply without
                                    ' changing this object's state. The branch order below sets
                                    ' the priority: a severe error on the full serial, then an
                                    ' error on the short one, then whether contract dates exist,
                                    ' then the later overall end.
                                    Dim partialSerialProduct As AttachedDevice = New AttachedDevice(AssociatedProduct.ProductLineGroup, AssociatedProduct.ProductNumber, oldSerialNumber, String.Empty, True, True)

                                    Dim shorterEntitlement As warrantyInfo = New warrantyInfo(partialSerialProduct, True)
                                    If shorterEntitlement.parseEntitlement(subEntXmlFile) Then

                                        Dim useShortEntitlement As Boolean = False

                                        ' When the full serial has severe errors and the short
                                        ' reply is clean, the short one is chosen outright.
                                        If Me.ESReplyState = ESErrorType.Severe And shorterEntitlement.ESReplyState = ESErrorType.Success Then
                                            useShortEntitlement = True
                                            PrioritizationReason = "Full serial ES errors"

                                        ElseIf shorterEntitlement.ESReplyState = ESErrorType.Severe Or shorterEntitlement.ESReplyState = ESErrorType.Recheck Then
                                            ' If the long serial has error it could be a very old PC. They can have only base warranty date hence 
                                            ' short serial number has later EndDate. So we only return True for if the short serial has ES error
                                            PrioritizationReason = "Partial serial ES errors"
                                            If debugLog.isDebug Then debugLog.debugMessage("Exiting parseEntitlement, returning true from Corwin logic", debugLog.IndentType.None)
                                            Me.IsValidEntitlement = True

                                        ElseIf Me.ContractEndDate.Year = 1 And shorterEntitlement.ContractEndDate.Year = 1 Then
                                            If shorterEntitlement.overallWarrantyEndDate > Me.overallWarrantyEndDate Then
                                                useShortEntitlement = True
                                                PrioritizationReason = "Both no contract dates, partial serial has farther WED"
                                            Else
                                                PrioritizationReason = "Both no contract dates, full serial has farther WED"
                                            End If

                                        ElseIf shorterEntitlement.ContractEndDate.Year <> 1 And Me.ContractEndDate.Year = 1 Then
                                            ' Only the short reply has a contract end date, so it
                                            ' is preferred whatever the end dates are.
                                            useShortEntitlement = True
                                            PrioritizationReason = "Partial serial has contract dates"

                                        ElseIf shorterEntitlement.overallWarrantyEndDate > Me.overallWarrantyEndDate Then
                                            ' Reached when both replies have contract ends, or
                                            ' only the full one does; the later overall end
                                            ' decides, and a tie keeps the full serial.
                                            useShortEntitlement = True
                                            PrioritizationReason = "Both have contract dates, partial serial has farther WED"

                                        Else
                                            PrioritizationReason = "Both have contract dates, full serial has farther WED"
                                        End If

                                        If useShortEntitlement Then
                                            ' The shorter serial replaces the product's serial
                                            ' before this object is reparsed from the shorter
                                            ' file. At ten characters the nested call no longer
                                            ' enters this comparison block, so the recursion stops
                                            ' after one level.
                                            AssociatedProduct.SerialNumber = oldSerialNumber
                                            If debugLog.isDebug Then debugLog.debugMessage("Exiting parseEntitlement, returning result of 10 digit serial parsing from Corwin logic", debugLog.IndentType.None)
                                            Me.IsValidEntitlement = Me.parseEntitlement(subEntXmlFile)

                                        End If
                                    End If
                                    shorterEntitlement = Nothing
                                End If
                                Me.IsValidEntitlement = True
                            End If
                        End If
                    End If
                End If
            End If



        Catch ex As Exception

            If debugLog.isDebug Then debugLog.debugMessage("Exception in parseEntitlement: " + ex.Message, debugLog.IndentType.None)

        End Try

        If debugLog.isDebug Then debugLog.debugMessage("Exiting parseEntitlement returning " + IsValidEntitlement.ToString, debugLog.IndentType.Outdent)

        Return Me.IsValidEntitlement

    End Function

    Public Function GetDateFromESString(ByVal dateStr As String) As Date
        '2005-09-30 00:00:0
        Dim d As Date
        Try
            ' The year is read from characters 0-3, the month from 5-6 and the day from 8-9; a time
            ' after the date is ignored. Any failure returns the default Date, year 1, which callers
            ' treat as missing.
            Dim y As Integer = CInt(dateStr.Substring(0, 4))
            Dim m As Integer = CInt(dateStr.Substring(5, 2))
            Dim day As Integer = CInt(dateStr.Substring(8, 2))
            d = New Date(y, m, day)

        Catch ex As Exception
            If debugLog.isDebug Then debugLog.debugMessage("Exception in GetDateFromESString converting datetime for " + dateStr + " : " + ex.Message, debugLog.IndentType.None)
        End Try

        Return d
    End Function

    Public Sub SetReminderLimitsForCurrentCountry()


        ' All limits are reset first, so a product that matches no branch below ends with zero
        ' limits.
        EligibilityPeriodDaysAfterExpiryForPW = 0
        LastReminderStartDayAfterExpiryForPW = 0
        EligibilityPeriodDaysAfterExpiryForOOW = 0
        LastReminderStartDayAfterExpiryForOOW = 0
        EligibilityPeriodDaysAfterExpiryForSecondCP = 0
        LastReminderStartDayAfterExpiryForSecondCP = 0

        If AssociatedProduct.IsPCProduct OrElse IsPrinterForPostwarranty() Then
            ' Short countries win over long ones when both apply. US printers that are neither
            ' still get the long limits.
            If IsShortPostWarrantyCountry() Then
                EligibilityPeriodDaysAfterExpiryForPW = 60
                LastReminderStartDayAfterExpiryForPW = 30
            ElseIf IsLongPostWarrantyCountry() OrElse IsPrinterForPostwarranty() Then

                EligibilityPeriodDaysAfterExpiryForPW = 395
                LastReminderStartDayAfterExpiryForPW = 150

            End If
            ' The discount window ends eleven months before end of support (one year back, then
            ' one month forward). Post-warranty eligibility is clipped to the days from the
            ' overall end to that point, with a floor of 30, and the reminder start is kept at
            ' least 30 days earlier. With long limits, a gap of 100 gives 100 and 70, a gap of 200
            ' gives 200 and keeps 150, and a negative gap gives 30 and 0.
            Dim discExt As Integer = (AssociatedProduct.EOSDate.AddYears(-1).AddMonths(1) - Me.overallWarrantyEndDate).Days
            If discExt < EligibilityPeriodDaysAfterExpiryForPW Then
                EligibilityPeriodDaysAfterExpiryForPW = If(discExt > 30, discExt, 30)
                If EligibilityPeriodDaysAfterExpiryForPW - 30 < LastReminderStartDayAfterExpiryForPW Then
                    LastReminderStartDayAfterExpiryForPW = EligibilityPeriodDaysAfterExpiryForPW - 30
                End If
            End If
            ' printer for pw 3rd cp oow
            If IsPrinterForPostwarranty() Then
                ' Second care-pack limits reach a further 395 and 150 days beyond the
                ' post-warranty eligibility, and the same gap clips them. For example, eligibility
                ' 395 and a 500-day gap give 500 and 470.
                EligibilityPeriodDaysAfterExpiryForSecondCP = EligibilityPeriodDaysAfterExpiryForPW + 395
                LastReminderStartDayAfterExpiryForSecondCP = EligibilityPeriodDaysAfterExpiryForPW + 150
                discExt = (AssociatedProduct.EOSDate.AddYears(-1).AddMonths(1) - Me.overallWarrantyEndDate).Days
                If discExt < EligibilityPeriodDaysAfterExpiryForSecondCP Then
                    EligibilityPeriodDaysAfterExpiryForSecondCP = If(discExt > 30, discExt, 30)
                    If EligibilityPeriodDaysAfterExpiryForSecondCP - 30 < LastReminderStartDayAfterExpiryForSecondCP Then
                        LastReminderStartDayAfterExpiryForSecondCP = EligibilityPeriodDaysAfterExpiryForSecondCP - 30
                    End If
                End If
            End If


            ' 3rd cp for pc oow
            If IsPCForUpgradeOffers() Then
                Dim startExt As Integer
                ' Out-of-warranty limits for listed PCs start from end of support when it lies
                ' more than a month after the overall end, and otherwise from 30 days. Eligibility
                ' and reminder start are that figure plus 395 and plus 150.
                If AssociatedProduct.EOSDate > Me.overallWarrantyEndDate.AddMonths(1) Then
                    startExt = (AssociatedProduct.EOSDate - Me.overallWarrantyEndDate).Days
                Else
                    startExt = 30
                End If
                EligibilityPeriodDaysAfterExpiryForOOW = startExt + 395
                LastReminderStartDayAfterExpiryForOOW = startExt + 150
            End If
        End If



        If debugLog.isDebug Then debugLog.debugMessage("SetReminderLimitsForCurrentCountry: BaseWarrantyPeriod=" + AssociatedProduct.BaseWarrantyPeriod.ToString + "; EligibilityPeriodDaysAfterExpiryForPW=" + EligibilityPeriodDaysAfterExpiryForPW.ToString + "; LastReminderStartDayAfterExpiryForPW=" + LastReminderStartDayAfterExpiryForPW.ToString, debugLog.IndentType.None)

    End Sub

    ''' <summary>
    ''' The numeric order follows severity; ESReplyState returns one of these values.
    ''' </summary>
    Public Enum ESErrorType
        Success = 0
        Recheck = 1
        Severe = 2
    End Enum

    ''' <summary>
    ''' Holds one reply warning as the three text fields read by ParseWarningNode.
    ''' </summary>
    Public Class warning
        Public errorLevel As String
        Public errorID As String
        Public errorText As String
    End Class

    ReadOnly Property ESReplyState() As ESErrorType
        Get

            ' Matches substrings in the comma-separated string and checks severe codes first, so a
            ' severe ID wins over a recheck ID in the same reply. 400 counts only together with
            ' 402, and unrecognised IDs count as success. Because matching is by substring, any ID
            ' containing one of these digit runs also matches.
            If ErrorIds = String.Empty Then
                Return ESErrorType.Success
            ElseIf ErrorIds.Contains("416") Or ErrorIds.Contains("418") Or ErrorIds.Contains("214") Then
                Return ESErrorType.Severe
            ElseIf ErrorIds.Contains("8000") Or ErrorIds.Contains("236") Or (ErrorIds.Contains("400") And ErrorIds.Contains("402")) Then
                Return ESErrorType.Recheck
            Else
                Return ESErrorType.Success
            End If


        End Get
    End Property

    Public Function GetDaysFromExpiryDate(Optional ByVal toDate As Date = Nothing) As Integer
        ' A default Date argument (year 1) means now. The result is whole days from the overall
        ' end to toDate, positive after expiry.
        If toDate.Year = 1 Then toDate = Now
        Dim expiryDays As Integer = DateDiff(DateInterval.Day, Me.overallWarrantyEndDate, toDate)
        ' A moment less than a day before the end still gives 0 days, so the minute difference
        ' separates before from after. Before the end it becomes -1, which keeps it in the
        ' pre-expiry branches.
        If (expiryDays = 0) AndAlso Not (DateDiff(DateInterval.Minute, Me.overallWarrantyEndDate, toDate) >= 0) Then
            expiryDays = -1
        End If
        Return expiryDays

    End Function

    Public Sub SetWarrantyPeriodStates()
        If debugLog.isDebug Then debugLog.debugMessage("Entered SetWarrantyPeriodStates for " + AssociatedProduct.ToString, debugLog.IndentType.Indent)

        ' The limits must be set first because the post-expiry branches compare against them.
        SetReminderLimitsForCurrentCountry()

        ' Days since the warranty start pick the early phases, and days from the overall end pick
        ' the later ones.
        Dim daysAfterBOD As Long = DateDiff(DateInterval.Day, WarrantyStartDate, Now)
        If debugLog.isDebug Then debugLog.debugMessage("daysAfterBOD=" + daysAfterBOD.ToString, debugLog.IndentType.None)
        Dim daysPastEndDate As Integer = GetDaysFromExpiryDate()

        If debugLog.isDebug Then debugLog.debugMessage("daysPastEndDate=" + daysPastEndDate.ToString, debugLog.IndentType.None)

        ' Setting for AfterExpiry, AfterLastReminderDay, AfterGracePeriod
        CurrentUIType = WarrantyWindow.StatusType.InWarranty

        ' The born-on-date checks come first, so a product in its first 34 days gets an early
        ' phase even if its end date is near.
        If daysAfterBOD < DaysAfterBODFor1stReminder Then
            CurrentInWarrantyStatus = InWarrantyStatus.DayBefore4thAfterBOD

        ElseIf daysAfterBOD < DaysAfterBODFor2ndReminder Then
            If debugLog.isDebug Then debugLog.debugMessage("days from BOD is between " + DaysAfterBODFor1stReminder.ToString + " and " + DaysAfterBODFor2ndReminder.ToString, debugLog.IndentType.None)
            CurrentInWarrantyStatus = InWarrantyStatus.Day4AfterBOD

        ElseIf daysAfterBOD < DaysAfterBODFor3rdReminder Then
            If debugLog.isDebug Then debugLog.debugMessage("days from BOD is between " + DaysAfterBODFor2ndReminder.ToString + " and " + DaysAfterBODFor3rdReminder.ToString, debugLog.IndentType.None)
            CurrentInWarrantyStatus = InWarrantyStatus.Day14AfterBOD

        ElseIf daysPastEndDate < -60 Then
            ' More than 60 days before the end, APJ regions move on to Day34AfterBOD while all
            ' others remain in Day14AfterBOD.
            If debugLog.isDebug Then debugLog.debugMessage("Between " + DaysAfterBODFor3rdReminder.ToString + " from BOD and " + daysPastEndDate.ToString + " days from ED", debugLog.IndentType.None)

            If _
                ComputerProduct.Region.StartsWith("APJ") Then
                If debugLog.isDebug Then debugLog.debugMessage("APJ: setting CurrentInWarrantyStatus to Day34AfterBOD", debugLog.IndentType.None)

                CurrentInWarrantyStatus = InWarrantyStatus.Day34AfterBOD
            Else
                If debugLog.isDebug Then debugLog.debugMessage("setting CurrentInWarrantyStatus to Day14AfterBOD", debugLog.IndentType.None)

                CurrentInWarrantyStatus = InWarrantyStatus.Day14AfterBOD
            End If

        Else
            'if APJ then move to postwarranty status status
            If (ComputerProduct.Region.StartsWith("APJ") Or ComputerProduct.Region = "LA") Then
                ' Within 60 days of the end, or after it, APJ and LA switch to the post-warranty
                ' screen. The in-warranty-only APJ countries get the status-only in-warranty
                ' screen instead.
                CurrentUIType = WarrantyWindow.StatusType.PostWarranty
                If IsInwarrantyOnlyAPJCountry() Then
                    CurrentUIType = WarrantyWindow.StatusType.InWarrantyStatusOnly
                End If
            End If

            ' Between 60 and 30 days before the end, both status enums get Day60BeforeED. From 30
            ' days before onward, the post-warranty status starts at Day30BeforeED.
            If daysPastEndDate < -30 Then
                If debugLog.isDebug Then debugLog.debugMessage("Between ED-60 and ED-30", debugLog.IndentType.None)

                CurrentInWarrantyStatus = InWarrantyStatus.Day60BeforeED
                CurrentPostWarrantyStatus = PostWarrantyStatus.Day60BeforeED

            Else

                CurrentPostWarrantyStatus = PostWarrantyStatus.Day30BeforeED
                If daysPastEndDate < -15 Then
                    If debugLog.isDebug Then debugLog.debugMessage("Between ED-30 and ED-15", debugLog.IndentType.None)

                    CurrentInWarrantyStatus = InWarrantyStatus.Day30BeforeED

                ElseIf daysPastEndDate < 0 Then
                    If debugLog.isDebug Then debugLog.debugMessage("Between ED-15 and ED", debugLog.IndentType.None)

                    CurrentInWarrantyStatus = InWarrantyStatus.Day15BeforeED
                    ' In the final 15 days, long countries and eligible printers switch to the
                    ' post-warranty offer screen, while in-warranty-only countries get the
                    ' status-only screen.
                    If IsLongPostWarrantyCountry() OrElse IsPrinterForPostwarranty() Then
                        CurrentUIType = WarrantyWindow.StatusType.PostWarranty
                        CurrentPostWarrantyStatus = PostWarrantyStatus.Day15BeforeED

                    ElseIf _
                        IsInwarrantyOnlyCountry() Then
                        CurrentUIType = WarrantyWindow.StatusType.InWarrantyStatusOnly
                    End If

                Else
                    ' From the end date on, the screen is post-warranty, status only for
                    ' in-warranty-only countries.
                    If IsInwarrantyOnlyCountry() Then
                        If debugLog.isDebug Then debugLog.debugMessage(ComputerProduct.CountryCode + " - " + EligibilityPeriodDaysAfterExpiryForPW.ToString + " days past expiry date", debugLog.IndentType.None)

                        CurrentUIType = WarrantyWindow.StatusType.PostWarrantyStatusOnly
                    Else
                        CurrentUIType = WarrantyWindow.StatusType.PostWarranty
                    End If

                    ' Before the reminder start the phase is AfterExpiry; before a nonzero
                    ' eligibility limit it is AfterLastReminderDay; otherwise it is
                    ' AfterGracePeriod. With limits 150 and 395, day 100 is AfterExpiry, day 200
                    ' is AfterLastReminderDay and day 400 is AfterGracePeriod. With both limits 0,
                    ' day 0 is already AfterGracePeriod.
                    If daysPastEndDate < LastReminderStartDayAfterExpiryForPW Then
                        If debugLog.isDebug Then debugLog.debugMessage("Between ED and ED+" + LastReminderStartDayAfterExpiryForPW.ToString, debugLog.IndentType.None)

                        CurrentPostWarrantyStatus = PostWarrantyStatus.AfterExpiry

                    ElseIf EligibilityPeriodDaysAfterExpiryForPW > 0 And daysPastEndDate < EligibilityPeriodDaysAfterExpiryForPW Then
                        If debugLog.isDebug Then debugLog.debugMessage("Between ED+" + LastReminderStartDayAfterExpiryForPW.ToString + " and ED+" + EligibilityPeriodDaysAfterExpiryForPW.ToString, debugLog.IndentType.None)

                        CurrentPostWarrantyStatus = PostWarrantyStatus.AfterLastReminderDay

                    Else
                        If debugLog.isDebug Then debugLog.debugMessage(ComputerProduct.CountryCode + " - " + EligibilityPeriodDaysAfterExpiryForPW.ToString + " days past expiry date", debugLog.IndentType.None)

                        CurrentPostWarrantyStatus = PostWarrantyStatus.AfterGracePeriod
                        ' Past end of support the product moves to out-of-warranty handling, and
                        ' before it to the second care-pack phase. Each uses the same three-step
                        ' bucketing against its own limits.
                        If Today > AssociatedProduct.EOSDate Then
                            CurrentUIType = WarrantyWindow.StatusType.OutOfWarranty
                            ' A listed PC whose discount date has passed goes straight to the
                            ' status-only out-of-warranty screen.
                            If IsPCInOOW() AndAlso Not WithinDiscountPeriod() Then
                                CurrentOOWStatus = OOWWStatus.AfterGracePeriod
                                CurrentUIType = WarrantyWindow.StatusType.OOWStatusOnly
                            ElseIf daysPastEndDate < LastReminderStartDayAfterExpiryForOOW Then
                                CurrentOOWStatus = OOWWStatus.AfterExpiry
                            ElseIf EligibilityPeriodDaysAfterExpiryForOOW > 0 And daysPastEndDate < EligibilityPeriodDaysAfterExpiryForOOW Then
                                CurrentOOWStatus = OOWWStatus.AfterLastReminderDay
                            Else
                                CurrentOOWStatus = OOWWStatus.AfterGracePeriod
                                CurrentUIType = WarrantyWindow.StatusType.OOWStatusOnly
                            End If
                        Else

                            CurrentUIType = WarrantyWindow.StatusType.SecondCP
                            If daysPastEndDate < LastReminderStartDayAfterExpiryForSecondCP Then
                                CurrentSecondCPtatus = SecondCPStatus.AfterExpiry
                            ElseIf EligibilityPeriodDaysAfterExpiryForSecondCP > 0 And daysPastEndDate < EligibilityPeriodDaysAfterExpiryForSecondCP Then
                                CurrentSecondCPtatus = SecondCPStatus.AfterLastReminderDay
                            Else
                                CurrentSecondCPtatus = SecondCPStatus.AfterGracePeriod
                                CurrentUIType = WarrantyWindow.StatusType.SecondCPStatusOnly
                            End If
                        End If
                    End If
                End If
            End If
        End If

        'When active HS Contract is found, show only Warranty status Screen
        'Do not show Offers when there is CarePack
        If carePackFound OrElse Not IsValidCountryForOffers() OrElse (Not AssociatedProduct.IsPCProduct AndAlso Not IsCountryForR6()) Then
            ' Care packs, countries without offers, and non-PCs outside R6 lose their offers. The
            ' two main offer screens become their status-only forms, and every other screen type
            ' stays as set.
            If CurrentUIType = WarrantyWindow.StatusType.InWarranty Or CurrentUIType = WarrantyWindow.StatusType.PostWarranty Then
                If debugLog.isDebug Then debugLog.debugMessage("Setting status only type", debugLog.IndentType.None)

                CurrentUIType = If(CurrentUIType = WarrantyWindow.StatusType.InWarranty, WarrantyWindow.StatusType.InWarrantyStatusOnly, WarrantyWindow.StatusType.PostWarrantyStatusOnly)
            End If
        Else

            ' In BR, the early born-on-date phases show status only, which leaves the final 60
            ' days as offer screens.
            If CurrentUIType = WarrantyWindow.StatusType.InWarranty AndAlso CurrentInWarrantyStatus < InWarrantyStatus.Day60BeforeED Then
                If IsPostWarrantyOnlyCountry() Then
                    CurrentUIType = WarrantyWindow.StatusType.InWarrantyStatusOnly
                End If
            End If
        End If

        If debugLog.isDebug Then debugLog.debugMessage("Exiting SetWarrantyPeriodStates with CurrentUIType=" + CurrentUIType.ToString, debugLog.IndentType.Outdent)

    End Sub

    Public Function IsFinalReminderPeriod() As Boolean
        ' After expiry, the final reminder period is the AfterLastReminderDay phase of any of the
        ' three tracks, or a listed PC out of warranty whose discount ends in under seven days.
        If CurrentUIType = WarrantyWindow.StatusType.PostWarranty OrElse IsPrinterInPw2ndCPOrOOW() OrElse IsPCInOOW() Then
            If CurrentPostWarrantyStatus = PostWarrantyStatus.AfterLastReminderDay OrElse _
                CurrentOOWStatus = OOWWStatus.AfterLastReminderDay OrElse _
                CurrentSecondCPtatus = SecondCPStatus.AfterLastReminderDay OrElse (IsPCInOOW() AndAlso (AssociatedProduct.DiscountExpiryDate - Date.Today).TotalDays < 7) Then _
                Return True
        End If

        ' Before expiry, the final reminder is Day34AfterBOD in APJ, or Day30BeforeED in NA and
        ' EMEA.
        If CurrentUIType = WarrantyWindow.StatusType.InWarranty AndAlso _
                ((IsAPJCountry() And CurrentInWarrantyStatus = InWarrantyStatus.Day34AfterBOD) Or _
                 ((ComputerProduct.Region = "NA" Or ComputerProduct.Region = "EMEA") And CurrentInWarrantyStatus = InWarrantyStatus.Day30BeforeED)) Then
            Return True

        End If
        Return False
    End Function

    Public Function GetUserChoices(ByVal forReminderScreen As Boolean) As Collection
        ' And binds tighter than Or. There are no choices for a status-only in-warranty screen
        ' outside post-warranty countries, or for a post-warranty screen past its grace period.
        ' Status-only in-warranty screens otherwise get choices only in the final 15 days.
        If CurrentUIType = WarrantyWindow.StatusType.InWarrantyStatusOnly And Not IsCountryForPostWarranty() _
        Or (CurrentUIType = WarrantyWindow.StatusType.PostWarranty And CurrentPostWarrantyStatus = PostWarrantyStatus.AfterGracePeriod) Then Return Nothing
        If CurrentUIType = WarrantyWindow.StatusType.InWarrantyStatusOnly And Not CurrentInWarrantyStatus = InWarrantyStatus.Day15BeforeED Then Return Nothing

        Dim optionCollection As New Collection


        If CurrentUIType = WarrantyWindow.StatusType.InWarranty Or CurrentUIType = WarrantyWindow.StatusType.InWarrantyStatusOnly Then
            ' UpgradeOrExtend appears only on the reminder screen, and never for phone-only offers
            ' or in the last 15 days.
            If Not IsPhoneOfferOnly() AndAlso Not CurrentInWarrantyStatus = InWarrantyStatus.Day15BeforeED Then
                If forReminderScreen Then
                    optionCollection.Add(UserOptions.UpgradeOrExtend)
                End If
            End If

            ' RemindMeIn10 appears in the first two weeks, and also in Day14AfterBOD for APJ.
            ' RemindMeCloserToED appears in the 4-day and 14-day phases and, for APJ countries
            ' that are not in-warranty only, in Day34AfterBOD.
            If CurrentInWarrantyStatus = InWarrantyStatus.Day4AfterBOD OrElse _
                CurrentInWarrantyStatus = InWarrantyStatus.DayBefore4thAfterBOD OrElse _
                (IsCountryForEarlyPostWarranty() AndAlso CurrentInWarrantyStatus = InWarrantyStatus.Day14AfterBOD) Then
                optionCollection.Add(UserOptions.RemindMeIn10)
            End If

            If CurrentInWarrantyStatus = InWarrantyStatus.Day60BeforeED Then optionCollection.Add(UserOptions.RemindMe30BeforeED)
            If CurrentInWarrantyStatus = InWarrantyStatus.Day14AfterBOD Or CurrentInWarrantyStatus = InWarrantyStatus.Day4AfterBOD OrElse _
                    (IsCountryForEarlyPostWarranty() AndAlso CurrentInWarrantyStatus = InWarrantyStatus.Day34AfterBOD AndAlso Not IsInwarrantyOnlyCountry()) Then
                optionCollection.Add(UserOptions.RemindMeCloserToED)
            End If
        Else
            ' Other screen types jump straight to the closing choice, unless an eligible printer
            ' is on a post-expiry offer screen or a listed PC is out of warranty.
            If CurrentUIType <> WarrantyWindow.StatusType.PostWarranty AndAlso Not IsPrinterInPw2ndCPOrOOW() AndAlso Not IsPCInOOW() Then GoTo DummyArea

            If Not IsPhoneOfferOnly() Then
                If forReminderScreen Then
                    optionCollection.Add(UserOptions.UpgradeOrExtend)
                End If
            End If

            If (ComputerProduct.Region = "LA" Or IsAPJCountryForPostWarranty()) AndAlso CurrentPostWarrantyStatus = PostWarrantyStatus.Day60BeforeED Then
                optionCollection.Add(UserOptions.RemindMe30BeforeED)
            End If
            ' RemindMeIn30 is offered only for post-expiry statuses (below Day60BeforeED in enum
            ' order) outside the last-reminder window of every track. Out-of-warranty screens also
            ' drop it in the final reminder period.
            If CurrentPostWarrantyStatus <> PostWarrantyStatus.AfterLastReminderDay AndAlso _
                CurrentPostWarrantyStatus < PostWarrantyStatus.Day60BeforeED AndAlso _
                CurrentOOWStatus <> OOWWStatus.AfterLastReminderDay AndAlso _
                CurrentSecondCPtatus <> SecondCPStatus.AfterLastReminderDay Then

                If CurrentUIType = WarrantyWindow.StatusType.OutOfWarranty Then
                    If Not IsFinalReminderPeriod() Then optionCollection.Add(UserOptions.RemindMeIn30)
                Else
                    optionCollection.Add(UserOptions.RemindMeIn30)
                End If
            End If
            If IsPrinterForPostwarranty() Then optionCollection.Add(UserOptions.INoLongerUseThisPrinter)
        End If


DummyArea:
        ' The reminder screen always ends with NoThanksDontRemindMe. Other callers get it only
        ' when some other choice exists, so they can receive an empty collection.
        If forReminderScreen Then
            optionCollection.Add(UserOptions.NoThanksDontRemindMe)
        Else
            If optionCollection.Count > 0 Then optionCollection.Add(UserOptions.NoThanksDontRemindMe)
        End If

        ' Collection indexes start at 1. When the printer opt-out and NoThanks are the only two
        ' choices, the order is swapped so NoThanks comes first.
        If optionCollection.Count = 2 AndAlso optionCollection.Item(1) = UserOptions.INoLongerUseThisPrinter AndAlso optionCollection.Item(2) = UserOptions.NoThanksDontRemindMe Then
            optionCollection.Clear()
            optionCollection.Add(UserOptions.NoThanksDontRemindMe)
            optionCollection.Add(UserOptions.INoLongerUseThisPrinter)
        End If

        Return optionCollection
    End Function

    Public Function GetRebateText() As String
        If debugLog.isDebug Then debugLog.debugMessage("GetRebateText: Entered", debugLog.IndentType.Indent)

        Dim rebateText As String = String.Empty
        Dim rebateFieldName As String = String.Empty
        Dim isDiscount As Boolean = False

        ' The voucher code is reset on each call and then reassigned by the branches below; it is
        ' a side output next to the returned text.
        EMEAVoucherCode = "dordalio1"

        If CurrentUIType = WarrantyWindow.StatusType.InWarranty Then
            If debugLog.isDebug Then debugLog.debugMessage("GetRebateText: Inwarranty", debugLog.IndentType.None)
            If ComputerProduct.Region.StartsWith("EMEA") Then

                ' Later assignments override earlier ones. A first reminder, or the Day4AfterBOD
                ' phase, gives First/dordalio1 even during Day30BeforeED.
                If CurrentInWarrantyStatus = InWarrantyStatus.Day60BeforeED Then
                    EMEAVoucherCode = "dordalio3"
                Else
                    EMEAVoucherCode = "dordalio2"
                End If

                If CurrentInWarrantyStatus = InWarrantyStatus.Day30BeforeED Then
                    rebateFieldName = "txtRebateText_EMEA_Last"
                    EMEAVoucherCode = "dordalio4"
                End If
                If CurrentInWarrantyStatus <> InWarrantyStatus.Day15BeforeED Then
                    If AssociatedProduct.ReminderCount = 0 OrElse CurrentInWarrantyStatus = InWarrantyStatus.Day4AfterBOD Then
                        rebateFieldName = "txtRebateText_EMEA_First"
                        EMEAVoucherCode = "dordalio1"
                    End If
                End If
            ElseIf ComputerProduct.CountryCode = "US" Then

                ' In the US, printers and the two PC product line groups each get their own
                ' in-warranty rebate field; there is none in the last 15 days and none for other
                ' groups.
                If CurrentInWarrantyStatus <> InWarrantyStatus.Day15BeforeED Then
                    If AssociatedProduct.ProductLineGroup = "PRN" Then
                        rebateFieldName = "txtRebate_PRN_IW_US"
                    ElseIf AssociatedProduct.ProductLineGroup = "CPC" Or AssociatedProduct.ProductLineGroup = "NPC" Then
                        rebateFieldName = "txtRebate_IW_US"
                    End If
                End If
            ElseIf ComputerProduct.CountryCode = "CA" Then

                If CurrentInWarrantyStatus <> InWarrantyStatus.Day15BeforeED Then
                    rebateFieldName = "txtRebate_IW_CA"
                End If
            ElseIf ComputerProduct.Region.StartsWith("APJ") Then
                ' In APJ, in-warranty-only countries get rebate text only in the early
                ' born-on-date phases, and CN only for notebooks. Other APJ countries get it in
                ' every phase except the last 15 days.
                If CurrentInWarrantyStatus <> InWarrantyStatus.Day15BeforeED Then
                    Dim validIWcountry As Boolean = False
                    If IsInwarrantyOnlyAPJCountry() Then
                        If CurrentInWarrantyStatus < InWarrantyStatus.Day60BeforeED Then
                            If ComputerProduct.CountryCode = "CN" Then
                                If AssociatedProduct.IsNotebook Then validIWcountry = True
                            Else
                                validIWcountry = True
                            End If
                        End If
                    Else
                        validIWcountry = True
                    End If

                    If validIWcountry Then
                        rebateFieldName = "txtRebate_APJ"
                    End If

                End If
            End If

        ElseIf CurrentUIType = WarrantyWindow.StatusType.PostWarranty Then
            If debugLog.isDebug Then debugLog.debugMessage("GetRebateText: Postwarranty", debugLog.IndentType.None)
            ' Post-warranty rebate text exists only for CA, BR, APJ and EMEA; EMEA also switches
            ' the voucher code.
            If ComputerProduct.CountryCode = "CA" Then
                rebateFieldName = "txtRebate_PW_CA"
            ElseIf ComputerProduct.CountryCode = "BR" Then
                rebateFieldName = "txtDiscountText"
            ElseIf ComputerProduct.Region.StartsWith("APJ") Then
                rebateFieldName = "txtRebate_APJ"
            ElseIf ComputerProduct.Region.StartsWith("EMEA") Then
                EMEAVoucherCode = "HPSAPW"
                rebateFieldName = "txtRebateText_EMEA_Second"
            End If
        End If

        'If the product has InStore Discount stop displaying rebate text
        If IsForDynamicDiscount() AndAlso Not IsPCInOOW() Then
            If debugLog.isDebug Then debugLog.debugMessage("GetRebateText: Dynamic discount country. AssociatedProduct.DiscountExpiryDate=" & AssociatedProduct.DiscountExpiryDate, debugLog.IndentType.None)
            ' While the discount is current, the product's discount text replaces any rebate field
            ' name and is used as it stands instead of being looked up.
            If WithinDiscountPeriod() Then
                isDiscount = True
                rebateFieldName = AssociatedProduct.DiscountText
            End If
        End If

        ' A field name is looked up in the localisation table. Both forms are prefixed with an
        ' asterisk, and having no field gives an empty string.
        If rebateFieldName <> String.Empty Then
            If isDiscount Then
                rebateText = "*" + rebateFieldName
            Else
                rebateText = "*" + Localization.GetLocalizedEntry(rebateFieldName, "")
            End If
        Else
            rebateText = String.Empty
        End If

        If debugLog.isDebug Then debugLog.debugMessage("GetRebateText: Exiting with " + rebateText, debugLog.IndentType.Outdent)

        Return rebateText
    End Function

    Public Function WithinDiscountPeriod() As Boolean
        ' A year-1 discount expiry means none is set, which counts as within the period. Otherwise
        ' the period ends once Now passes the expiry.
        If AssociatedProduct.DiscountExpiryDate.Year <> 1 AndAlso Now > AssociatedProduct.DiscountExpiryDate Then
            Return False
        End If
        Return True
    End Function

    Public Function IsPastEligibilityPeriod() As Boolean
        ' An unknown end date, or a time before expiry, means not past eligibility. The limit
        ' depends on the product: eligible printers use the second care-pack limit, listed PCs the
        ' out-of-warranty limit, and all others the post-warranty limit. A PC with limit 395, for
        ' example, is past it from day 395.
        If Me.overallWarrantyEndDate.Year = 1 Then Return False

        Dim daysAfterED As Integer = GetDaysFromExpiryDate()

        If daysAfterED < 0 Then Return False

        If IsPrinterForPostwarranty() Then
            Return daysAfterED >= EligibilityPeriodDaysAfterExpiryForSecondCP
        ElseIf IsPCForUpgradeOffers() Then
            Return daysAfterED >= EligibilityPeriodDaysAfterExpiryForOOW
        Else
            Return daysAfterED >= EligibilityPeriodDaysAfterExpiryForPW
        End If

    End Function

End Class
