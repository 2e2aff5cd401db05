Imports System.Windows.Threading
Imports IXVEVO.SupportFramework.UI.Navigation
Imports NorlaFen.NorlaFen.Models
Imports NorlaFen.NorlaFen.ViewModels

''' <summary>Started by the tests with NorlaFen's arguments: prints "&lt;URL to test&gt;|&lt;launch point&gt;", or, when
''' the last argument is "recheck", the causes and step states of a test page and of the page after a Recheck.</summary>
Public Module Harness
    Public Sub Main()
        Dim stdout = Console.Out
        ' The stand-in web server logs its requests there.
        Console.SetOut(IO.TextWriter.Null)
        TestEnv.Init()
        stdout.Write(If(Environment.GetCommandLineArgs().Last() = "recheck", TestPageAndRecheck(), ReadCommandLine()))
    End Sub

    Private Function ReadCommandLine() As String
        Dim launchPoint = GetType(DataReporting).GetMethod("getLaunchPoint", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Return CommonUtils.GetUrlFromProtocolLaunch() & "|" & launchPoint.Invoke(New DataReporting, Nothing)
    End Function

    ''' <summary>As the window does: a test page, then Recheck (GetTestRunningPage(True) resets the causes and makes a
    ''' new page, whose XAML creates its TestRunningVM); each page runs until it turns to Results.</summary>
    Private Function TestPageAndRecheck() As String
        Dim first = RunTestPage()
        CommonUtils.NetworkCheckObj.ResetCauses()
        Return first & "|" & RunTestPage()
    End Function

    Private Function RunTestPage() As String
        Dim page As New TestRunningVM
        Dim frame As New DispatcherFrame
        Dim toResults As EventHandler = Sub() frame.Continue = False
        AddHandler Navigator.NavigationUpdated, toResults
        Try
            Dispatcher.PushFrame(frame)
        Catch ex As Reflection.TargetInvocationException
            ' Under Mono the Results page cannot be built (no WPF): the turn to it ends here.
        End Try
        RemoveHandler Navigator.NavigationUpdated, toResults
        Return String.Join(",", CommonUtils.NetworkCheckObj.RootCauses.Select(Function(rc) rc.HPResultCode)) & " " & String.Join(",", page.Steps.Select(Function(s) s.Status))
    End Function
End Module
