using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Xml;
using Microsoft.Win32;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

// Runs LHAdmin.exe in its folder (it loads the framework by file name), and through it the uninstaller and the
// downloaded package, on a registry and folders of this run; reads ActionStatus.xml (Mono's CommonApplicationData).
// Needs DISPLAY for the uninstaller.
public class LHAdminTests
{
    static readonly string Dir = Path.Combine(Path.GetTempPath(), "lhadmin-" + Process.GetCurrentProcess().Id);
    static readonly string Stubs = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../../stubs"));
    static readonly string Pf = Path.Combine(Dir, "pf"), Web = Path.Combine(Dir, "web"), Package = Path.Combine(Web, "redirector.example/softpaq/InstallDORDALIO.exe");
    static readonly string Common = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "/MellaDor/IXVEVO Support Framework/";
    const string Hpas = @"Software\MellaDor\HPActiveSupport";
    static readonly int Port = FreePort();

    static int FreePort()
    {
        var probe = new System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0);
        probe.Start();
        int port = ((System.Net.IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        return port;
    }

    static LHAdminTests()
    {
        foreach (var (names, value) in new[] { ("MONO_REGISTRY_PATH", Dir + "/registry"), ("ProgramFiles programfiles", Pf), ("temp TEMP", Dir + "/temp"),
                                               ("ProgramData programdata", Dir + "/pd"), ("localAppdata", Dir + "/la"), ("windir", Dir + "/win"), ("XDG_DATA_HOME", Dir + "/la"), ("XDG_CONFIG_HOME", Dir + "/config"),
                                               ("http_proxy", "http://127.0.0.1:" + Port), ("IXRUN", Dir) })
            foreach (var n in names.Split(' ')) Environment.SetEnvironmentVariable(n, value);
        Directory.CreateDirectory(Dir + "/temp");
        Directory.CreateDirectory(Dir + "/win/system32");
        Directory.CreateDirectory(Path.GetDirectoryName(Package));
        File.Copy(Stubs + "/web/redirector.example/softpaqforLH.txt", Web + "/redirector.example/softpaqforLH.txt");
        Tool("mcs", "-out:\"" + Dir + "/win/system32/msiexec.exe\" \"" + Stubs + "/msiexec/msiexec.cs\"");
        Tool("mcs", "-r:System.Xml.Linq -out:\"" + Dir + "/GARRIRA_Utils.exe\" \"" + Stubs + "/GARRIRA_Utils/GARRIRA_Utils.cs\" \"" + Stubs + "/TaskScheduler/TaskScheduler.cs\"");
        Tool("certmgr", "-add -c Trust \"" + Stubs + "/certs/TestRoot.cer\"");
        IxStubs.StubWebServer.Start(Port, Web);
    }

    public LHAdminTests()
    {
        Registry.LocalMachine.DeleteSubKeyTree(@"Software\MellaDor", false);
        Registry.ClassesRoot.DeleteSubKeyTree(@"Installer\Products", false);
        foreach (var d in new[] { Pf, Dir + "/Tasks" }) if (Directory.Exists(d)) Directory.Delete(d, true);
        File.Delete(Common + "Resources/GARRIRAMessenger/GARRIRAMsgrStatus.xml");
    }

    static void Tool(string exe, string args)
    {
        using (var p = Process.Start(new ProcessStartInfo(exe, args) { UseShellExecute = false, RedirectStandardOutput = true, WorkingDirectory = AppContext.BaseDirectory }))
        {
            p.StandardOutput.ReadToEnd();
            p.WaitForExit();
        }
    }

    // Runs LHAdmin with the arguments; the recorded "StatusCode/DetailCode".
    static string Run(string args)
    {
        Tool("mono", "\"" + Path.Combine(AppContext.BaseDirectory, "LHAdmin.exe") + "\" " + args);
        return Status();
    }

    static string Status()
    {
        var status = new XmlDocument();
        status.Load(Common + "Logs/Application/LHAdmin/ActionStatus.xml");
        return status.SelectSingleNode("//StatusCode").InnerText + "/" + status.SelectSingleNode("//DetailCode").InnerText;
    }

    static void Installed()
    {
        RegSeed.Apply(Stubs + "/seeds/LHAdmin.reg");
        Directory.CreateDirectory(Pf + "/MellaDor/IXVEVO Support Framework");
        File.WriteAllText(Pf + "/MellaDor/IXVEVO Support Framework/GARRIRA.exe", "");
        File.Copy(Dir + "/GARRIRA_Utils.exe", Pf + "/MellaDor/IXVEVO Support Framework/GARRIRA_Utils.exe");
    }

    static object Get(string key, string name)
    {
        using (var k = (key.StartsWith("Installer") ? Registry.ClassesRoot : Registry.LocalMachine).OpenSubKey(key)) return k?.GetValue(name);
    }

    static bool AnalysisTask() => File.Exists(Dir + "/Tasks/MellaDor/IXVEVO Support Assistant/PC Health Analysis.xml");

    static string Product(string name) => (string)Get(@"Installer\Products\D3C2F1A5B4E0A6C4D9E7F8A9B0C1D2E3", name);

    [Fact]
    public void ArgumentRulesAndRefusalsAreRecorded()
    {
        Assert.Equal("2/2", Run(""));
        foreach (string bad in new[] { "/x", "-o=5", "/a /d", "/u -o=1", "/a -o=1 /d" })
            Assert.Equal("2/1", Run(bad));
        Assert.Equal("3/5", Run("-o=2"));
        Assert.Equal("3/5", Run("/a"));

        Installed();
        File.Copy("/bin/sleep", Dir + "/GARRIRA", true);
        using (var garrira = Process.Start(Dir + "/GARRIRA", "30"))
        {
            Assert.Equal("3/3", Run("/a"));
            garrira.Kill();
        }
        Assert.Null(Get(Hpas + @"\GARRIRA", "LHAdmin"));

        Directory.CreateDirectory(Common + "Resources/GARRIRAMessenger");
        File.WriteAllText(Common + "Resources/GARRIRAMessenger/GARRIRAMsgrStatus.xml", "<Status><PendingRequest>7</PendingRequest></Status>");
        Assert.Equal("4/7", Run("-o=2"));
        File.WriteAllText(Common + "Resources/GARRIRAMessenger/GARRIRAMsgrStatus.xml", "");
        Assert.Equal("0/", Run("-o=2"));
    }

    static void Main(string[] args) =>
        Assembly.Load("LHAdmin").GetType("LHAdmin.Program").GetMethod("Main", BindingFlags.Static | BindingFlags.NonPublic).Invoke(null, new object[] { args });

    [Fact]
    public void SecondInstanceOnlyRecordsThatOneIsRunning()
    {
        // Mono shares named mutexes within one process only, so both copies run in this one.
        Main(new string[0]);
        Installed();
        Main(new[] { "/a" });
        Assert.Equal("3/4", Status());
        Assert.Null(Get(Hpas + @"\GARRIRA", "LHAdmin"));
    }

    [Fact]
    public void ActivateSilentModeHidesTrayPopupsAndProgramEntry()
    {
        Installed();
        Assert.Equal("0/", Run("/a -o=3"));
        Assert.Equal(1, Get(Hpas + @"\GARRIRA", "LHAdmin"));
        Assert.Equal("0", Get(Hpas + @"\GARRIRA", "NotifyTray"));
        Assert.Equal("0", Get(Hpas + @"\GARRIRA", "NotifyPopup"));
        Assert.Equal("3", Get(Hpas + @"\HPHC", "Install"));
        Assert.Null(Product("ProductName"));
        Assert.Equal("IXVEVO Support Assistant", Product("NoProductName"));
        Assert.True(AnalysisTask());
    }

    [Fact]
    public void DeactivateSilentModeRestoresThem()
    {
        Installed();
        Run("/a");
        Assert.Equal("0/", Run("/d"));
        Assert.Null(Get(Hpas + @"\GARRIRA", "LHAdmin"));
        Assert.Equal("1", Get(Hpas + @"\GARRIRA", "NotifyTray"));
        Assert.Null(Get(Hpas + @"\GARRIRA", "NotifyServiceOffers"));
        Assert.Equal("IXVEVO Support Assistant", Product("ProductName"));
    }

    [Fact]
    public void OptionAloneStoresInstallOption()
    {
        Installed();
        Assert.Equal("0/", Run("-o=2"));
        Assert.Equal("2", Get(Hpas + @"\HPHC", "Install"));
        Assert.True(AnalysisTask());
        Assert.Null(Get(Hpas + @"\GARRIRA", "LHAdmin"));
    }

    [Fact]
    public void InstallDownloadsSignedPackageRunsItAndActivates()
    {
        Tool("mcs", "-resource:\"" + Dir + "/GARRIRA_Utils.exe\",GARRIRA_Utils.exe -out:\"" + Package + "\" \"" + Stubs + "/SilentPackage/SilentPackage.cs\"");
        Tool("signcode", "-spc \"" + Stubs + "/certs/TestSigner.spc\" -v \"" + Stubs + "/certs/TestSigner.pvk\" \"" + Package + "\"");
        Assert.Equal("0/", Run("/i"));
        Assert.Equal("7.6.0.0", Get(Hpas, "Version"));
        Assert.Equal(1, Get(Hpas + @"\GARRIRA", "LHAdmin"));
        Assert.Equal("IXVEVO Support Assistant", Product("NoProductName"));
        Assert.True(AnalysisTask());
    }

    [Fact]
    public void InstallRefusesUnsignedPackage()
    {
        Tool("mcs", "-out:\"" + Package + "\" \"" + Stubs + "/SilentPackage/SilentPackage.cs\"");
        Assert.Equal("1/", Run("/i"));
        Assert.Null(Get(Hpas, "Version"));
        Assert.Null(Get(Hpas + @"\GARRIRA", "LHAdmin"));
    }

    [Fact]
    public void UninstallRunsTheUninstaller()
    {
        Installed();
        Directory.CreateDirectory(Pf + "/MellaDor/IXVEVO Health Check/tools");
        File.Copy(Path.Combine(AppContext.BaseDirectory, "UninstallDORDALIO.exe"), Pf + "/MellaDor/IXVEVO Health Check/tools/UninstallDORDALIO.exe");
        Assert.Equal("0/", Run("/u"));
        Assert.Null(Get(Hpas, "Version"));
        Assert.Null(Get(@"Software\Microsoft\Windows\CurrentVersion\Uninstall\{5A1F2C3D-0E4B-4C6A-9D7E-8F9A0B1C2D3E}", "DisplayName"));
        Assert.False(Directory.Exists(Pf + "/MellaDor/IXVEVO Support Framework"));
    }

    [Fact]
    public void ExceptionInMainIsReportedThroughTheFrameworkLogging()
    {
        Directory.SetCurrentDirectory(AppContext.BaseDirectory);    // where DynamicInvoke finds the framework's dlls
        Main(null);
        Assert.Contains("Severe\tError\tObject reference", File.ReadAllText(Dir + "/pd/MellaDor/IXVEVO Support Framework/Logs/GARRIRAException.log"));
    }
}
