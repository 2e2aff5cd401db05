using System;
using IXVEVO.BasicDiags.Models;
using Microsoft.Win32;
using Xunit;

// The model runs against the AVerTVDiag.exe stand-in (BasicDiagsRun).
public class TvTunerCheckDiagTests : IDisposable
{
    static TvTunerCheckDiagTests() => BasicDiagsRun.Init("AVerTVDiag.exe");

    public void Dispose()
    {
        Registry.CurrentUser.DeleteSubKeyTree(@"Software\TunerVendor", false);
        BasicDiagsRun.Clean();
    }

    static string RunCheck(string toolOutput) => BasicDiagsRun.RunCheck("HPTVTunerCheck", new TvTunerCheckDiag(), toolOutput);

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
    public void ToolThatCannotStartFails()
    {
        Assert.Equal("1", BasicDiagsRun.RunCheckWithoutTool("HPTVTunerCheck", new TvTunerCheckDiag()));
        Assert.Equal(BasicDiagsResultsData.ResultType.FAIL, BasicDiagsModelBase.TCResults.DiagResultType);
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
