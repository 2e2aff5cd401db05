using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Microsoft.Win32;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

// Runs the uninstaller's Main in this process (it needs DISPLAY, and MONO_IOMAP=all from the runsettings) on a registry and folders of this run; Mono's
// registry is moved there before its first use. The schtasks stand-in deletes the recorded tasks, the msiexec one the
// product's programs-list entry.
public class UninstallTests
{
    static readonly string Dir = Path.Combine(Path.GetTempPath(), "uninstall-" + Process.GetCurrentProcess().Id);
    static readonly string Pf = Path.Combine(Dir, "pf"), Pd = Path.Combine(Dir, "pd"), Temp = Path.Combine(Dir, "temp");
    const string Hpas = @"Software\MellaDor\HPActiveSupport";

    static UninstallTests()
    {
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Dir, "registry"));
        foreach (var (names, value) in new[] { ("ProgramFiles programfiles", Pf), ("ProgramData programdata", Pd), ("temp TEMP", Temp),
                                               ("windir SystemRoot", Path.Combine(Dir, "win")), ("localAppdata", Path.Combine(Dir, "la")), ("IXRUN", Dir) })
            foreach (var n in names.Split(' ')) Environment.SetEnvironmentVariable(n, value);
        string stubs = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../../stubs"));
        Directory.CreateDirectory(Dir + "/win/system32");
        Process.Start("mcs", "-r:System.Xml.Linq -out:\"" + Dir + "/win/system32/schtasks.exe\" \"" + stubs + "/schtasks/schtasks.cs\" \"" + stubs + "/TaskScheduler/TaskScheduler.cs\"").WaitForExit();
        Process.Start("mcs", "-out:\"" + Dir + "/win/system32/msiexec.exe\" \"" + stubs + "/msiexec/msiexec.cs\"").WaitForExit();
    }

    public UninstallTests()
    {
        foreach (var d in new[] { Pf, Pd, Temp }) { if (Directory.Exists(d)) Directory.Delete(d, true); Directory.CreateDirectory(d); }
        Registry.LocalMachine.DeleteSubKeyTree(@"Software\MellaDor", false);
        Registry.Users.DeleteSubKeyTree(@".DEFAULT\Software\MellaDor", false);
        Registry.LocalMachine.CreateSubKey(Hpas + @"\GARRIRA\Tune-up").SetValue("RunDay", "1");
        Registry.LocalMachine.CreateSubKey(Hpas + @"\HPHC").SetValue("Install", "1");
        Registry.LocalMachine.CreateSubKey(@"Software\MellaDor\CPSS").SetValue("ServerName", "x");
        Registry.Users.CreateSubKey(@".DEFAULT\Software\MellaDor\GARRIRA\Warranty").SetValue("Reminder", "1");
        Registry.Users.CreateSubKey(@".DEFAULT\Software\MellaDor\GARRIRA\Popups").SetValue("Shown", "1");
        Registry.ClassesRoot.CreateSubKey(@"HPSupportAssistant\shell\open\command").SetValue("", "x");
        foreach (var f in new[] { Pf + "/MellaDor/IXVEVO Health Check/tools/HPHASUtil.exe", Pf + "/MellaDor/IXVEVO Support Framework/Resources/GARRIRAMessenger/GARRIRATaskbar.dll",
                                  Pd + "/MellaDor/IXVEVO Support Framework/Reports/r.xml", Pd + "/Microsoft/Windows/Start Menu/Programs/IXVEVO Help and Support/IXVEVO Support Assistant.lnk" })
        {
            Directory.CreateDirectory(Path.GetDirectoryName(f));
            File.WriteAllText(f, "");
        }
    }

    static int Main(params string[] args) =>
        (int)Assembly.Load("UninstallDORDALIO").GetType("UninstallDORDALIO.Program")
            .GetMethod("Main", BindingFlags.Static | BindingFlags.NonPublic).Invoke(null, new object[] { args });

    static bool Key(RegistryKey root, string key) { using (var k = root.OpenSubKey(key)) return k != null; }

    static bool PostUninstallShown() => Application.OpenForms.Cast<Form>().Any(f => f.GetType().Name == "PostUninstall" && f.Visible);

    [Fact]
    public void ServicesModeHidesTrayWritesTempBatAndKeepsTheRest()
    {
        string bat = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "/MellaDor/temp.bat";
        File.Delete(bat);
        Registry.LocalMachine.CreateSubKey(Hpas + @"\GARRIRA").SetValue("NotifyTray", "1");
        string task = Dir + "/Tasks/MellaDor/IXVEVO Support Assistant/PC Tuneup.xml";
        Directory.CreateDirectory(Path.GetDirectoryName(task));
        File.WriteAllText(task, "<Task/>");
        Assert.Equal(0, Main("/Services"));
        Assert.False(File.Exists(task));
        Assert.Equal("0", Registry.LocalMachine.OpenSubKey(Hpas + @"\GARRIRA").GetValue("NotifyTray"));
        Assert.Contains("UninstallDORDALIO.exe", File.ReadAllText(bat));
        Assert.True(Key(Registry.LocalMachine, Hpas + @"\HPHC"));
    }

    [Fact]
    public void FullRemovalKeepsOnlyWarrantyAndShowsThenHidesFormInSilentMode()
    {
        Main();
        Assert.True(PostUninstallShown());
        Assert.False(Key(Registry.LocalMachine, Hpas) || Key(Registry.LocalMachine, @"Software\MellaDor\CPSS"));
        Assert.Equal(new[] { "warranty" }, Registry.Users.OpenSubKey(@".DEFAULT\Software\MellaDor\GARRIRA").GetSubKeyNames().Select(n => n.ToLower()));
        Assert.False(Key(Registry.ClassesRoot, "HPSupportAssistant"));
        Assert.False(Directory.Exists(Pf + "/MellaDor/IXVEVO Support Framework") || Directory.Exists(Pf + "/MellaDor/IXVEVO Health Check"));
        Assert.False(Directory.Exists(Pd + "/MellaDor/IXVEVO Support Framework") || Directory.Exists(Pd + "/Microsoft/Windows/Start Menu/Programs/IXVEVO Help and Support"));
        Assert.True(File.Exists(Temp + "/HPHASUtil.exe"));

        // Silent mode (LHAdmin=1, set by LHAdmin /a): the same work, no form, and the flag goes.
        foreach (Form f in Application.OpenForms.Cast<Form>().ToList()) f.Close();
        Registry.LocalMachine.CreateSubKey(Hpas + @"\GARRIRA").SetValue("LHAdmin", 1);
        Directory.CreateDirectory(Pd + "/Microsoft/Windows/Start Menu/Programs/IXVEVO Help and Support");
        Main();
        Assert.False(PostUninstallShown());
        Assert.False(Key(Registry.LocalMachine, Hpas) || Directory.Exists(Pd + "/Microsoft/Windows/Start Menu/Programs/IXVEVO Help and Support"));
    }

    [Fact]
    public void UpgradeKeepsSettingsServiceDataAndTrayWhenAsked()
    {
        File.WriteAllText(Temp + "/upgrade.txt", "upgrade KeepSystemTray");
        Main();
        Assert.False(Key(Registry.LocalMachine, Hpas + @"\HPHC"));
        Assert.True(Key(Registry.LocalMachine, Hpas) && Key(Registry.LocalMachine, @"Software\MellaDor\CPSS"));
        Assert.True(File.Exists(Pf + "/MellaDor/IXVEVO Support Framework/Resources/GARRIRAMessenger/GARRIRATaskbar.dll"));
        Assert.True(File.Exists(Pd + "/MellaDor/IXVEVO Support Framework/Reports/r.xml") && !File.Exists(Temp + "/HPHASUtil.exe"));
        Assert.Equal(0, Main("/silent"));

        File.WriteAllText(Temp + "/upgrade.txt", "upgrade");
        Main();
        Assert.False(Directory.Exists(Pf + "/MellaDor/IXVEVO Support Framework/Resources/GARRIRAMessenger"));
    }

    [Fact]
    public void ProgramsListModeKeepsTheProductAnyOtherArgumentRemovesIt()
    {
        const string product = @"Software\Microsoft\Windows\CurrentVersion\Uninstall\{5A1F2C3D-0E4B-4C6A-9D7E-8F9A0B1C2D3E}";
        using (var k = Registry.LocalMachine.CreateSubKey(product)) k.SetValue("DisplayName", "IXVEVO Support Assistant");
        Main("/silent", "{5A1F2C3D-0E4B-4C6A-9D7E-8F9A0B1C2D3E}");
        Assert.False(Key(Registry.LocalMachine, Hpas) || Key(Registry.LocalMachine, @"Software\MellaDor\CPSS"));
        // msiexec (another process: this one's registry cache does not see its change) still finds the product,
        // removes it, and then answers "unknown product"; Main returns its exit code.
        Assert.Equal(0, Main("/remove"));
        Assert.NotEqual(0, Main("/remove"));
        foreach (Form f in Application.OpenForms.Cast<Form>().ToList()) f.Close();
    }
}
