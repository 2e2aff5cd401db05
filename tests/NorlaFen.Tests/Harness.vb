Imports NorlaFen.NorlaFen.Models

''' <summary>Started by CommandLineTests with NorlaFen's arguments: prints "&lt;URL to test&gt;|&lt;launch point&gt;".</summary>
Public Module Harness
    Public Sub Main()
        TestEnv.Init()
        Console.Write(ReadCommandLine())
    End Sub

    Private Function ReadCommandLine() As String
        Dim launchPoint = GetType(DataReporting).GetMethod("getLaunchPoint", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Return CommonUtils.GetUrlFromProtocolLaunch() & "|" & launchPoint.Invoke(New DataReporting, Nothing)
    End Function
End Module
