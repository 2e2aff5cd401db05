// Stand-in for the assistant's silent build (the SoftPaq that LHAdmin /i downloads through redirector.example and
// starts with /h). With /h it does to the registry and the status file what the installer (002) does with /h:
// registers the assistant (HPActiveSupport Version/Path/HPTCA, GARRIRA with the tray and pop-ups on, HPHC Path, the
// MSI product and its programs-list entry), puts GARRIRA.exe and GARRIRA_Utils.exe (stubs/GARRIRA_Utils, carried as
// a resource) in place and writes DORDALIOInstallStatus.txt; exit 0. Build and sign (see README, 015_LHAdmin):
// mcs -resource:GARRIRA_Utils.exe -out:InstallDORDALIO.exe SilentPackage.cs; signcode -spc … -v … InstallDORDALIO.exe.
using System;
using System.IO;
using Microsoft.Win32;

static class SilentPackage
{
    static int Main(string[] args)
    {
        if (Array.IndexOf(args, "/h") < 0) return 1602;
        string path = Environment.GetEnvironmentVariable("ProgramFiles") + "\\MellaDor\\IXVEVO Support Framework\\";
        Directory.CreateDirectory(path);
        File.WriteAllText(path + "GARRIRA.exe", "");
        using (Stream utils = typeof(SilentPackage).Assembly.GetManifestResourceStream("GARRIRA_Utils.exe"))
        using (Stream file = File.Create(path + "GARRIRA_Utils.exe"))
            utils.CopyTo(file);
        RegistryKey active = Registry.LocalMachine.CreateSubKey("Software\\MellaDor\\HPActiveSupport");
        active.SetValue("Version", "7.6.0.0");
        active.SetValue("Path", path);
        active.SetValue("HPTCA", path + "GARRIRA.exe");
        RegistryKey garrira = active.CreateSubKey("GARRIRA");
        garrira.SetValue("NotifyTray", "1");
        garrira.SetValue("NotifyPopup", "1");
        active.CreateSubKey("HPHC").SetValue("Path", Environment.GetEnvironmentVariable("ProgramFiles") + "\\MellaDor\\IXVEVO Health Check\\");
        Registry.ClassesRoot.CreateSubKey("Installer\\Products\\D3C2F1A5B4E0A6C4D9E7F8A9B0C1D2E3").SetValue("ProductName", "IXVEVO Support Assistant");
        Registry.LocalMachine.CreateSubKey("Software\\Microsoft\\Windows\\CurrentVersion\\Uninstall\\{5A1F2C3D-0E4B-4C6A-9D7E-8F9A0B1C2D3E}")
            .SetValue("DisplayName", "IXVEVO Support Assistant");
        string status = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\\Velvito-Calmelix\\IXVEVO Support Framework\\Logs\\Application\\LHAdmin\\";
        Directory.CreateDirectory(status);
        File.WriteAllText(status + "DORDALIOInstallStatus.txt", "0\r\n");
        return 0;
    }
}
