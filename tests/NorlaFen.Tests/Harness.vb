Imports NorlaFen.NorlaFen.Models
Imports Microsoft.Win32
Public Module Harness
    Public Sub Main(args As String())
        TestEnv.Init()
        Dbg()
    End Sub
    Private Sub Dbg()
        debugLog.appDataFolder = "/tmp/nfdbg"
        debugLog.isDebug = True
        Dim key = Registry.CurrentUser.CreateSubKey("Software\MellaDor\NorlaFen")
        key.SetValue("SimulateError1", "110")
        key.SetValue("SimulateError2", "130")
        key.SetValue("NoDelayRepair", "True")
        Dim nd As New NetworkDiag
        Dim f = GetType(NetworkDiag).GetField("_networkCheckCurrentUserKey", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(nd)
        Console.WriteLine("key=" & If(f Is Nothing, "null", CStr(f.GetValue("SimulateError1", "none"))))
        nd.RunScan()
        Console.WriteLine("sim=" & nd.SimulateError & " conn=" & nd.IsConnected & " causes=" & nd.RootCauses.Count)
        For Each rc In nd.RootCauses
            Console.WriteLine(rc.HPResultCode & " " & rc.DisplayTitle & " / " & rc.HPDescription)
            For Each r In rc.Repairs
                Console.WriteLine("  " & r.DisplayDescription & " " & r.RepairType.ToString & " att=" & r.RepairAttempted & " ok=" & r.RepairSucceeded & " app=" & r.RepairApplicable)
            Next
        Next
    End Sub
End Module
