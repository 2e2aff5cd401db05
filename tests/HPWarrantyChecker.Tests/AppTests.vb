Imports System.IO
Imports Xunit
Imports HPWarrantyChecker
Imports HPWarrantyChecker.warrantyInfo

''' <summary>The decisions of Application (MainLogic and the reminder's choices), on its WPF-free methods.</summary>
Public Class AppTests
    ''' <summary>J3/J12: a termination reason becomes its code, which the metrics report at exit.</summary>
    <Fact>
    Public Sub TerminationReasonIsCodedAndReported()
        Dim app = TestEnv.App()
        Dim dev = TestEnv.PrinterWith("CNREASON01", Today.AddYears(-1), Today.AddYears(1))
        TestEnv.Invoke(app, "TerminateWarrantyForProduct", "Country: US", dev)
        Assert.True(dev.IsTerminated)
        Assert.Equal(5, dev.TerminationCode)

        app.CurrentProduct = dev
        app.MetricsObj = New UsageMetrics()
        TestEnv.Invoke(app, "PostMetrics")
        Assert.Contains("33:5", app.MetricsObj.GetData(""))
    End Sub

    ''' <summary>J3: the timing rules postpone a monitor past its end date to a future campaign ("Past expiry").</summary>
    <Fact>
    Public Sub MonitorPastExpiryIsPostponed()
        Dim app = TestEnv.App()
        Dim mon = TestEnv.PrinterWith("CNMONPAST1", Today.AddDays(-400), Today.AddDays(-35), group:="MON")
        app.CurrentProduct = mon
        Assert.Equal("postpone", TestEnv.Invoke(app, "ExpireOnTimingLogic", False, True))
        Assert.Equal(11, mon.PostponeCode)
        Assert.True(mon.NextScheduledTaskDate > Now.AddDays(29))
    End Sub

    ''' <summary>J10/J6: "remind me in 30 days" takes a terminated product up again, with its task 30 days out.</summary>
    <Fact>
    Public Sub RemindIn30ResumesTheProduct()
        Dim app = TestEnv.App()
        Dim dev = TestEnv.PrinterWith("CNREMIND01", Today.AddDays(-100), Today.AddDays(265))
        dev.IsTerminated = True
        app.SetUserReminder(UserOptions.RemindMeIn30, dev)
        Assert.False(dev.IsTerminated)
        Assert.Equal("Usr", dev.ResurrectionCode)
        Assert.Equal(Today.AddDays(30), dev.NextScheduledTaskDate.Date)
    End Sub

    ''' <summary>J5: a device's first task keeps the buffer (7 days in warranty) from the tasks already set.</summary>
    <Fact>
    Public Sub DeviceTaskKeepsTheBuffer()
        Dim app = TestEnv.App()
        Dim pc As New ComputerProduct()
        pc.AttachedProducts = New Collection
        app.ComputerProductInst = pc
        Dim other = TestEnv.PrinterWith("CNBUFFER01", Today.AddYears(-1), Today.AddYears(1))
        pc.AttachedProducts.Add(other)
        TaskCreator.RegisterTask(Common.WarrantyTaskName(other), "Reminder task", Common.WarrantyTaskSwitch(other), Nothing, Now.AddDays(1))
        Dim due As Date = TestEnv.Invoke(app, "GetNextLegitimateDateTimeForProduct", TestEnv.PrinterWith("CNBUFFER02", Today.AddYears(-1), Today.AddYears(1)), Nothing)
        Assert.Equal(Today.AddDays(8), due.Date)
    End Sub

    ''' <summary>J7 (/querydashboard): the dashboard applies (exit code 0) once an attached device has entitlement data.</summary>
    <Fact>
    Public Sub DashboardNeedsADeviceWithEntitlement()
        Dim app = TestEnv.App()
        Dim pc As New ComputerProduct()
        pc.AttachedProducts = New Collection
        app.ComputerProductInst = pc
        Assert.False(TestEnv.Invoke(app, "IsDashboardApplicable"))
        pc.AttachedProducts.Add(TestEnv.PrinterWith("CNDASH0001", Today.AddYears(-1), Today.AddYears(1)))
        Assert.True(TestEnv.Invoke(app, "IsDashboardApplicable"))
    End Sub

    ''' <summary>J2: pre-install also registers the weekly device scan, which starts the checker with /DeviceScanR6.</summary>
    <Fact>
    Public Sub WeeklyDeviceScanTask()
        TestEnv.Invoke(TestEnv.App(), "RegisterWeeklyDeviceScan")
        Assert.True(Common.IsWeeklyScanEnabled)
        Assert.Contains("/DeviceScanR6", File.ReadAllText(Path.Combine(TestEnv.Root, "Tasks", "MellaDor", "IXVEVO Support Assistant", "WarrantyChecker_DeviceScan.xml")))
    End Sub
End Class
