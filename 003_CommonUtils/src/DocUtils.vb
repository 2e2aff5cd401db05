Option Explicit On
Option Strict On

Imports System.IO
Imports System.Environment
Imports Microsoft.Win32
Imports System.Xml

Public Class DocUtils
    Public Shared eDocsSourceFolder As String = "C:\SWSETUP\APP\Documentation\IXVEVO"
    Public Shared eDocsTargetFolder As String = "C:\swsetup\IXVEVO Documentation"
    Public Shared eDocsLogFile As String = "C:\system.sav\logs\eDocsSetup.log"
    Public Shared eDocLauncherLogFile As String = "C:\system.sav\logs\eDocLauncher.log"
    ''' <summary>
    ''' Shared initializers run in declaration order, so eDocsTargetFolder must stay declared above
    ''' this line. The trailing backslash lets callers append a file name directly.
    ''' </summary>
    Public Shared eDocsTargetDocumentsFolder As String = eDocsTargetFolder & "\Documents\"
    Public Shared startMenuHPHSPath As String = ExpandEnvironmentVariables("%ProgramData%\Microsoft\Windows\Start Menu\Programs\IXVEVO Help and Support")
    Public Shared startMenuEDocsFolder As String = "IXVEVO User Manuals"
    ''' <summary>
    ''' Built from startMenuHPHSPath, so it must stay below that declaration.
    ''' </summary>
    Public Shared startMenuEDocsFullPath As String = startMenuHPHSPath & "\" & startMenuEDocsFolder
    Public Shared appPath As String = My.Application.Info.DirectoryPath
    Public Shared appDocumentsPath As String = appPath & "\Documents\"

    Public Shared Sub initLog()
        debugLog.appLogFolder = "C:\SYSTEM.SAV\LOGS"
        debugLog.appName = My.Application.Info.ProductName
        debugLog.isDebug = True
        debugLog.debugMessage("============" & My.Application.Info.ProductName & " v" & My.Application.Info.Version.ToString() & " began at " & Now & "============")
    End Sub

    Public Shared Sub endLog()
        debugLog.debugMessage("============" & My.Application.Info.ProductName & " complete at " & Now & "============")
    End Sub

    ''' <summary>
    ''' Removes every dot and dash, then drops the last remaining character. For example, "12.34-56"
    ''' becomes "123456" and then "12345". The input must keep at least one character after the
    ''' markers are removed, or Substring throws.
    ''' </summary>
    Public Shared Function getShortPartNumber(partNumber As String) As String
        'Takes long part number (Which may include dot(.) and dash(-) markers) and returns short part number (which does not have markers)
        Dim shortPartNumber As String = partNumber.Replace(".", "")
        shortPartNumber = shortPartNumber.Replace("-", "")
        shortPartNumber = shortPartNumber.Substring(0, shortPartNumber.Length - 1)
        Return shortPartNumber
    End Function

    Public Shared Function isGBUMatchPresent(ByRef eDocTypeNode As Xml.XmlNode, productLine As String) As Boolean
        isGBUMatchPresent = False
        ' Exact, case-sensitive match against each GBU's FamilyCode. The first match ends the
        ' search, and no GBU nodes means False.
        For Each GBUNode As Xml.XmlNode In eDocTypeNode.SelectNodes("ProductLines/GBU")
            If productLine = GBUNode.SelectSingleNode("FamilyCode").InnerText Then
                debugLog.debugMessage("This doc type is applicable for system's Product Line=" & productLine)
                isGBUMatchPresent = True
                Exit For
            End If
        Next
    End Function

    Public Shared Function isLocaleSupported(ByRef documentNode As Xml.XmlNode, supportedLangs As Collection) As Boolean
        isLocaleSupported = False

        For Each localeNode As Xml.XmlNode In documentNode.SelectNodes("locales/locale")
            Dim localeIdNode = localeNode.SelectSingleNode("localeId")
            'Does a link exist in doc XML for the supported doc language?
            For Each lang As String In supportedLangs
                ' Prefix test, so a system language "en-US" matches localeId "en".
                If lang.StartsWith(localeIdNode.InnerText) Then
                    isLocaleSupported = True
                    debugLog.debugMessage("Language match found: " & localeNode.Attributes.GetNamedItem("Name").Value & "(" & localeIdNode.InnerText & ")")
                    Exit For
                End If
            Next
            ' The Exit For above leaves only the inner loop, so this check stops the outer one.
            If isLocaleSupported Then Exit For
        Next
    End Function

    ''' <summary>
    ''' Returns True only for an exact localeId match. With the English fallback it still returns
    ''' False but sets englishFileToLaunch, so the caller must check that argument as well.
    ''' </summary>
    Public Shared Function isLocaleMatchPresent(ByRef documentNode As Xml.XmlNode, langCountryCode As String, ByRef englishFileToLaunch As String) As Boolean
        'See if this document has a locale that specifies language/country code or system has language=en
        Dim currentLocaleNode As Xml.XmlNode
        isLocaleMatchPresent = False
        debugLog.debugMessage("Looking for " & langCountryCode & " under locales node")
        Dim englishFileName As String = documentNode.SelectSingleNode("fileName").InnerText

        'Try to find a locale for user's system language & country code
        currentLocaleNode = documentNode.SelectSingleNode("locales/locale[localeId='" & langCountryCode & "']")

        'If the locale is not found try to the best fallback locale
        If currentLocaleNode Is Nothing Then
            ' A requested "en" that is missing has no further fallback, and englishFileToLaunch is
            ' left untouched.
            If Not (langCountryCode = "en") Then

                'Try English locale
                debugLog.debugMessage("No match for " & langCountryCode & ". Now looking for en")
                currentLocaleNode = documentNode.SelectSingleNode("locales/locale[localeId='en']")
                If currentLocaleNode Is Nothing Then
                    debugLog.debugMessage("No match for en in locales")
                Else
                    debugLog.debugMessage("en is present for this document")
                    englishFileToLaunch = englishFileName
                End If
            End If
        Else
            debugLog.debugMessage(langCountryCode & " is present for this document")
            isLocaleMatchPresent = True
        End If
    End Function

    Public Shared Function isCountryMatchPresent(ByRef documentNode As Xml.XmlNode, countryOptionCode As String) As Boolean
        'See if this document has a country that specifies countryOptionCode
        isCountryMatchPresent = False
        For Each countryOptionCodeNode As Xml.XmlNode In documentNode.SelectNodes("countries/country/countryOptionCode")
            ' Exact, case-sensitive comparison. Every non-matching country is logged until a match
            ' is found.
            If countryOptionCodeNode.InnerText = countryOptionCode Then
                isCountryMatchPresent = True
                debugLog.debugMessage("Country match found: " & countryOptionCode)
                Exit For
            Else
                debugLog.debugMessage("isCountryMatchPresent(" & countryOptionCodeNode.InnerText & ") = False")
            End If
        Next
    End Function

    Public Shared Function isWarrantyFlagMatchPresent(ByRef documentNode As Xml.XmlNode, ByRef rStonePostIni As INIUtils.IniFile) As Boolean
        'See if this document has a warrantyFlags that specifies WarrantyFlagCode (DMI value)
        isWarrantyFlagMatchPresent = False
        For Each warrantyFlagCodeNode As Xml.XmlNode In documentNode.SelectNodes("warrantyFlags/warrantyFlag/warrantyFlagCode")
            ' Looks up the flag in the INI's unnamed section. Only the value "1" counts as set.
            If rStonePostIni.GetKeyValue("", warrantyFlagCodeNode.InnerText) = "1" Then
                isWarrantyFlagMatchPresent = True
                debugLog.debugMessage("Warranty flag match found: " & warrantyFlagCodeNode.InnerText)
                Exit For
            Else
                debugLog.debugMessage("isWarrantyFlagMatchPresent(" & warrantyFlagCodeNode.InnerText & ") = False")
            End If
        Next
    End Function

    ''' <summary>
    ''' A document matches if any one sku matches. Within a sku, name and value lists are joined by
    ''' all-AND or all-OR.
    ''' </summary>
    Public Shared Function isSkuMatchPresent(ByRef documentNode As Xml.XmlNode, ByRef rStonePostIni As INIUtils.IniFile) As Boolean
        'See if this document has a sku node which matches machine (matches detection)
        Dim bMatchFlag As Boolean = False
        Dim bInnerMatchFlag As Boolean
        Dim detectionNames() As String
        Dim detectionValues() As String
        For Each skuNode As Xml.XmlNode In documentNode.SelectNodes("skus/sku")
            Dim detectionNode As Xml.XmlNode = skuNode.SelectSingleNode("detection")
            Dim detectionType As Integer = CInt(detectionNode.Attributes.GetNamedItem("Type").Value)
            Dim detectionName As String = detectionNode.SelectSingleNode("name").InnerText
            Dim detectionValue As String = detectionNode.SelectSingleNode("value").InnerText
            Dim andOrToken = "&&"
            Dim isAndOperator As Boolean = True
            ' A "||" in either the name or the value makes both split on "||", so one sku cannot
            ' mix the two operators.
            If detectionName.Contains("||") Or detectionValue.Contains("||") Then
                andOrToken = "||"
                isAndOperator = False
            End If
            detectionNames = detectionName.Split(New String() {andOrToken}, StringSplitOptions.RemoveEmptyEntries)
            detectionValues = detectionValue.Split(New String() {andOrToken}, StringSplitOptions.RemoveEmptyEntries)

            ' The two lists must have the same length, or one of them must have length 1. A single
            ' entry is reused whole for every token. For example, name "A&&B" with value "1" tests
            ' both A=1 and B=1.
            Dim tokens As Integer = detectionNames.Length
            If detectionValues.Length > tokens Then
                tokens = detectionValues.Length
            End If
            'this flag is set for each node depending on the && or || conditions
            bInnerMatchFlag = isAndOperator
            debugLog.debugMessage("detectionType=" & detectionType.ToString() & " detectionNames=" & detectionName & " detectionValues=" & detectionValue & " isAndOperator=" & isAndOperator.ToString() & " tokens=" & tokens.ToString() & " innerMatchFlag=" & bInnerMatchFlag.ToString())
            'check if at least one match
            For i As Integer = 0 To (tokens - 1)

                Dim individualDetectionName As String = If(detectionNames.Length = 1, detectionName, detectionNames(i))
                'if this item is ""
                If individualDetectionName = "" Then
                    Continue For

                End If
                Dim individualDetectionValue As String = If(detectionValues.Length <= 1, detectionValue, detectionValues(i))
                debugLog.debugMessage("Individual detectionName=" & individualDetectionName & "; Individual detectionValue=" & individualDetectionValue)
                Select Case detectionType
                    Case 1 'BIOS
                        'first get the dmi values from sccm_post_ini file and compare the values individually
                        '->  DMI SKU string must match with detectionValue
                        'compare detection with our post.ini results
                        If individualDetectionValue = "" Then
                            ' An empty expected value means the DMI key must equal "1".
                            individualDetectionValue = "1" ' "Not SKU variant"
                        End If
                        If rStonePostIni.GetKeyValue("", individualDetectionName) = individualDetectionValue Then
                            'This node is a match if the key=value
                            bInnerMatchFlag = True
                            debugLog.debugMessage("SKU match found for DMI flag")
                        Else
                            If isAndOperator Then
                                'if your condition is an and operator then you need to set the flag to false and quit
                                'This node is not a match
                                bInnerMatchFlag = False
                                debugLog.debugMessage("innerMatchFlag = False, exiting tokens loop")
                                Exit For
                            End If
                        End If
                    Case 2 ' Registry key
                        ' The name must be "hive\key path\valueName". The text after the last
                        ' backslash is the value name.
                        Dim keyIndex As Integer = individualDetectionName.LastIndexOf("\")
                        Dim regKey As String = individualDetectionName.Substring(0, keyIndex)
                        Dim regName As String = individualDetectionName.Substring(keyIndex + 1)
                        ' A missing value yields "", and a missing key yields Nothing, which VB
                        ' string equality treats as "". Either case matches an empty expected
                        ' value. Numeric values compare by their text.
                        Dim regValue As String = CType(Registry.GetValue(regKey, regName, ""), String)
                        debugLog.debugMessage("regKey=" & regKey & " regName=" & regName & " regValue=" & regValue)
                        If individualDetectionValue = regValue Then
                            'This node is a match if the regvalue=value
                            bInnerMatchFlag = True
                            debugLog.debugMessage("SKU match found for reg key")
                        Else
                            If isAndOperator Then
                                'if your condition is an and operator then you need to set the flag to false and quit
                                'This node is not a match
                                bInnerMatchFlag = False
                                debugLog.debugMessage("innerMatchFlag = False, exiting tokens loop")
                                Exit For
                            End If
                        End If
                    Case 3 ' detect file or folder for value

                        ' The value goes through CBool. The default "True" requires the path to
                        ' exist, and "False" matches only when neither a file nor a folder exists
                        ' there.
                        If individualDetectionValue = "" Then individualDetectionValue = "True"
                        If (File.Exists(individualDetectionName) Or Directory.Exists(individualDetectionName)) = CBool(individualDetectionValue) Then
                            'This node is a match if the file or folder exists that matches the value
                            bInnerMatchFlag = True
                            debugLog.debugMessage("SKU match found for file/folder")
                        Else
                            If isAndOperator Then
                                'if your condition is an and operator then you need to set the flag to false and quit
                                'This node is not a match
                                bInnerMatchFlag = False
                                debugLog.debugMessage("innerMatchFlag = False, exiting tokens loop")
                                Exit For
                            End If
                        End If
                    Case 4 ' Custom detection
                        ' value here needs to be 1 for exit with error code.
                        debugLog.debugMessage("launching custom exe")
                        Dim customAppExe As New ProcessStartInfo(individualDetectionName)
                        customAppExe.WindowStyle = ProcessWindowStyle.Hidden
                        Dim customDetectEXE As Process = Process.Start(customAppExe)
                        ' Blocks until the helper exits, with no timeout.
                        customDetectEXE.WaitForExit()
                        Dim customExitCode As Integer = customDetectEXE.ExitCode
                        customDetectEXE.Dispose()
                        debugLog.debugMessage("Exit code=" & customExitCode.ToString)
                        ' Numeric comparison, so "1" and "1.0" both match exit code 1. The value
                        ' must be numeric, or CDbl throws.
                        If customExitCode = CDbl(individualDetectionValue) Then
                            'This node is a match if the exit code matches the value
                            bInnerMatchFlag = True
                            debugLog.debugMessage("SKU match found for custom exe")
                        Else
                            If isAndOperator Then
                                'if your condition is an and operator then you need to set the flag to false and return from function
                                'This node is not a match
                                bInnerMatchFlag = False
                                debugLog.debugMessage("innerMatchFlag = False, exiting tokens loop")
                                Exit For
                            End If
                        End If
                End Select
            Next

            ' The first matching sku ends the search. Later skus are not evaluated.
            If bInnerMatchFlag Then
                'we found a match in skus nodes
                'return a match
                bMatchFlag = True
                Exit For
            Else
                debugLog.debugMessage("isSkuMatchPresent(" & detectionName & ") = False")
            End If

        Next
        Return bMatchFlag
    End Function

End Class
