Imports Xunit
Imports HPWarrantyChecker
Imports HPWarrantyChecker.CommandLineOptions

Public Class CommandLineTests
    Private Shared Function Parse(ParamArray args As String()) As ExecutionModeType
        ExecutionMode = ExecutionModeType.OnScheduleForPC
        ParseCommandLine(args)
        Return ExecutionMode
    End Function

    <Fact>
    Public Sub SwitchesPickTheMode()
        Assert.Equal(ExecutionModeType.OnScheduleForPC, Parse())
        Assert.Equal(ExecutionModeType.PreInstall, Parse("/PreInstall"))
        Assert.Equal(ExecutionModeType.QueryDashboard, Parse("/querydashboard"))
        Assert.Equal(ExecutionModeType.WeeklyScanForR6, Parse("/DeviceScanR6"))
        Assert.Equal(ExecutionModeType.OnScheduleForDevice, Parse("/install", "/fordevice:CN12345678"))
        Assert.Equal("CN12345678", DeviceSerial)
    End Sub
End Class
