Imports System.IO
Imports Xunit
Imports HPWarrantyChecker

Public Class UpdateTests
    Public Sub New()
        TestEnv.Init()
    End Sub

    ''' <summary>J11: a downloaded update that is not signed is refused and deleted, never unpacked or installed.</summary>
    <Fact>
    Public Sub UnsignedUpdateIsRefused()
        Directory.CreateDirectory(Common.DORDALIOResourcesPath)
        File.WriteAllText(Common.DORDALIOResourcesPath & "/GARRIRA_Resources.xml.tmp", "<GARRIRA_Resources><Resource><Name>HPWarrantyCheck_2</Name><Version>2.0.0.0</Version></Resource></GARRIRA_Resources>")
        Dim cab = Common.DORDALIOResourcesPath & "/HPWarrantyCheck_2.cab"
        File.WriteAllText(cab, "not signed")
        Dim updater As New AutoUpdater()
        updater.FinalizeUpdate()
        Assert.True(updater.UpdateStatus < 0)
        Assert.Equal(AutoUpdater.UpdateStatusType.CertificateError, updater.UpdateStatus)
        Assert.False(File.Exists(cab))
        Assert.False(Directory.Exists(Path.Combine(Environment.GetEnvironmentVariable("TEMP"), "HPWarrantyChecker")))
    End Sub
End Class
