' Filters the document entries of an XML docType node against this system's settings, then copies
' the matching files into a folder for that type. CollectSystemConfigs fills the shared settings
' first. A DocProcessor built on a docType node records which specs its documents carry.
' ProcessAndMatch then runs one pass per spec and builds a child DocProcessor for each document
' node; the child reads the parent's spec flags to decide which checks to run. Non-matching nodes
' are removed from the XML, matches are gathered in matchingDocuments, and the names of copied or
' deleted files build up in the shared lists.
Imports System.IO
Imports System.Xml

Public Class DocProcessor
    Public Shared productLine As String
    Public Shared eDocLaunchOnly As Boolean = False
    Public Shared languageSettingsIniPath As String = "C:\ixvevo\support\LanguageSettings.ini"
    Public Shared countryOptionCode As String
    Public Shared langCountryCode As String
    Public Shared rStonePostIni As INIUtils.IniFile
    ''' <summary>
    ''' Comma-separated names of files deleted from the documents path, shared by all processors;
    ''' copiedDocsList below holds copied names in the same format.
    ''' </summary>
    Public Shared removedDocsList As String = ""
    Public Shared copiedDocsList As String = ""
    Public Shared supportedLangs As Collection
    Public Shared deleteNonRegionFilesAfterCooking = False

    Public docTypeProcessor As DocProcessor
    Public eDocTypeNode As XmlNode
    Public docTypeCode As String
    Public docTypeName As String
    Public docTypeTitle As String
    Public matchingDocuments As Collection
    Public matchingEnglishDocument As String
    Public documentFile As String

    ''' <summary>
    ''' Must run before any DocProcessor is constructed, because the constructor reads these shared
    ''' values. The language code read from the INI also selects which languages go into
    ''' supportedLangs.
    ''' </summary>
    Public Shared Sub CollectSystemConfigs()
        rStonePostIni = INIUtils.GetRStonePostIni()
        productLine = INIUtils.getProductLine()
        countryOptionCode = rStonePostIni.GetKeyValue("", "LANGUAGECODE")
        supportedLangs = INIUtils.getSupportedLangs(languageSettingsIniPath, countryOptionCode)

        Dim LC As New LangCountry
        langCountryCode = LC.GetLangCountryCode().ToLower()
    End Sub
    ''' <summary>
    ''' Only a docType processor sets gbuMatch, and only a document processor sets the other four.
    ''' </summary>
    Public gbuMatch As Boolean = False
    Public skuMatch As Boolean = False
    Public warrantyMatch As Boolean = False
    Public countryMatch As Boolean = False
    Public localeMatch As Boolean = False

    ''' <summary>
    ''' On a docType processor each flag is True when any child document lists that spec. On a
    ''' document processor it describes only that document. ProcessAndMatch clears the docType flags
    ''' as its passes finish.
    ''' </summary>
    Public gbuSpecPresent As Boolean = False
    Public skuSpecPresent As Boolean = False
    Public warrantySpecPresent As Boolean = False
    Public countrySpecPresent As Boolean = False
    Public localeSpecPresent As Boolean = False

    'generic function to be used for any doc or docType node
    Public Sub New(ByRef docNode As XmlNode, Optional ByRef docTypeProcessorExt As DocProcessor = Nothing)
        ' The prefix stays empty for a document node, so the spec paths below are read relative to
        ' the document itself.
        Dim specXPathPrefix As String = ""
        Dim isDocument As Boolean = False

        ' A docType node needs Code, Name and Title attributes. Any other node is treated as a
        ' document whose parent carries Code and which has a fileName child. For such a node
        ' docTypeProcessorExt must be supplied, because its flags are read below.
        If docNode.Name = "docType" Then
            specXPathPrefix = "document/"
            eDocTypeNode = docNode
            docTypeCode = docNode.Attributes.GetNamedItem("Code").Value
            docTypeName = docNode.Attributes.GetNamedItem("Name").Value
            docTypeTitle = docNode.Attributes.GetNamedItem("Title").Value

            gbuSpecPresent = (docNode.SelectNodes("ProductLines/GBU").Count > 0)

            ' Only docType processors get this collection, and IsMatchingDocument adds to it.
            matchingDocuments = New Collection
        Else
            docTypeProcessor = docTypeProcessorExt

            docTypeCode = docNode.ParentNode.Attributes.GetNamedItem("Code").Value
            documentFile = docNode.SelectSingleNode("fileName").InnerText
            isDocument = True
        End If

        skuSpecPresent = (docNode.SelectNodes(specXPathPrefix + "skus/sku/detection/name").Count > 0)
        warrantySpecPresent = (docNode.SelectNodes(specXPathPrefix + "warrantyFlags/warrantyFlag/warrantyFlagCode").Count > 0)
        countrySpecPresent = (docNode.SelectNodes(specXPathPrefix + "countries/country/countryOptionCode").Count > 0)
        localeSpecPresent = (docNode.SelectNodes(specXPathPrefix + "locales/locale/localeId").Count > 0)

        If isDocument Then
            debugLog.debugMessage("----" + documentFile + ": " + "countrySpecPresentForThisDoc=" + countrySpecPresent.ToString + " localeSpecPresentForThisDoc=" + localeSpecPresent.ToString + " skuSpecPresentForThisDoc=" + skuSpecPresent.ToString + " warrantySpecPresentForThisDoc=" + warrantySpecPresent.ToString, {})

            ' Each check runs only while the parent docType still flags that spec; otherwise the
            ' match defaults to True. So a spec cleared by ResetSpec no longer filters documents
            ' built in later passes.
            skuMatch = If(docTypeProcessor.skuSpecPresent, DocUtils.isSkuMatchPresent(docNode, rStonePostIni), True)
            warrantyMatch = If(docTypeProcessor.warrantySpecPresent, DocUtils.isWarrantyFlagMatchPresent(docNode, rStonePostIni), True)

            If docTypeProcessor.countrySpecPresent Then
                countryMatch = DocUtils.isCountryMatchPresent(docNode, countryOptionCode)
            Else
                countryMatch = True
            End If

            If docTypeProcessor.localeSpecPresent Then
                ' In launch-only mode the locale is matched against langCountryCode, and the call
                ' also returns an English file name through englishDoc. The first document that
                ' also passes the sku, warranty and country checks sets the parent's
                ' matchingEnglishDocument, and later documents leave it unchanged. VB string
                ' equality treats an unset field as "".
                If eDocLaunchOnly Then
                    Dim englishDoc As String = ""
                    localeMatch = DocUtils.isLocaleMatchPresent(docNode, langCountryCode, englishDoc)

                    If skuMatch And warrantyMatch And countryMatch Then
                        If englishDoc <> "" AndAlso docTypeProcessor.matchingEnglishDocument = "" Then
                            docTypeProcessor.matchingEnglishDocument = englishDoc
                            debugLog.debugMessage("sku, warranty and country match found as well as en is present. Assigning matchingEnglishDocument to this doc.", {})
                        End If
                    End If
                Else
                    ' Outside launch-only mode the locale is checked against the language
                    ' collection loaded in CollectSystemConfigs rather than the single system
                    ' locale.
                    localeMatch = DocUtils.isLocaleSupported(docNode, supportedLangs)
                End If
            Else
                localeMatch = True
            End If

            debugLog.debugMessage("skuMatch=" + skuMatch.ToString + " warrantyMatch=" + warrantyMatch.ToString + " countryMatch=" + countryMatch.ToString + " localeMatch=" + localeMatch.ToString, {})
        Else
            ' A docType without GBU entries counts as matching every product line.
            gbuMatch = If(gbuSpecPresent, DocUtils.isGBUMatchPresent(docNode, productLine), True)
        End If
    End Sub
    ''' <summary>
    ''' The spec codes used by this and the next three members are 0 product line (GBU), 1 sku, 2
    ''' warranty, 3 country and 4 locale. Any other value gives "", False, or no change.
    ''' </summary>
    Public Shared Function SpecName(specType As Integer) As String
        Select Case specType
            Case 0 : Return "ProductLine"
            Case 1 : Return "Sku"
            Case 2 : Return "Warranty"
            Case 3 : Return "Country"
            Case 4 : Return "Locale"
        End Select

        Return ""
    End Function
    Public Function IsSpecPresent(specType As Integer) As Boolean
        Select Case specType
            Case 0 : Return gbuSpecPresent
            Case 1 : Return skuSpecPresent
            Case 2 : Return warrantySpecPresent
            Case 3 : Return countrySpecPresent
            Case 4 : Return localeSpecPresent
        End Select

        Return False
    End Function
    Public Function IsSpecMatch(specType As Integer) As Boolean
        Select Case specType
            Case 0 : Return gbuMatch
            Case 1 : Return skuMatch
            Case 2 : Return warrantyMatch
            Case 3 : Return countryMatch
            Case 4 : Return localeMatch
        End Select

        Return False
    End Function
    ''' <summary>
    ''' Clearing a docType flag makes documents constructed afterwards treat that spec as matched.
    ''' </summary>
    Public Sub ResetSpec(specType As Integer)
        Select Case specType
            Case 0 : gbuSpecPresent = False
            Case 1 : skuSpecPresent = False
            Case 2 : warrantySpecPresent = False
            Case 3 : countrySpecPresent = False
            Case 4 : localeSpecPresent = False
        End Select
    End Sub
    ''' <summary>
    ''' Must be called on a docType processor, since eDocTypeNode and matchingDocuments exist only
    ''' there. Passes run for codes 1 to 4 in order, so the product line is not checked here.
    ''' </summary>
    Public Function ProcessAndMatch(Optional ByRef matchingDocument As String = Nothing) As Boolean
        Dim matchingDocumentFound As Boolean = False

        For specType As Integer = 1 To 4
            ' The list is reselected on every pass because earlier passes may have removed
            ' document nodes.
            Dim docs As XmlNodeList = eDocTypeNode.SelectNodes("document")

            If IsSpecPresent(specType) Then
                debugLog.debugMessage(SpecName(specType) + " check loop (" + docs.Count.ToString + " documents): Enumerating each document now for """ + docTypeName + """ (" + docTypeCode + ")", {})

                For i As Integer = docs.Count - 1 To 0 Step -1
                    ' The result is sticky: a single True from any document in any pass keeps
                    ' matchingDocumentFound True.
                    matchingDocumentFound = If(IsMatchingDocument(docs(i), specType), True, matchingDocumentFound)
                Next

                ResetSpec(specType)
            End If
        Next

        ' By this point every spec flag that was set has been cleared. Each document processor
        ' built here therefore gets True for all four matches, and every remaining document counts
        ' as a match; outside launch-only mode it is also copied.
        If matchingDocumentFound = False Then
            Dim docs As XmlNodeList = eDocTypeNode.SelectNodes("document")

            debugLog.debugMessage("Generic loop: Enumerating each document now for """ + docTypeName + """ (" + docTypeCode + ")", {})

            For i As Integer = docs.Count - 1 To 0 Step -1
                matchingDocumentFound = If(IsMatchingDocument(docs(i)), True, matchingDocumentFound)
            Next

            debugLog.debugMessage("No match found on this system for """ + docTypeName + """ (" + docTypeCode + ") or no specs are present", {})
        End If

        Return matchingDocumentFound
    End Function
    ''' <summary>
    ''' A specType of 0 skips the spec filter. Outside launch-only mode the function returns True
    ''' only when all four specs match and the file copy succeeds. In launch-only mode it returns
    ''' the match result and touches no files.
    ''' </summary>
    Private Function IsMatchingDocument(documentNode As XmlNode, Optional specType As Integer = 0) As Boolean
        Dim allMatch As Boolean = False
        Dim matchFound As Boolean = False
        Dim proceed As Boolean = False 'if specified, filter by the relevant spec type, else proceed = true

        Dim documentProcessor As New DocProcessor(documentNode, Me)

        If specType = 0 Then  'Skip all checks
            proceed = True
        Else
            ' A document that lacks this pass's spec returns False untouched and stays in the XML
            ' for later passes. A document whose spec is present but unmatched has its node
            ' removed, then falls through to the no-match branch below.
            If documentProcessor.IsSpecPresent(specType) Then  'Proceed only if the relevant spec is present
                proceed = True

                If documentProcessor.IsSpecMatch(specType) = False Then  'Relevant spec is present and match is not found, so ignore this
                    debugLog.debugMessage("No match for " + SpecName(specType) + ". Removing this document node", {})
                    eDocTypeNode.RemoveChild(documentNode)
                End If
            End If
        End If

        If proceed = False Then
            Return False
        End If

        If documentProcessor.countryMatch And documentProcessor.localeMatch And documentProcessor.skuMatch And documentProcessor.warrantyMatch Then
            matchFound = True

            ' Collection.Add throws on an existing key, so the file-name key is checked first. A
            ' document matched in several passes is stored once.
            If matchingDocuments.Contains(documentProcessor.documentFile) = False Then
                matchingDocuments.Add(documentNode, documentProcessor.documentFile)
            End If
        End If

        If eDocLaunchOnly Then
            Return matchFound
        End If

        If matchFound Then
            ' For docType code XY the file goes to eDocsTargetDocumentsFolder + "XY\" + fileName.
            Dim targetFolder As String = DocUtils.eDocsTargetDocumentsFolder + documentProcessor.docTypeCode + "\"

            If Directory.Exists(targetFolder) = False Then
                Try
                    Directory.CreateDirectory(targetFolder)
                Catch ex As Exception
                    debugLog.debugMessage("Eror creating folder " + documentProcessor.docTypeCode + ": " + ex.Message, {})
                    ' The function returns False here even though the document was already added
                    ' to matchingDocuments above.
                    Return False
                End Try
            End If

            debugLog.debugMessage("All 4 matches satisified, copying " + documentProcessor.documentFile + " to " + targetFolder, {})

            Try
                FileCopy(DocUtils.appDocumentsPath + "" + documentProcessor.documentFile, targetFolder + documentProcessor.documentFile)
                allMatch = True
                ' The first name is stored alone and later names are prefixed with ", ", so
                ' "a.pdf" becomes "a.pdf, b.pdf".
                copiedDocsList += If(copiedDocsList = "", documentProcessor.documentFile, ", " + documentProcessor.documentFile)
            Catch ex As Exception
                debugLog.debugMessage("Eror copying file " + documentProcessor.documentFile + ": " + ex.Message, {})
            End Try
        Else
            debugLog.debugMessage("None of the condition matches satisified, not copying " + documentProcessor.documentFile, {})
            Dim removeRichMediaAndMarketing As Boolean = False

            ' The source file is deleted only when the locale failed and the shared delete flag is
            ' set. A sku, warranty or country mismatch on its own keeps the file.
            If Not documentProcessor.localeMatch AndAlso deleteNonRegionFilesAfterCooking Then
                removeRichMediaAndMarketing = True
            End If

            If removeRichMediaAndMarketing = True Then
                debugLog.debugMessage("Removing " + documentProcessor.documentFile + " from recovery since it is not matching country, sku, locale or warranty flag for this system", {})

                Try
                    File.Delete(DocUtils.appDocumentsPath + "" + documentProcessor.documentFile)
                    removedDocsList += If(removedDocsList = "", documentProcessor.documentFile, ", " + documentProcessor.documentFile)
                Catch ex As Exception
                    debugLog.debugMessage("Eror deleting " + DocUtils.appDocumentsPath + "" + documentProcessor.documentFile + ": " + ex.Message, {})
                End Try
            End If
        End If

        documentProcessor = Nothing
        Return allMatch
    End Function

End Class
