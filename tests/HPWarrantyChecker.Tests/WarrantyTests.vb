Imports System.IO
Imports Xunit
Imports HPWarrantyChecker
Imports HPWarrantyChecker.warrantyInfo

Public Class WarrantyTests
    Public Sub New()
        TestEnv.Init()
    End Sub

    ''' <summary>J3/J4: the query runs HPWSD.exe for the cached device, and its XML reply gives the dates and care pack.</summary>
    <Fact>
    Public Sub EntitlementQueryRunsTheToolAndParsesItsReply()
        Dim tool = Path.Combine(Common.DORDALIOPath, "Warranty")
        Directory.CreateDirectory(tool)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HPWSD.exe"), Path.Combine(tool, "HPWSD.exe"), True)
        File.WriteAllText(Path.Combine(tool, "HPWSD.xml"), "<Entitlements><Product serial=""CNQUERY001"" start=""2025-03-01 00:00:00"" end=""2026-03-01 00:00:00"" contractEnd=""2025-09-01 00:00:00"" carePack=""true""/></Entitlements>")
        Dim dev As New AttachedDevice("PRN", "CZ123A", "CNQUERY001", "Test Printer")
        Assert.False(dev.IsEntitlementAvailable)
        ' As a /fordevice run takes it from the cache (Mono's registry gives the serial in lower case).
        dev = CType(DeviceEnumerator.GetAttachedProductsListFromCache()("CNQUERY001"), AttachedDevice)

        Assert.True(dev.Warranty.RunESQuery(""))
        Assert.True(dev.Warranty.parseEntitlement(""))
        Assert.Equal(New Date(2026, 3, 1), dev.Warranty.overallWarrantyEndDate)
        Assert.True(dev.Warranty.carePackFound)
        Assert.Equal(1, dev.BaseWarrantyPeriod)
    End Sub

    ''' <summary>J2: pre-install goes ahead only for an eligible product line in a country with offers.</summary>
    <Fact>
    Public Sub PreInstallGate()
        Assert.True(IsProductLineEligible("KV"))
        Assert.False(IsProductLineEligible("2B"))
        Common.R6OptedIn = True
        Assert.True(IsProductLineEligible("2B"))
        Common.R6OptedIn = False
        Assert.True(IsValidCountryForOffers("SG"))
        Assert.False(IsValidCountryForOffers("ZA"))
    End Sub

    <Fact>
    Public Sub SevereAndRecheckErrorsAreTold()
        Dim w As New warrantyInfo(TestEnv.PrinterWith("CNERRORS01", Today.AddYears(-1), Today.AddYears(1)), True)
        w.ErrorIds = "8000,214"
        Assert.Equal(ESErrorType.Severe, w.ESReplyState)
        w.ErrorIds = "400,402"
        Assert.Equal(ESErrorType.Recheck, w.ESReplyState)
    End Sub

    ''' <summary>US printer 10 days before the end: the post-warranty campaign; 200 days after: its last reminders.</summary>
    <Fact>
    Public Sub PhaseFollowsTheEndDate()
        Dim w = TestEnv.PrinterWith("CNPHASE001", Today.AddDays(-355), Today.AddDays(10)).Warranty
        Assert.Equal(WarrantyWindow.StatusType.PostWarranty, w.CurrentUIType)
        Assert.Equal(PostWarrantyStatus.Day15BeforeED, w.CurrentPostWarrantyStatus)

        w = TestEnv.PrinterWith("CNPHASE002", Today.AddDays(-565), Today.AddDays(-200)).Warranty
        Assert.Equal(PostWarrantyStatus.AfterLastReminderDay, w.CurrentPostWarrantyStatus)
        Assert.True(w.IsFinalReminderPeriod())
        Assert.False(w.IsPastEligibilityPeriod())
    End Sub

    <Fact>
    Public Sub CarePackTurnsTheCampaignIntoStatusOnly()
        Dim w = TestEnv.PrinterWith("CNCAREPK01", Today.AddDays(-100), Today.AddDays(300), True).Warranty
        Assert.Equal(WarrantyWindow.StatusType.InWarrantyStatusOnly, w.CurrentUIType)
        Assert.Null(w.GetUserChoices(True))
    End Sub

    ''' <summary>J10: the reminder's choices after expiry; a printer also gets "no longer use", and the dashboard list
    ''' puts "no thanks" last.</summary>
    <Fact>
    Public Sub ChoicesAfterExpiry()
        Dim w = TestEnv.PrinterWith("CNCHOICE01", Today.AddDays(-400), Today.AddDays(-35)).Warranty
        Assert.Equal({UserOptions.RemindMeIn30, UserOptions.INoLongerUseThisPrinter, UserOptions.NoThanksDontRemindMe},
                     w.GetUserChoices(False).Cast(Of UserOptions)().ToArray())
        Assert.Equal(UserOptions.RemindMeIn30, w.GetUserChoices(True)(1))
    End Sub
End Class
