using System;
using System.Diagnostics;
using System.IO;
using Microsoft.Win32;
using Xunit;
using ZalmeRa;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

// Registry: Mono's file store, moved to a folder of this run before the first registry use.
public class ZalmeRaTests : IDisposable
{
    static readonly string Reg = Path.Combine(Path.GetTempPath(), "zalmera-reg-" + Process.GetCurrentProcess().Id);
    static ZalmeRaTests() { Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Reg); }
    public void Dispose() { Registry.LocalMachine.DeleteSubKeyTree("Software", false); Program.gbu = ""; Program.TestMode = false; }

    static void Set(string key, string name, string value)
    {
        using (var k = Registry.LocalMachine.CreateSubKey(@"Software\" + key)) k.SetValue(name, value);
    }

    // Runs ZalmeRa.exe as the user would and returns the URL that reached Process.Start (Mono's process log).
    static string Launch(params string[] args)
    {
        var psi = new ProcessStartInfo("mono", "\"" + Path.Combine(AppContext.BaseDirectory, "ZalmeRa.exe") + "\" " + string.Join(" ", args))
        { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
        psi.EnvironmentVariables["MONO_REGISTRY_PATH"] = Reg;
        psi.EnvironmentVariables["IXVEVO_WMI"] = Path.Combine(Reg, "machine.xml");
        psi.EnvironmentVariables["MONO_LOG_LEVEL"] = "debug";
        psi.EnvironmentVariables["MONO_LOG_MASK"] = "io-layer-process";
        using (var p = Process.Start(psi))
        {
            string log = p.StandardOutput.ReadToEnd() + p.StandardError.ReadToEnd();
            p.WaitForExit();
            int i = log.IndexOf("http://redirector.example");
            if (i < 0) i = log.IndexOf("http://test.example");
            return i < 0 ? log : log.Substring(i).Split('\n')[0].Trim();
        }
    }

    [Fact]
    public void OpensRedirectorWithLocaleContextGbuAndNextUrl()
    {
        Set(@"Velvito-Calmelix\HPActiveSupport", "ProductLine", "103C_5335KV");
        Set(@"Velvito-Calmelix\HPActiveSupport\HPHC", "test_lang", "fr-ca");
        File.WriteAllText(Path.Combine(Reg, "machine.xml"), @"<machine><namespace name=""root\wmi""><object class=""MS_SystemInformation"">
            <p name=""SystemManufacturer"">Velvito-Calmelix</p><p name=""SystemSKU"">AB123A+X</p></object></namespace></machine>");
        Assert.Equal("http://redirector.example/helpandsupport/cpc/cpcRedirectorPage.asp?Brand=&Model=AB123A&Country=ca&Lang=fr"
            + "&ContextInfo=Tag&Source=DORDALIO&GBU=NPC&NextURL=http://n.example/x%3fl%3dfr-ca%26p%3dAB123A",
            Launch("\"http://n.example/x?l=%localeID%&p=%PROD_NUM%\"", "Tag"));
    }

    [Fact]
    public void TestModeTakesRedirectorProductNumberCountryAndGbuFromRegistry()
    {
        const string hpas = @"Wow6432Node\Velvito-Calmelix\HPActiveSupport";
        Set(hpas, "Version", "1");
        Set(hpas, "TestRedirectorURL", "http://test.example/r");
        Set(hpas, "SimulateProdNum", "AB123A#ABA");
        Set(hpas, "ProductLine", "103C_5335AN");
        Set(hpas + @"\HPHC", "test_lang", "de-at");
        Set(@"Wow6432Node\Velvito-Calmelix\CPSS\ActiveCheck", "debug", "true");
        Assert.Equal("http://test.example/r?Brand=&Model=AB123A&Country=at&Lang=de&ContextInfo=ExternalHDD&Source=DORDALIO&GBU=NPC&NextURL=",
            Launch());
    }

    [Fact]
    public void AnMapsToNpcOnlyInTestMode()
    {
        Set(@"Velvito-Calmelix\HPActiveSupport", "ProductLine", "103C_5335AN");
        Program.launchURL("", "x");
        Assert.Equal("", Program.gbu);
        Program.TestMode = true;
        Program.launchURL("", "x");
        Assert.Equal("NPC", Program.gbu);
    }

    [Fact]
    public void ProductLineCodeAndGbu()
    {
        Set(@"Velvito-Calmelix\HPActiveSupport", "ProductLine", "HP TouchSmart 300");
        Assert.Equal("6J", Program.ProductLine2LetterCode);
        Program.launchURL("", "x");
        Assert.Equal("CPC", Program.gbu);
        Set(@"Velvito-Calmelix\HPActiveSupport", "ProductLine", "103C_53");
        Assert.Equal("UN", Program.ProductLine2LetterCode);
    }

    [Theory]
    [InlineData("AB12?x=1", "AB12")]
    [InlineData("AB12#ABA", "AB12")]
    [InlineData("A+B C", "A")]
    [InlineData("#AB", "#AB")]
    public void ProductNumberIsCutAtReservedCharacter(string pn, string model) => Assert.Equal(model, Program.editedProdNum(pn));

    [Fact]
    public void LocaleFallsBackToUserLocationThenEnUs()
    {
        Assert.Equal("en-US", Program.getLocale());
        Set(@"Velvito-Calmelix\HPActiveSupport\HPHC", "test_lang", "False");
        Environment.SetEnvironmentVariable("IXVEVO_GEO", "de-AT"); // the user's location (kernel32 stand-in)
        Assert.Equal("de-at", Program.getLocale());
    }
}
