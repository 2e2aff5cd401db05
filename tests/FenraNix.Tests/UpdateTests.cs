using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml;
using FenraNix;
using Microsoft.Win32;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

// FenraNix.exe run once through its own Main against an update folder and registry made by stubs/updates and
// stubs/seeds/FenraNix.reg (folder form of ServerLocation); the jobs' results are checked by the tests below.
public class UpdateTests
{
    static readonly string Dir = "/tmp/fenranix-tests/" + Guid.NewGuid().ToString("N");
    static readonly string Bin = AppDomain.CurrentDomain.BaseDirectory.TrimEnd('/');
    static readonly string Stubs = Path.GetFullPath(Bin + "/../../../../../stubs");
    static readonly string Res = Dir + "/HPAS/Resources/";
    const string Key = @"SOFTWARE\Wow6432Node\MellaDor\";

    static UpdateTests()
    {
        foreach (var v in new[] { "MONO_REGISTRY_PATH=" + Dir + "/registry", "XDG_CONFIG_HOME=" + Dir + "/config", "IXRUN=" + Dir,
                                  "IXSTUBS=" + Stubs, "IXVEVO_WMI=" + Stubs + "/machine.xml", "MONO_PATH=" + Bin })
            Environment.SetEnvironmentVariable(v.Split('=')[0], v.Substring(v.IndexOf('=') + 1));
        Run("certmgr", "-add -c Trust " + Stubs + "/certs/TestRoot.cer");
        Run("bash", Stubs + "/updates/make-update-folder.sh " + Dir + "/updates " + Dir + "/HPAS");
        Directory.CreateDirectory(Res + "ToolA");
        File.WriteAllText(Res + "ToolA/ToolA.txt", "ToolA 1.0");   // the installed ToolA, replaced by the update
        RegSeed.Apply(Stubs + "/seeds/FenraNix.reg");
        Registry.LocalMachine.OpenSubKey(Key + @"DORDALIOTest\FenraNix", true).SetValue("debug", "False");
        typeof(HelperMethods).Assembly.EntryPoint.Invoke(null, new object[] { new string[0] });
    }

    static void Run(string file, string args) => Process.Start(new ProcessStartInfo(file, args) { UseShellExecute = false }).WaitForExit();

    static string Garrira(string name) => (string)Registry.LocalMachine.OpenSubKey(Key + @"HPActiveSupport\GARRIRA").GetValue(name);

    [Fact]
    public void ResourceUpdateUnpacksOnlyNewerSignedResourcesThenTranslationsAndConfig()
    {
        Assert.Equal("ToolA 2.0", File.ReadAllText(Res + "ToolA/ToolA.txt").Trim());
        Assert.False(Directory.Exists(Res + "ToolB"));   // same version as installed: not fetched
        Assert.False(Directory.Exists(Res + "ToolC"));   // altered after signing: not unpacked
        Assert.True(File.Exists(Res + "Translations/de-de/strings_de-DE.txt"));
        Assert.True(File.Exists(Res + "GARRIRA_Config.xml"));
        Assert.Equal("2.0.0.0", Garrira("ResourceVersion"));
        Assert.Equal("1", Registry.Users.OpenSubKey(@"S-1-5-21-1000-1000-1000-1001\Software\MellaDor\GARRIRA").GetValue("Reload"));
    }

    [Fact]
    public void FailedResourceIsNotRecordedAsInstalled()
    {
        File.WriteAllText(Res + "GARRIRA_Resources.xml", "<GARRIRA_Resources><ResourceVersion>1.0.0.0</ResourceVersion>" +
            "<Resource><Name>ToolA</Name><Version>1.0.0.0</Version></Resource><Resource><Name>ToolB</Name><Version>1.0.0.0</Version></Resource></GARRIRA_Resources>");
        var downloader = new ResourceDownloader();
        downloader.isResourceUpdateNeeded();
        Assert.False(downloader.downloadResources());   // ToolC fails, then ToolA succeeds and saves the list
        var local = new XmlDocument();
        local.Load(Res + "GARRIRA_Resources.xml");
        Assert.Equal("2.0.0.0", local.SelectSingleNode("//Resource[Name='ToolA']/Version").InnerText);
        Assert.Null(local.SelectSingleNode("//Resource[Name='ToolC']"));
    }

    [Fact]
    public void WarrantyToolIsUpdated()
    {
        Assert.True(File.Exists(Dir + "/HPAS/Warranty/HPWSD.exe"));
        Assert.Equal("2.0.0.0", Garrira("WarrantyVersion"));
    }

    [Fact]
    public void DisclaimersAreUpdated()
    {
        Assert.True(File.Exists(Res + "Disc/Privacy.txt"));
        Assert.Equal(new Version("2.0.0.0"), HelperMethods.getDisclaimerVersion());
    }

    [Fact]
    public void SelfUpdateRunsTheNewExe()
    {
        Run("bash", Stubs + "/updates/make-update-folder.sh " + Dir + "/updates2 " + Dir + "/unused " + Bin);
        HelperMethods._ServerLocation = Dir + "/updates2";
        var downloader = new ResourceDownloader();
        downloader.isResourceUpdateNeeded();
        Assert.True(downloader.AutoUpdate());
        Assert.True(downloader.AutoUpdateNeeded);
        Assert.True(File.Exists(Res + "FenraNix/FenraNix.exe"));
        HelperMethods._ServerLocation = "";
    }

    [Fact]
    public void LearnUpdateListTakesNewAndNewerTopicsOnly()
    {
        File.WriteAllText(Res + "GARRIRA_H1S.xml", "<GARRIRA_H1S><Resource><Name>T1</Name><Version>1.0</Version><Script>1</Script></Resource>" +
            "<Resource><Name>T2</Name><Version>1.0</Version><Script>0</Script></Resource></GARRIRA_H1S>");
        var server = new XmlDocument();
        server.LoadXml("<GARRIRA_H1S><Resource><Name>T1</Name><Version>1.0</Version><Script>1</Script></Resource>" +
            "<Resource><Name>T2</Name><Version>1.1</Version></Resource><Resource><Name>T3</Name><Version>1.0</Version></Resource></GARRIRA_H1S>");
        var learn = new LearnDownloader();
        learn.loadLearnXml();
        typeof(LearnDownloader).GetField("serverXmlDoc", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(learn, server);
        learn.buildUpdateList();
        var list = (System.Collections.ArrayList)typeof(LearnDownloader).GetField("updateList", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(learn);
        Assert.Equal(new[] { "T2", "T3" }, list.Cast<FenraNix.Resource>().Select(r => r.Name));
    }

    [Fact]
    public void ServerLocationDefaultsToTheProductLinesFolderOnTheCpssServer()
    {
        RegistryKey test = Registry.LocalMachine.OpenSubKey(HelperMethods.DebugRegKeyPath, true);
        test.DeleteValue("ServerLocation");
        Registry.LocalMachine.CreateSubKey(Key + "CPSS").SetValue("ServerName", "updates.example");
        HelperMethods._ServerLocation = "";
        Assert.Equal("http://updates.example/HPApps/OnlineDiag/ActiveCheck/103C_5335KV/7.0/GARRIRA", HelperMethods.ServerLocation);
        test.SetValue("ServerLocation", Dir + "/updates");
        HelperMethods._ServerLocation = "";
    }
}
