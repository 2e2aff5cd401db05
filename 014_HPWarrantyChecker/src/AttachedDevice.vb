' Models an attached device whose details are kept in a subkey, named by serial number, under the
' checker's "Devices" registry key. The first constructor either just fills fields for parsing or
' opens or creates that subkey, seeds it for a new device, then loads from the registry and
' initializes warranty details. The second constructor starts from an existing key.
Option Explicit On
Option Infer Off

Imports System.Security.AccessControl
Imports System.Management

Public Class AttachedDevice
    Inherits GenericProductBase

    Public Overrides ReadOnly Property AssumedBaseWarrantyPeriod As Integer
        Get
            Return 1
        End Get
    End Property

    Public Property IsSimulatedProduct As Boolean
        Get
            ' The value is stored as a string, with "False" as the default, so a missing value
            ' reads as False.
            Return ProductRegistryKey.GetValue("IsSimulatedProduct", "False")
        End Get
        Set(value As Boolean)
            ' Write failures are swallowed, including a null ProductRegistryKey when the key could
            ' not be opened.
            Try
                ProductRegistryKey.SetValue("IsSimulatedProduct", value.ToString)
            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Basic constructor from a NotebookProductPage where we already have the product info
    ''' </summary>
    Sub New(pLineGroup As String, pNumber As String, sNumber As String, sModel As String, Optional isSimulated As Boolean = False, Optional isForParsing As Boolean = False)
        ' Everything from the first "#" on is dropped, e.g. "ABC12#XYZ" becomes "ABC12"; a leading
        ' "#" is kept because the check is greater than zero.
        Dim sharpLoc As Integer = pNumber.IndexOf("#")
        If sharpLoc > 0 Then
            pNumber = pNumber.Substring(0, sharpLoc)
        End If
        ' Parsing mode sets only the backing fields and never touches the registry.
        If isForParsing Then
            m_ProductLineGroup = pLineGroup
            m_ProductNumber = pNumber
            m_SerialNumber = sNumber
            m_ProductName = sModel
        Else
            Dim newDevice As Boolean = False
            Dim DevicesRegKey As Microsoft.Win32.RegistryKey = Nothing
            Try
                DevicesRegKey = WarrantyChecerRegKey.OpenSubKey("Devices", True)
                If DevicesRegKey Is Nothing Then
                    DevicesRegKey = WarrantyChecerRegKey.CreateSubKey("Devices")
                End If
                ProductRegistryKey = DevicesRegKey.OpenSubKey(sNumber, True)
                If ProductRegistryKey Is Nothing Then
                    If isDebug Then debugMessage("Creating new device key for " & sNumber, debugLog.IndentType.None)
                    ProductRegistryKey = DevicesRegKey.CreateSubKey(sNumber)
                    newDevice = True
                End If
            Catch ex As Exception
                If isDebug Then debugMessage("Error creating ProductRegistryKey in GenericProductBase constructor: " & ex.Message, debugLog.IndentType.None)
            Finally
                If DevicesRegKey IsNot Nothing Then DevicesRegKey.Close()
            End Try
            ' Only a newly created key gets number, serial and name through the properties; an
            ' existing device sets just the serial field and PopulateFromRegistry reloads the
            ' rest.
            If newDevice Then
                ProductNumber = pNumber
                SerialNumber = sNumber
                ProductName = sModel
            Else
                m_SerialNumber = sNumber
            End If
            ProductLineGroup = pLineGroup
            IsSimulatedProduct = isSimulated
            PopulateFromRegistry()
            InitWarrantyAndProductDetails()
        End If
    End Sub

    ''' <summary>
    ''' Basic constructor from registry (normal non-simulated process)
    ''' </summary>
    Sub New(ByRef ProductRegistryKeyPassed As Microsoft.Win32.RegistryKey)
        ProductRegistryKey = ProductRegistryKeyPassed
        If ProductRegistryKey IsNot Nothing Then
            ' The serial is the last segment of the key path, e.g. "...\Devices\ABC123" gives
            ' "ABC123".
            SerialNumber = ProductRegistryKey.Name.Substring(ProductRegistryKeyPassed.Name.LastIndexOf("\") + 1)
            PopulateFromRegistry()
            InitWarrantyAndProductDetails()
        End If
    End Sub

    Public Overloads Sub Delete()
        ResetProduct()
        ' Passing False means no error if the subkey is already gone.
        WarrantyChecerRegKey.DeleteSubKey("Devices\" & m_SerialNumber, False)
        ProductRegistryKey = Nothing
    End Sub

End Class
