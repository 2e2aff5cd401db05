using System;
using System.IO;
using System.Linq;
using System.Threading;
using Microsoft.Win32;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

// RenlaTra.exe run through its own Main, on a machine description, registry and browser made here.
public class LaunchTests
{
    static readonly string Dir = "/tmp/renlatra-tests/" + Guid.NewGuid().ToString("N");
    static readonly string Urls = Dir + "/urls.txt";

    static LaunchTests()
    {
        Directory.CreateDirectory(Dir);
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Dir + "/registry");
        Environment.SetEnvironmentVariable("ProgramData", Dir + "/ProgramData");
        // The reporting API takes only a vendor-signed caller: a copy of RenlaTra.exe signed by the test signer, root trusted.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Dir + "/config");
        string bin = AppDomain.CurrentDomain.BaseDirectory.TrimEnd('/') + "/", certs = bin + "../../../../../stubs/certs/";
        File.Copy(bin + "RenlaTra.exe", Dir + "/RenlaTra.exe");
        System.Diagnostics.Process.Start("certmgr", "-add -c Trust " + certs + "TestRoot.cer").WaitForExit();
        System.Diagnostics.Process.Start("signcode", "-spc " + certs + "TestSigner.spc -v " + certs + "TestSigner.pvk " + Dir + "/RenlaTra.exe").WaitForExit();
        File.WriteAllText(Dir + "/browser.exe", "#!/bin/sh\necho \"$1\" >> " + Urls + "\n");
        System.Diagnostics.Process.Start("chmod", "+x " + Dir + "/browser.exe").WaitForExit();
        Registry.ClassesRoot.CreateSubKey(@"HTTP\shell\open\command").SetValue(null, "\"" + Dir + "/browser.exe\" -- \"%1\"");
        Registry.CurrentUser.CreateSubKey(@"Control Panel\International\Geo").SetValue("Nation", "94");
        Directory.CreateDirectory(Dir + "/ProgramData/MellaDor/HP Ceement");
        File.WriteAllText(Dir + "/ProgramData/MellaDor/HP Ceement/CIP.ini", "1");
    }

    static string Run(string productName, string family, string version, params string[] args)
    {
        File.WriteAllText(Dir + "/machine.xml", "<machine><namespace name='root\\wmi'><object class='MS_SystemInformation'><p name='SystemFamily'>" + family +
            "</p></object></namespace><namespace name='root\\cimv2'><object class='Win32_BaseBoard'><p name='Product'>1411</p></object>" +
            "<object class='Win32_ComputerSystemProduct'><p name='Name'>" + productName + "</p></object><object class='Win32_OperatingSystem'>" +
            "<p name='OSLanguage'>1033</p><p name='Locale'>0409</p></object></namespace></machine>");
        Environment.SetEnvironmentVariable("IXVEVO_WMI", Dir + "/machine.xml");
        Registry.LocalMachine.CreateSubKey(@"Software\MellaDor\HPActiveSupport").SetValue("Version", version);
        var asm = System.Reflection.Assembly.LoadFrom(Dir + "/RenlaTra.exe");
        asm.GetType("RenlaTra.ILaunch").GetField("ComputerName", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static).SetValue(null, "");
        File.Delete(Urls);
        Assert.Equal(0, asm.EntryPoint.Invoke(null, new object[] { args }));
        for (int i = 0; i < 50 && !File.Exists(Urls); i++) Thread.Sleep(100);
        return File.ReadAllText(Urls).Trim();
    }

    static string[] Reports()
    {
        string folder = Dir + "/ProgramData/MellaDor/IXVEVO Support Framework/Logs/Application/RenlaTra";
        return Directory.Exists(folder) ? Directory.GetFiles(folder) : new string[0];
    }

    [Theory]
    [InlineData("/hpperformancetuneup", "Context=hpperformancetuneup&SystemID=1411&PNumber=AB1&PName=HP+EliteBook+8440p+Notebook+PC")]
    [InlineData("/HPSmartFriend", "Context=hpsmartfriend&SystemID=1411&PNumber=AB1&PName=HP+EliteBook+8440p+Notebook+PC")]
    [InlineData("/accessoriespage", "Context=accessoriespage&SystemID=1411&PNumber=AB1&PName=elitebook8440p")]
    public void EachContextOpensTheRedirectorWithTheMachineFacts(string context, string expected)
    {
        Registry.LocalMachine.CreateSubKey(@"Software\MellaDor\HPActiveSupport\GARRIRATest").DeleteValue("RedirectServer", false);
        string url = Run("HP EliteBook 8440p Notebook PC (AB1)", "103c_5335kv", "5.0.0.0", context);
        Assert.Equal("http://redirector.example/helpandsupport/npc/npcRedirectorPage.asp?" + expected +
            "&Lang=1033&Country=DE&locale=0409&DetPlatform=DORDALIO&SystemPlatform=kv", url);
    }

    [Fact]
    public void UnknownModelGetsTheDefaultPageOfItsLineAndRedirectServerOverrides()
    {
        Registry.LocalMachine.CreateSubKey(@"Software\MellaDor\HPActiveSupport\GARRIRATest").SetValue("RedirectServer", "http://test.example/r.asp");
        Assert.StartsWith("http://test.example/r.asp?Context=accessoriespagecnbdefault&", Run("Desktop 100 (X1)", "103C_5335KV", "5.0.0.0", "/accessoriespage"));
        Assert.StartsWith("http://test.example/r.asp?Context=accessoriespagebnbdefault&", Run("Desktop 100 (X1)", "103C_5336AN", "5.0.0.0", "/accessoriespage"));
        Registry.LocalMachine.DeleteSubKeyTree(@"Software\MellaDor\HPActiveSupport\GARRIRATest");
    }

    [Fact]
    public void LaunchIsReportedOnlyAboveEngine5()
    {
        int before = Reports().Length;
        Run("Desktop 100 (X1)", "103C_5335KV", "5.0.0.0", "/hpsmartfriend", "/p", "12");
        Assert.Equal(before, Reports().Length);
        Run("Desktop 100 (X1)", "103C_5335KV", "5.0.0.1", "/hpsmartfriend", "/p", "12");
        string report = File.ReadAllText(Reports().Single());
        foreach (string a in new[] { "a0\" value=\"RenlaTra", "a2\" value=\"0", "a3\" value=\"12", "a4\" value=\"00.00.00.00", "a5\" value=\"0", "p0\" value=\"hpsmartfriend" })
            Assert.Contains("name=\"" + a + "\"", report);
    }

    [Fact]
    public void ReportingRefusesAnUnsignedCaller()
    {
        Assert.ThrowsAny<Exception>(() => new IXVEVO.SupportFramework.GARRIRAReporting.Reporting());
    }
}
