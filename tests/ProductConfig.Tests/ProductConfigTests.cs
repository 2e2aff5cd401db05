using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Microsoft.Win32;
using ProdConfig;
using ProductConfig;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

// Mono's registry and certificate store are moved to a folder of this run before their first use.
public class ProductConfigTests
{
    static readonly string Dir = Path.Combine(Path.GetTempPath(), "productconfig-" + Process.GetCurrentProcess().Id);
    static readonly string Stubs = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../../stubs"));
    static readonly string Resources = Path.Combine(Dir, "MellaDor", "IXVEVO Support Framework", "Resources");
    const string Hpas = @"Software\MellaDor\HPActiveSupport";
    // Mono reports the kernel's version as the OS version.
    static readonly Version Os = Environment.OSVersion.Version;
    static readonly string Windows = "Windows=" + (Os.Major == 6 && Os.Minor == 3 ? "8.1" : Os.Major == 6 && Os.Minor == 2 ? "8" : "7");

    static ProductConfigTests()
    {
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Dir, "registry"));
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Dir, "config"));
        Environment.SetEnvironmentVariable("ProgramFiles", Dir);
        Environment.SetEnvironmentVariable("MONO_IOMAP", "all");
        Environment.SetEnvironmentVariable("IXVEVO_WMI", Path.Combine(Stubs, "machine.xml"));
        Tool("certmgr", "-add -c Trust \"" + Path.Combine(Stubs, "certs/TestRoot.cer") + "\"");
    }

    public ProductConfigTests()
    {
        Registry.LocalMachine.DeleteSubKeyTree(@"Software\MellaDor", false);
        if (Directory.Exists(Resources)) Directory.Delete(Resources, true);
        RegSeed.Apply(Path.Combine(Stubs, "seeds/ProductConfig.reg"));
    }

    static void Tool(string exe, string args)
    {
        using (var p = Process.Start(new ProcessStartInfo(exe, args) { UseShellExecute = false, RedirectStandardOutput = true }))
        {
            p.StandardOutput.ReadToEnd();
            p.WaitForExit();
        }
    }

    static void RunProductConfig() => Tool("mono", "\"" + Path.Combine(AppContext.BaseDirectory, "ProductConfig.exe") + "\"");

    // Runs ProductConfig on a copy of machine.xml with another system family.
    static void RunProductConfigWithFamily(string family)
    {
        string machine = Path.Combine(Dir, "family.xml");
        File.WriteAllText(machine, File.ReadAllText(Path.Combine(Stubs, "machine.xml")).Replace("103C_5335KV Pavilion", family));
        Environment.SetEnvironmentVariable("IXVEVO_WMI", machine);
        try { RunProductConfig(); }
        finally { Environment.SetEnvironmentVariable("IXVEVO_WMI", Path.Combine(Stubs, "machine.xml")); }
    }

    static string Get(string key, string name)
    {
        using (var k = Registry.LocalMachine.OpenSubKey(key)) return (string)k?.GetValue(name);
    }

    static string[] Targeting()
    {
        using (var k = Registry.LocalMachine.OpenSubKey(Hpas + @"\GARRIRA\Targeting"))
            return k.GetValueNames().OrderBy(n => n).Select(n => n + "=" + k.GetValue(n)).ToArray();
    }

    static void SignedSku()
    {
        Directory.CreateDirectory(Resources);
        File.Copy(Path.Combine(AppContext.BaseDirectory, "GARRIRA_SKU.dll"), Path.Combine(Resources, "GARRIRA_SKU.dll"));
        Tool("signcode", "-spc \"" + Path.Combine(Stubs, "certs/TestSigner.spc") + "\" -v \"" + Path.Combine(Stubs, "certs/TestSigner.pvk")
            + "\" \"" + Path.Combine(Resources, "GARRIRA_SKU.dll") + "\"");
    }

    [Fact]
    public void ConfiguresProductIdSysIdAndWindowsTarget()
    {
        using (var k = Registry.LocalMachine.CreateSubKey(Hpas + @"\GARRIRA\Targeting")) k.SetValue("Old", "x");
        RunProductConfig();
        Assert.Equal("B2C55AA#ABA", Get(Hpas, "ProductID"));
        Assert.Equal("2AB5", Get(Hpas, "SysID"));
        Assert.Equal(new[] { Windows }, Targeting());
    }

    [Fact]
    public void SixJLineSetsPavilionAndTouchSmartProductId()
    {
        using (var k = Registry.LocalMachine.CreateSubKey(@"SYSTEM\CurrentControlSet\services\mssmbios\Data"))
            k.SetValue("SMBiosData", System.Text.Encoding.ASCII.GetBytes("FBYTE#7R."));
        RunProductConfigWithFamily("103C_53356J Pavilion");
        Assert.Equal("Pavilion", Get(Hpas, "SysID"));
        Assert.Equal("TS", Get(Hpas, "ProductID"));
    }

    [Fact]
    public void ShortFamilyFallsBackToTheKVLine()
    {
        RunProductConfigWithFamily("Pavilion");
        Assert.Equal("B2C55AA#ABA", Get(Hpas, "ProductID"));
        Assert.Equal(new[] { Windows }, Targeting());
    }

    [Fact]
    public void SignedSkuFileAppliesRulesInProcessingOrder()
    {
        SignedSku();
        RunProductConfig();
        Assert.Equal(new[] { "Region=NorthAmerica", "Segment=PremiumDesktop", Windows }, Targeting());
        Assert.Equal("B2C55AP#ABA", Get(Hpas, "ProductID"));
    }

    [Fact]
    public void AlteredSkuFileLeavesTargetingUntouched()
    {
        SignedSku();
        string dll = Path.Combine(Resources, "GARRIRA_SKU.dll");
        byte[] bytes = File.ReadAllBytes(dll);
        int i = System.Text.Encoding.ASCII.GetString(bytes).IndexOf("NorthAmerica");
        bytes[i] = (byte)'S';
        File.WriteAllBytes(dll, bytes);
        RunProductConfig();
        Assert.Equal(new[] { Windows }, Targeting());
        Assert.Equal("B2C55AA#ABA", Get(Hpas, "ProductID"));
    }

    [Fact]
    public void PremiumNeedsTheAHPairAtAnEvenOffset()
    {
        Assert.True(new ProductInfo().IsPremiumProduct);
        using (var k = Registry.LocalMachine.CreateSubKey(@"SYSTEM\CurrentControlSet\services\mssmbios\Data"))
            k.SetValue("SMBiosData", System.Text.Encoding.ASCII.GetBytes("FBYTE#3aHX."));
        Assert.False(new ProductInfo().IsPremiumProduct);
    }

    [Fact]
    public void CountryComesFromTheGeoNationOfGarrirasOwner()
    {
        Assert.Equal("US", UserLocation.GetLocation());
        Registry.Users.DeleteSubKeyTree("S-1-5-21-1000-1000-1000-1001", false);
        Assert.Equal("NULL", UserLocation.GetLocation());
    }
}
