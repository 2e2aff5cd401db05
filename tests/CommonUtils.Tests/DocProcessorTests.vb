Imports System.IO
Imports System.Linq
Imports System.Xml
Imports CommonUtils
Imports Microsoft.Win32
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Runs the README example's catalogue (copied beside the tests) in a fresh folder per test. The registry (Mono's
' file store) and the WMI description are folders/files of this run, set before their first use.
Public Class DocProcessorTests
    Implements IDisposable
    Private Shared ReadOnly Tmp As String = Path.Combine(Path.GetTempPath(), "commonutils-" & Process.GetCurrentProcess().Id)
    Private ReadOnly Dir As String = Path.Combine(Tmp, Guid.NewGuid().ToString("N"))

    Shared Sub New()
        Directory.CreateDirectory(Tmp)
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Tmp, "registry"))
        Environment.SetEnvironmentVariable("IXVEVO_WMI", Path.Combine(Tmp, "machine.xml"))
        File.WriteAllText(Path.Combine(Tmp, "machine.xml"), "<machine><namespace name=""root\wmi""><object class=""MS_SystemInformation""><p name=""SystemFamily"">103C_5335KV Pavilion</p></object></namespace></machine>")
    End Sub

    Public Sub New()
        Dim ex = Path.Combine(AppContext.BaseDirectory, "example")
        For Each f In Directory.GetFiles(ex, "*", SearchOption.AllDirectories)
            Directory.CreateDirectory(Path.GetDirectoryName(Dir & f.Substring(ex.Length)))
            File.Copy(f, Dir & f.Substring(ex.Length))
        Next
        DocUtils.appDocumentsPath = Dir & "/Documents/"
        DocUtils.eDocsTargetDocumentsFolder = Dir & "/Target/"
        DocProcessor.rStonePostIni = New INIUtils.IniFile(Dir & "/post.ini")
        DocProcessor.productLine = "KV" : DocProcessor.countryOptionCode = "ABA" : DocProcessor.langCountryCode = "es-us"
        DocProcessor.supportedLangs = INIUtils.getSupportedLangs(Dir & "/LanguageSettings.ini", "ABA")
        DocProcessor.copiedDocsList = "" : DocProcessor.removedDocsList = ""
        DocProcessor.eDocLaunchOnly = False : DocProcessor.deleteNonRegionFilesAfterCooking = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Dir, True)
    End Sub

    ' The caller's loop: each docType of the catalogue whose product line fits.
    Private Function Run() As List(Of DocProcessor)
        Dim catalogue As New XmlDocument
        catalogue.Load(Dir & "/catalogue.xml")
        Dim done As New List(Of DocProcessor)
        For Each node As XmlNode In catalogue.SelectNodes("//docType")
            Dim p As New DocProcessor(node)
            If p.gbuMatch Then p.ProcessAndMatch() : done.Add(p)
        Next
        Return done
    End Function

    <Fact>
    Public Sub CollectSystemConfigsReadsPostIniProductLineAndLanguages()
        Registry.SetValue("HKEY_USERS\.DEFAULT\Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\HP\HPQware", "RStonePost", Dir & "/post.ini")
        DocProcessor.languageSettingsIniPath = Dir & "/LanguageSettings.ini"
        DocProcessor.productLine = "" : DocProcessor.countryOptionCode = "" : DocProcessor.supportedLangs = Nothing
        Environment.SetEnvironmentVariable("IXVEVO_GEO", "fr-CA") ' the user's location (kernel32 stand-in)
        DocProcessor.CollectSystemConfigs()
        Assert.Equal("fr-ca", DocProcessor.langCountryCode)
        Assert.Equal("KV", DocProcessor.productLine)
        Assert.Equal("ABA", DocProcessor.countryOptionCode)
        Assert.Equal({"en-us", "es-us"}, DocProcessor.supportedLangs.Cast(Of String)())
        Assert.Equal("1", DocProcessor.rStonePostIni.GetKeyValue("", "TVTUNER"))
    End Sub

    <Fact>
    Public Sub SetupCopiesTheMatchingDocuments()
        Run()
        Assert.Equal("ug_en.pdf, warranty_us.pdf, tvtuner.pdf", DocProcessor.copiedDocsList)
        Assert.True(File.Exists(Dir & "/Target/UG\ug_en.pdf"))
        Assert.False(File.Exists(Dir & "/Target/UG\ug_fr.pdf"))
    End Sub

    <Fact>
    Public Sub LaunchOnlyFallsBackToEnglishWithoutCopying()
        DocProcessor.eDocLaunchOnly = True
        Dim ug = Run()(0)
        Assert.Equal("ug_en.pdf", ug.matchingEnglishDocument)
        Assert.Equal(0, ug.matchingDocuments.Count)
        Assert.Equal("", DocProcessor.copiedDocsList)
        Assert.False(Directory.Exists(Dir & "/Target"))
    End Sub

    <Fact>
    Public Sub CookingDeletesOnlyOtherLanguages()
        DocProcessor.deleteNonRegionFilesAfterCooking = True
        Run()
        Assert.Equal("ug_fr.pdf", DocProcessor.removedDocsList)
        Assert.False(File.Exists(Dir & "/Documents/ug_fr.pdf"))
        Assert.True(File.Exists(Dir & "/Documents/warranty_ca.pdf"))
    End Sub

    <Theory>
    <InlineData(1, "TVTUNER&&SKU_TV2", "1", True)>
    <InlineData(1, "TVTUNER&&LANGUAGECODE", "1", False)>
    <InlineData(1, "LANGUAGECODE||TVTUNER", "1", True)>
    <InlineData(2, "HKEY_LOCAL_MACHINE\SOFTWARE\CommonUtilsTest\Board", "X1", True)>
    <InlineData(3, "{dir}/Documents/ug_en.pdf", "", True)>
    <InlineData(3, "{dir}/Documents/none.pdf", "True", False)>
    <InlineData(4, "/bin/false", "1", True)>
    Public Sub SkuDetections(type As Integer, name As String, value As String, expected As Boolean)
        Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\CommonUtilsTest", "Board", "X1")
        Dim doc As New XmlDocument
        doc.LoadXml("<document><skus><sku><detection Type=""" & type & """><name/><value/></detection></sku></skus></document>")
        doc.SelectSingleNode("//name").InnerText = name.Replace("{dir}", Dir)
        doc.SelectSingleNode("//value").InnerText = value
        Assert.Equal(expected, DocUtils.isSkuMatchPresent(doc.DocumentElement, DocProcessor.rStonePostIni))
    End Sub

    ' The log folder C:\SYSTEM.SAV\LOGS is taken relative to the current folder here (MONO_IOMAP maps it to C:/…).
    <Fact>
    Public Sub InitLogAndEndLogWriteTheBanners()
        Dim cwd = Directory.GetCurrentDirectory(), logs = Path.Combine(Tmp, "logs")
        Directory.CreateDirectory(logs & "/C:/SYSTEM.SAV/LOGS")
        Directory.SetCurrentDirectory(logs)
        Try
            DocUtils.initLog() : DocUtils.endLog()
        Finally
            Directory.SetCurrentDirectory(cwd) : debugLog.isDebug = False
        End Try
        Dim log = File.ReadAllText(Directory.GetFiles(logs, "*.log", SearchOption.AllDirectories).Single())
        Assert.Contains("began at", log)
        Assert.Contains("complete at", log)
    End Sub

    <Fact>
    Public Sub PartNumberAndSize()
        Assert.Equal("12345", DocUtils.getShortPartNumber("12.34-56"))
        Assert.Equal("1.5 MB", General.FormatSize(1500))
    End Sub
End Class
