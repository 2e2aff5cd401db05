using System;
using System.IO;
using System.Linq;
using System.Xml;
using DrariRix.Models;
using Xunit;

// The updater's jobs, through the models it runs them with (DrariRixLoading, PromptUpdateVM, InstallVM call these).
public class UpdaterTests
{
    readonly CommonFunctions cf;
    public UpdaterTests() { File.Delete(Env.Updater + "HPSFupdate.xml"); cf = new CommonFunctions(); }

    static string Node(string file, string xpath) { var d = new XmlDocument(); d.Load(file); return d.SelectSingleNode(xpath)?.InnerText; }

    static void Manifest(string draririx, string detect) => File.WriteAllText(Env.Server + "HPSFversion.xml",
        "<GARRIRA><Comp><Name>DrariRix</Name><Ver>" + draririx + "</Ver></Comp><Comp><Name>HPSFdetect</Name><Ver>" + detect
        + "</Ver></Comp><Comp><Name>ReportingEnabled</Name><Value>true</Value></Comp></GARRIRA>");

    [Fact]
    public void ManifestFlagsOnlyNewerUpdaterAndDetector()
    {
        Manifest("99.0.0.0", "1.2.0.0");
        Assert.Equal(new[] { true, true, true }, cf.GetHPSFversionXML("updates.vendor.example"));
        Manifest("0.0.0.1", "0.0.0.0");
        Assert.Equal(new[] { false, false, true }, cf.GetHPSFversionXML("updates.vendor.example"));
    }

    [Fact]
    public void DetectionListHasFiveFieldsAnItemAndSkipsItemsTriedFiveTimes()
    {
        Env.Status("<UPDATE><GUID>P1</GUID><Status>fail</Status><Attempts>5</Attempts></UPDATE>");
        string[] list = cf.BuildDetectionStringArray(Env.Detect(
            "<Upgrade><GUID>U</GUID><Name>New</Name><SP>sp9</SP><URL>ftp://ftp.vendor.example/sp9.exe</URL><PayloadVersion>9.0</PayloadVersion></Upgrade>"
            + "<Patch><GUID>P1</GUID><Name>One</Name><SP>sp1</SP><File>sp1.cab</File></Patch>"
            + "<Patch><GUID>P2</GUID><Name>Two</Name><SP>sp2</SP><File>sp2.cab</File></Patch>"));
        Assert.Equal(new[] { "U", "New", "sp9", "ftp://ftp.vendor.example/sp9.exe", "9.0", "P2", "Two", "sp2", "sp2.cab", "" }, list);
    }

    [Fact]
    public void OptInComesFromInstallValueOrItsBackup()
    {
        Env.Reg(@"HPActiveSupport\HPHC", "Install", "3");
        Assert.True(cf.getUpdateInstallStatus() && cf.getInstallPatchStatus() && !cf.getVisibilityStatus());
        Env.Reg(@"HPActiveSupport\HPHC", "Install", "");
        Assert.True(cf.getInstallPatchStatus());
        Env.Reg(@"HPActiveSupport\HPHC", "Install", "1");
        Assert.True(cf.getUpdateInstallStatus() && !cf.getInstallPatchStatus() && cf.getVisibilityStatus());
        Env.Reg(@"HPActiveSupport\HPHC", "Install", "0");
        Assert.Equal(" 0", Env.Load(""));
    }

    static void Found(string detected)
    {
        Env.Reg(@"HPActiveSupport\HPHC", "Install", "3");
        Manifest("0.0.0.1", "0.0.0.0");
        Env.Helper(Env.Updater + "HPSFdetect.exe");
        Env.Detect(detected);
    }

    [Fact]
    public void LoadingCleansUpRunsTheDetectorAndFindsNothing()
    {
        Found("");
        Directory.CreateDirectory(Env.Updater + "../Updater/old");
        Env.Reg("DORDALIOTest", "Log", "true");
        Assert.Equal("SystemUpToDate 0", Env.Load("/p 3"));
        Assert.Equal("0", Node(Env.Updater + "HPSFupdate.xml", "/Status/Pending"));
        Assert.EndsWith("HPSFdetect.exe \n", File.ReadAllText(Env.Updater + "started.txt"));
        Assert.False(Directory.Exists(Env.Updater + "../Updater"));
        Assert.Contains("Launch point = 3", File.ReadAllText(Env.Updater + "Logs/DrariRixLogFile.txt"));
    }

    [Fact]
    public void LoadingPromptsInstallsOrLeavesPendingWhatItFound()
    {
        Found("<Patch><GUID>P1</GUID><Name>One</Name><SP>sp1</SP><File>sp1.cab</File></Patch>");
        Assert.Equal("UserUpdatePromptNeeded 0", Env.Load("/m"));
        Assert.Equal("InstallPatches 0", Env.Load("/m /promptaccept /hpsffixflag"));
        Env.Reg(@"HPActiveSupport\HPHC", "Install", "1");
        Assert.Equal(" 0", Env.Load("/s"));
        Assert.Equal("1", Node(Env.Updater + "HPSFupdate.xml", "/Status/Pending"));
    }

    [Fact]
    public void OfflineLoadingAsksToRetry()
    {
        Environment.SetEnvironmentVariable("IXVEVO_NLM", "0");
        try { Assert.Equal("NoInternet 0", Env.Load("")); }
        finally { Environment.SetEnvironmentVariable("IXVEVO_NLM", "1"); }
    }

    [Fact]
    public void CompletePageShowsTheMessageOfItsToken()
    {
        var t = new XmlDocument();
        t.Load(Env.Bin + "HP_Trans.xml");
        System.Windows.Application.Current.Properties["HP_Loc"] = t;
        GlobalDataClass.CompleteMessageToken = "GeneralErrorOccurred";
        var page = new DrariRix.ViewModels.Pages.CompleteVM();
        Assert.Equal("The updates could not be installed. Visible", page.CompleteMessage + " " + page.IsLinkVisible);
    }

    [Fact]
    public void PromptShowsTheVersionsOnlyForANewerPayload()
    {
        Env.Reg("HPActiveSupport", "Version", "8.0.0.0");
        GlobalDataClass.strArrayGARRIRADetectObjectList = new[] { "U", "New", "sp9", "ftp://ftp.vendor.example/sp9.exe", "9.0.0.0" };
        Assert.Equal("Visible", new DrariRix.ViewModels.Pages.PromptUpdateVM().IsVersionVisible);
        GlobalDataClass.strArrayGARRIRADetectObjectList[4] = "8.0.0.0";
        Assert.Equal("Collapsed", new DrariRix.ViewModels.Pages.PromptUpdateVM().IsVersionVisible);
    }

    [Fact]
    public void SelfUpdateUnpacksOnlyASignedHelperAndSchedulesIt()
    {
        File.Delete(Env.Updater + "HPSFfix.exe");
        Env.Cab(Env.Server + "HPSFfixEXE.cab", "HPSFfix.exe");
        Assert.Equal(0, cf.downloadVerifyExtractCabFile("HPSFfixEXE.cab", "updates.vendor.example"));
        Assert.True(File.Exists(Env.Updater + "HPSFfix.exe"));

        Assert.Equal(0, cf.CreateGeneralTask("HPSFfix", @"\MellaDor\IXVEVO Support Assistant", "DrariRix self updater.",
            Env.Updater + "HPSFfix.exe", "/hpsffix /s /p 1 /hpsfversion True False True", true));
        var task = Env.Run + "/Tasks/MellaDor/IXVEVO Support Assistant/HPSFfix.xml";
        Assert.Equal("/s /p 1 /hpsfversion True False True", Node(task, "/Task/Exec/@Arguments"));
        Assert.Equal("TASK_TRIGGER_LOGON", Node(task, "/Task/Trigger/@Type"));

        File.Delete(Env.Updater + "HPSFfix.exe");
        File.Delete(Env.Updater + "HPSFfixEXE.cab");
        Env.Alter(Env.Server + "HPSFfixEXE.cab");
        Assert.NotEqual(0, cf.downloadVerifyExtractCabFile("HPSFfixEXE.cab", "updates.vendor.example"));
        Assert.False(File.Exists(Env.Updater + "HPSFfix.exe"));
    }

    [Fact]
    public void SilentRunDefersWhenTheHealthAnalysisIsDue()
    {
        string tasks = Env.Run + "/Tasks/MellaDor/IXVEVO Support Assistant/";
        Directory.CreateDirectory(tasks);
        File.WriteAllText(tasks + "PC Health Analysis.xml", "<Task><Trigger Type=\"TASK_TRIGGER_TIME\" StartBoundary=\""
            + DateTime.Now.AddMinutes(30).ToString("s") + "\" DaysOfWeek=\"0\" /></Task>");
        try { Assert.Equal(" 0", Env.Load("/s")); }
        finally { File.Delete(tasks + "PC Health Analysis.xml"); }
        Assert.Equal("/s /p 1", Node(tasks + "DrariRixRedux.xml", "/Task/Exec/@Arguments"));
    }

    [Fact]
    public void PostponeRecordsAndReportsEachItem()
    {
        GlobalDataClass.boolReportingEnabled = true;
        GlobalDataClass.strArrayGARRIRADetectObjectList = new[] { "P1", "One", "sp1", "sp1.cab", "", "P2", "Tom's Tools", "sp2", "sp2.cab", "" };
        string cee = Env.Run + "/config/MellaDor/IXVEVO Support Framework/CEE/";
        foreach (var f in Directory.GetFiles(cee)) File.Delete(f);

        PromptUpdateResultActions.UserSaidNo();

        string status = Env.Updater + "HPSFupdate.xml";
        Assert.Equal("postpone 7 1", Node(status, "/Status/UPDATE[GUID='P2']/Status") + " " + Node(status, "/Status/UPDATE[GUID='P2']/Result")
            + " " + Node(status, "/Status/UPDATE[GUID='P2']/Attempts"));
        string[] sessions = Directory.GetFiles(cee, "*.cee");
        Assert.Equal(2, sessions.Length);
        Assert.All(sessions, s => Assert.Equal(Path.GetFileNameWithoutExtension(s), new CRC32Util().getCRC32(File.ReadAllBytes(s)).ToString()));
        Assert.Contains("Tom's Tools", sessions.Select(s => Node(s, "//element[@name='Action']/attribute[@name='Name']/@value")));
        Assert.Contains("Postpone1Week", File.ReadAllText(Env.Run + "/web/updates.vendor.example/reports.log"));
    }

    [Fact]
    public void InstallDownloadsVerifiesUnpacksAndRunsThePatch()
    {
        Env.Helper(Env.Updater + "HPSFdetect.exe");
        Env.Detect("<Patch><GUID>P1</GUID><Name>One</Name><SP>sp1</SP><File>sp1.cab</File></Patch>");
        Env.Cab(Env.Server + "sp1.cab", "setup.exe");
        string[] list = { "P1", "One", "sp1", "sp1.cab", "" };

        Assert.Equal(0, cf.DownloadPatchFiles(list, "updates.vendor.example"));
        Assert.Equal(0, cf.VerifyAndMovePatchCabs(list));
        Assert.Equal(0, cf.LaunchPatches(list));

        Assert.Equal("setup.exe", File.ReadAllText(Env.Updater + "sp1/started.txt").Trim());
        Assert.Equal("pass", Node(GlobalDataClass.XMLfilePath, "/Status/UPDATE[GUID='P1']/Status"));
        Assert.Equal("0", Node(GlobalDataClass.XMLfilePath, "/Status/Pending"));
    }

    [Fact]
    public void UsageReportingRefusesAnUnsignedCaller() => Assert.ThrowsAny<Exception>(() => new Reporting());

    [Fact]
    public void AlteredPatchIsNeitherUnpackedNorRun()
    {
        Env.Cab(Env.Temp + "sp3.cab", "setup.exe");
        Env.Alter(Env.Temp + "sp3.cab");
        Assert.NotEqual(0, cf.VerifyAndMovePatchCabs(new[] { "P3", "Three", "sp3", "sp3.cab", "" }));
        Assert.False(File.Exists(Env.Updater + "sp3/setup.exe"));
    }
}
