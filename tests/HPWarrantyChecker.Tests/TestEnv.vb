Imports System.IO
Imports Microsoft.Win32
Imports HPWarrantyChecker

''' <summary>
''' One isolated machine per test run: Mono's registry, TEMP, the task folder and the framework folder under a fresh
''' temp directory, set before the first registry use. The WarrantyChecker key is created as /install does.
''' </summary>
Public Module TestEnv
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "wc-tests-" & Guid.NewGuid().ToString("N"))
    Private ready As Boolean

    Public Sub Init()
        SyncLock Root
            If ready Then Return
            ready = True
            Directory.CreateDirectory(Root)
            For Each v In {"MONO_REGISTRY_PATH|registry", "TEMP|Temp", "IXRUN|", "XDG_DATA_HOME|LocalAppData"}
                Dim p = Path.Combine(Root, v.Split("|"c)(1))
                Directory.CreateDirectory(p)
                Environment.SetEnvironmentVariable(v.Split("|"c)(0), p)
            Next
            Environment.SetEnvironmentVariable("IXVEVO_GEO", "en-US")
            Registry.Users.CreateSubKey("S-1-5-18\Control Panel\International\Geo").SetValue("Nation", "244")
            Dim hpas = Registry.LocalMachine.CreateSubKey("Software\" & If(IntPtr.Size = 8, "Wow6432Node\", "") & "MellaDor\HPActiveSupport")
            hpas.SetValue("Path", Path.Combine(Root, "HPAS"))
            Common.SetRegKeyPaths(True, "", False)
            ComputerProduct.CountryCode = "US"
            ComputerProduct.Region = "NA"
        End SyncLock
    End Sub

    ''' <summary>A printer whose entitlement reply (the tool's XML) is the given file content; Nothing = no reply.</summary>
    Public Function PrinterWith(serial As String, start As Date, [end] As Date, Optional carePack As Boolean = False, Optional group As String = "PRN") As AttachedDevice
        Init()
        Dim dir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "MellaDor", "IXVEVO Support Framework", "Warranty")
        Directory.CreateDirectory(dir)
        File.WriteAllText(Path.Combine(dir, serial & ".xml"), "<EsReply><EsHeader><Warnings/></EsHeader><CombinedUnitEntitlement>" &
            "<OverallWarrantyStartDate>" & start.ToString("yyyy-MM-dd") & "</OverallWarrantyStartDate><OverallWarrantyEndDate>" & [end].ToString("yyyy-MM-dd") & "</OverallWarrantyEndDate>" &
            If(carePack, "<ActiveContractEntitlement>true</ActiveContractEntitlement><Contract><SvcProductType>HS</SvcProductType></Contract>", "") & "</CombinedUnitEntitlement></EsReply>")
        Return New AttachedDevice(group, "CZ123A", serial, "Test Printer")
    End Function

    ''' <summary>The checker's Application, not started (WPF does not run here), for its WPF-free methods.</summary>
    Public Function App() As Object
        Init()
        Return Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(Application))
    End Function

    Public Function Invoke(app As Object, name As String, ParamArray args As Object()) As Object
        Return GetType(Application).GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(app, args)
    End Function
End Module
