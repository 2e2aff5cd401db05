using System;
using System.Diagnostics;
using System.IO;
using IXVEVO.BasicDiags.Models;
using Microsoft.Win32;
using Xunit;

// The model runs the six subtests against the video-diags.exe stand-in (BasicDiagsRun).
public class VideoCheckDiagTests : IDisposable
{
    static VideoCheckDiagTests()
    {
        BasicDiagsRun.Init(Path.Combine("Resources", "VisionDiags", "video-diags.exe"));
        // The test host has no entry assembly, so Mono's Application.ProductName is the calling assembly's: the model
        // reads logs\HPVideoCheck.LOG where the framework writes its own name. One file under both names.
        Directory.CreateDirectory(Path.GetDirectoryName(Log(true)));
        Process.Start("ln", "-s \"" + Log(true) + "\" \"" + Path.Combine(Path.GetDirectoryName(Log(true)), "HPVideoCheck.LOG") + "\"").WaitForExit();
    }

    public void Dispose()
    {
        BasicDiagsRun.Clean();
        Environment.SetEnvironmentVariable("VENDOR_DIAG_DELAY", null);
    }

    static string RunCheck(string toolOutput, int cancelAfterMs = -1) => BasicDiagsRun.RunCheck("HPVideoCheck", new VideoCheckDiag(), toolOutput, cancelAfterMs);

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
    public void ToolThatCannotStartFails()
    {
        Assert.Equal("1", BasicDiagsRun.RunCheckWithoutTool("HPVideoCheck", new VideoCheckDiag()));
        Assert.Equal(BasicDiagsResultsData.ResultType.FAILED, BasicDiagsModelBase.TCResults.DiagResultType);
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
