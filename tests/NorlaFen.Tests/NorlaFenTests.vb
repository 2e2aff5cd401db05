Imports System.IO
Imports Microsoft.Win32
Imports Xunit
Imports NorlaFen.NorlaFen.Models
Imports NorlaFen.NorlaFen.ViewModels

<Collection("NorlaFen")>
Public Class NorlaFenTests
    Public Sub New()
        TestEnv.Init()
    End Sub

    Private Shared Function Scan(urlToTest As String) As NetworkDiag
        Dim nd As New NetworkDiag With {.hostOrURLToTest = urlToTest}
        nd.RunScan()
        Return nd
    End Function

    ''' <summary>Job 2: status, an NDF cause (the test URL's host does not resolve) mapped to vendor code 120, its
    ''' titles and actions from the data files, and the automatic FlushDNS repair run until connected.</summary>
    <Fact>
    Public Sub ScanDiagnosesMapsAndRepairs()
        Dim nd = Scan("http://nosuchhost.invalid/page")
        Assert.Equal("127.0.0.1", nd.WanIP)
        Assert.False(nd.IsUrlTestSuccess)
        Dim rc = nd.RootCauses.Single()
        Assert.Equal(120, rc.HPResultCode)
        Assert.Equal("Names cannot be resolved", rc.HPTitle)
        Assert.Equal({"FlushDNS", "ContactISP"}, rc.Repairs.Select(Function(r) r.HPActionName))
        Assert.True(rc.Repairs(0).RepairSucceeded)
        Assert.Equal(ActionType.UserAction, rc.Repairs(1).RepairType)
        Assert.True(nd.IsConnected)
    End Sub

    ''' <summary>Job 2 without a default route: the NDF cause "no default gateway" (vendor code 110) names the adapter
    ''' that the machine description configures without one; its automatic renewal runs on it, named in the texts.</summary>
    <Fact>
    Public Sub NoGatewayCauseRenewsTheAdapter()
        Dim routes = Environment.GetEnvironmentVariable("IXVEVO_ROUTES")
        File.WriteAllText(Path.Combine(TestEnv.Root, "route-nogateway"), "Iface Destination Gateway Flags" & vbLf)
        Environment.SetEnvironmentVariable("IXVEVO_ROUTES", Path.Combine(TestEnv.Root, "route-nogateway"))
        Dim nd As New NetworkDiag
        Try
            ' The renewal brings the default route back.
            AddHandler nd.OnRepairEnd, Sub(succeeded) Environment.SetEnvironmentVariable("IXVEVO_ROUTES", routes)
            nd.RunScan()
            Dim rc = nd.RootCauses.Single()
            Assert.Equal(110, rc.HPResultCode)
            Assert.Equal("The adapter Gigabit Ethernet Adapter has no default gateway, so it cannot reach the Internet.", rc.HPDescription)
            Assert.Equal("Renew the network address of Gigabit Ethernet Adapter", rc.Repairs(0).HPActionDescription)
            Assert.True(rc.Repairs(0).RepairSucceeded)
            Assert.True(nd.IsConnected)
        Finally
            Environment.SetEnvironmentVariable("IXVEVO_ROUTES", routes)
            ' As Recheck does: the vendor repairs are shared by the causes of one check only.
            nd.ResetCauses()
        End Try
    End Sub

    ''' <summary>Job 5: SimulateErrorN gives vendor causes without NDF; with PerformRepairs unset, repairs are
    ''' simulated; the first that works ends the repairs; placeholders get the adapter's name.</summary>
    <Fact>
    Public Sub SimulationModeFakesCausesAndRepairs()
        ' Spelled as NetworkDiag opens it: Mono keeps one cached key per spelling.
        Dim key = Registry.CurrentUser.CreateSubKey("Software\MellaDor\NorlaFen\")
        key.SetValue("SimulateError1", "110")
        key.SetValue("SimulateError2", "130")
        key.SetValue("NoDelayRepair", "True")
        Try
            Dim nd = Scan("")
            Assert.True(nd.SimulateError)
            Assert.Equal({110, 130}, nd.RootCauses.Select(Function(r) r.HPResultCode))
            Dim first = nd.RootCauses(0)
            Assert.False(first.Repairs(0).RepairApplicable)
            Assert.True(first.Repairs(1).RepairSucceeded)
            Assert.DoesNotContain("%InterfaceName%", first.HPDescription)
            Assert.False(nd.RootCauses(1).Repairs(0).RepairAttempted)
            Assert.True(nd.IsConnected)
        Finally
            For Each name In key.GetValueNames() : key.DeleteValue(name) : Next
            Registry.CurrentUser.DeleteSubKey("Software\MellaDor\NorlaFen")
        End Try
    End Sub

    ''' <summary>Job 3: "Try this" (SetRepairToAttempt) runs the chosen repair at the next scan, and only then.</summary>
    <Fact>
    Public Sub ConsentedRepairRunsOnce()
        Dim nd = Scan("http://nosuchhost.invalid/page")
        Dim runs = 0
        AddHandler nd.OnRepairBegin, Sub(desc, cost) runs += 1
        nd.SetRepairToAttempt(nd.RootCauses(0).Repairs(0))
        nd.RunScan()
        nd.RunScan()
        Assert.Equal(1, runs)
    End Sub

    ''' <summary>Job 1 (exit): an NDF cause without a vendor entry is code 999, reported by its GUID (d = first 12
    ''' characters, p = all), logged to NorlaFen.log, and the report is stored with a0 = NorlaFen, a5 = "0" and the
    ''' tracking codes that reading the network information page sent (job 4: wired 51, WAN IP 55, no signal 70).</summary>
    <Fact>
    Public Sub ExitLogsAndReportsTheErrors()
        ' A port of this machine that nothing listens on: the host does not answer.
        CommonUtils.NetworkCheckObj = Scan("http://localhost:" & TestEnv.FreePort())
        Dim rc = CommonUtils.NetworkCheckObj.RootCauses.Single()
        Assert.Equal(999, rc.HPResultCode)
        Assert.Equal(ActionType.UserAction, rc.Repairs.Single().RepairType)
        CommonUtils.ReportingAgent = New DataReporting
        Dim info As New NetworkStatusVM
        Assert.Equal({"Wired", "127.0.0.1", "Unavailable"}, {info.Networktype, info.InternetIP, info.SignalStrength})
        CommonUtils.ReportNetworkErrors(CommonUtils.NetworkCheckObj)
        Assert.Equal("", CommonUtils.ReportingAgent.sendReportData("NorlaFen", If(CommonUtils.NetworkCheckObj.IsConnected, "0", "1")))
        Dim log = File.ReadAllText(Path.Combine(TestEnv.Root, "Velvito-Calmelix", "IXVEVO Support Framework", "Logs", "Application", "NorlaFen", "NorlaFen.log"))
        Assert.Contains("Resolution Provider: Microsoft", log)
        Dim report = File.ReadAllText(Directory.GetFiles(Path.Combine(TestEnv.Root, "MellaDor", "IXVEVO Support Framework", "Logs", "Application", "NorlaFen")).Single())
        Assert.Contains("name=""p0"" value=""6C0E21A1-0B54-4D1E-4C1A-3F0C2E5B7A30""", report)
        Assert.Contains("name=""d0"" value=""6C0E21A1-0B5""", report)
        Assert.Contains("name=""a5"" value=""0""", report)
        For Each tracking In {"b0"" value=""51", "b1"" value=""55", "b2"" value=""70"}
            Assert.Contains("name=""" & tracking & """", report)
        Next
    End Sub

    ''' <summary>Job 4: Test URL is an HTTP GET; only 200 passes.</summary>
    <Fact>
    Public Sub TestUrlNeedsStatus200()
        Dim nd As New NetworkDiag
        Assert.Equal(NetworkDiag.testUrlStatus.Success, nd.TestUrl("www.vendor.example"))
        Assert.Equal(NetworkDiag.testUrlStatus.Failure, nd.TestUrl("http://www.vendor.example/missing"))
    End Sub

    ''' <summary>Job 1 (start): "norlafen:launch?url=" gives the URL to test and launch point 62; /P overrides it.
    ''' Job 3: the test page, and the new one after Recheck, test that URL (cause 120, then FlushDNS) and end every
    ''' step (status, diagnosis, repair, status).</summary>
    <Theory>
    <InlineData("NorlaFen:Launch?URL=http://a.example/b?c=d", "http://a.example/b?c=d|62")>
    <InlineData("norlafen:launch?url=x /P 12", "x|12")>
    <InlineData("/P notanumber", "|0")>
    <InlineData("norlafen:launch?url=http://nosuchhost.invalid/page recheck", "120 Passed,Passed,Passed,Passed|120 Passed,Passed,Passed,Passed")>
    Public Sub CommandLineGivesUrlAndLaunchPoint(args As String, expected As String)
        Dim p = Process.Start(New ProcessStartInfo("mono", """" & GetType(Harness).Assembly.Location & """ " & args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Assert.Equal(expected, p.StandardOutput.ReadToEnd())
        p.WaitForExit()
    End Sub
End Class
