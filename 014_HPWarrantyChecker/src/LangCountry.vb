' Works out the user's country and language from Windows and maps them onto the short codes the
' rest of the program uses. Detection has two sources. One is the current user's nation, read
' through the Win32 GetUserGeoID and GetGeoInfo calls, which gives a lowercase language-country
' tag. The other is the Nation value in the system account's registry hive, turned into a
' two-letter country code. GetRegion reduces a country code to a region string, detecting the code
' first when none is given, while the language helpers pick either a default language for a
' country or the language-country pair that has translations. GetLocalizedCountryName looks up a
' display name in an embedded XML resource that is parsed once and kept for later calls.
Imports System.Globalization
Imports System.Xml
Imports System.Reflection
Imports System.Runtime.InteropServices

''' <summary>
''' Every method is Shared and the Win32 imports are declared in the class, so it is used without
''' creating an instance.
''' </summary>
Public Class LangCountry

#Region "Language/Country"
    'Win32 APIs to get country/language info                    
    Private Const GEO_NATION = 1              'the unique 2-digit geograph
    Private Const GEO_LATITUDE = 2            'the latitude of the location.
    Private Const GEO_LONGITUDE = 3           'the longitude of the location.
    Private Const GEO_ISO2 = 4                'the 2-letter ISO language de
    Private Const GEO_ISO3 = 5                'the 3-letter ISO language de
    Private Const GEO_RFC1766 = 6             'this Unicode value is the na
    Private Const GEO_LCID = 7                'the LCID of the primary lang
    Private Const GEO_FRIENDLYNAME = 8        'the full name of the region t
    Private Const GEO_OFFICIALNAME = 9        'the official name of the cou
    Private Const GEO_TIMEZONES = 10          'the time zones used in the re
    Private Const GEO_OFFICIALLANGUAGES = 11  'the official languages used in
    ''' <summary>
    ''' This is the class value passed to GetUserGeoID, so the geoid returned is the nation-level
    ''' location the user has set.
    ''' </summary>
    Private Const GEOCLASS_NATION = 16
    Private Const GEOCLASS_REGION = 14
    Private Const GEOID_NOT_AVAILABLE = -1
    ''' <summary>
    ''' Declare statements inside a class act as shared methods, which lets the Shared functions
    ''' below call them directly.
    ''' </summary>
    Private Declare Auto Function GetUserGeoID Lib "Kernel32.dll" (ByVal geoclass As Int32) As Int32
    ''' <summary>
    ''' The alias binds the ANSI entry point, which is why the output buffer is marshalled as LPStr.
    ''' cchData gives the buffer size in characters and has to stay within the StringBuilder
    ''' capacity.
    ''' </summary>
    Private Declare Auto Function GetGeoInfo Lib "Kernel32.dll" Alias "GetGeoInfoA" ( _
    ByVal geoid As Int32, _
    ByVal GeoType As Int32, _
    <MarshalAs(UnmanagedType.LPStr)> ByVal lpGeoData As System.Text.StringBuilder, _
    ByVal cchData As Int32, _
    ByVal langid As Int32) As Int32
    ''' <summary>
    ''' Returns the tag for the user's nation in the language of the current UI culture, trimmed and
    ''' lowercased, or an empty string when the Win32 call fills nothing in.
    ''' </summary>
    Public Shared Function GetLangCountryCode() As String
        Dim langCountryCode As String = Nothing
        ' 64 is both the capacity here and the cchData passed below; keeping the two equal stops
        ' the call from being told the buffer is larger than it is.
        Dim result As New System.Text.StringBuilder(64)
        Dim geoid As Int32
        Dim lcid As Int32

        'get current geoid and localID
        geoid = GetUserGeoID(GEOCLASS_NATION)
        ' The UI culture's LCID is passed as the langid argument, choosing the language of the
        ' returned data; the geoid is forwarded without comparing it to GEOID_NOT_AVAILABLE.
        lcid = CultureInfo.CurrentUICulture.LCID


        ' The return value is not read. If the call fills nothing, the builder stays empty and ""
        ' comes back, which GetRegion then turns into "WW".
        GetGeoInfo(geoid, GEO_RFC1766, result, 64, lcid)

        ' Because the tag is lowercased here, GetRegion has to uppercase the country part before
        ' it can match its uppercase Case labels.
        langCountryCode = result.ToString.Trim.ToLower
        result = Nothing
        Return langCountryCode

    End Function
    ''' <summary>
    ''' Only a detected code is uppercased; a passed-in code is compared with the uppercase labels
    ''' as given. Traces: a detected "pt-br" becomes "BR" and returns "LA", and "AU" is not listed,
    ''' so it returns "WW".
    ''' </summary>
    Public Shared Function GetRegion(Optional ByVal countryCode As String = "") As String
        ' In Visual Basic, Nothing compares equal to String.Empty, so passing Nothing also
        ' triggers detection. The detected tag is assumed to be in the form "ll-cc", e.g. "en-us"
        ' gives "US". A shorter tag leaves the code empty, which gives "WW".
        If countryCode = String.Empty Then
            Dim langCountry As String = GetLangCountryCode()
            ' Substring(3) keeps everything after the first three characters, so "en-gb" yields
            ' "GB". Any longer tail is kept whole, matches no Case and ends in "WW".
            If langCountry.Length >= 3 Then countryCode = langCountry.Substring(3).ToUpper
        End If
        Select Case countryCode
            Case "US", "CA"
                Return "NA"
            Case "AR", "BR", "CL", "CO", "EC", "MX", "PE", "VE"
                Return "LA"
            Case "FR", "GB", "IE", "AT", "BE", "DE", "DK", "ES", "FI", "IT", "NL", "PL", "PT", "SE"
                Return "EMEA"
            Case "SG", "MY", "HK", "CN", "JP", "KR"
                Return "APJ"
            Case Else
                Return "WW" 'rest of world (default)
        End Select
    End Function
    ''' <summary>
    ''' Returns a country's display name from the CountryNames.xml resource embedded in this
    ''' assembly. The lookups expect the root's children to be language elements named like "fr-FR"
    ''' or "fr", each with one child element per country code whose text is the name. Element names
    ''' are matched exactly, so the case of the country code matters.
    ''' </summary>
    Public Shared Function GetLocalizedCountryName(ByVal countryCode As String, ByVal languageCode As String) As String
        ' The Static local keeps the parsed document between calls, so the resource is read and
        ' parsed only on the first call; because the method is Shared there is a single copy for
        ' the whole process.
        Static countryNamesXML As System.Xml.XmlDocument
        If countryNamesXML Is Nothing Then
            countryNamesXML = New System.Xml.XmlDocument
            If debugLog.isDebug Then debugLog.debugMessage("loading country names from xml", debugLog.IndentType.None)
            ' The manifest resource name is built from the assembly name plus ".CountryNames.xml",
            ' so the XML has to be embedded under exactly that name.
            Dim appName As String = Assembly.GetExecutingAssembly.GetName.Name.ToString

            countryNamesXML.Load(Assembly.GetExecutingAssembly.GetManifestResourceStream(appName & ".CountryNames.xml"))
        End If

        Dim fullLanguageCode As String
        Dim currentCulture As String = System.Globalization.CultureInfo.CurrentUICulture.Name

        fullLanguageCode = languageCode & "-" & countryCode

        ' Chinese requests, and any request made while the UI culture is pt-BR, ignore the passed
        ' country and use the UI culture name as the element name. For example, "zh" under a
        ' "zh-TW" UI culture looks up "zh-TW", and under "pt-BR" even a "de" request looks up
        ' "pt-BR".
        If languageCode = "zh" OrElse currentCulture = "pt-BR" Then
            fullLanguageCode = currentCulture ' deal with pt-BR or Chinese
        Else
            ' Trace: ("eu", "ES") becomes languageCode "es" and fullLanguageCode "es-ES". The
            ' remapped "es" is also what the second fallback below tries.
            If languageCode = "ca" OrElse languageCode = "eu" OrElse languageCode = "gl" Then
                ' Catalan, Basque, and Galician languages are in Spain (countrycode es)
                languageCode = "es"
            End If
            fullLanguageCode = languageCode & "-" & countryCode
        End If

        Dim xNode As XmlNode

        ' SelectSingleNode takes an XPath expression, so the tag is used as the name of a child
        ' element of the root, e.g. "es-ES".
        xNode = countryNamesXML.DocumentElement.SelectSingleNode(fullLanguageCode)

        ' The fallback order is full tag, then bare language, then "en". The first language
        ' element found is kept even if it has no entry for the requested country.
        If xNode Is Nothing Then xNode = countryNamesXML.DocumentElement.SelectSingleNode(languageCode)
        If xNode Is Nothing Then xNode = countryNamesXML.DocumentElement.SelectSingleNode("en")

        ' When the chosen language element has no child for the country, no further fallback is
        ' tried. The method then returns "United States", as it also does when not even "en"
        ' exists.
        If Not xNode Is Nothing Then
            Dim countryNode As XmlNode = xNode.SelectSingleNode(countryCode)
            If Not countryNode Is Nothing Then
                Return countryNode.InnerText
            End If
        End If

        Return "United States"

    End Function
    ''' <summary>
    ''' Picks the language-country tag of the translation set to load for a country and a user
    ''' language. Each Case forces the language, and for some countries the country too, onto a pair
    ''' that has translations, and the Else branch sends every unlisted country to "en-US". Traces:
    ''' ("CA","fr") gives "fr-FR", ("CA","de") gives "en-CA", ("MX","en") gives "es-ES" and
    ''' ("GB","en") gives "en-US".
    ''' </summary>
    Public Shared Function getLangCountryCodeForTranslationXML(ByVal countryCode As String, ByVal languageCode As String) As String

        'setup language and countrycode based on translations we have
        Select Case countryCode
            Case "US"
                'US not translated, use english
                languageCode = "en"
            Case "CA"
                'canadian french is sorta supported
                If languageCode <> "en" And languageCode <> "fr" Then languageCode = "en"
                If languageCode = "fr" Then countryCode = "FR"
            ' All the Spanish-speaking countries listed share the Spain set whatever language was
            ' passed, so each of them returns "es-ES".
            Case "AR", "CL", "CO", "EC", "MX", "PE", "VE", "ES"
                If languageCode <> "es" Then languageCode = "es"
                countryCode = "ES"
            ' Brazil keeps its own country code, so this case always returns "pt-BR".
            Case "BR"
                If languageCode <> "pt" Then languageCode = "pt"
            Case "AT", "DE"
                countryCode = "DE"
                languageCode = "de"
            ' Belgium honours French, German or Dutch by copying the language into the country,
            ' e.g. ("BE","fr") gives "fr-FR" and ("BE","de") gives "de-DE". Any other language
            ' gives "nl-NL".
            Case "BE"
                If languageCode = "fr" Or languageCode = "de" Or languageCode = "nl" Then
                    countryCode = languageCode.ToUpper
                Else
                    languageCode = "nl"
                    countryCode = languageCode.ToUpper
                End If
            ' From here down only the language is forced and the country is kept, e.g. "DK" with
            ' any language gives "da-DK".
            Case "DK"
                languageCode = "da"

            Case "FI"
                languageCode = "fi"

            Case "FR"
                languageCode = "fr"

            Case "IT"
                languageCode = "it"
            Case "NL"
                languageCode = "nl"

            Case "PL"
                languageCode = "pl"

            Case "PT"
                languageCode = "pt"

            Case "SE"
                languageCode = "sv"
            Case "TR"
                languageCode = "tr"

            ' CN gives "zh-CN". No case covers "TW" or "HK", so those fall to the Else branch and
            ' give "en-US".
            Case "CN"
                languageCode = "zh" 'China assumes simplified chinese (default)

            Case "JP"
                languageCode = "ja"

            Case "KR"
                languageCode = "ko"
            Case Else
                'everything else is treated as english
                countryCode = "US"
                languageCode = "en"
        End Select
        Return languageCode & "-" & countryCode
    End Function
    ''' <summary>
    ''' Returns only a bare language code for a country and ignores any user language. The first
    ''' Case and the Else both give "en", so unlisted codes such as "ZA" or "WW" also give "en".
    ''' </summary>
    Public Shared Function getDefaultLanguageForCountry(ByVal countryCode As String) As String
        Dim languageCode As String = "en"
        Select Case countryCode
            Case "US", "CA", "IE", "GB", "AU", "SG", "MY", "HK", "IN"
                languageCode = "en"
            Case "AR", "CL", "CO", "EC", "MX", "PE", "VE"
                languageCode = "es"
            Case "BR"
                languageCode = "pt"
            Case "AT", "DE"
                languageCode = "de"
            ' Belgium defaults to Dutch; passing "nl" with "BE" to
            ' getLangCountryCodeForTranslationXML then yields "nl-NL".
            Case "BE"
                languageCode = "nl"
            Case "DK"
                languageCode = "da"
            Case "ES"
                languageCode = "es"
            Case "FI"
                languageCode = "fi"

            Case "FR"
                languageCode = "fr"

            Case "IT"
                languageCode = "it"
            Case "NL"
                languageCode = "nl"

            Case "PL"
                languageCode = "pl"

            Case "PT"
                languageCode = "pt"

            Case "SE"
                languageCode = "sv"
            Case "TR"
                languageCode = "tr"
            Case "CN"
                languageCode = "zh" 'China assumes simplified chinese (default) [Microsoft gets zh right]

            Case "JP"
                languageCode = "ja"

            Case "KR"
                languageCode = "ko"
            Case Else
                languageCode = "en"
        End Select
        Return languageCode
    End Function
    ''' <summary>
    ''' Reads the Nation value from the registry hive of the LocalSystem account (SID S-1-5-18),
    ''' which is that account's setting rather than the signed-in user's, and converts it to a
    ''' two-letter country code. The value is a geographic ID stored as text. Unmatched values give
    ''' "WW", the same fallback token GetRegion uses.
    ''' </summary>
    Public Shared Function GetOOBECountryCode() As String

        Dim keyVal As String
        ' The opened subkey is used without a Nothing check, so the Geo key has to exist under
        ' that hive for GetValue to be reached.
        Using geoKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.Users.OpenSubKey("S-1-5-18\Control Panel\International\Geo")
            ' A missing Nation value returns the "" default, which matches no Case, so the method
            ' returns "WW".
            keyVal = geoKey.GetValue("Nation", "").ToString
        End Using

        ' Matching is on the exact text of the value, which is neither parsed nor trimmed, so
        ' "244" gives "US" and "242" gives "GB".
        Select Case keyVal
            Case "3"
                Return "AF"
            Case "6"
                Return "AL"
            Case "8"
                Return "AD"
            Case "9"
                Return "AO"
            Case "10"
                Return "AS"
            ' The IDs are not in numeric order and large ones sit among small ones. Only the first
            ' matching Case runs, so search the whole list before adding a value to avoid a
            ' duplicate that would never be reached.
            Case "10028789"
                Return "AX"
            Case "4"
                Return "DZ"
            Case "15"
                Return "AI"
            Case "2"
                Return "AG"
            Case "11"
                Return "AR"
            Case "7"
                Return "AM"
            Case "1"
                Return "AW"
            Case "12"
                Return "AU"
            Case "14"
                Return "AT"
            Case "5"
                Return "AZ"
            Case "19"
                Return "BW"
            Case "22"
                Return "BS"
            Case "17"
                Return "BH"
            Case "23"
                Return "BD"
            Case "18"
                Return "BB"
            Case "28"
                Return "BJ"
            Case "29"
                Return "BY"
            Case "21"
                Return "BE"
            Case "24"
                Return "BZ"
            Case "20"
                Return "BM"
            Case "26"
                Return "BO"
            Case "27"
                Return "MM"
            Case "25"
                Return "BA"
            Case "32"
                Return "BR"
            Case "34"
                Return "BT"
            Case "35"
                Return "BG"
            Case "37"
                Return "BN"
            Case "38"
                Return "BI"
            Case "40"
                Return "KH"
            Case "39"
                Return "CA"
            Case "41"
                Return "TD"
            Case "43"
                Return "CG"
            Case "44"
                Return "CD"
            Case "47"
                Return "KY"
            Case "46"
                Return "CL"
            Case "45"
                Return "CN"
            Case "49"
                Return "CM"
            Case "50"
                Return "KM"
            Case "135"
                Return "CX"
            Case "48"
                Return "CC"
            Case "51"
                Return "CO"
            Case "58"
                Return "CK"
            Case "54"
                Return "CR"
            Case "55"
                Return "CF"
            Case "56"
                Return "CU"
            Case "57"
                Return "CV"
            Case "108"
                Return "HR"
            Case "59"
                Return "CY"
            Case "75"
                Return "CZ"
            Case "61"
                Return "DK"
            Case "62"
                Return "DJ"
            Case "63"
                Return "DM"
            Case "65"
                Return "DO"
            Case "66"
                Return "EC"
            Case "67"
                Return "EG"
            Case "69"
                Return "GQ"
            Case "71"
                Return "ER"
            Case "72"
                Return "SV"
            Case "73"
                Return "ET"
            Case "70"
                Return "EE"
            Case "78"
                Return "FJ"
            Case "77"
                Return "FI"
            Case "80"
                Return "FM"
            Case "81"
                Return "FO"
            Case "84"
                Return "FR"
            Case "76"
                Return "GF"
            Case "86"
                Return "GM"
            Case "87"
                Return "GA"
            Case "88"
                Return "GE"
            Case "94"
                Return "DE"
            Case "89"
                Return "GH"
            Case "98"
                Return "GR"
            Case "90"
                Return "GI"
            Case "91"
                Return "GD"
            Case "93"
                Return "GL"
            Case "96"
                Return "GP"
            Case "99"
                Return "GT"
            Case "100"
                Return "GN"
            Case "101"
                Return "GY"
            Case "103"
                Return "HT"
            Case "106"
                Return "HN"
            Case "104"
                Return "HK"
            Case "109"
                Return "HU"
            Case "110"
                Return "IS"
            Case "113"
                Return "IN"
            Case "114"
                Return "IO"
            Case "111"
                Return "ID"
            Case "116"
                Return "IR"
            Case "119"
                Return "CI"
            Case "121"
                Return "IQ"
            Case "68"
                Return "IE"
            Case "117"
                Return "IL"
            Case "118"
                Return "IT"
            Case "124"
                Return "JM"
            Case "122"
                Return "JP"
            Case "126"
                Return "JO"
            Case "137"
                Return "KZ"
            Case "129"
                Return "KE"
            Case "131"
                Return "KP"
            Case "133"
                Return "KI"
            Case "134"
                Return "KR"
            Case "136"
                Return "KW"
            Case "130"
                Return "KG"
            Case "138"
                Return "LA"
            Case "140"
                Return "LV"
            Case "139"
                Return "LB"
            Case "141"
                Return "LT"
            Case "142"
                Return "LR"
            Case "145"
                Return "LI"
            Case "146"
                Return "LS"
            Case "147"
                Return "LU"
            Case "148"
                Return "LY"
            Case "151"
                Return "MO"
            Case "149"
                Return "MG"
            Case "167"
                Return "MY"
            Case "160"
                Return "MU"
            Case "165"
                Return "MV"
            Case "166"
                Return "MX"
            Case "152"
                Return "MD"
            Case "156"
                Return "MW"
            Case "158"
                Return "MC"
            Case "154"
                Return "MN"
            Case "155"
                Return "MS"
            Case "157"
                Return "ML"
            Case "159"
                Return "MA"
            Case "162"
                Return "MR"
            Case "163"
                Return "MT"
            Case "176"
                Return "NL"
            Case "168"
                Return "MZ"
            Case "169"
                Return "AN"
            Case "170"
                Return "NC"
            Case "178"
                Return "NP"
            Case "180"
                Return "NR"
            Case "183"
                Return "NZ"
            Case "182"
                Return "NI"
            Case "175"
                Return "NG"
            Case "52"
                Return "MP"
            Case "177"
                Return "NO"
            Case "164"
                Return "OM"
            Case "190"
                Return "PK"
            Case "161498099"
                Return "PS"
            Case "192"
                Return "PA"
            Case "194"
                Return "PG"
            Case "185"
                Return "PY"
            Case "187"
                Return "PE"
            Case "195"
                Return "PW"
            Case "196"
                Return "GW"
            Case "201"
                Return "PH"
            Case "191"
                Return "PL"
            Case "193"
                Return "PT"
            Case "202"
                Return "PR"
            Case "197"
                Return "QA"
            Case "198"
                Return "RE"
            Case "200"
                Return "RO"
            Case "203"
                Return "RU"
            Case "204"
                Return "RW"
            Case "207"
                Return "KN"
            Case "208"
                Return "SC"
            Case "210"
                Return "SN"
            Case "214"
                Return "SM"
            Case "218"
                Return "LC"
            Case "248"
                Return "VC"
            Case "259"
                Return "WS"
            Case "205"
                Return "SA"
            Case "215"
                Return "SG"
            Case "143"
                Return "SK"
            Case "212"
                Return "SI"
            Case "213"
                Return "SL"
            Case "30"
                Return "SB"
            Case "209"
                Return "ZA"
            Case "216"
                Return "SO"
            Case "217"
                Return "ES"
            Case "219"
                Return "SD"
            Case "42"
                Return "LK"
            Case "181"
                Return "SR"
            Case "220"
                Return "SJ"
            Case "221"
                Return "SE"
            Case "222"
                Return "SY"
            Case "223"
                Return "CH"
            Case "232"
                Return "TG"
            Case "237"
                Return "TW"
            Case "228"
                Return "TJ"
            Case "227"
                Return "TH"
            Case "225"
                Return "TT"
            Case "231"
                Return "TO"
            Case "233"
                Return "ST"
            Case "234"
                Return "TN"
            Case "235"
                Return "TR"
            Case "236"
                Return "TV"
            Case "238"
                Return "TM"
            Case "239"
                Return "TZ"
            Case "229"
                Return "TC"
            Case "240"
                Return "UG"
            Case "241"
                Return "UA"
            Case "224"
                Return "AE"
            Case "242"
                Return "GB"
            Case "244"
                Return "US"
            Case "245"
                Return "BF"
            Case "246"
                Return "UY"
            Case "247"
                Return "UZ"
            Case "174"
                Return "VU"
            Case "206"
                Return "PM"
            Case "249"
                Return "VE"
            Case "251"
                Return "VN"
            Case "250"
                Return "VG"
            Case "252"
                Return "VI"
            Case "253"
                Return "VA"
            Case "254"
                ' "NA" here is a country code, while GetRegion uses "NA" as a region result.
                ' Passing this "NA" into GetRegion matches none of its cases and gives "WW".
                Return "NA"
            Case "257"
                Return "EH"
            Case "260"
                Return "SZ"
            Case "261"
                Return "YE"
            Case "263"
                Return "ZM"
            Case "264"
                Return "ZW"
            Case "270"
                Return "ME"
            Case "271"
                Return "RS"
            Case "301" 'not in Win7/Win8 only XP..
                Return "AQ"
            Case "306"
                Return "BV"
            Case "315"
                Return "FK"
            Case "318"
                Return "PF"
            Case "319"
                Return "TF"
            Case "322"
                Return "GU"
            Case "324"
                Return "GG"
            Case "325"
                Return "HM"
            Case "328"
                Return "JE"
            Case "330"
                Return "MQ"
            Case "331"
                Return "YT"
            Case "335"
                Return "NU"
            Case "336"
                Return "NF"
            Case "339"
                Return "PN"
            Case "342"
                Return "GS"
            Case "343"
                Return "SH"
            Case "347"
                Return "TK"
            Case "352"
                Return "WF"
            Case "15126"
                Return "IM"
            Case "19618"
                Return "MK"
            Case "31706"
                Return "MF"
            Case "161832015"
                Return "BL"
            Case "161832256"
                Return "UM"

            ' This "WW" stays "WW" if passed on to GetRegion, and getDefaultLanguageForCountry
            ' maps it to "en".
            Case Else
                Return "WW"
        End Select
    End Function
#End Region

End Class
