using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Linq;
using System.Reflection;
using ContactOptionParameters;
using IxStubs;
using Microsoft.Win32;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

// Mono's registry is moved to a folder of this run before its first use; the stand-in web server runs in-process.
public class ContactOptionParametersTests
{
    static readonly string Dir = Path.Combine(Path.GetTempPath(), "contactoption-" + Process.GetCurrentProcess().Id);
    static readonly string Stubs = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../../stubs"));
    const string Parameters = @"Software\MellaDor\HPActiveSupport\GARRIRA\ContactOption\Parameters";
    static readonly int Port = FreePort();

    static ContactOptionParametersTests()
    {
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Dir, "registry"));
        Environment.SetEnvironmentVariable("ProgramFiles", Dir);
        Environment.SetEnvironmentVariable("ProgramData", Dir);
        Environment.SetEnvironmentVariable("MONO_IOMAP", "all");
        Environment.SetEnvironmentVariable("IXVEVO_WMI", Path.Combine(Stubs, "machine.xml"));
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" + Port);
        StubWebServer.Start(Port, Path.Combine(Stubs, "web"));
        string contact = Path.Combine(Dir, "MellaDor", "IXVEVO Support Framework", "Resources", "Contact");
        Directory.CreateDirectory(contact);
        File.Copy(Path.Combine(AppContext.BaseDirectory, "WebServer.exe"), Path.Combine(contact, "Chat.exe"), true);
    }

    public ContactOptionParametersTests()
    {
        Registry.LocalMachine.DeleteSubKeyTree(@"Software\MellaDor", false);
        RegSeed.Apply(Path.Combine(Stubs, "seeds/ContactOptionParameters.reg"));
    }

    static int FreePort()
    {
        var l = new TcpListener(IPAddress.Loopback, 0);
        l.Start();
        int port = ((IPEndPoint)l.LocalEndpoint).Port;
        l.Stop();
        return port;
    }

    static void Run()
    {
        using (var p = Process.Start(new ProcessStartInfo("mono", "\"" + Path.Combine(AppContext.BaseDirectory, "ContactOptionParameters.exe") + "\"") { UseShellExecute = false }))
            p.WaitForExit();
    }

    static string Get(string key, string name)
    {
        using (var k = Registry.LocalMachine.OpenSubKey(key)) return (string)k?.GetValue(name);
    }

    [Fact]
    public void RefreshFillsParametersAndASecondRunKeepsOidsAndLastUpdate()
    {
        Run();
        Assert.Equal("5212345|5211111|5200000", Get(Parameters, "ProductNameOid") + "|" + Get(Parameters, "ProductSeriesOid") + "|" + Get(Parameters, "ProductBigSeriesOid"));
        Assert.Equal("12|1|1|1.0.0.0|en-US|DV|B2C55AA#ABA|B2C55AA#ABA|2AB5", string.Join("|", new[] { "ConfigVersion", "DtoPremiumFlag", "Install",
            "DORDALIOVersion", "Language", "ProductLine", "ProductId", "ProductNumber", "SysId" }.Select(n => Get(Parameters, n))));
        Assert.Equal(FileVersionInfo.GetVersionInfo(Path.Combine(AppContext.BaseDirectory, "WebServer.exe")).ProductVersion, Get(Parameters, "Resource_Chat"));
        Assert.Equal("10", Get(Parameters.Replace(@"\Parameters", ""), "TimeOut"));

        using (var k = Registry.LocalMachine.CreateSubKey(Parameters)) { k.SetValue("LastUpdateChat", "2026-12-01"); k.SetValue("Stale", "x"); k.SetValue("ProductNameOid", "kept"); }
        Run();
        Assert.Equal("kept|2026-12-01|", Get(Parameters, "ProductNameOid") + "|" + Get(Parameters, "LastUpdateChat") + "|" + Get(Parameters, "Stale"));
    }

    [Fact]
    public void LookupReadsTheOidsOfAKnownProductOnly()
    {
        WebRequest.DefaultWebProxy = new WebProxy("http://127.0.0.1:" + Port);
        var known = new ProductInformation();
        Assert.True(known.Load("B2C55AA"));
        Assert.Equal("5212345 5211111 5200000", known.ProductNameOid + " " + known.ProductSeriesOid + " " + known.ProductBigSeriesOid);
        Assert.False(new ProductInformation().Load("ZZ999AA"));
        WebRequest.DefaultWebProxy = new WebProxy("http://127.0.0.1:" + FreePort());
        Assert.False(new ProductInformation().Load("B2C55AA"));
    }

    [Fact]
    public void PremiumNeedsTheAHPairAtAnEvenOffsetBeforeTheDot()
    {
        var isPremium = typeof(ProductInformation).Assembly.GetType("ContactOptionParameters.Program").GetMethod("isDesktopPremium", BindingFlags.NonPublic | BindingFlags.Static);
        Assert.True((bool)isPremium.Invoke(null, null));
        foreach (string data in new[] { "FBYTE#3aHX.", "FBYTE#3XaH" })
        {
            using (var k = Registry.LocalMachine.CreateSubKey(@"SYSTEM\CurrentControlSet\services\mssmbios\Data"))
                k.SetValue("SMBiosData", System.Text.Encoding.ASCII.GetBytes(data));
            Assert.False((bool)isPremium.Invoke(null, null));
        }
    }
}
