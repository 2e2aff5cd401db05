// Stand-in for msiinstaller.exe, the assistant's main package that InstallDORDALIO.exe (002) starts from its own folder
// with the msi arguments and /Verbose"<log>". It exits with MSIINSTALLER_EXITCODE (default 0) and writes that log
// (none when MSIINSTALLER_NOLOG is set).
// On 0 or 3010 it installs what the installer builds on: HKLM\Software\[Wow6432Node\]MellaDor\HPActiveSupport
// (Version = MSIINSTALLER_VERSION or 7.6.0.0, Path, HPTCA = its GARRIRA.exe) with HPHC and GARRIRA(\Tune-up), the
// programs-list entry "IXVEVO Support Assistant" (found by product code), and the framework folder, into which it copies the Package
// folder beside it when there is one (the package's files).
using System;
using System.IO;
using Microsoft.Win32;

static class MsiInstaller
{
    const string ProductCode = "{6E0B5D27-4C3A-4F1E-9B8D-2A7C1E5F3D90}";

    static int Main(string[] args)
    {
        int exitCode = int.Parse(Environment.GetEnvironmentVariable("MSIINSTALLER_EXITCODE") ?? "0");
        string version = Environment.GetEnvironmentVariable("MSIINSTALLER_VERSION") ?? "7.6.0.0";
        string log = null;
        foreach (string a in args)
            if (a.StartsWith("/Verbose", StringComparison.OrdinalIgnoreCase))
                log = a.Substring(8).Trim('"');
        string wow = Directory.Exists(Environment.GetEnvironmentVariable("windir") + "\\SysWOW64") ? "Wow6432Node\\" : "";
        string programFiles = Environment.GetEnvironmentVariable(wow != "" ? "ProgramFiles(x86)" : "ProgramFiles");
        string mainApp = programFiles + "\\MellaDor\\IXVEVO Support Framework\\";
        string here = Path.GetDirectoryName(typeof(MsiInstaller).Assembly.Location.Replace('\\', '/')) + "/";

        if (exitCode == 0 || exitCode == 3010)
        {
            string asKey = "Software\\" + wow + "MellaDor\\HPActiveSupport";
            RegistryKey hpas = Registry.LocalMachine.CreateSubKey(asKey);
            hpas.SetValue("Version", version);
            hpas.SetValue("Path", mainApp);
            hpas.SetValue("HPTCA", mainApp + "GARRIRA.exe");
            Registry.LocalMachine.CreateSubKey(asKey + "\\HPHC").SetValue("Path", programFiles + "\\MellaDor\\IXVEVO Health Check\\");
            Registry.LocalMachine.CreateSubKey(asKey + "\\GARRIRA\\Tune-up");
            RegistryKey product = Registry.LocalMachine.CreateSubKey("Software\\" + wow + "Microsoft\\Windows\\CurrentVersion\\Uninstall\\" + ProductCode);
            product.SetValue("DisplayName", "IXVEVO Support Assistant");
            product.SetValue("DisplayVersion", version);
            product.SetValue("InstallSource", here);
            Directory.CreateDirectory(mainApp + "Resources");
            Directory.CreateDirectory(programFiles + "\\MellaDor\\IXVEVO Health Check\\tools");
            if (Directory.Exists(Path.Combine(here, "Package")))
                Copy(Path.Combine(here, "Package"), mainApp);
        }

        if (log != null && Environment.GetEnvironmentVariable("MSIINSTALLER_NOLOG") == null)
            File.WriteAllText(log, "=== Verbose logging started: " + DateTime.Now + " ===" + Environment.NewLine
                + "Command line: " + string.Join(" ", args) + Environment.NewLine
                + "MSI (s): Product: IXVEVO Support Assistant " + version + " -- Installation "
                + (exitCode == 0 || exitCode == 3010 ? "completed successfully." : "failed.") + Environment.NewLine
                + "MSI (s): Windows Installer installed the product. Installation success or error status: " + exitCode + "." + Environment.NewLine);
        return exitCode;
    }

    static void Copy(string from, string to)
    {
        Directory.CreateDirectory(to);
        foreach (string f in Directory.GetFiles(from))
            File.Copy(f, Path.Combine(to, Path.GetFileName(f)), true);
        foreach (string d in Directory.GetDirectories(from))
            Copy(d, Path.Combine(to, Path.GetFileName(d)));
    }
}
