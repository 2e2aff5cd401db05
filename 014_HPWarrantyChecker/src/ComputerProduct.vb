' Models the local computer as a warranty-tracked product and keeps the collection of its attached
' devices alongside it. Construction runs a fixed pipeline: refresh the shared language and
' country codes, load stored values, apply simulation overrides from arguments or the registry,
' and query WMI for SKU, BIOS serial and model name unless a simulation is active. It then
' initialises warranty details and finally reloads the attached devices from the registry cache,
' sorted by warranty end date. The language, country and OOBE country codes are shared by all
' instances and refreshed by each Init, and their properties also fill them on first read while
' empty. UpdateWarrantyDatesForAllProducts then recalculates warranty for the computer and every
' attached device together.
Imports HPWarrantyChecker.Common
Imports Microsoft.Win32
Imports System.DateTime
Imports System.ComponentModel
Imports System.IO
Imports System.Management

Public Class ComputerProduct : Inherits GenericProductBase

    ''' <summary>
    ''' Shared backing fields that UpdateLangCountry fills together in one pass, so reading any one
    ''' of them while empty refreshes all of them.
    ''' </summary>
    Private Shared m_CountryCode As String
    Private Shared m_OOBECountryCode As String
    Private Shared m_LanguageCode As String
    Public Shared Region As String
    ''' <summary>
    ''' Set by simulation overrides in SimulateSKUSerials or by the four-argument constructor; when
    ''' it is set during Init, the WMI lookup is skipped so the simulated values stay.
    ''' </summary>
    Public IsSimulatedSKU As Boolean = False
    ''' <summary>
    ''' Attached devices keyed by serial number; RefreshProductsList replaces the whole collection
    ''' and ReorderProductsListBasedonDates reorders it in place.
    ''' </summary>
    Public AttachedProducts As Microsoft.VisualBasic.Collection
    ''' <summary>
    ''' Assigning an empty string does not stick: the next read finds it empty and recomputes all
    ''' the codes.
    ''' </summary>
    Public Shared Property CountryCode() As String
        Get
            If String.IsNullOrEmpty(m_CountryCode) Then UpdateLangCountry()
            Return m_CountryCode
        End Get
        Set(ByVal Value As String)
            m_CountryCode = Value
        End Set
    End Property
    Public Shared Property OOBECountryCode() As String
        Get
            If String.IsNullOrEmpty(m_OOBECountryCode) Then UpdateLangCountry()
            Return m_OOBECountryCode
        End Get
        Set(ByVal Value As String)
            m_OOBECountryCode = Value
        End Set
    End Property

    Public Shared Property LanguageCode() As String
        Get
            If String.IsNullOrEmpty(m_LanguageCode) Then UpdateLangCountry()
            Return m_LanguageCode
        End Get
        Set(ByVal Value As String)
            m_LanguageCode = Value
        End Set
    End Property
    ''' <summary>
    ''' Fallback base warranty length that the four-argument constructor applies when no real period
    ''' is known.
    ''' </summary>
    Public Overrides ReadOnly Property AssumedBaseWarrantyPeriod() As Integer
        Get
            Return 2
        End Get
    End Property
    ''' <summary>
    ''' Order matters here. Simulation overrides are applied before WMI so an active override
    ''' suppresses the hardware query, warranty details are set up only after the product number and
    ''' serial are settled, and the attached list is built last.
    ''' </summary>
    Private Sub Init()
        If Not (Common.WarrantyChecerRegKey Is Nothing) Then
            ProductRegistryKey = Common.WarrantyChecerRegKey
        End If
        UpdateLangCountry()
        PopulateFromRegistry()
        SimulateSKUSerials()
        If Not IsSimulatedSKU Then
            RetrieveSystemInfo()
        End If
        InitWarrantyAndProductDetails()
        RefreshProductsList()
    End Sub
    Public Sub New()
        MyBase.New()
        Init()
    End Sub
    ''' <summary>
    ''' The supplied warranty object is stored before Init so it is already in place when the
    ''' initialisation steps run.
    ''' </summary>
    Public Sub New(ByRef warrantyRef As warrantyInfo)
        MyBase.New()
        m_warrantyInfo = warrantyRef
        Init()
    End Sub
    ''' <summary>
    ''' Builds a product from supplied identifiers without calling Init, so no WMI query, language
    ''' refresh or attached-device list takes place, and the assumed base warranty is applied
    ''' instead.
    ''' </summary>
    Public Sub New(ByVal pLineGroup As String, ByVal pNumber As String, ByVal sNumber As String, ByVal sModel As String)
        MyBase.New()
        If Not (Common.WarrantyChecerRegKey Is Nothing) Then
            ProductRegistryKey = Common.WarrantyChecerRegKey
        End If

        m_ProductLineGroup = pLineGroup
        ' Drops everything from the first '#', so 'ABC123#XYZ' becomes 'ABC123'; a '#' at index 0
        ' is left in place because the test needs i > 0.
        Dim i As Integer = pNumber.IndexOf("#")
        If i > 0 Then pNumber = pNumber.Substring(0, i)
        m_ProductNumber = pNumber
        m_SerialNumber = sNumber
        m_ProductName = sModel

        BaseWarrantyPeriod = AssumedBaseWarrantyPeriod
        UsingAssumedBaseWarranty = True
        IsSimulatedSKU = True
    End Sub

    ''' <summary>
    ''' Explicit arguments win, and an empty argument falls back to the matching registry value; any
    ''' non-empty result marks the product as simulated.
    ''' </summary>
    Public Sub SimulateSKUSerials(Optional ByVal simulateSKU As String = "", Optional ByVal simulateSerial As String = "")
        If simulateSKU = String.Empty Then
            If Not (Common.WarrantyChecerRegKey Is Nothing) Then
                simulateSKU = CStr(Common.WarrantyChecerRegKey.GetValue("SimulateSKU", String.Empty))
            End If
        End If

        If simulateSKU <> String.Empty Then
            m_ProductNumber = simulateSKU
            IsSimulatedSKU = True
        End If
        If simulateSerial = String.Empty Then
            If Not (Common.WarrantyChecerRegKey Is Nothing) Then
                simulateSerial = CStr(Common.WarrantyChecerRegKey.GetValue("SimulateSerial", String.Empty))
            End If
        End If
        If simulateSerial <> String.Empty Then
            m_SerialNumber = simulateSerial
            IsSimulatedSKU = True
        End If

        ' The product line is recomputed on every call, simulated or not; the group is 'CPC' only
        ' for line code '6J' and 'NPC' for every other code, including an empty one.
        ProductLineCode = GetPCProductLine()
        ProductLineGroup = If(m_ProductLineCode = "6J", "CPC", "NPC")
    End Sub
    ''' <summary>
    ''' Overwrites the product number and serial from WMI, but sets the model name only when none
    ''' was set before.
    ''' </summary>
    Public Sub RetrieveSystemInfo()
        Dim sysSKU As String = String.Empty
        Try


            Dim MgmtStrSysSKU As New ManagementObjectSearcher("root\wmi", "Select * from MS_SystemInformation")
            ' When several instances come back, the last one wins. If the query fails, or a
            ' missing property makes ToString throw, the value read so far (empty at first) is
            ' kept and then stored.
            For Each mgtSKUobject As ManagementObject In MgmtStrSysSKU.Get
                sysSKU = mgtSKUobject("SystemSKU").ToString
            Next

        Catch ex As Exception
            'handle error here if required. in most cases , SystemSKUNumber  will be available
        End Try
        ' Same '#' suffix stripping as the four-argument constructor, followed by uppercasing.
        Dim i As Integer = sysSKU.IndexOf("#")
        If i > 0 Then sysSKU = sysSKU.Substring(0, i)

        ProductNumber = UCase(sysSKU)


        Dim sysSerialNumber As String = String.Empty
        'To get System Serial Number from WMI Query
        Try
            Dim MgmtClassSerialNum As ManagementObjectSearcher = New ManagementObjectSearcher("root\CIMV2", "Select * from Win32_BIOS")
            For Each mgtBIOSObject As ManagementObject In MgmtClassSerialNum.Get
                sysSerialNumber = mgtBIOSObject("SerialNumber").ToString()
            Next
        Catch ex As Exception

        End Try

        m_SerialNumber = UCase(sysSerialNumber)

        Dim sysProductName As String = String.Empty
        Try
            Dim MgmtStrSystemVersion As New ManagementObjectSearcher("root\CIMV2", "Select * from Win32_ComputerSystemProduct")
            For Each mgtBIOSObject As ManagementObject In MgmtStrSystemVersion.Get
                sysProductName = mgtBIOSObject("Name").ToString
            Next
        Catch ex As Exception
        End Try
        ' A name already present, such as one set earlier in Init, is kept.
        If String.IsNullOrEmpty(m_ProductName) Then
            ProductName = sysProductName
        End If

    End Sub

    ''' <summary>
    ''' Clears and drops the old collection before loading a fresh one from the registry cache, then
    ''' sorts it by warranty end date.
    ''' </summary>
    Public Sub RefreshProductsList()
        If Not (AttachedProducts Is Nothing) Then
            AttachedProducts.Clear()
            AttachedProducts = Nothing
        End If
        AttachedProducts = DeviceEnumerator.GetAttachedProductsListFromCache
        ReorderProductsListBasedonDates()
    End Sub

    ''' <summary>
    ''' Rebuilds the collection in the key order of a SortedList filled by
    ''' AddToSortedListBasedOnDates, and devices without warranty data contribute the default date.
    ''' The same collection object is cleared and refilled, so other references to it see the new
    ''' order. Each device is re-added with its serial as key. On an exception, such as a duplicate
    ''' serial, the error is logged and the collection keeps only the entries added before it.
    ''' </summary>
    Public Sub ReorderProductsListBasedonDates()
        Try
            If Not (AttachedProducts Is Nothing) AndAlso AttachedProducts.Count > 0 Then
                Dim slist As New SortedList
                Dim devDetected As AttachedDevice
                For Each devDetected In AttachedProducts
                    AddToSortedListBasedOnDates(slist, If(devDetected.Warranty Is Nothing, Nothing, devDetected.Warranty.overallWarrantyEndDate), devDetected)
                Next

                AttachedProducts.Clear()

                Dim i As DictionaryEntry
                Dim devd As AttachedDevice
                For Each i In slist
                    devd = i.Value
                    AttachedProducts.Add(devd, devd.SerialNumber, Nothing, Nothing)
                Next
            End If
        Catch ex As Exception
            If debugLog.isDebug Then debugLog.debugMessage("Exception in ReorderProductsListBasedonDates: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Splits a code whose first two characters are the language and whose text from index 3 onward
    ''' is the country: 'en-us' gives language 'en' and country 'US'. A code shorter than three
    ''' characters makes Substring throw.
    ''' </summary>
    Public Shared Sub UpdateLangCountry()
        Dim prevCountry As String = If(m_CountryCode Is Nothing, String.Empty, m_CountryCode)
        Dim prevLanguage As String = If(m_LanguageCode Is Nothing, String.Empty, m_LanguageCode)
        Dim simLang As String = LangCountry.GetLangCountryCode
        ' In sample-UI simulation, the registry locale replaces the whole code and the override is
        ' cleared, so the language is then taken from that locale. Otherwise a registry value
        ' overrides the language alone, and the country still comes from the detected code.
        Dim simCountryKey As String = String.Empty

        ' LMU Changes - Begin
        If IsSimulatedForSampleUI Then

            If Not (Common.WarrantyChecerRegKey Is Nothing) Then
                simCountryKey = CStr(Common.WarrantyChecerRegKey.GetValue("SimulatedLocale", String.Empty))
                If simCountryKey <> String.Empty Then
                    simLang = simCountryKey
                    simCountryKey = String.Empty
                End If
            End If
        Else
            If Not (Common.WarrantyChecerRegKey Is Nothing) Then
                simCountryKey = CStr(Common.WarrantyChecerRegKey.GetValue("SimulateLang", String.Empty))
            End If
        End If
        ' LMU Changes - End

        If simCountryKey = String.Empty Then
            m_LanguageCode = simLang.Substring(0, 2)
        Else
            m_LanguageCode = simCountryKey
        End If
        m_CountryCode = simLang.Substring(3).ToUpper
        Region = LangCountry.GetRegion(m_CountryCode)
        ' Logs only when a code actually changed, while Region and the OOBE code are reassigned on
        ' every call regardless.
        If (prevCountry <> m_CountryCode) OrElse (prevLanguage <> m_LanguageCode) Then
            If debugLog.isDebug Then debugLog.debugMessage("UpdateLangCountry: CountryCode=" & m_CountryCode & "; LanguageCode=" & m_LanguageCode & " previousCountryCode=" & prevCountry & "; previousLanguageCode=" & prevLanguage)
        End If
        m_OOBECountryCode = LangCountry.GetOOBECountryCode
    End Sub

    ''' <summary>
    ''' When isSimulatedUI is left unset, the application-wide sample-UI flag decides, and it counts
    ''' only when an application instance exists. In simulated mode, stored simulated values are
    ''' read for the computer and every device, and ignoreProduct is disregarded. Otherwise dates
    ''' are computed before period states for each product that has warranty data and is not
    ''' ignoreProduct, compared by reference.
    ''' </summary>
    Public Sub UpdateWarrantyDatesForAllProducts(Optional ByVal ignoreProduct As GenericProductBase = Nothing, Optional ByVal isSimulatedUI? As Boolean = Nothing)

        Dim simulated As Boolean = False

        If Not isSimulatedUI.HasValue Then
            simulated = (Not AppInstance Is Nothing AndAlso IsSimulatedForSampleUI)
        Else
            simulated = CBool(isSimulatedUI)
        End If

        If simulated Then
            ReadSimulatedValuesFromRegistry()
        Else
            If Not (ignoreProduct Is Me) AndAlso Not (Warranty Is Nothing) Then
                Warranty.SetWarrantyDates()
                Warranty.SetWarrantyPeriodStates()
            End If
        End If

        If Not (AttachedProducts Is Nothing) Then
            Dim dev As AttachedDevice
            For Each dev In AttachedProducts
                If simulated Then
                    dev.ReadSimulatedValuesFromRegistry()
                Else
                    If Not (ignoreProduct Is dev) AndAlso Not (dev.Warranty Is Nothing) Then
                        dev.Warranty.SetWarrantyDates()
                        dev.Warranty.SetWarrantyPeriodStates()
                    End If
                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Takes the first SystemFamily instance from WMI, trims it to two characters and remaps it;
    ''' with no instance or a failed query, the default '6J' is returned. A registry override is
    ''' returned as-is, with no trimming, uppercasing or remapping.
    ''' </summary>
    Public Shared Function GetPCProductLine() As String
        Dim ProductLine As String = "6J"

        'This is supposed to bypass automated tests
        Dim SimulateProductLineCode As String = String.Empty
        If Not (Common.WarrantyChecerRegKey Is Nothing) Then
            SimulateProductLineCode = CStr(Common.WarrantyChecerRegKey.GetValue("SimulateProductLineCode", String.Empty))
        End If
        If SimulateProductLineCode = String.Empty Then
            Try
                Dim pClassName As String
                pClassName = "Select SystemFamily from MS_SystemInformation"
                Dim RetrieveSysFamily As ManagementObjectSearcher
                RetrieveSysFamily = New ManagementObjectSearcher("root\wmi", pClassName)
                For Each mgtInstance As ManagementObject In RetrieveSysFamily.Get
                    ProductLine = CStr(mgtInstance("SystemFamily"))
                    Exit For
                Next
            Catch ex As Exception
                If debugLog.isDebug Then debugLog.debugMessage("Exception in getProductLine: " & ex.Message)
            End Try

            ' A family string of 11 or more characters yields its characters at index 9 and 10:
            ' for 'ABCDEFGHI6vXY' that is '6v', uppercased to '6V' and remapped to '6J'. Shorter
            ' strings are only uppercased. A null SystemFamily becomes an empty string through
            ' CStr and is returned empty.
            If ProductLine <> String.Empty Then
                If ProductLine.Length >= 11 Then
                    ProductLine = ProductLine.Substring(9, 2)
                End If
                ProductLine = ProductLine.ToUpper
                If ProductLine = "6V" Then
                    ProductLine = "6J"
                ElseIf ProductLine = "7S" Or ProductLine = "4T" Then
                    ProductLine = "KV"
                End If

            End If

        Else
            ProductLine = SimulateProductLineCode
        End If

        Return ProductLine
    End Function

    ''' <summary>
    ''' Calls the device's Delete before removing it from the collection; when no entry has that
    ''' serial key, it returns False and changes nothing.
    ''' </summary>
    Public Function RemoveAttachedProduct(ByVal deviceSerial As String) As Boolean
        If AttachedProducts.Contains(deviceSerial) Then
            Dim curDevice As AttachedDevice = CType(AttachedProducts(deviceSerial), AttachedDevice)
            curDevice.Delete()
            AttachedProducts.Remove(deviceSerial)
        Else
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Reads the 'BFirst' value from a fixed data file and parses it as an en-US date, with ' UTC'
    ''' rewritten to 'Z' so the parser sees the UTC designator. With no value and serviceIdOnly
    ''' False, it falls back to the manufacture date plus 90 days, provided that date is set (year
    ''' other than 1). Every other path returns Nothing, which for DateTime is the minimum value.
    ''' </summary>
    Public Function GetBODFromServiceIdOrSerialDecode(Optional ByVal serviceIdOnly As Boolean = False) As DateTime
        Dim wsdStr As String = getINIValue("c:\hp\support\HPsysdrv.dat", "BFirst")
        If debugLog.isDebug Then debugLog.debugMessage("wsdStr from HPsysdrv.dat: " & wsdStr)
        If wsdStr = String.Empty Then
            If Not serviceIdOnly Then
                If debugLog.isDebug Then debugLog.debugMessage("serviceId not available, returning 90+ days from mfg date")
                If Not (m_MFGDate.Year = 1) Then Return m_MFGDate.AddDays(90)
            End If
        Else
            Dim retDate As DateTime
            Try
                retDate = DateTime.Parse(wsdStr.Replace(" UTC", "Z"), New System.Globalization.CultureInfo("en-US"))
            Catch ex As Exception
                ' allow to return min date below
                If debugLog.isDebug Then debugLog.debugMessage("Error parsing serviceID='" & wsdStr & "' into date:" & ex.Message)
                GoTo ReturnMinDate
            End Try
            Return retDate
        End If

ReturnMinDate:
        If debugLog.isDebug Then debugLog.debugMessage("Returning min date")
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the whole file and finds the key without regard to case; the value starts one
    ''' character after the key, skipping the separator, and runs to the next carriage return. For
    ''' 'BFirst=abc' at position p followed by a carriage return, the value starts at p+7 and has
    ''' length 3, giving 'abc'.
    ''' </summary>
    Private Function getINIValue(ByVal RSFile As String, ByVal searchStr As String) As String
        'This function extracts specific value from an INI file as a string
        Dim retVal As String = String.Empty
        Try
            If File.Exists(RSFile) Then
                Dim objectReader As New System.IO.StreamReader(RSFile)
                Dim RSFileText As String = objectReader.ReadToEnd()
                objectReader.Close()
                Dim lwrRSFileText As String = RSFileText.ToLower()

                Dim aStart As Integer = lwrRSFileText.IndexOf(searchStr.ToLower)
                ' A match at the very start of the file, or a value with no carriage return after
                ' it, yields an empty string.
                If aStart > 0 Then
                    ' The value is on a line, preceeded by an = and spaces. 
                    ' We are only interested in the value and nothing else
                    ' Therefore, we just look for return to see the end of line
                    Dim aEnd As Integer = RSFileText.IndexOf(vbCr, aStart)
                    If aEnd > 0 Then retVal = RSFileText.Substring(aStart + searchStr.Length + 1, aEnd - aStart - searchStr.Length - 1)
                End If

            End If
        Catch ex As Exception
            ' just assume that the key was not found
        End Try
        Return retVal
    End Function

End Class
