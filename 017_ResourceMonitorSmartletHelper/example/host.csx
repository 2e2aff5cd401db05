// README example for 017: the panel host's part, for Mono's C# shell, from the repository root:
//   source stubs/env.sh
//   csharp -r:WindowsBase -r:017_ResourceMonitorSmartletHelper/src/bin/Debug/net48/Hp.TouchSmart.SmartletShared.dll \
//     017_ResourceMonitorSmartletHelper/example/host.csx
// It loads the plug-in, finds its [ExtensionsEntry] class, gives it this folder's resource and data files (copied to
// $IXRUN/Smartlets), prints each command it sends to the panel, then changes the data file once.
using System.IO; using System.Reflection; using System.Windows.Threading; using Hp.TouchSmart.SmartletShared;
class Panel : MarshalByRefObject, IControllerExtension {
  public object ExecuteCmd(string cmd, object[] args) { Console.WriteLine("panel <- " + cmd + " " + string.Join(" ", args)); return null; }
}
class Setting : ISmartletSetting { public string ResFile { get; set; } }
var dir = Path.Combine(Environment.GetEnvironmentVariable("IXRUN"), "Smartlets"); var made = Directory.CreateDirectory(dir);
foreach (var f in Directory.GetFiles("017_ResourceMonitorSmartletHelper/example", "*.xml")) File.Copy(f, Path.Combine(dir, Path.GetFileName(f)), true);
Environment.SetEnvironmentVariable("TS_SMARTLETPATH", dir);
var plugin = Assembly.LoadFrom("017_ResourceMonitorSmartletHelper/src/bin/Debug/net48/ResourceMonitorSmartletHelper.dll");
var type = plugin.GetTypes().First(t => t.GetCustomAttributes(typeof(ExtensionsEntryAttribute), false).Length > 0);
var smartlet = (IExternalLibrary)Activator.CreateInstance(type);
Console.WriteLine("host: " + type + " InitializeLifetimeService -> " + (((MarshalByRefObject)smartlet).InitializeLifetimeService() ?? "null (infinite lease)"));
Console.WriteLine("host: Register -> " + smartlet.Register(new Panel(), new Setting { ResFile = Path.Combine(dir, "Smartlet.res.xml") }));
Console.WriteLine("host: IsActive = true"); smartlet.IsActive = true;
object cmd = "refresh"; Console.WriteLine("host: Execute(\"refresh\")"); smartlet.Execute(ref cmd);
var step = 0; var frame = new DispatcherFrame();
var clock = new DispatcherTimer { Interval = TimeSpan.FromSeconds(2) };
clock.Tick += (s, e) => {
  if (step++ == 0) { Console.WriteLine("host: data file changed (CPU 90.25, memory 200)");
    File.WriteAllText(Path.Combine(dir, "ResourceMeterData.xml"), File.ReadAllText(Path.Combine(dir, "ResourceMeterData.xml")).Replace("42.5", "90.25").Replace(">120<", ">200<")); }
  else { clock.Stop(); Console.WriteLine("host: Unregister"); smartlet.Unregister(); frame.Continue = false; } };
clock.Start(); Dispatcher.PushFrame(frame);
