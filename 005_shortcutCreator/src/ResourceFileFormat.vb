' Reads one localization file and turns its entries into a flat list of name, value and locale
' records, first working out which XML layout the file uses. The constructor loads a shared locale
' lookup document from an embedded resource, infers a default locale from the folder path or file
' name, then parses the XML and sets type and resources. Each locResource normalizes its locale to
' "ll-CC" form through convertToFiveLetterCode. That method, localeDesc and LCID all read the
' shared lookup document, and they fall back to fixed values while it is unloaded. Help text for
' the formats is cached lazily in a shared array.
Imports commonUtils
Imports System.Xml

Public Class ResourceFileFormat
#Region "Member Variables"
    ''' <summary>
    ''' Seven help sections, indices 0 through 6, shared by all instances and filled on first use of
    ''' FileFormatHelp.
    ''' </summary>
    Public Shared helpStrings(6) As String
    Public fileName As String
    Public filePath As String
    Public fileExt As String
    Public type As fileFormatType
    ''' <summary>
    ''' Normalized by formatLocale to lowercase with a hyphen, such as "fr" or "de-de"; the
    ''' constructor falls back to "en-us" when nothing in the path matches.
    ''' </summary>
    Dim locale2or5Letter As String = ""
    ''' <summary>
    ''' The "ll-CC" form from convertToFiveLetterCode, such as "de-DE"; localeDesc queries the
    ''' lookup with this value.
    ''' </summary>
    Dim locale5Letter As String = ""
    ''' <summary>
    ''' Picks which of the two locale fields the locale property returns; nothing in this class sets
    ''' it to True.
    ''' </summary>
    Public is5LetterFormat As Boolean = False
    ''' <summary>
    ''' Shared by every instance and by locResource; it is loaded by the first constructor that
    ''' succeeds, and every lookup checks DocumentElement before using it.
    ''' </summary>
    Private Shared localeLookupXmlDoc As New XmlDocument
    Public resources As New List(Of locResource)
#End Region

#Region "Properties"
    Public Shared ReadOnly Property FileFormatHelp(ByVal Index As Integer) As String
        Get
            ' Lazy load, keyed on section 0 being empty; an unassigned array slot compares equal
            ' to "" in VB.
            If helpStrings(0) = "" Then
                Dim helpStringIndex As Integer
                Dim assembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
                Dim AssemblyName As String = assembly.GetName.Name.ToString
                Dim textStream As New IO.StreamReader(assembly.GetManifestResourceStream(AssemblyName & ".fileFormats.ini"))
                helpStringIndex = 0
                ' The first line of the embedded file is read and discarded before the loop.
                Dim myString As String = textStream.ReadLine
                While Not textStream.EndOfStream
                    myString = textStream.ReadLine
                    ' A header such as "[1]" advances the index, and every other line is appended
                    ' with CRLF. For example, lines "a", "[1]", "b" give helpStrings(0) = "a" &
                    ' vbCrLf and helpStrings(1) = "b" & vbCrLf. Headers are matched only in
                    ' increasing order.
                    If myString.StartsWith("[" & (helpStringIndex + 1).ToString & "]") Then
                        helpStringIndex += 1
                    Else
                        helpStrings(helpStringIndex) &= myString & Microsoft.VisualBasic.vbCrLf
                    End If
                End While
            End If
            Return helpStrings(Index)
        End Get
    End Property

    Public ReadOnly Property localeDesc As String
        Get
            If localeLookupXmlDoc.DocumentElement Is Nothing Then
                Return "localesLookup is not loaded"
            End If
            ' The XPath compares fiveLetter with the "ll-CC" value, so a missing node returns
            ' "Invalid locale" rather than throwing.
            Dim localeNode As XmlNode = localeLookupXmlDoc.DocumentElement.SelectSingleNode("lookup[fiveLetter='" & locale5Letter & "']")
            If localeNode Is Nothing Then Return "Invalid locale"
            Return localeNode.SelectSingleNode("name").InnerText
        End Get
    End Property
    Public Property locale() As String
        Get
            ' The setter below updates only locale2or5Letter, so locale5Letter and localeDesc keep
            ' the value the constructor computed.
            Return IIf(is5LetterFormat, locale5Letter, locale2or5Letter)
        End Get
        Set(ByVal value As String)
            locale2or5Letter = formatLocale(value)
        End Set
    End Property
    Public ReadOnly Property ToString() As String
        Get
            ' Produces text such as "strings.xml (fr)", with a suffix added when parsing marked
            ' the file Invalid.
            If type = fileFormatType.Invalid Then Return fileName & " (" & locale & ") -- Invalid xml or format"
            Return fileName & " (" & locale & ")"
        End Get
    End Property
#End Region


    Public Sub New(ByVal path As String)
        ' Errors while loading the lookup are swallowed; the document then stays without a root,
        ' and the lookups return their fallbacks.
        Try
            If localeLookupXmlDoc.DocumentElement Is Nothing Then
                Dim assembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
                Dim AssemblyName As String = assembly.GetName.Name.ToString
                localeLookupXmlDoc.Load(assembly.GetManifestResourceStream(AssemblyName & ".localesLookup.xml"))
            End If
        Catch ex As Exception

        End Try

        filePath = path
        fileName = filePath.Substring(filePath.LastIndexOf("\") + 1)
        Dim dotIndex As Integer = fileName.LastIndexOf(".")
        ' The file name must contain a dot, because LastIndexOf returns -1 otherwise and
        ' Substring(0, -1) throws out of the constructor.
        Dim fileNameOnly As String = fileName.Substring(0, dotIndex)
        fileExt = fileName.Substring(dotIndex + 1).ToLower

        Dim folders() As String = filePath.Split("\"c)
        ' Searches from the file end toward the drive, so the folder nearest the file wins. For
        ' C:\loc\de\res\fr\strings.xml, "strings.xml" and "fr" are tried in that order and "fr" is
        ' kept; "res" fails on length and "C:" fails on its colon.
        For folderIndex As Integer = folders.Length - 1 To 0 Step -1
            Dim folder As String = folders(folderIndex)
            If isValidLocale(folder) Then
                locale2or5Letter = folder.ToLower
                Exit For
            End If
        Next
        If locale2or5Letter = "" Then
            ' The second source is a whole base name that is a locale, such as "de-DE.xml", giving
            ' "de-de".
            If isValidLocale(fileNameOnly) Then
                locale2or5Letter = fileNameOnly.ToLower
            End If
        End If
        If locale2or5Letter = "" Then
            ' The third source is the text after the last underscore, such as "appStrings_ja.xml",
            ' giving "ja".
            Dim myIndex As Integer = fileNameOnly.LastIndexOf("_")
            If Not myIndex = -1 Then
                Dim myLocale As String = fileNameOnly.Substring(myIndex + 1)
                If isValidLocale(myLocale) Then
                    locale2or5Letter = myLocale.ToLower
                End If
            End If
        End If
        ' Records whether the locale came from the path or name rather than the default; the
        ' per-locale layouts below use this to decide whether a lone locale element may be
        ' overridden.
        Dim isPathLocale As Boolean = (locale2or5Letter <> "")
        If locale2or5Letter = "" Then
            locale2or5Letter = "en-us"
        End If
        locale2or5Letter = formatLocale(locale2or5Letter)
        locale5Letter = convertToFiveLetterCode(locale2or5Letter)
        Dim myDoc As New XmlDocument
        Dim myXMLloaded As Boolean = False
        Try
            myDoc.Load(path)
            myXMLloaded = True
        Catch ex As Exception
            ' An unreadable or malformed file leaves resources empty and skips all layout
            ' detection.
            type = fileFormatType.Invalid
        End Try
        If myXMLloaded Then
            Dim myDocument As XmlNode = myDoc.DocumentElement
            ' A non-comment child without an x:Key attribute marks the file Invalid, and resources
            ' added before it stay in the list.
            If fileExt = "xaml" Then
                type = fileFormatType.LocaleXAML
                'Format for 2-letter locale XAML files
                Try
                    For Each resElement As XmlNode In myDocument.ChildNodes
                        If resElement.Name = "#comment" Then
                            'Skip comments
                        Else
                            resources.Add(New locResource( _
                                resElement.Attributes("x:Key").Value, _
                                resElement.InnerText, _
                                locale2or5Letter))
                        End If
                    Next
                Catch ex As Exception
                    type = fileFormatType.Invalid
                End Try
            Else
                Dim result As Boolean
                Dim isAllFiveLetterLocales As Boolean
                Try
                    ' Layouts are tried in a fixed order, and the first match wins. FirstChild
                    ' must be an element named "resource", so a leading comment or an empty root
                    ' fails here, and an empty root throws and ends as Invalid.
                    If myDocument.FirstChild.Name = "resource" Then
                        type = fileFormatType.ResourceXML
                        'Format for old classic XML files Metro loc files
                        For Each resElement As XmlNode In myDocument.ChildNodes
                            If resElement.Name = "#comment" Then
                                'Skip comments
                            Else
                                ' Each entry needs name and value child elements. A missing one
                                ' makes SelectSingleNode return Nothing, and the resulting
                                ' exception marks the file Invalid.
                                resources.Add(New locResource( _
                                    resElement.SelectSingleNode("name").InnerText, _
                                    resElement.SelectSingleNode("value").InnerText, _
                                    locale2or5Letter))
                            End If
                        Next

                        Exit Sub
                    ElseIf myDocument.Name = "AppManagementSetting" Then
                        'TSRegXML format
                        type = fileFormatType.TSRegXML
                        For Each entryNode As XmlNode In myDocument.SelectNodes("LocalizedDisplayNames/Entries/Entry")
                            ' Each Entry becomes a resource named "appName", with its locale taken
                            ' from the Key attribute rather than the path.
                            resources.Add(New locResource( _
                                "appName", _
                                entryNode.Attributes.GetNamedItem("Value").Value, _
                                entryNode.Attributes.GetNamedItem("Key").Value))
                        Next
                        GoTo continueHere
                    Else
                        result = True
                        ' Every non-comment root child must be named like a locale. A text node
                        ' fails because "#text" has no hyphen or underscore at index 2, and a root
                        ' with only comments or no children passes, giving LocaleResXML with no
                        ' resources.
                        For Each locElement As XmlNode In myDocument.ChildNodes
                            If locElement.Name = "#comment" Then
                            ElseIf Not isValidLocale(locElement.Name) Then
                                result = False
                                Exit For
                            End If
                        Next
                        If result Then
                            type = fileFormatType.LocaleResXML
                            ' Counts every child node, comments included. With at most one child,
                            ' a locale from the path is used instead of the element name, so a
                            ' lone <de-de> element in a file under a "fr" folder is stored as
                            ' fr-FR. Without one in the path, the element name is kept.
                            isAllFiveLetterLocales = (myDocument.ChildNodes.Count <= 1) AndAlso isPathLocale
                            'Format for file with root node that is a list of loc keys for specific LCIDs
                            For Each locElement As XmlNode In myDocument.ChildNodes
                                If locElement.Name = "#comment" Then
                                    'Skip comments
                                Else
                                    For Each resElement As XmlNode In locElement.ChildNodes
                                        If resElement.Name = "#comment" Then
                                            'Skip comments
                                        Else
                                            resources.Add(New locResource( _
                                                resElement.Name, _
                                                resElement.InnerText, _
                                                IIf(isAllFiveLetterLocales, locale2or5Letter, locElement.Name)))
                                        End If
                                    Next
                                End If
                            Next
                            GoTo continueHere
                        End If
                    End If

                    ' The fallback scan stops at the first root element whose children are not all
                    ' locale elements. A text child there selects TranslationKeys; any other
                    ' non-locale child leaves both flags False, and the file ends Invalid.
                    Dim isResElementLocalized As Boolean = True
                    Dim isResLocElement As Boolean = False
                    For Each resElement As XmlNode In myDocument.ChildNodes
                        If resElement.Name = "#comment" Then
                            'Skip comments
                        ElseIf resElement.HasChildNodes Then
                            ' Elements with no children skip this check, so <root><title/></root>
                            ' is classed ResLocaleXML with zero resources.
                            For Each locElement As XmlNode In resElement.ChildNodes
                                If locElement.Name = "#comment" Then
                                    'Skip comments
                                ElseIf locElement.Name = "#text" Then
                                    'Plain text for resLoc means even non-localized elements have even this shell setup
                                    isResLocElement = True
                                    isResElementLocalized = False
                                    Exit For
                                ElseIf Not isValidLocale(locElement.Name) Then
                                    isResElementLocalized = False
                                    Exit For
                                End If
                            Next
                        End If
                        If Not isResElementLocalized Then
                            Exit For
                        End If
                    Next
                    If isResElementLocalized Then
                        type = fileFormatType.ResLocaleXML
                        'Format for file with root node that is a list of elements, each element has a list of keys for specific locales
                        For Each resElement As XmlNode In myDocument.ChildNodes
                            If resElement.Name = "#comment" Then
                                'Skip comments
                            Else
                                ' Same rule per element: an element with at most one child takes
                                ' a locale from the path, not from the child's name.
                                isAllFiveLetterLocales = (resElement.ChildNodes.Count <= 1) AndAlso isPathLocale
                                For Each locElement As XmlNode In resElement.ChildNodes
                                    If locElement.Name = "#comment" Then
                                        'Skip comments
                                    Else
                                        resources.Add(New locResource( _
                                            resElement.Name, _
                                            locElement.InnerText, _
                                            IIf(isAllFiveLetterLocales, locale2or5Letter, locElement.Name)))
                                    End If
                                Next
                            End If

                        Next
                        GoTo continueHere
                    ElseIf isResLocElement Then
                        ' This is reached only when the first failing element held text. For
                        ' <root><title>Hi</title></root> under a "ja" folder, one resource title =
                        ' "Hi" is added for the "ja" locale. For
                        ' <root><a><b/></a><title>Hi</title></root>, "b" fails first and the file
                        ' is Invalid.
                        type = fileFormatType.TranslationKeys
                        'Format for file with root node that is a list of loc keys for a specific LCID
                        For Each locElement As XmlNode In myDocument.ChildNodes
                            If locElement.Name = "#comment" Then
                                'Skip comments
                            Else
                                resources.Add(New locResource( _
                                    locElement.Name, _
                                    locElement.InnerText, _
                                    locale2or5Letter))
                            End If
                        Next
                        GoTo continueHere
                    End If

                    ' Reached when neither flag allowed a layout, such as an element holding a
                    ' non-locale child element.
                    type = fileFormatType.Invalid

' Every successful branch jumps here to skip the Invalid assignment above; exceptions from any
' branch end in the Catch below.
continueHere:

                Catch ex As Exception
                    type = fileFormatType.Invalid
                End Try
            End If
        End If

    End Sub

#Region "Private functions"
    ''' <summary>
    ''' Normalizes a locale string: underscores become hyphens, "no" becomes "nb", and the result is
    ''' lowercased. "pt_BR" gives "pt-br".
    ''' </summary>
    Private Function formatLocale(ByVal src As Object) As String
        src = src.Replace("_", "-")
        If src = "no" Then
            src = "nb"
        End If
        src = src.ToLower
        Return src
    End Function
#End Region

#Region "Public Shared functions"
    ''' <summary>
    ''' A two-letter code is looked up by twoOrFiveLetter, then by twoLetterAlternate. A five-letter
    ''' code passes through, and anything else keeps "xx-xx".
    ''' </summary>
    Public Shared Function convertToFiveLetterCode(ByVal localeToConvert As String)
        Dim fiveLetterLocale As String = "xx-xx"

        If localeToConvert.Length = 2 Then

            If Not localeLookupXmlDoc.DocumentElement Is Nothing Then
                Dim localeNode As XmlNode = localeLookupXmlDoc.DocumentElement.SelectSingleNode("lookup[twoOrFiveLetter='" & localeToConvert & "']")

                If localeNode Is Nothing Then
                    localeNode = localeLookupXmlDoc.DocumentElement.SelectSingleNode("lookup[twoLetterAlternate='" & localeToConvert & "']")
                End If

                If Not localeNode Is Nothing Then
                    fiveLetterLocale = localeNode.SelectSingleNode("fiveLetter").InnerText
                End If
            End If

        ElseIf localeToConvert.Length = 5 Then
            fiveLetterLocale = localeToConvert
        End If

        ' Rebuilds the result as "ll-CC" from positions 0-1 and 3-4, so "pt_br" becomes "pt-BR".
        ' An unmatched two-letter code becomes "xx-XX".
        fiveLetterLocale = fiveLetterLocale.Substring(0, 2).ToLower & "-" & fiveLetterLocale.Substring(3, 2).ToUpper

        Return fiveLetterLocale
    End Function
    ''' <summary>
    ''' This is the reverse mapping. A five-letter code must match fiveLetter exactly in the lookup,
    ''' and a two-letter code is only lowercased. Other lengths and misses return "xx-xx" without
    ''' case normalization.
    ''' </summary>
    Public Shared Function convertToTwoOrFiveLetterCode(ByVal localeToConvert As String)
        Dim twoOrFiveLetterLocale As String = "xx-xx"

        If localeToConvert.Length = 5 Then

            If Not localeLookupXmlDoc.DocumentElement Is Nothing Then
                Dim localeNode As XmlNode = localeLookupXmlDoc.DocumentElement.SelectSingleNode("lookup[fiveLetter='" & localeToConvert & "']")

                If Not localeNode Is Nothing Then
                    twoOrFiveLetterLocale = localeNode.SelectSingleNode("twoOrFiveLetter").InnerText
                End If
            End If

        ElseIf localeToConvert.Length = 2 Then
            twoOrFiveLetterLocale = localeToConvert.ToLower
        End If

        Return twoOrFiveLetterLocale
    End Function
    ''' <summary>
    ''' Accepts only two ASCII letters, or five characters with "-" or "_" at index 2 and ASCII
    ''' letters elsewhere. "en-US" and "fr" pass; "en.US", "e1" and "eng" fail.
    ''' </summary>
    Public Shared Function isValidLocale(ByVal src As String) As Boolean
        If src.Length = 5 Then
            Dim midChar As String = src.Substring(2, 1)
            ' A five-character string with any other separator skips this block and reaches the
            ' final Return False.
            If midChar = "-" Or midChar = "_" Then
                For chri As Integer = 0 To src.Length - 1
                    If Not chri = 2 Then
                        Dim ch As Char = src(chri)
                        If (Asc(ch) >= 65 And Asc(ch) <= 90) Or (Asc(ch) >= 97 And Asc(ch) <= 122) Then
                        Else
                            Return False
                        End If
                    End If
                Next
                Return True
            End If
        ElseIf src.Length = 2 Then
            For Each c As Char In src.ToCharArray
                If (Asc(c) >= 65 And Asc(c) <= 90) Or (Asc(c) >= 97 And Asc(c) <= 122) Then
                Else
                    Return False
                End If
            Next
            Return True
        End If
        Return False
    End Function
#End Region

    ''' <summary>
    ''' The constructor sets exactly one of these per file; Invalid covers unreadable XML, an
    ''' unrecognized layout, and any exception during parsing.
    ''' </summary>
    Public Enum fileFormatType
        ResourceXML
        ResLocaleXML
        LocaleResXML
        TranslationKeys
        LocaleXAML
        TSRegXML
        Invalid
    End Enum

    ''' <summary>
    ''' One parsed entry; the constructor fixes resLocale in "ll-CC" form, so "fr_ca" is stored as
    ''' "fr-CA".
    ''' </summary>
    Public Class locResource
        Public resName As String
        Public resValue As String
        Public resLocale As String

        Public Sub New(ByVal name As String, ByVal value As String, ByVal locale As String)
            Me.resName = name
            Me.resValue = value
            Me.resLocale = convertToFiveLetterCode(locale)
        End Sub

        ''' <summary>
        ''' Reads the lcid value of the lookup node whose fiveLetter matches resLocale. It falls
        ''' back to 9 when the lookup is unloaded or the locale is absent, and CInt throws if the
        ''' stored text is not numeric.
        ''' </summary>
        Public ReadOnly Property LCID() As Integer
            Get
                If localeLookupXmlDoc.DocumentElement Is Nothing Then
                    Return 9
                End If
                Dim localeNode As XmlNode = localeLookupXmlDoc.DocumentElement.SelectSingleNode("lookup[fiveLetter='" & resLocale & "']")
                If localeNode Is Nothing Then Return 9
                Return CInt(localeNode.SelectSingleNode("lcid").InnerText)
            End Get
        End Property
    End Class

End Class
