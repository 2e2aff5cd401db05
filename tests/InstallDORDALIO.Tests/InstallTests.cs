using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

// InstallDORDALIO.exe runs under Mono from this folder (the package: msiinstaller.exe and UninstallDORDALIO.exe beside
// it, Package\ = the files the main package installs), on a machine of folders and a registry made per test.
public class InstallTests : IDisposable
{
    static readonly string Bin = AppDomain.CurrentDomain.BaseDirectory;
    static readonly string Repo = Path.GetFullPath(Path.Combine(Bin, "../../../../.."));
    readonly string Run = Path.Combine(Path.GetTempPath(), "install002-" + Guid.NewGuid().ToString("N"));
    readonly DateTime started = DateTime.Now.AddSeconds(-1);

    static InstallTests()
    {
        string res = Path.Combine(Bin, "Package", "Resources");
        Directory.CreateDirectory(res);
        foreach (string exe in new[] { "GARRIRA.exe", "GARRIRA_Utils.exe" })
            File.Copy(Path.Combine(Bin, exe), Path.Combine(Bin, "Package", exe), true);
        foreach (string f in Directory.GetFiles(Bin, "*.dll").Concat(new[] { Path.Combine(Bin, "LHAdmin.exe") }))
            File.Copy(f, Path.Combine(res, Path.GetFileName(f)), true);
    }

    public InstallTests()
    {
        foreach (string d in new[] { "Temp", "ProgramData", "Program Files", "User/Desktop", "Windows/system32", "Windows/help/oem" })
            Directory.CreateDirectory(Path.Combine(Run, d));
        File.Copy(Path.Combine(Bin, "msiexec.exe"), Path.Combine(Run, "Windows/system32/msiexec.exe"));
        Start("regseed.exe", Path.Combine(Repo, "stubs/seeds/InstallDORDALIO.reg"));
    }

    public void Dispose()
    {
        Directory.Delete(Run, true);
    }

    string Start(string exe, string args, string msiExitCode = "0")
    {
        var psi = new ProcessStartInfo("mono", "\"" + Path.Combine(Bin, exe) + "\" " + args)
        { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true, WorkingDirectory = Bin };
        string t = Path.Combine(Run, "Temp");
        foreach (var v in new[] { "MONO_IOMAP=all", "MONO_REGISTRY_PATH=" + Path.Combine(Run, "registry"), "TEMP=" + t, "temp=" + t, "TMP=" + t,
            "windir=" + Path.Combine(Run, "Windows"), "SystemRoot=" + Path.Combine(Run, "Windows"), "ProgramData=" + Path.Combine(Run, "ProgramData"),
            "programdata=" + Path.Combine(Run, "ProgramData"), "ProgramFiles=" + Path.Combine(Run, "Program Files"), "USERPROFILE=" + Path.Combine(Run, "User"), "IXRUN=" + Run,
            "MONO_PATH=" + Path.Combine(Run, "Program Files/MellaDor/IXVEVO Support Framework/Resources"), "LD_LIBRARY_PATH=" + Bin,
            "IXVEVO_WMI=" + Path.Combine(Repo, "stubs/machine.xml"), "MSIINSTALLER_EXITCODE=" + msiExitCode,
            "MONO_LOG_LEVEL=debug", "MONO_LOG_MASK=io-layer-process" })
            psi.EnvironmentVariables[v.Split('=')[0]] = v.Substring(v.IndexOf('=') + 1);
        using (Process p = Process.Start(psi))
        {
            var output = p.StandardOutput.ReadToEndAsync();
            var error = p.StandardError.ReadToEndAsync();
            bool done = p.WaitForExit(180000);
            if (!done)
                p.Kill();
            Assert.True(done, exe + " " + args + " did not end");
            return output.Result + error.Result;
        }
    }

    string Log(string pattern = "DORDALIO_Install_*.txt")
    {
        return File.ReadAllText(Directory.GetFiles(Path.Combine(Run, "Temp"), pattern).Single());
    }

    string Reg(string key, string name)
    {
        int hive = key.IndexOf('\\');
        string f = Path.Combine(Run, "registry", key.Substring(0, hive), key.Substring(hive + 1).ToLowerInvariant().Replace('\\', '/'), "values.xml");
        return File.Exists(f) ? XDocument.Load(f).Root.Elements().Where(v => (string)v.Attribute("name") == name).Select(v => v.Value).FirstOrDefault() : null;
    }

    [Fact]
    public void FreshInstallSetsUpTheAssistant()
    {
        Start("InstallDORDALIO.exe", "/s");
        string log = Log();
        Assert.Contains("Command line: /s /Verbose", log);
        Assert.Contains("MSI Return Code: 0", log);
        Assert.Contains("Exit code: 0", log);
        Assert.EndsWith(@"\Resources\HPVideoCheck\HPVideoCheck.exe"" ""%1""", Reg(@"ClassesRoot\HPVideoCheck\shell\open\command", ""));
        Assert.Equal("0", Reg(@"LocalMachine\Software\Microsoft\Internet Explorer\ProtocolExecute\NorlaFen", "WarnOnOpen"));
        Assert.Equal("103C_5335KV", Reg(@"LocalMachine\Software\MellaDor\HPActiveSupport", "ProductLine"));
        Assert.True(File.Exists(Path.Combine(Run, "ProgramData/MellaDor/IXVEVO Support Framework/Resources/GARRIRAMessenger/GARRIRAMsgrStatus.xml")));
        Assert.True(File.Exists(Path.Combine(Run, "User/Desktop/IXVEVO Support Assistant.lnk")));
        Assert.Contains("Arguments=\"True False False\"", File.ReadAllText(Path.Combine(Run, "Tasks/MellaDor/IXVEVO Support Assistant/First Boot.xml")));
    }

    [Fact]
    public void PackageWithoutVerboseLogIsStillConfigured()
    {
        Environment.SetEnvironmentVariable("MSIINSTALLER_NOLOG", "1");
        try { Start("InstallDORDALIO.exe", "/s"); }
        finally { Environment.SetEnvironmentVariable("MSIINSTALLER_NOLOG", null); }
        Assert.Contains("Exit code: 0", Log());
        Assert.NotNull(Reg(@"ClassesRoot\HPVideoCheck\shell\open\command", ""));
    }

    [Fact]
    public void PackageFailureEndsBeforeSetupWithItsCode()
    {
        string log = Path.Combine(Run, "install.log");
        Start("InstallDORDALIO.exe", "/s /l" + log, "1");
        Assert.Contains("MSI Return Code: 1", File.ReadAllText(log));
        Assert.Contains("Exit code: 1", File.ReadAllText(log));
        Assert.Null(Reg(@"ClassesRoot\HPVideoCheck\shell\open\command", ""));
    }

    [Fact]
    public void UpgradeRemovesPreviousVersionThroughUninstallerThenAsksReboot()
    {
        Start("regseed.exe", Path.Combine(Repo, "stubs/seeds/InstallDORDALIOUpgrade.reg"));
        Start("InstallDORDALIO.exe", "");
        Assert.Contains("Upgrading version: 7.0.0.0", Log());
        Assert.Contains("Exit code: 3010", Log());
        Assert.Contains("GARRIRA.exe /Reboot", File.ReadAllText(Path.Combine(Run, "Temp/GARRIRA.txt")));
        Assert.Contains("Analysis Frequency: 2", Log());
        Assert.Equal("2", Reg(@"LocalMachine\Software\MellaDor\HPActiveSupport\HPHC", "Frequency"));
        Assert.Contains("upgrade.txt exists", Log("DORDALIO_Uninstall_*.txt"));
        Assert.False(File.Exists(Path.Combine(Run, "Temp/upgrade.txt")));
    }

    [Fact]
    public void HiddenInstallWritesStatusAndRunsLHAdmin()
    {
        string status = "/usr/share/Velvito-Calmelix/IXVEVO Support Framework/Logs/Application/LHAdmin/DORDALIOInstallStatus.txt";
        string output = Start("InstallDORDALIO.exe", "/s /h");
        Assert.Contains("Command line: /s /v/qn /Verbose", Log());
        Assert.True(File.GetLastWriteTime(status) >= started);
        Assert.Equal("0", File.ReadAllText(status).Trim());
        Assert.Matches(@"LHAdmin\.exe.* -a", output);
        Assert.Equal("1", Reg(@"LocalMachine\Software\MellaDor\HPActiveSupport\GARRIRA", "LHAdmin"));
        Assert.False(File.Exists(Path.Combine(Run, "User/Desktop/IXVEVO Support Assistant.lnk")));
    }

    [Fact]
    public void NoAdminRightsRefusesWith1602()
    {
        Directory.Delete(Path.Combine(Run, "Windows/help/oem"));
        Start("InstallDORDALIO.exe", "/s");
        string log = Log();
        Assert.Contains("Error: You must be an administrator to install IXVEVO Support Assistant.", log);
        Assert.Contains("Return Code: 1602", log);
        Assert.DoesNotContain("Executing MSI", log);
    }
}
