Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' One isolated machine per test run, set before the first registry use: Mono's registry and ProgramData under a
''' temp folder, UI language en-US, reporting opted in (CIP.ini = 1), the test root trusted (for the signed
''' NorlaFen.exe), a route table with a default route for the network stand-in (the machine's may have none), the
''' sample machine for WMI and that stand-in (stubs/machine.xml), and the stand-in web server on a free port as
''' http_proxy.
''' </summary>
Public Module TestEnv
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "nf-tests-" & Guid.NewGuid().ToString("N"))

    Sub New()
        Directory.CreateDirectory(Path.Combine(Root, "MellaDor", "HP Ceement"))
        File.WriteAllText(Path.Combine(Root, "MellaDor", "HP Ceement", "CIP.ini"), "1")
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"))
        Environment.SetEnvironmentVariable("ProgramData", Root)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Root, "config"))
        File.WriteAllText(Path.Combine(Root, "route"), "Iface Destination Gateway Flags" & vbLf & "eth0 00000000 0100000A 0003" & vbLf)
        Environment.SetEnvironmentVariable("IXVEVO_ROUTES", Path.Combine(Root, "route"))
        Dim stubs = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs")
        Environment.SetEnvironmentVariable("IXVEVO_WMI", Path.Combine(stubs, "machine.xml"))
        Dim certmgr = Process.Start(New ProcessStartInfo("certmgr", "-add -c Trust """ & Path.Combine(stubs, "certs", "TestRoot.cer") & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        certmgr.StandardOutput.ReadToEnd()
        Registry.LocalMachine.CreateSubKey("Software\MellaDor\HPActiveSupport\HPHC").SetValue("Lang", "en-US")
        Dim port = FreePort()
        IxStubs.StubWebServer.Start(port, Path.Combine(stubs, "web"))
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://127.0.0.1:" & port)
    End Sub

    Public Sub Init()
    End Sub

    ''' <summary>A port of this machine that nothing listens on.</summary>
    Public Function FreePort() As Integer
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
    End Function
End Module
