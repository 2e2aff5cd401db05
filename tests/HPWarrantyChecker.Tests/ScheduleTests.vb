Imports System.IO
Imports Xunit
Imports HPWarrantyChecker

Public Class ScheduleTests
    Public Sub New()
        TestEnv.Init()
    End Sub

    ''' <summary>J1/J3/J5: a device's task is recorded under its own name and switch, read back as its next
    ''' reminder, and removed with the product's tasks.</summary>
    <Fact>
    Public Sub DeviceTaskIsRegisteredReadAndRemoved()
        Dim dev = TestEnv.PrinterWith("CNTASKS001", Today.AddYears(-1), Today.AddYears(1))
        Dim due = Today.AddDays(30).AddHours(9)
        Assert.True(TaskCreator.RegisterTask(Common.WarrantyTaskName(dev), "Reminder task", Common.WarrantyTaskSwitch(dev), Nothing, due))
        Assert.Equal(due, dev.NextScheduledTaskDate)
        Dim recorded = File.ReadAllText(Path.Combine(Environment.GetEnvironmentVariable("IXRUN"), "Tasks", "MellaDor", "IXVEVO Support Assistant", "WarrantyChecker_CNTASKS001.xml"))
        Assert.Contains("/fordevice:CNTASKS001", recorded)

        dev.RemoveTasks()
        Assert.Equal(1, dev.NextScheduledTaskDate.Year)
    End Sub

    <Fact>
    Public Sub CountryLookups()
        Assert.Equal("EMEA", LangCountry.GetRegion("DE"))
        Assert.Equal("WW", LangCountry.GetRegion("ZA"))
        Assert.Equal("es-ES", LangCountry.getLangCountryCodeForTranslationXML("MX", "en"))
        Assert.Equal("Deutschland", LangCountry.GetLocalizedCountryName("DE", "de"))
        Assert.Equal("Canada", LangCountry.GetLocalizedCountryName("CA", "xx"))
    End Sub

    ''' <summary>J5: the scan lists the vendor's monitors from WMI (serial cut to 10) as attached devices.</summary>
    <Fact>
    Public Sub DeviceScanFindsVendorMonitors()
        ' WMI pads each array with zero codes.
        Dim codes = Function(s As String) String.Join("", s.Select(Function(c) "<v>" & AscW(c) & "</v>")) & "<v>0</v><v>0</v>"
        Dim machine = Path.Combine(TestEnv.Root, "machine.xml")
        File.WriteAllText(machine, "<machine><namespace name=""root\wmi""><object class=""WmiMonitorID"">" &
            "<p name=""ManufacturerName"" type=""uint16[]"">" & codes("HWP") & "</p><p name=""SerialNumberID"" type=""uint16[]"">" & codes("CNMON12345XY") & "</p>" &
            "<p name=""UserFriendlyName"" type=""uint16[]"">" & codes("Test Monitor") & "</p><p name=""YearOfManufacture"" type=""uint16"">2024</p>" &
            "<p name=""WeekOfManufacture"" type=""uint8"">10</p></object></namespace></machine>")
        Environment.SetEnvironmentVariable("IXVEVO_WMI", machine)
        Dim found As Collection = Nothing
        DeviceEnumerator.GetAttachedProductsListFromDeviceScan(TestEnv.Root, found)
        Dim monitor As AttachedDevice = found("CNMON12345")
        Assert.Equal("MON", monitor.ProductLineGroup)
        Assert.Equal(New Date(2024, 1, 1).AddDays(70), monitor.MFGDate)
    End Sub
End Class

Public Class SimulationTests
    ''' <summary>J13: the registry's simulation values stand in for the PC's WMI identity.</summary>
    <Fact>
    Public Sub SimulatedPcIdentity()
        TestEnv.Init()
        Dim key = Common.WarrantyChecerRegKey
        key.SetValue("SimulateSKU", "B2C55AA")
        key.SetValue("SimulateSerial", "CZC9999999")
        key.SetValue("SimulateProductLineCode", "KV")
        Try
            Dim pc As New ComputerProduct()
            Assert.True(pc.IsSimulatedSKU)
            Assert.Equal("B2C55AA", pc.ProductNumber)
            Assert.Equal("CZC9999999", pc.SerialNumber)
            Assert.Equal("NPC", pc.ProductLineGroup)
            Assert.True(pc.IsEligbleForOffers())
        Finally
            For Each v In {"SimulateSKU", "SimulateSerial", "SimulateProductLineCode"}
                key.DeleteValue(v)
            Next
        End Try
    End Sub
End Class
