using System;
using System.IO;
using System.Linq;
using IXVEVO.BasicDiags.Models;
using Microsoft.Win32;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

// The model runs against the AVerTVDiag.exe stand-in; registry and ProgramData are folders of this run.
public class TvTunerCheckDiagTests : IDisposable
{
    static readonly string Run = Path.Combine(Path.GetTempPath(), "tvtuner-" + Guid.NewGuid().ToString("N"));

    static TvTunerCheckDiagTests()
    {
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Run, "registry"));
        Environment.SetEnvironmentVariable("ProgramData", Run);
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Run, "config"));
        System.Diagnostics.Process.Start("certmgr", "-add -c Trust \"" + Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/certs/TestRoot.cer")) + "\"").WaitForExit();
        string bin = AppDomain.CurrentDomain.BaseDirectory;
        File.Copy(Path.Combine(bin, "VendorDiag.exe"), Path.Combine(bin, "AVerTVDiag.exe"), true);
        Directory.CreateDirectory(Path.Combine(Run, "MellaDor", "HP Ceement"));
        File.WriteAllText(Path.Combine(Run, "MellaDor", "HP Ceement", "CIP.ini"), "1");
    }

    public void Dispose()
    {
        Registry.CurrentUser.DeleteSubKeyTree(@"Software\TunerVendor", false);
        Registry.LocalMachine.DeleteSubKeyTree("Software", false);
        Directory.Delete(Path.Combine(Run, "MellaDor", "IXVEVO Support Framework"), true);
    }

    // Runs the check and returns the a5 (result) of the usage report it left.
    static string RunCheck(string toolOutput)
    {
        Environment.SetEnvironmentVariable("VENDOR_DIAG_OUTPUT", toolOutput);
        BasicDiagsModelBase.TCResults = new BasicDiagsResultsData();
        new TvTunerCheckDiag().RunDiagnostic();
        string report = Directory.GetFiles(Path.Combine(Run, "MellaDor", "IXVEVO Support Framework", "Logs", "Application", "HPTVTunerCheck")).Single();
        return System.Xml.Linq.XDocument.Load(report).Descendants("attribute").Single(a => (string)a.Attribute("name") == "a5").Attribute("value").Value;
    }

    [Fact]
    public void PassReportsZero()
    {
        Assert.Equal("0", RunCheck("Tuner self-test OK"));
        Assert.Equal(BasicDiagsResultsData.ResultType.PASS, BasicDiagsModelBase.TCResults.DiagResultType);
        Assert.Equal("HPTVTCk_Success2", BasicDiagsModelBase.TCResults.DiagResultText1);
    }

    [Fact]
    public void FailMapsVendorStatusToDefectCode()
    {
        Registry.CurrentUser.CreateSubKey(@"Software\TunerVendor\Diagnostic").SetValue("status", "40");
        Assert.Equal("1", RunCheck("Tuner self-test FAILED"));
        Assert.Equal(BasicDiagsResultsData.ResultType.FAIL, BasicDiagsModelBase.TCResults.DiagResultType);
        Assert.Equal("AverMedia0x00000040", BasicDiagsModelBase.TCResults.DefectCode);
    }

    [Fact]
    public void TestModeFailsWithSimulatedCodeWithoutTool()
    {
        RegistryKey key = Registry.LocalMachine.CreateSubKey(@"Software\Velvito-Calmelix\CPSS\ActiveCheck");
        key.SetValue("debug", "true");
        key.SetValue("HPTVTunerCheck", "TVT042");
        Assert.Equal("1", RunCheck("Tuner self-test OK"));
        Assert.Equal("TVT042", BasicDiagsModelBase.TCResults.DefectCode);
    }
}
