using System;
using System.IO;
using Microsoft.Win32;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

// PelroNo.exe run through its own Main on a runtime configuration (GARRIRA_Config.xml beside it) and Optin made here.
public class TuneupTests
{
    static readonly string Dir = "/tmp/pelrono-tests/" + Guid.NewGuid().ToString("N");
    const string Key = @"SOFTWARE\Velvito-Calmelix\ZalneTo";

    static TuneupTests()
    {
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Dir + "/registry");
        Directory.CreateDirectory(Dir + "/Resources");
        // Each tool appends its name and arguments to ran.txt; "Restore" lives in <Path>Resources (no configured path).
        File.WriteAllText(Dir + "/tool.sh", "#!/bin/sh\necho \"$(basename $0) $*\" >> " + Dir + "/ran.txt\n");
        System.Diagnostics.Process.Start("chmod", "+x " + Dir + "/tool.sh").WaitForExit();
        File.Copy(Dir + "/tool.sh", Dir + "/Resources/restore.sh");
        File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GARRIRA_Config.xml"), "<GARRIRA_Config><Troubleshoot>" +
            "<Resource Name='Cleanup' Path='" + Dir + "' Command='tool.sh /clean now' /><Resource Name='Defrag' Path='" + Dir + "' Command='\"tool.sh\" /d' />" +
            "<Resource Name='Restore' Path='' Command='restore.sh /r' /><Resource Name='NotListed' Path='" + Dir + "' Command='tool.sh /x' />" +
            "</Troubleshoot><Maintain><Tuneup><Resources><Resource Name='Restore' /><Resource Name='Unknown' /><Resource Name='NotListed' />" +
            "<Resource Name='Defrag' /><Resource Name='Cleanup' /></Resources></Tuneup></Maintain></GARRIRA_Config>");
        Registry.LocalMachine.CreateSubKey(Key).SetValue("Path", Dir + "/");
    }

    static string Run(string optin)
    {
        RegistryKey tuneup = Registry.LocalMachine.CreateSubKey(Key + @"\GARRIRA\Tune-up");
        if (optin == null) tuneup.DeleteValue("Optin", false); else tuneup.SetValue("Optin", optin);
        File.Delete(Dir + "/ran.txt");
        AppDomain.CurrentDomain.Load("PelroNo").EntryPoint.Invoke(null, new object[] { new string[0] });
        return File.Exists(Dir + "/ran.txt") ? File.ReadAllText(Dir + "/ran.txt") : "";
    }

    [Fact]
    public void RunsTheOptedInToolsInListOrderWithTheirArguments()
    {
        Assert.Equal("restore.sh /r\ntool.sh /d\ntool.sh /clean now\n", Run(" cleanup ,Defrag,Restore,Unknown"));
    }

    [Fact]
    public void RunsNothingWithoutOptin()
    {
        Assert.Equal("", Run(null));
    }

    [Fact]
    public void CancelEndsTheRunningTuneup()
    {
        string stubs = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/bin"));
        Environment.SetEnvironmentVariable("PATH", stubs + ":" + Environment.GetEnvironmentVariable("PATH"));
        File.Copy("/bin/sleep", Dir + "/BelmeNix.exe", true);
        var tuneup = System.Diagnostics.Process.Start(Dir + "/BelmeNix.exe", "60");
        AppDomain.CurrentDomain.Load("PelroNo").EntryPoint.Invoke(null, new object[] { new[] { "/CANCEL" } });
        Assert.True(tuneup.WaitForExit(5000));
    }
}
