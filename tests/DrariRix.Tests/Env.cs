using System;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using Microsoft.Win32;

[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

// The updater's machine for this run: Windows folders, registry, update server (stand-in, through http_proxy),
// trusted test root, and the signed stand-in helper (stubs/PatchExe) under the names the updater starts.
static class Env
{
    public static readonly string Run = Path.Combine(Path.GetTempPath(), "draririx-" + Process.GetCurrentProcess().Id);
    public static readonly string Updater = Run + "/ProgramData/MellaDor/IXVEVO Support Framework/Resources/Updater7/";
    public static readonly string Server = Run + "/web/updates.vendor.example/hpapps/OnlineDiag/ActiveCheck/PL1/Resources/Updater7/";
    public static readonly string Temp = Run + "/Temp/";
    static readonly string Stubs = FindStubs(AppContext.BaseDirectory);

    static Env()
    {
        foreach (var v in new[] { "programdata=ProgramData", "temp=Temp", "PROGRAMFILES=Program Files", "windir=Windows", "XDG_CONFIG_HOME=config", "IXRUN=" })
        {
            string[] kv = v.Split('=');
            Environment.SetEnvironmentVariable(kv[0], Path.Combine(Run, kv[1]).TrimEnd('/'));
            Directory.CreateDirectory(Path.Combine(Run, kv[1]));
        }
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Run + "/registry");
        Environment.SetEnvironmentVariable("IXVEVO_NLM", "1");
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:8372");
        IxStubs.StubWebServer.Start(8372, Run + "/web");
        Directory.CreateDirectory(Updater);
        Directory.CreateDirectory(Server);
        Directory.CreateDirectory(Run + "/config/MellaDor/IXVEVO Support Framework/CEE");
        string tools = Run + "/Program Files/MellaDor/HP Health Check/Tools/";
        Directory.CreateDirectory(tools);
        File.Copy(Stubs + "/HPHC/Tools/unzip.exe", tools + "unzip.exe");
        File.Copy(Stubs + "/HPHC/Tools/unzip.exe", Updater + "unzip.exe");
        Tool("certmgr", "-add -c Trust \"" + Stubs + "/certs/TestRoot.cer\"");
        Tool("mcs", "-out:\"" + Run + "/PatchExe.exe\" \"" + Stubs + "/PatchExe/PatchExe.cs\"");
        File.Copy(Run + "/PatchExe.exe", Run + "/PatchExe.unsigned.exe");
        Sign(Run + "/PatchExe.exe");
        File.WriteAllText(Run + "/DrariRixRun.cs", Driver);
        Tool("mcs", "-out:\"" + Bin + "DrariRixRun.exe\" -r:\"" + Bin + "DrariRix.exe\" -r:\"" + Bin + "PresentationFramework.dll\" \"" + Run + "/DrariRixRun.cs\"");
        Reg(@"HPActiveSupport", "ProductLine", "PL1");
        Reg(@"HPActiveSupport\HPHC", "Lang", "en-US");
    }

    public static readonly string Bin = AppContext.BaseDirectory.TrimEnd('/') + "/";

    // LoadingVM's worker (new DrariRixLoading().PerformDrariRixLoading()) with App.xaml's HP_Trans resource, in a process
    // of its own, since the updater ends its process on many paths. It prints the token that picks the next page.
    const string Driver = "class DrariRixRun { static void Main() { var t = new System.Xml.XmlDocument(); t.Load(System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, \"HP_Trans.xml\"));"
        + " System.Windows.Application.Current.Resources[\"HP_Trans\"] = new System.Windows.Data.XmlDataProvider { Document = t };"
        + " System.Console.Write(new DrariRix.Models.DrariRixLoading().PerformDrariRixLoading()); } }";

    static string FindStubs(string dir) => Directory.Exists(Path.Combine(dir, "stubs")) ? Path.Combine(dir, "stubs") : FindStubs(Path.GetDirectoryName(dir.TrimEnd('/')));

    static string Tool(string file, string args)
    {
        using (var p = Process.Start(new ProcessStartInfo(file, args) { UseShellExecute = false, RedirectStandardOutput = true }))
        { string o = p.StandardOutput.ReadToEnd(); p.WaitForExit(); return o + " " + p.ExitCode; }
    }

    /// <summary>The updater started with these arguments, up to its first page: "token exitcode" (no token when it exits).</summary>
    public static string Load(string args) => Tool("mono", "\"" + Bin + "DrariRixRun.exe\" " + args);

    public static void Sign(string file) => Tool("signcode", "-spc \"" + Stubs + "/certs/TestSigner.spc\" -v \"" + Stubs + "/certs/TestSigner.pvk\" \"" + file + "\"");

    public static void Reg(string key, string name, string value)
    {
        using (var k = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\MellaDor\" + key)) k.SetValue(name, value);
    }

    /// <summary>The signed helper under a name (HPSFdetect.exe, setup.exe …), as the updater finds it.</summary>
    public static string Helper(string path)
    {
        Directory.CreateDirectory(Path.GetDirectoryName(path));
        File.Copy(Run + "/PatchExe.exe", path, true);
        return path;
    }

    /// <summary>A "cab" as the server has it: a signed self-extracting zip (the helper, then the zip) of files.</summary>
    public static string Cab(string path, params string[] names)
    {
        var zip = new MemoryStream();
        using (var a = new ZipArchive(zip, ZipArchiveMode.Create, true))
            foreach (string n in names)
                using (var s = a.CreateEntry(n).Open()) { var b = File.ReadAllBytes(Run + "/PatchExe.exe"); s.Write(b, 0, b.Length); }
        File.Copy(Run + "/PatchExe.unsigned.exe", path, true);
        using (var f = new FileStream(path, FileMode.Append)) zip.WriteTo(f);
        Sign(path);
        return path;
    }

    /// <summary>Changes one byte inside the signed part.</summary>
    public static void Alter(string path)
    {
        byte[] b = File.ReadAllBytes(path);
        b[b.Length / 2] ^= 0xFF;
        File.WriteAllBytes(path, b);
    }

    public static string Detect(string xml)
    {
        File.WriteAllText(Updater + "HPSFdetect.xml", "<Detect>" + xml + "</Detect>");
        return Updater + "HPSFdetect.xml";
    }

    public static string Status(string updates)
    {
        File.WriteAllText(Updater + "HPSFupdate.xml", "<Status><Pending>0</Pending><LastCheck/>" + updates + "</Status>");
        return Updater + "HPSFupdate.xml";
    }
}
