using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Threading;
using Hp.TouchSmart.SmartletShared;
using ResourceMonitorSmartletHelper;
using Xunit;

// Does the host's part: a panel recording the commands, the example's resource and data files in a smartlets folder.
public class SmartletTests : IControllerExtension, ISmartletSetting, IDisposable
{
    readonly List<string> Commands = new List<string>();
    readonly string Dir = Path.Combine(Path.GetTempPath(), "smartlets-" + Guid.NewGuid().ToString("N"));
    readonly Smartlet Plugin;
    public string ResFile => Path.Combine(Dir, "Smartlet.res.xml");

    public object ExecuteCmd(string cmd, object[] args)
    {
        lock (Commands) Commands.Add(cmd + " " + string.Join(" ", args));
        return null;
    }

    public SmartletTests()
    {
        Directory.CreateDirectory(Dir);
        foreach (var f in Directory.GetFiles(Path.Combine(AppContext.BaseDirectory, "example"))) File.Copy(f, Path.Combine(Dir, Path.GetFileName(f)));
        Environment.SetEnvironmentVariable("TS_SMARTLETPATH", Dir);
        Thread.CurrentThread.CurrentCulture = new CultureInfo("de-DE");
        File.WriteAllText(Path.Combine(Dir, "ResourceMeterData.xml"), File.ReadAllText(Path.Combine(Dir, "ResourceMeterData.xml")).Replace("42.5", "42,5"));
        Plugin = new Smartlet();
        Plugin.InitializeLifetimeService();
    }

    public void Dispose() => Directory.Delete(Dir, true);

    static void Pump(Func<bool> until)
    {
        var frame = new DispatcherFrame();
        var timer = new DispatcherTimer { Interval = TimeSpan.FromMilliseconds(100) };
        var stop = DateTime.Now.AddSeconds(10);
        timer.Tick += (s, e) => { if (until() || DateTime.Now > stop) { timer.Stop(); frame.Continue = false; } };
        timer.Start();
        Dispatcher.PushFrame(frame);
    }

    [Fact]
    public void RegisterSetsLabelsAndAnglesThenReChecksTheUpdateBox()
    {
        Assert.True(Plugin.Register(this, this));
        Pump(() => Commands.Count == 7);
        Assert.Equal(new[] {
            "SetValue txtMeterTitle Text Resource Meter", "SetValue cpu_Text Text CPU", "SetValue resourceMeter_freeMemory Text Free memory",
            "SetValue txtCPUAngle Text 42.5", "SetValue txtMemoryAngle Text 120", "SetValue chkUpdateMeters IsChecked False",
            "SetValue chkUpdateMeters IsChecked True" }, Commands);
    }

    [Fact]
    public void ChangedDataFileSendsNewAngles()
    {
        Plugin.Register(this, this);
        Thread.Sleep(1000);
        File.WriteAllText(Path.Combine(Dir, "ResourceMeterData.xml"), File.ReadAllText(Path.Combine(Dir, "ResourceMeterData.xml")).Replace("42,5", "90,25"));
        Pump(() => { lock (Commands) return Commands.Contains("SetValue txtCPUAngle Text 90.25"); });
        Assert.Contains("SetValue txtCPUAngle Text 90.25", Commands);
    }

    [Fact]
    public void IsActiveSendsTheState()
    {
        Plugin.Register(this, this);
        Commands.Clear();
        Plugin.IsActive = true;
        Plugin.IsActive = false;
        Assert.Equal(new[] { "state rootElement Active True", "state rootElement Inactive True" }, Commands);
    }
}
