using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using IXVEVO.BasicDiags.Models;
using Microsoft.Win32;

[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

// Shared by the basic diagnostics' tests (linked in by BasicDiags.targets): registry and ProgramData are folders of
// this run, the test root is trusted, reporting is opted in, and the VendorDiag stand-in is the check's tool.
static class BasicDiagsRun
{
    public static readonly string Run = Path.Combine(Path.GetTempPath(), "basicdiags-" + Guid.NewGuid().ToString("N"));
    static readonly string Bin = AppDomain.CurrentDomain.BaseDirectory;
    static string Tool;

    // tool: where the check looks for its tool, under the test's bin folder.
    public static void Init(string tool)
    {
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Run, "registry"));
        Environment.SetEnvironmentVariable("ProgramData", Run);
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Run, "config"));
        System.Diagnostics.Process.Start("certmgr", "-add -c Trust \"" + Path.GetFullPath(Path.Combine(Bin, "../../../../../stubs/certs/TestRoot.cer")) + "\"").WaitForExit();
        Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(Bin, tool)));
        Tool = Path.Combine(Bin, tool);
        File.Copy(Path.Combine(Bin, "VendorDiag.exe"), Tool, true);
        Directory.CreateDirectory(Path.Combine(Run, "MellaDor", "HP Ceement"));
        File.WriteAllText(Path.Combine(Run, "MellaDor", "HP Ceement", "CIP.ini"), "1");
    }

    public static void Clean()
    {
        Registry.LocalMachine.DeleteSubKeyTree("Software", false);
        Directory.Delete(Path.Combine(Run, "MellaDor", "IXVEVO Support Framework"), true);
    }

    // Runs the check as its processing page does (cancelling it after cancelAfterMs when given) and returns the a5
    // (result) of the usage report it left.
    public static string RunCheck(string app, BasicDiagsModelBase diag, string toolOutput, int cancelAfterMs = -1)
    {
        Environment.SetEnvironmentVariable("VENDOR_DIAG_OUTPUT", toolOutput);
        BasicDiagsModelBase.TCResults = new BasicDiagsResultsData();
        Task run = Task.Run(() => diag.Run());
        if (cancelAfterMs >= 0)
        {
            Thread.Sleep(cancelAfterMs);
            BasicDiagsModelBase.TCResults.DiagResultType = BasicDiagsResultsData.ResultType.INCOMPLETE;
        }
        run.Wait();
        string report = Directory.GetFiles(Path.Combine(Run, "MellaDor", "IXVEVO Support Framework", "Logs", "Application", app)).Single();
        return System.Xml.Linq.XDocument.Load(report).Descendants("attribute").Single(a => (string)a.Attribute("name") == "a5").Attribute("value").Value;
    }

    // RunCheck with the check's tool missing, so that it cannot start.
    public static string RunCheckWithoutTool(string app, BasicDiagsModelBase diag)
    {
        File.Move(Tool, Tool + ".off");
        try
        {
            return RunCheck(app, diag, "");
        }
        finally
        {
            File.Move(Tool + ".off", Tool);
        }
    }
}
