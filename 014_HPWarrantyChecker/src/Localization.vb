Imports System.Xml
Imports System.Windows.Data
Imports System.Windows
Imports System.Windows.Documents
Imports HPWarrantyChecker.warrantyInfo
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Input
Imports HPWarrantyChecker.Common

Public Class Localization

    ''' <summary>
    ''' This starts as an empty document, so a Nothing DocumentElement means the translations
    ''' are not loaded yet.
    ''' </summary>
    Shared LocalizationXmlDoc As XmlDocument = New XmlDocument()
    Dim Shared LangCountryForTranslationXml As String

    ''' <summary>
    ''' cached from the localization source for the DocumentElement for the correct language (e.g. "en-US")
    ''' </summary>
    ''' <remarks></remarks>
    Shared LangNode As XmlNode
    Private Shared LocXMLDataProvider As XmlDataProvider

    Private Shared Function Initialize() As Boolean
        If isDebug Then debugMessage("loading localizations from xml", IndentType.None)

        ' Without a WPF Application there are no resources to search, so localization reports
        ' failure.
        If Application.Current Is Nothing Then Return False

        LangCountryForTranslationXml = LangCountry.getLangCountryCodeForTranslationXML(ComputerProduct.CountryCode, ComputerProduct.LanguageCode)

        ' Reuse the application's "App_Trans" provider if there is one. Otherwise load the
        ' packed XML.
        If LocXMLDataProvider Is Nothing Then LocXMLDataProvider = Application.Current.TryFindResource("App_Trans")
        If LocXMLDataProvider Is Nothing Then
            Dim locXMLUri As New Uri("pack://application:,,,/HPWarrantyChecker;component/Resources/Strings/HPWarrantyCheck_Trans.xml")
            LocXMLDataProvider = New XmlDataProvider
            ' Loading is synchronous, so Document is populated before it is read below.
            LocXMLDataProvider.IsAsynchronous = False
            LocXMLDataProvider.Source = locXMLUri
        End If
        If LocXMLDataProvider IsNot Nothing AndAlso LocXMLDataProvider.Document IsNot Nothing Then
            LocalizationXmlDoc = LocXMLDataProvider.Document
        End If

        If LocalizationXmlDoc.DocumentElement Is Nothing Then
            If LocXMLDataProvider.Error IsNot Nothing Then
                If isDebug Then debugLog.debugMessage("Error in translation xml: " & LocXMLDataProvider.Error.Message, IndentType.None)
            End If
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' updates the global variable LangNode to the current language
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function SetLangNodeForTrans() As Boolean
        LangCountryForTranslationXml = LangCountry.getLangCountryCodeForTranslationXML(ComputerProduct.CountryCode, ComputerProduct.LanguageCode)

        LangNode = LocalizationXmlDoc.DocumentElement.SelectSingleNode(LangCountryForTranslationXml)
        ' The provider's XPath is set from the requested code before any fallback, so it is
        ' not moved to en-US when that code is missing.
        LocXMLDataProvider.XPath = "HPWarrantyCheck_Trans/" & LangCountryForTranslationXml
        If LangNode Is Nothing Then
            ' The shared code is overwritten too, so GetLocalizedEntry and GetPhoneText follow
            ' the en-US fallback after this runs.
            LangCountryForTranslationXml = "en-US"
            LangNode = LocalizationXmlDoc.DocumentElement.SelectSingleNode(LangCountryForTranslationXml)
        End If
        Return (LangNode IsNot Nothing)
    End Function

    ''' <summary>
    ''' called by localizeUI to localize a particular language for a particular UI element
    ''' </summary>
    ''' <param name="uiElementObj">object (currentWindow or popup) to process</param>
    ''' <param name="langNode">XmlNode containing set of key/value pairs for localized text</param>
    ''' <param name="countryCodeForPhone">optional; if provided(e.g. "_UK") it localizes only UI elements that end with countryCodeForPhone</param>
    Private Shared Sub LocalizeUIElement(ByVal uiElementObj As FrameworkElement,
                                            ByVal langNode As XmlNode,
                                            Optional ByVal countryCodeForPhone As String = Nothing)

        'step through each of the child items in the language node
        For Each xNodeString As XmlNode In langNode.ChildNodes

            'use the name of the XML child element to look up the corresponding UI element on the window
            Dim uiItem As Object = Nothing
            ' A "72" node and its base node both resolve to the same element, and nodes are
            ' applied in XML order, so whichever comes later in the language node wins. For
            ' example, "txtFoo72" becomes "txtFoo".
            If xNodeString.Name.EndsWith("72") AndAlso Common.IsDORDALIO72OrHigher Then
                uiItem = uiElementObj.FindName(xNodeString.Name.Substring(0, xNodeString.Name.Length - 2))
            Else
                ' if countryCodeForPhone parameter is provided, prune it out from xNodeString and use that.  e.g. txtContactNumber_US -> txtContactNumber
                If (countryCodeForPhone IsNot Nothing AndAlso xNodeString.Name.EndsWith(countryCodeForPhone)) Then
                    ' This strips exactly three characters, which fits an underscore plus a
                    ' two-letter country code such as "_US". Popups are localized without this
                    ' argument, so suffixed keys never reach them.
                    uiItem = uiElementObj.FindName(xNodeString.Name.Substring(0, xNodeString.Name.Length - 3))
                Else
                    uiItem = uiElementObj.FindName(xNodeString.Name)
                End If
            End If
            If uiItem IsNot Nothing Then
                ' uiItem is late-bound. Every element whose name matches an XML key must be a
                ' Button or expose Text, or the assignment throws. That exception ends the
                ' whole LocalizeUI pass for the window.
                If TypeOf (uiItem) Is Button Then
                    uiItem.Content = xNodeString.InnerText
                Else
                    uiItem.Text = xNodeString.InnerText

                    'set the font
                    Dim fontResource As String = String.Empty
                    Select Case xNodeString.Name
                        Case "txtPhoneOfferPrinter", "txtPhoneCouponPrinter"
                            fontResource = "RunImportantBold"
                        Case "txtCommunicateNowPrinter"
                            fontResource = "RunImportantBold"
                        Case "txtPhoneCouponPrinter"
                            fontResource = "RunImportantBold"
                        Case "txtPrinterInstruction1", "txtPrinterInstruction2", "txtPhoneOfferDiscountExpiryText", "txtDiscountDisclaimerPC"
                            fontResource = "CompactFontRun"
                        Case "txtCommunicateNowPC", "txtPCInstruction1", "txtPCInstruction2", "txtPCInstruction3", "txtPCInstruction4"
                            fontResource = "RunImportant"
                    End Select

                    ' if fontresource was not one of the special cases above, then use TextControl to process inline formatting via the % symbol
                    If fontResource = String.Empty Then

                        ' special case for the AlwaysUseHelp and DontSendHelp popups
                        If (TypeOf uiElementObj Is AlwaysUseHelp OrElse TypeOf uiElementObj Is DontSendHelp) AndAlso (uiItem.Name = "txtAlwaysUse" OrElse uiItem.Name = "txtDontSendData") Then
                            ' This wraps the text in double quotes. It runs on the text just
                            ' set from the XML, so repeated localization does not stack
                            ' quotes.
                            uiItem.Text = Chr(34) + uiItem.Text + Chr(34)
                        End If

                        'add a run for a more browserless-looking link
                        If (TypeOf uiElementObj Is AdditionalInfoPopup OrElse TypeOf uiElementObj Is DontSendHelp) AndAlso uiItem.Name = "txtDORDALIOOptout" Then
                            Dim dordalio As String = "IXVEVO Support Assistant"
                            Dim index As Integer = xNodeString.InnerText.IndexOf(dordalio)

                            ' Only the first occurrence is turned into a link. If the phrase
                            ' is missing, the plain Text set above stays.
                            ' For example, with index 5 the inlines are the first 5
                            ' characters, the link run, and the rest.
                            If index >= 0 Then

                                Dim myText As TextBlock = CType(uiItem, TextBlock)
                                myText.Inlines.Clear()
                                myText.Inlines.Add(xNodeString.InnerText.Substring(0, index))
                                Dim dordalioRun As New Run(dordalio)
                                dordalioRun.Style = uiElementObj.FindResource("CompactFontLinkRun")
                                If TypeOf uiElementObj Is AdditionalInfoPopup Then
                                    AddHandler dordalioRun.MouseLeftButtonUp, AddressOf CType(uiElementObj, AdditionalInfoPopup).On_DORDALIOSettingsClick
                                End If
                                If TypeOf uiElementObj Is DontSendHelp Then
                                    AddHandler dordalioRun.MouseLeftButtonUp, AddressOf CType(uiElementObj, DontSendHelp).On_DORDALIOSettingsClick
                                End If
                                myText.Inlines.Add(dordalioRun)
                                myText.Inlines.Add(xNodeString.InnerText.Substring(index + dordalio.Length))
                            End If
                        End If
                    Else
                        ' Any of the named font cases requires the element to be a
                        ' TextControl. Its whole inline list is rebuilt from the key's '%'
                        ' tokens.
                        Dim myControl As TextControl = CType(uiItem, TextControl)
                        myControl.Inlines.Clear()
                        myControl.InlineList = GetPhoneText(xNodeString.Name, fontResource, Common.AppInstance.ComputerProductInst)
                    End If

                End If
            End If
        Next
    End Sub

    ''' <summary>
    '''	Converts the localized string for phone numbers into inline text which can then be applied to a window or popup.
    '''	Tokens between % signs that start with "txt" are replaced with their localized values and formatted.
    ''' </summary>
    ''' <param name="phoneTextKey">key in xml, e.g. txtPhoneContain2</param>
    ''' <param name="fontResource">the particular font to use for this text</param>
    ''' <returns></returns>
    Public Shared Function GetPhoneText(ByVal phoneTextKey As String,
                                        ByVal fontResource As String,
                                        ByVal forProduct As GenericProductBase) As List(Of Inline)

        'This section is used to translate the phone data into the correct language to display the 
        'correct phone information.  In particular, font changes are applied.

        Dim retList As New List(Of Inline)

        Dim phoneText As String
        ' A missing key makes SelectSingleNode return Nothing, so InnerText throws.
        ' LocalizeUI's Try is what contains it.
        phoneText = LocalizationXmlDoc.DocumentElement.SelectSingleNode(LangCountryForTranslationXml + "/" + phoneTextKey).InnerText

        Dim phoneWindow As Window
        If Not Common.AppInstance.StatusWindow Is Nothing Then
            phoneWindow = Common.AppInstance.StatusWindow
        Else
            phoneWindow = Common.AppInstance.DashboardWindow
        End If

        ' Splitting on '%' gives alternating literal and key pieces. For example, "Call
        ' %txtPhoneUS% now" gives "Call ", "txtPhoneUS" and " now". Any piece that starts with
        ' "txt" is treated as a key, even literal text.
        For Each para As String In phoneText.Split("%"c)
            'para is a token separated by %.  It is everything between two % in the phone text.
            'para is a word that comes from the xml, e.g. "txtPhoneContain2"

            Dim phoneRun As New Run(para)
            ' Styles are looked up on the status window if it exists, otherwise on the
            ' dashboard, not on the element being localized. A missing resource leaves the run
            ' unstyled.
            phoneRun.Style = phoneWindow.TryFindResource(fontResource)

            If para.StartsWith("txt") Then
                ' strings that start with "txt" are replaced with their current localized values
                phoneRun.Text = GetLocalizedEntry(para)

                Select Case para
                    Case "txtPhoneOfferDiscountExpiry"
                        ' expiration date
                        If forProduct.DiscountExpiryDate.Year <> 1 Then
                            If isDebug Then debugLog.debugMessage("GetPhoneText: " & forProduct.DiscountExpiryDate.ToString("MMM dd, yyyy"), IndentType.None)
                            phoneRun.Text = forProduct.DiscountExpiryDate.ToString("MMM dd, yyyy")
                        End If
                    Case "txtPhoneUSPrinterTitle", "txtPhoneUSPCTitle"
                        ' blue color
                        phoneRun.Foreground = Media.Brushes.Blue
                    Case "txtRebate_PRN_PW_US", "txtUSPromotionPrinter"
                        ' red color
                        phoneRun.Foreground = Media.Brushes.Red
                    Case "txtUSPromotionPC"
                        'red color, bold
                        phoneRun.Foreground = Media.Brushes.Red
                        phoneRun.FontWeight = FontWeights.Bold
                    ' Every other "txt" token is bold. The blue title runs are not bold.
                    Case Else
                        phoneRun.FontWeight = FontWeights.Bold
                End Select
            End If
            retList.Add(phoneRun)
        Next

        Return retList
    End Function

    ''' <summary>
    ''' Updates the country name shown in the additional info popup to match 
    ''' the current country code for this PC.
    ''' </summary>
    ''' <param name="currentWindow"></param>
    ''' <remarks></remarks>
    Public Shared Sub UpdateCountryNameInUI(ByVal currentWindow As Window)
        If currentWindow Is Nothing Then Return

        If TypeOf currentWindow Is ReminderStatus Then
            With CType(currentWindow, ReminderStatus)
                .additionalInfoPopup.txtCountryCode.Text = LangCountry.GetLocalizedCountryName(ComputerProduct.CountryCode, ComputerProduct.LanguageCode)
            End With
        ElseIf TypeOf currentWindow Is Dashboard Then
            With CType(currentWindow, Dashboard)
                .additionalInfoPopup.txtCountryCode.Text = LangCountry.GetLocalizedCountryName(ComputerProduct.CountryCode, ComputerProduct.LanguageCode)
            End With
        End If
    End Sub

    ''' <summary>
    ''' initializes LocalizationXmlDoc if necessary and sets the global LangNode variable if necessary
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function UpdateLocalizationSource() As Boolean
        ' Loading happens only once, but the language node is re-resolved on every call, so a
        ' changed country or language is picked up.
        If LocalizationXmlDoc.DocumentElement Is Nothing Then
            If Not Initialize() Then Return False
        End If

        Return SetLangNodeForTrans()
    End Function

    ''' <summary>
    ''' called by various screens to localize their UI elements based on the current language of the OS.
    ''' </summary>
    ''' <param name="currentWindow"></param>
    ''' <remarks></remarks>
    Public Shared Sub LocalizeUI(ByVal currentWindow As Window)
        If currentWindow Is Nothing Then Return
        Try
            If UpdateLocalizationSource() Then
                ' set the values in the .xaml files to be the localized values (from the xml)

                Dim countryCodeForPhone = "_" & ComputerProduct.CountryCode.ToUpper
                ' The window-level pass is the only one (besides WarrantyWindowInstance) that
                ' maps country-suffixed phone keys.
                LocalizeUIElement(currentWindow, LangNode, countryCodeForPhone)

                'localize window-specific items
                If TypeOf currentWindow Is ReminderStatus Then
                    With CType(currentWindow, ReminderStatus)

                        LocalizeUIElement(.WarrantyWindowInstance, LangNode, countryCodeForPhone)

                        LocalizeUIElement(.additionalInfoPopup, LangNode)
                        LocalizeUIElement(.offerDetailsPopup, LangNode)

                        LocalizeDisclaimer(CType(.additionalInfoPopup.FindName("txtDisclaimer"), TextBlock), LangNode)

                        ' The title is built as "<reminder title>: <product type text>". The
                        ' part before the product text also serves as the warranty header
                        ' text.
                        .Title = GetLocalizedEntry("txtReminderTitle")
                        .Title += ":"
                        .WarrantyWindowInstance.Text = .Title
                        .WarrantyWindowInstance.GoldText = GetLocalizedEntry("txt" & Common.AppInstance.CurrentProduct.ProductType)
                        .Title += " " & .WarrantyWindowInstance.GoldText
                        ' Visibility depends only on whether the suffixed key exists, for
                        ' example "txtPhoneNumber2_US", not on its text.
                        If LangNode.SelectSingleNode("txtPhoneNumber2" & countryCodeForPhone) Is Nothing Then
                            .stpPhoneNumber2.Visibility = Visibility.Collapsed
                        Else
                            .stpPhoneNumber2.Visibility = Visibility.Visible
                        End If

                        If LangNode.SelectSingleNode("txtPhoneText1" & countryCodeForPhone) Is Nothing Then
                            .txtPhoneText1.Visibility = Visibility.Collapsed
                        Else
                            .txtPhoneText1.Visibility = Visibility.Visible
                        End If

                        ' Show the DORDALIO opt-out message only for DORDALIO 7.2 or higher
                        If Common.IsDORDALIO72OrHigher Then
                            .additionalInfoPopup.txtDORDALIOOptout.Visibility = Visibility.Visible
                        Else
                            .additionalInfoPopup.txtDORDALIOOptout.Visibility = Visibility.Collapsed
                        End If
                    End With
                ElseIf TypeOf currentWindow Is Optin Then
                    With CType(currentWindow, Optin)

                        LocalizeUIElement(.WarrantyWindowInstance, LangNode)

                        LocalizeUIElement(.alwaysUseInfoPopup, LangNode)
                        LocalizeUIElement(.dontSendInfoPopup, LangNode)

                        ' The colon is appended after the window pass sets this text from the
                        ' XML. If no node sets it, each call adds another colon.
                        .txtCurrentLocation.Text += ":"

                        .Title = LangNode.SelectSingleNode("txtOptinTitle").InnerText
                        .WarrantyWindowInstance.Text = .Title

                        If ComputerProduct.Region.StartsWith("EMEA") Then
                            .txtPDRN.Visibility = Visibility.Visible
                        Else
                            .txtPDRN.Visibility = Visibility.Collapsed
                        End If

                    End With
                ElseIf TypeOf currentWindow Is Dashboard Then

                    Dim currentDash As Dashboard = CType(currentWindow, Dashboard)

                    ' The product count in the header comes from stpProducts, so the dashboard
                    ' is only localized once loaded. Call again after Loaded.
                    If currentDash IsNot Nothing AndAlso
                        currentDash.IsLoaded Then

                        With currentDash
                            LocalizeUIElement(currentDash, LangNode)

                            .Title = LangNode.SelectSingleNode("txtReminderTitle").InnerText & ":"

                            .WarrantyWindowInstance.Text = currentDash.Title
                            ' For example, with 3 product children this gives "(3) " followed
                            ' by the localized products text.
                            .WarrantyWindowInstance.GoldText = "(" & currentDash.stpProducts.Children.Count.ToString & ") " & GetLocalizedEntry("txtHPProducts")
                            .Title += " " & .WarrantyWindowInstance.GoldText

                            LocalizeUIElement(currentDash.additionalInfoPopup, LangNode)
                            LocalizeUIElement(currentDash.schedulerPopup, LangNode)
                            LocalizeUIElement(currentDash.offerDetailsPopup, LangNode)

                            LocalizeDisclaimer(CType(.additionalInfoPopup.FindName("txtDisclaimer"), TextBlock), LangNode)

                            ' Show the DORDALIO opt-out message only for DORDALIO 7.2 or higher
                            If Common.IsDORDALIO72OrHigher Then
                                .additionalInfoPopup.txtDORDALIOOptout.Visibility = Visibility.Visible
                            Else
                                .additionalInfoPopup.txtDORDALIOOptout.Visibility = Visibility.Collapsed
                            End If
                        End With
                    End If
                End If
                ' This runs after the popups are localized, so the country name overrides any
                ' txtCountryCode text from the XML.
                UpdateCountryNameInUI(currentWindow)
            End If
        Catch ex As Exception
            If isDebug Then debugLog.debugMessage("Exception in localizeUI: " & ex.Message, IndentType.None)
        End Try
    End Sub

    Private Shared Sub LocalizeDisclaimer(ByVal txtDisclaimer As TextBlock, ByVal langNode As XmlNode)
        Dim disclaimerCount As Integer = 1
        Dim nodeDisclaimer As XmlNode = Nothing
        ' The text is cleared first so repeated calls do not append to the previous
        ' disclaimer.
        txtDisclaimer.Text = String.Empty
        ' EMEA shows only txtDisclaimer1_EMEA, or nothing if that key is absent.
        If ComputerProduct.Region.StartsWith("EMEA") Then
            nodeDisclaimer = langNode.SelectSingleNode("txtDisclaimer1_EMEA")
            If nodeDisclaimer IsNot Nothing Then txtDisclaimer.Text = nodeDisclaimer.InnerText
        Else
            ' Disclaimers txtDisclaimer1, txtDisclaimer2, … are joined with single spaces up
            ' to the first missing number. If 1 and 2 exist but 3 does not, the result is
            ' "text1 text2", and anything after a gap is ignored.
            Do
                Dim nextDisclaimerKey As String = "txtDisclaimer" & disclaimerCount.ToString
                nodeDisclaimer = langNode.SelectSingleNode(nextDisclaimerKey)
                If nodeDisclaimer IsNot Nothing Then
                    If txtDisclaimer.Text <> String.Empty Then txtDisclaimer.Text += " "
                    txtDisclaimer.Text += nodeDisclaimer.InnerText
                End If
                disclaimerCount += 1
            Loop While nodeDisclaimer IsNot Nothing
        End If

    End Sub

    ''' <summary>
    ''' primary look-up function for translation xml file.
    ''' returns localized String for this id (note: does not handle phone numbers)
    ''' </summary>
    ''' <param name="localeCode">optional; the locale to return, default is current system locale</param>
    ''' <param name="id">the node name to look up, e.g. "txtWarrantyBenefit"</param>
    ''' <returns>the value of the node, or "" if not found</returns>
    ''' <remarks></remarks>
    Public Shared Function GetLocalizedEntry(ByVal id As String,
                                             Optional ByVal localeCode As String = "") As String

        Try
            If LocalizationXmlDoc.DocumentElement Is Nothing Then
                If Not Initialize() Then Return String.Empty
            End If

            ' If this runs before UpdateLocalizationSource, the code comes from Initialize
            ' without the en-US fallback. A missing locale then throws here and ends up as "".
            If localeCode = "" Then localeCode = LangCountryForTranslationXml

            Return LocalizationXmlDoc.DocumentElement.SelectSingleNode(localeCode & "/" & id).InnerText
        Catch ex As Exception
            If isDebug Then debugMessage("Exception in getLocalizedEntry for localeCode=" & localeCode & ", id=" & id & ": " & ex.Message, IndentType.None)

            Return String.Empty
        End Try
    End Function


    ''' <summary>
    ''' Returns a key, not text. An option without a case returns "". forProduct is only
    ''' dereferenced for RemindMeIn30.
    ''' </summary>
    Shared Function GetTranslationKeyForUserChoice(ByVal userChoice As UserOptions, forReminderScreen As Boolean, forProduct As GenericProductBase) As String
        Dim returnString As String = String.Empty
        Select Case userChoice
            Case UserOptions.UpgradeOrExtend
                returnString = "txtUpgradeMy"  ' e.g. "Upgrade my printer"
            Case UserOptions.RemindMeIn10
                returnString = "txtRemind10" ' e.g. "Remind me in 7 days"
            Case UserOptions.RemindMeCloserToED
                returnString = "txtRemindCloserToED"
            Case UserOptions.RemindMe30BeforeED
                returnString = "txtRemind30BeforeExpiry"
            Case UserOptions.RemindMeAfterED
                returnString = "txtRemindMeAfterExpiry"
            Case UserOptions.NoThanksDontRemindMe
                ' The reminder screen uses a separate close caption for the same choice.
                If forReminderScreen Then
                    returnString = "txtNoThanksClose"
                Else
                    returnString = "txtNoThanks" ' e.g. "No thanks really don't remind me"
                End If
            Case UserOptions.RemindMeIn30
                If forProduct.Warranty.IsPCInOOW Then
                    returnString = "txtRemind7" ' e.g. remind me in 30 days (out of warranty) (currently set to 7 in the data file (hence txtRemind7))
                Else
                    returnString = "txtRemind30" ' e.g. remind me in 30 days (PC in-warranty; printer)
                End If
            Case UserOptions.INoLongerUseThisPrinter
                returnString = "txtIDontUsePrinter" ' e.g. txtIDontUsePrinter = "Don't use this printer anymore?  "
        End Select

        Return returnString
    End Function


End Class
