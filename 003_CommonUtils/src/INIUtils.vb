Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' The ini files this library reads: the "RStone post" ini of the factory (DMI keys such as LANGUAGECODE and the
''' warranty/SKU flags, in the unnamed section before any [header]) and LanguageSettings.ini
''' ([countryOptionCode] Languages=en-us,fr-ca).
''' </summary>
Public Class INIUtils
    Public Class IniFile
        Private ReadOnly values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(path As String)
            If String.IsNullOrEmpty(path) OrElse Not File.Exists(path) Then Return
            Dim section As String = ""
            For Each rawLine As String In File.ReadAllLines(path)
                Dim line As String = rawLine.Trim()
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    section = line.Substring(1, line.Length - 2).Trim()
                ElseIf line <> "" AndAlso Not line.StartsWith(";") AndAlso line.Contains("=") Then
                    Dim i As Integer = line.IndexOf("=")
                    values(section & "|" & line.Substring(0, i).Trim()) = line.Substring(i + 1).Trim()
                End If
            Next
        End Sub

        ''' <summary>Section "" holds the keys before any header. A missing key gives "".</summary>
        Public Function GetKeyValue(section As String, key As String) As String
            Dim value As String = ""
            values.TryGetValue(section & "|" & key, value)
            Return If(value, "")
        End Function
    End Class

    ''' <summary>The post ini whose path the default user's HPQware shell folder value "RStonePost" holds.</summary>
    Public Shared Function GetRStonePostIni() As IniFile
        Dim path As String = CStr(Registry.GetValue("HKEY_USERS\.DEFAULT\Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\HP\HPQware", "RStonePost", ""))
        Return New IniFile(path)
    End Function

    ''' <summary>The 2-character product line: characters 10-11 of MS_SystemInformation.SystemFamily, e.g. "KV".</summary>
    Public Shared Function getProductLine() As String
        Dim family As String = ""
        Try
            For Each queryObj As System.Management.ManagementObject In New System.Management.ManagementObjectSearcher("root\wmi", "Select SystemFamily from MS_SystemInformation").Get()
                family = CStr(queryObj("SystemFamily"))
                Exit For
            Next
        Catch ex As Exception
            debugLog.debugMessage("Exception in getProductLine: " & ex.Message)
        End Try
        If family IsNot Nothing AndAlso family.Length >= 11 Then Return family.Substring(9, 2)
        Return ""
    End Function

    ''' <summary>The languages (e.g. "en-us") listed for the country option code in LanguageSettings.ini.</summary>
    Public Shared Function getSupportedLangs(iniPath As String, countryOptionCode As String) As Collection
        Dim langs As New Collection
        For Each lang As String In New IniFile(iniPath).GetKeyValue(countryOptionCode, "Languages").Split(","c)
            If lang.Trim() <> "" Then langs.Add(lang.Trim().ToLower())
        Next
        Return langs
    End Function
End Class
