using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using IXVEVO.BasicDiags.Models;
using Microsoft.Win32;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

// The model runs the six subtests against the video-diags.exe stand-in; registry and ProgramData are of this run.
public class VideoCheckDiagTests : IDisposable
{
    static readonly string Run = Path.Combine(Path.GetTempPath(), "videock-" + Guid.NewGuid().ToString("N"));

    static VideoCheckDiagTests()
    {
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Run, "registry"));
        Environment.SetEnvironmentVariable("ProgramData", Run);
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Run, "config"));
        System.Diagnostics.Process.Start("certmgr", "-add -c Trust \"" + Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/certs/TestRoot.cer")) + "\"").WaitForExit();
        string bin = AppDomain.CurrentDomain.BaseDirectory;
        Directory.CreateDirectory(Path.Combine(bin, "Resources", "VisionDiags"));
        File.Copy(Path.Combine(bin, "VendorDiag.exe"), Path.Combine(bin, "Resources", "VisionDiags", "video-diags.exe"), true);
        Directory.CreateDirectory(Path.Combine(Run, "MellaDor", "HP Ceement"));
        File.WriteAllText(Path.Combine(Run, "MellaDor", "HP Ceement", "CIP.ini"), "1");
        // The test host has no entry assembly, so Mono's Application.ProductName is the calling assembly's: the model
        // reads logs\HPVideoCheck.LOG where the framework writes its own name. One file under both names.
        Directory.CreateDirectory(Path.GetDirectoryName(Log(true)));
        Process.Start("ln", "-s \"" + Log(true) + "\" \"" + Path.Combine(Path.GetDirectoryName(Log(true)), "HPVideoCheck.LOG") + "\"").WaitForExit();
    }

    public void Dispose()
    {
        Registry.LocalMachine.DeleteSubKeyTree("Software", false);
        Directory.Delete(Path.Combine(Run, "MellaDor", "IXVEVO Support Framework"), true);
        Environment.SetEnvironmentVariable("VENDOR_DIAG_DELAY", null);
    }

    // Runs the check (cancelling it after cancelAfterMs when given) and returns the a5 of the usage report.
    static string RunCheck(string toolOutput, int cancelAfterMs = -1)
    {
        Environment.SetEnvironmentVariable("VENDOR_DIAG_OUTPUT", toolOutput);
        BasicDiagsModelBase.TCResults = new BasicDiagsResultsData();
        Task run = Task.Run(() => new VideoCheckDiag().RunDiagnostic());
        if (cancelAfterMs >= 0)
        {
            Thread.Sleep(cancelAfterMs);
            BasicDiagsModelBase.TCResults.DiagResultType = BasicDiagsResultsData.ResultType.INCOMPLETE;
        }
        run.Wait();
        string report = Directory.GetFiles(Path.Combine(Run, "MellaDor", "IXVEVO Support Framework", "Logs", "Application", "HPVideoCheck")).Single();
        return System.Xml.Linq.XDocument.Load(report).Descendants("attribute").Single(a => (string)a.Attribute("name") == "a5").Attribute("value").Value;
    }

    static string Log(bool pathOnly = false)
    {
        string path = Path.Combine(BasicDiagsTestLog.appDataFolder.Replace('\\', '/'), "logs", "IXVEVO.SupportFramework.LOG");
        return pathOnly ? path : File.ReadAllText(path);
    }

    [Fact]
    public void AllSixSubtestsPass()
    {
        Assert.Equal("0", RunCheck("Test passed"));
        Assert.Equal(BasicDiagsResultsData.ResultType.SUCCESS, BasicDiagsModelBase.TCResults.DiagResultType);
        foreach (string subtest in new[] { "BltTest", "ModeTest", "LineTest", "VideoMemoryTest", "DX93DRenderingTest", "GPUTest" })
            Assert.Contains("-subtest=" + subtest + ":", Log());
    }

    [Fact]
    public void FailureTakesEventCodeFromLog()
    {
        Assert.Equal("1", RunCheck("reportfailure 1A2B3C"));
        Assert.Equal(BasicDiagsResultsData.ResultType.FAILED, BasicDiagsModelBase.TCResults.DiagResultType);
        Assert.Equal("1A2B3C", BasicDiagsModelBase.TCResults.DefectCode);
    }

    [Fact]
    public void CancelBetweenSubtestsIsIncomplete()
    {
        Environment.SetEnvironmentVariable("VENDOR_DIAG_DELAY", "1500");
        Assert.Equal("1", RunCheck("Test passed", 500));
        Assert.Equal(BasicDiagsResultsData.ResultType.INCOMPLETE, BasicDiagsModelBase.TCResults.DiagResultType);
        Assert.Contains("Skipping sub test #6", Log());
    }

    [Fact]
    public void TestModeFailsWithSimulatedCode()
    {
        RegistryKey key = Registry.LocalMachine.CreateSubKey(@"Software\Velvito-Calmelix\CPSS\ActiveCheck");
        key.SetValue("debug", "true");
        key.SetValue("HPVideoCheck", "VID0007");
        Assert.Equal("1", RunCheck("Test passed"));
        Assert.Equal("VID0007", BasicDiagsModelBase.TCResults.DefectCode);
        Assert.DoesNotContain("-subtest=", Log());
    }
}
