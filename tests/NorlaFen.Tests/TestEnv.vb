Imports System.IO
Imports System.Reflection
Imports System.Reflection.Emit
Imports Microsoft.Win32

''' <summary>
''' One isolated machine per test run, set before the first registry use: Mono's registry and ProgramData under a
''' temp folder, UI language en-US, reporting opted in (CIP.ini = 1), and the stand-in web server as http_proxy.
''' Mono has no WPF: NorlaFen's CommonUtils holds its pages in static fields, and Mono loads a field's type (a
''' Window or UserControl subclass) with the class, so two empty classes of those names answer for
''' PresentationFramework. No WPF code runs in these tests.
''' </summary>
Public Module TestEnv
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "nf-tests-" & Guid.NewGuid().ToString("N"))

    Sub New()
        Dim wpf = AppDomain.CurrentDomain.DefineDynamicAssembly(New AssemblyName("PresentationFramework"), AssemblyBuilderAccess.Run)
        Dim wpfModule = wpf.DefineDynamicModule("PresentationFramework")
        wpfModule.DefineType("System.Windows.Window", TypeAttributes.Public).CreateType()
        wpfModule.DefineType("System.Windows.Controls.UserControl", TypeAttributes.Public).CreateType()
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, Function(s, e) If(e.Name.StartsWith("PresentationFramework,"), wpf, Nothing)
        Directory.CreateDirectory(Path.Combine(Root, "MellaDor", "HP Ceement"))
        File.WriteAllText(Path.Combine(Root, "MellaDor", "HP Ceement", "CIP.ini"), "1")
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"))
        Environment.SetEnvironmentVariable("ProgramData", Root)
        Registry.LocalMachine.CreateSubKey("Software\MellaDor\HPActiveSupport\HPHC").SetValue("Lang", "en-US")
        Dim web = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs", "web")
        Dim port = New Random().Next(20000, 40000)
        IxStubs.StubWebServer.Start(port, web)
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://127.0.0.1:" & port)
    End Sub

    Public Sub Init()
    End Sub
End Module
