' Displays one product's warranty, care-pack, offer and reminder details as a WPF templated
' control whose template binds to the dependency properties declared here. CreateView binds a
' product and its dashboard, then calls UpdateView, which resets every displayed value to a
' default and recomputes it from the product's warranty state. Mouse-ups on three named template
' text blocks raise the class's events, and the view handles them itself: it opens the dashboard's
' scheduler or offer-details popup, or launches the warranty extension URL. Popup button handlers
' are attached when a popup opens and detached when it closes or OK is pressed, so only the view
' that opened it reacts. After OK the reminder is saved and UpdateView runs again with the stored
' background flag.
#Region "Imports"

Imports System.Diagnostics
Imports HPWarrantyChecker.warrantyInfo
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Input
Imports System.Resources
Imports System.Windows.Controls
Imports System.Windows.Documents


#End Region
''' <summary>
''' CreateView must run before anything reads the product-derived values, because UpdateView and
''' every click handler dereference AssociatedProduct and ParentDashboard without checking them.
''' </summary>
Public Class ProductView
    Inherits System.Windows.Controls.ContentControl

#Region "Properties"

    ' Unique constants
    Private Const datePlaceHolder As String = "XXXX/XX/XX"

    ' A reference to the model object associated with this view
    Public AssociatedProduct As GenericProductBase

    ''' <summary>
    ''' Supplies the scheduler and offer-details popups that the handlers below attach to while a
    ''' popup is open; these popups belong to the dashboard, not to this view.
    ''' </summary>
    Private ParentDashboard As Dashboard

    ''' <summary>
    ''' Holds the last background flag given to CreateView or UpdateView, so HandleScheduleOKButton
    ''' can redraw with the same shading after a reminder is saved.
    ''' </summary>
    Private m_toggleBackground As Boolean = False

    ' Internal
    Private OKButtonAddress As RoutedEventHandler = AddressOf HandleScheduleOKButton

    ' Enumerates the textblock elements that have to be moved based on the screen capabilities
    Dim moveableElementsList As String() = {"txtProductName", "txtStdWarrantyMsg", "txtWSD", "txtWED", "txtCSD", "txtCED", "productImage", "txtCarePackMsg", "txtRebateText", "txtPhoneOffer", "txtNextReminder"}

#End Region

#Region "Dependency Properties"

    ' Wrapper properties for the underlying dependency properties (for binding)
    Public Shared ProductNameProperty As DependencyProperty = DependencyProperty.Register( _
                                                            "ProductName", _
                                                            GetType(String), _
                                                            GetType(ProductView))
    ''' <summary>
    ''' Every property in this region is registered without metadata, so reference-typed values
    ''' start as Nothing and the Visibility ones start as Visibility.Visible until UpdateView
    ''' assigns them.
    ''' </summary>
    Public Shared ProductNameCaptionProperty As DependencyProperty = DependencyProperty.Register( _
                                                            "ProductNameCaption", _
                                                            GetType(String), _
                                                            GetType(ProductView))
    Public Shared StdWarrantyCaptionProperty As DependencyProperty = DependencyProperty.Register( _
                                                            "StdWarrantyCaption", _
                                                            GetType(String), _
                                                            GetType(ProductView))
    Public Shared ProductImageProperty As DependencyProperty = DependencyProperty.Register( _
                                                            "ProductImage", _
                                                            GetType(ImageSource), _
                                                            GetType(ProductView))
    Public Shared CarePackMsgCaptionProperty As DependencyProperty = DependencyProperty.Register( _
                                                            "CarePackMsgCaption", _
                                                            GetType(String), _
                                                            GetType(ProductView))

    Public Shared CarePackLinkProperty As DependencyProperty = DependencyProperty.Register( _
                                                            "CarePackLink", _
                                                            GetType(String), _
                                                            GetType(ProductView))
    Public Shared DiscountTextProperty As DependencyProperty = DependencyProperty.Register( _
                                                           "DiscountText", _
                                                           GetType(String), _
                                                           GetType(ProductView))

    ''' <summary>
    ''' Holds a list of Inline runs rather than a plain string; UpdateView fills it from
    ''' Localization.GetPhoneText, as it does for the two phone texts further down.
    ''' </summary>
    Public Shared DiscountExpiryTextProperty As DependencyProperty = DependencyProperty.Register( _
                                                           "DiscountExpiryText", _
                                                           GetType(List(Of Inline)), _
                                                           GetType(ProductView))

    Public Shared OfferDetailsLinkTextProperty As DependencyProperty = DependencyProperty.Register( _
                                                           "OfferDetailsLinkText", _
                                                           GetType(String), _
                                                           GetType(ProductView))


    ''' <summary>
    ''' The four date strings are written only through SetDateTextboxValues, so each holds either a
    ''' short date or the localized not-available text.
    ''' </summary>
    Public Shared WSDProperty As DependencyProperty = DependencyProperty.Register( _
                                                          "WSD", _
                                                          GetType(String), _
                                                          GetType(ProductView))
    Public Shared WEDProperty As DependencyProperty = DependencyProperty.Register( _
                                                          "WED", _
                                                          GetType(String), _
                                                          GetType(ProductView))
    Public Shared CSDProperty As DependencyProperty = DependencyProperty.Register( _
                                                          "CSD", _
                                                          GetType(String), _
                                                          GetType(ProductView))
    Public Shared CEDProperty As DependencyProperty = DependencyProperty.Register( _
                                                          "CED", _
                                                          GetType(String), _
                                                          GetType(ProductView))
    ''' <summary>
    ''' Starts each UpdateView as the txtNotScheduled text and becomes the next scheduled date only
    ''' when a reminder is actually scheduled.
    ''' </summary>
    Public Shared NextReminderTextProperty As DependencyProperty = DependencyProperty.Register( _
                                                          "NextReminderText", _
                                                          GetType(String), _
                                                          GetType(ProductView))

    ''' <summary>
    ''' Label of the schedule link; UpdateView sets it to txtNotAvailable, then txtSchedule or
    ''' txtChange when the schedule block runs.
    ''' </summary>
    Public Shared ScheduleTextProperty As DependencyProperty = DependencyProperty.Register( _
                                                          "ScheduleText", _
                                                          GetType(String), _
                                                          GetType(ProductView))

    Public Shared PhoneOfferTextProperty As DependencyProperty = DependencyProperty.Register( _
                                                            "PhoneOfferText", _
                                                            GetType(List(Of Inline)), _
                                                            GetType(ProductView))
    Public Shared PhoneCouponTextProperty As DependencyProperty = DependencyProperty.Register( _
                                                           "PhoneCouponText", _
                                                           GetType(List(Of Inline)), _
                                                           GetType(ProductView))
    ' Visibility properties for the various user controlled UI elements
    Public Shared ReadOnly ShowCarepackLinkProperty As DependencyProperty = DependencyProperty.Register( _
                                                            "ShowCarepackLink", _
                                                            GetType(Visibility), _
                                                            GetType(ProductView))
    Public Shared ReadOnly CarepackLinkColorProperty As DependencyProperty = DependencyProperty.Register( _
                                                            "CarepackLinkColor", _
                                                            GetType(Brush), _
                                                            GetType(ProductView))
    ''' <summary>
    ''' Underline and cursor are set once in CreateView and cleared to Nothing by UpdateView when a
    ''' phone-offer-only product has no care pack.
    ''' </summary>
    Public Shared ReadOnly CarepackUnderLineProperty As DependencyProperty = DependencyProperty.Register( _
                                                            "CarepackUnderLine", _
                                                            GetType(TextDecorationCollection), _
                                                            GetType(ProductView))
    Public Shared ReadOnly CarepackMouseCursorProperty As DependencyProperty = DependencyProperty.Register( _
                                                            "CarepackMouseCursor", _
                                                            GetType(Input.Cursor), _
                                                            GetType(ProductView))
    Public Shared ReadOnly ShowCarepackMsgProperty As DependencyProperty = DependencyProperty.Register( _
                                                          "ShowCarepackMsg", _
                                                          GetType(Visibility), _
                                                          GetType(ProductView))
    Public Shared ReadOnly ShowCarepackDatesProperty As DependencyProperty = DependencyProperty.Register( _
                                                            "ShowCarepackDates", _
                                                            GetType(Visibility), _
                                                            GetType(ProductView))
    Public Shared ReadOnly ShowDiscountProperty As DependencyProperty = DependencyProperty.Register( _
                                                            "ShowDiscount", _
                                                            GetType(Visibility), _
                                                            GetType(ProductView))
    Public Shared ReadOnly ShowDiscountExpiryProperty As DependencyProperty = DependencyProperty.Register( _
                                                            "ShowDiscountExpiry", _
                                                            GetType(Visibility), _
                                                            GetType(ProductView))
    Public Shared ReadOnly ShowPhoneOfferProperty As DependencyProperty = DependencyProperty.Register( _
                                                            "ShowPhoneOffer", _
                                                            GetType(Visibility), _
                                                            GetType(ProductView))
    Public Shared ReadOnly ShowScheduleProperty As DependencyProperty = DependencyProperty.Register( _
                                                           "ShowSchedule", _
                                                           GetType(Visibility), _
                                                           GetType(ProductView))

#End Region

#Region "Wrapper Properties"

    ''' <summary>
    ''' Each wrapper forwards to GetValue or SetValue; the getters return Object, which VB converts
    ''' implicitly to the declared property type.
    ''' </summary>
    Public Property ProductName() As String
        Get
            Return GetValue(ProductNameProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ProductNameProperty, value)
        End Set
    End Property
    Public Property ProductNameCaption() As String
        Get
            Return GetValue(ProductNameCaptionProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ProductNameCaptionProperty, value)
        End Set
    End Property

    Public Property StdWarrantyCaption() As String
        Get
            Return GetValue(StdWarrantyCaptionProperty)
        End Get
        Set(ByVal value As String)
            SetValue(StdWarrantyCaptionProperty, value)
        End Set
    End Property
    Public Property ProductImage() As ImageSource
        Get
            Return GetValue(ProductImageProperty)
        End Get
        Set(ByVal value As ImageSource)
            SetValue(ProductImageProperty, value)
        End Set
    End Property
    Public Property CarePackMsgCaption() As String
        Get
            Return GetValue(CarePackMsgCaptionProperty)
        End Get
        Set(ByVal value As String)
            SetValue(CarePackMsgCaptionProperty, value)
        End Set
    End Property

    Public Property CarePackLink() As String
        Get
            Return GetValue(CarePackLinkProperty)
        End Get
        Set(ByVal value As String)
            SetValue(CarePackLinkProperty, value)
        End Set
    End Property
    Public Property DiscountText() As String
        Get
            Return GetValue(DiscountTextProperty)
        End Get
        Set(ByVal value As String)
            SetValue(DiscountTextProperty, value)
        End Set
    End Property

    Public Property DiscountExpiryText() As List(Of Inline)
        Get
            Return GetValue(DiscountExpiryTextProperty)
        End Get
        Set(ByVal value As List(Of Inline))
            SetValue(DiscountExpiryTextProperty, value)
        End Set
    End Property
    Public Property OfferDetailsLinkText() As String
        Get
            Return GetValue(OfferDetailsLinkTextProperty)
        End Get
        Set(ByVal value As String)
            SetValue(OfferDetailsLinkTextProperty, value)
        End Set
    End Property
    Public Property WSD() As String
        Get
            Return GetValue(WSDProperty)
        End Get
        Set(ByVal value As String)
            SetValue(WSDProperty, value)
        End Set
    End Property

    Public Property WED() As String
        Get
            Return GetValue(WEDProperty)
        End Get
        Set(ByVal value As String)
            SetValue(WEDProperty, value)
        End Set
    End Property

    Public Property CSD() As String
        Get
            Return GetValue(CSDProperty)
        End Get
        Set(ByVal value As String)
            SetValue(CSDProperty, value)
        End Set
    End Property

    Public Property CED() As String
        Get
            Return GetValue(CEDProperty)
        End Get
        Set(ByVal value As String)
            SetValue(CEDProperty, value)
        End Set
    End Property

    Public Property NextReminderText() As String
        Get
            Return GetValue(NextReminderTextProperty)
        End Get
        Set(ByVal value As String)
            SetValue(NextReminderTextProperty, value)
        End Set
    End Property
    Public Property ScheduleText() As String
        Get
            Return GetValue(ScheduleTextProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ScheduleTextProperty, value)
        End Set
    End Property
    Public Property PhoneOfferText() As List(Of Inline)
        Get
            Return GetValue(PhoneOfferTextProperty)
        End Get
        Set(ByVal value As List(Of Inline))
            SetValue(PhoneOfferTextProperty, value)
        End Set
    End Property


    Public Property PhoneCouponText() As List(Of Inline)
        Get
            Return GetValue(PhoneCouponTextProperty)
        End Get
        Set(ByVal value As List(Of Inline))
            SetValue(PhoneCouponTextProperty, value)
        End Set
    End Property
    ' Visibility Properties for UI elements
    Public Property ShowCarepackLink() As Visibility
        Get
            Return GetValue(ShowCarepackLinkProperty)
        End Get
        Set(ByVal value As Visibility)
            SetValue(ShowCarepackLinkProperty, value)
        End Set
    End Property
    Public Property CarepackLinkColor() As Brush
        Get
            Return GetValue(CarepackLinkColorProperty)
        End Get
        Set(ByVal value As Brush)
            SetValue(CarepackLinkColorProperty, value)
        End Set
    End Property
    Public Property CarepackUnderLine() As TextDecorationCollection
        Get
            Return GetValue(CarepackUnderLineProperty)
        End Get
        Set(ByVal value As TextDecorationCollection)
            SetValue(CarepackUnderLineProperty, value)
        End Set
    End Property
    Public Property CarepackMouseCursor() As Input.Cursor
        Get
            Return GetValue(CarepackMouseCursorProperty)
        End Get
        Set(ByVal value As Input.Cursor)
            SetValue(CarepackMouseCursorProperty, value)
        End Set
    End Property
    Public Property ShowCarepackMsg() As Visibility
        Get
            Return GetValue(ShowCarepackMsgProperty)
        End Get
        Set(ByVal value As Visibility)
            SetValue(ShowCarepackMsgProperty, value)
        End Set
    End Property
    Public Property ShowCarepackDates() As Visibility
        Get
            Return GetValue(ShowCarepackDatesProperty)
        End Get
        Set(ByVal value As Visibility)
            SetValue(ShowCarepackDatesProperty, value)
        End Set
    End Property
    Public Property ShowDiscount() As Visibility
        Get
            Return GetValue(ShowDiscountProperty)
        End Get
        Set(ByVal value As Visibility)
            SetValue(ShowDiscountProperty, value)
        End Set
    End Property
    Public Property ShowDiscountExpiry() As Visibility
        Get
            Return GetValue(ShowDiscountExpiryProperty)
        End Get
        Set(ByVal value As Visibility)
            SetValue(ShowDiscountExpiryProperty, value)
        End Set
    End Property
    Public Property ShowPhoneOffer() As Visibility
        Get
            Return GetValue(ShowPhoneOfferProperty)
        End Get
        Set(ByVal value As Visibility)
            SetValue(ShowPhoneOfferProperty, value)
        End Set
    End Property
    Public Property ShowSchedule() As Visibility
        Get
            Return GetValue(ShowScheduleProperty)
        End Get
        Set(ByVal value As Visibility)
            SetValue(ShowScheduleProperty, value)
        End Set
    End Property

#End Region

#Region "Custom Routed Events"

    ''' <summary>
    ''' The three events are raised by the template mouse-up handlers with AssociatedProduct as the
    ''' argument; CreateView subscribes this view's own handlers to them.
    ''' </summary>
    Public Event OnSchedule(ByVal productInst As GenericProductBase)
    Public Event OnCarepackLinkClick(ByVal productInst As GenericProductBase)
    Public Event OnOfferDetailsClick(ByVal productInst As GenericProductBase)

#End Region

#Region "Dependency Property Overrides"

    ''' <summary>
    ''' The template must contain TextBlocks named txtSchedule, txtCarePackLink and
    ''' txtOfferDetailsLink: GetTemplateChild returns Nothing for a missing name, and AddHandler on
    ''' Nothing then throws.
    ''' </summary>
    Public Overrides Sub OnApplyTemplate()
        Dim txtSchedule As TextBlock = CType(GetTemplateChild("txtSchedule"), TextBlock)
        AddHandler txtSchedule.MouseLeftButtonUp, AddressOf txtSchedule_MouseLeftButtonUp
        Dim txtCarePackLink As TextBlock = CType(GetTemplateChild("txtCarePackLink"), TextBlock)
        AddHandler txtCarePackLink.MouseLeftButtonUp, AddressOf txtCarePackLink_MouseLeftButtonUp
        Dim txtOfferDetailsLink As TextBlock = CType(GetTemplateChild("txtOfferDetailsLink"), TextBlock)
        AddHandler txtOfferDetailsLink.MouseLeftButtonUp, AddressOf txtOfferDetailsLink_MouseLeftButtonUp
    End Sub

#End Region

#Region "Custom Events"

    ''' <summary>
    ''' Passes AssociatedProduct, so the handler always acts on the product bound by CreateView,
    ''' whichever part of the template was clicked.
    ''' </summary>
    Private Sub txtSchedule_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        ' Raise the Schedule Event
        RaiseEvent OnSchedule(AssociatedProduct)
    End Sub

    Private Sub txtCarePackLink_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        ' Raise the Carepack Link Click Event
        RaiseEvent OnCarepackLinkClick(AssociatedProduct)
    End Sub

    Private Sub txtOfferDetailsLink_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        ' Raise the Offer Details Click Event
        RaiseEvent OnOfferDetailsClick(AssociatedProduct)
    End Sub

#End Region

#Region "Enumerators"

    ''' <summary>
    ''' Enumerator for the moveable child control collection of ProductView
    ''' </summary>
    Public ReadOnly Iterator Property MoveableElements() As System.Collections.IEnumerable
        <DebuggerStepThrough()> _
        Get
            ' Names not found in the template are skipped. The results are only meaningful after
            ' the template has been applied.
            For i As Integer = 0 To moveableElementsList.Length - 1
                ' FindName with Me as the templated parent resolves a name inside this control's
                ' applied template, so Template must be set when the enumeration runs.
                Dim part = CType(Template.FindName(moveableElementsList(i), Me), FrameworkElement)
                If part IsNot Nothing Then
                    ' Elements are yielded in the order of moveableElementsList.
                    Yield part
                End If
            Next
        End Get
    End Property

#End Region

#Region "Public/Private Methods"

    ''' <summary>
    ''' Year 1 marks a missing date, because Date.MinValue has year 1. For example, Date.MinValue
    ''' yields the localized txtNotAvailable text, while a real date yields its short form in the
    ''' current culture. When a property such as WSD is passed ByRef, VB reads it into a temporary,
    ''' lets this method assign it and writes it back through the property setter.
    ''' </summary>
    Private Sub SetDateTextboxValues(ByRef strTarget As String, ByVal sourceDate As Date)
        If sourceDate.Year = 1 Then
            strTarget = Localization.GetLocalizedEntry("txtNotAvailable")
        Else
            strTarget = sourceDate.ToShortDateString()
        End If
    End Sub

    ''' <summary>
    ''' Updates the View.
    ''' 
    ''' This subroutine will quickly generate the view with the relevant information. The Layout and Resources are bound prior to invocation.
    ''' </summary>
    Public Sub UpdateView(ByVal toggleBackground As Boolean)
        ' Toggle background to white.
        m_toggleBackground = toggleBackground

        ' The key is built by appending the product type, so each product type needs its own
        ' txtStdWarrantyMsg entry in the localization table.
        StdWarrantyCaption = Localization.GetLocalizedEntry("txtStdWarrantyMsg" & AssociatedProduct.ProductType)
        CarePackMsgCaption = Localization.GetLocalizedEntry("txtCarePackMsg")

        CarePackLink = Localization.GetLocalizedEntry("txtUpgradeYour")

        ' These defaults remain when the schedule block further down is skipped. UpdateView
        ' reassigns every value on each call, so a rerun after scheduling starts from a clean
        ' state.
        NextReminderText = Localization.GetLocalizedEntry("txtNotScheduled")
        ScheduleText = Localization.GetLocalizedEntry("txtNotAvailable")

        ' Initialize carepack message visibility
        ShowCarepackMsg = Visibility.Collapsed
        ' All optional elements start collapsed; the branches below make them visible as
        ' conditions are met, and one branch collapses two of them again.
        ShowCarepackDates = Visibility.Collapsed
        ShowCarepackLink = Visibility.Collapsed
        ShowPhoneOffer = Visibility.Collapsed

        ' Blue is the default link colour; it turns red when CurrentUIType is 2 or more, or when a
        ' phone-offer-only product has no care pack.
        CarepackLinkColor = Brushes.Blue

        ShowSchedule = Visibility.Collapsed

        ' Set the product name & number
        If AssociatedProduct.ProductName.Length > 3 Then
            ' Names longer than three characters are kept, and the number is appended in
            ' parentheses when it is not empty. For example, name "ProBook" with number "X1" gives
            ' the caption "ProBook (X1)", and with an empty number just "ProBook".
            ProductName = AssociatedProduct.ProductName
            ProductNameCaption = ProductName & _
            If(AssociatedProduct.ProductNumber = String.Empty, String.Empty, _
               " (" & AssociatedProduct.ProductNumber & ")")
        Else
            ' A name of three characters or fewer is replaced by the product number, so name "Foo"
            ' with number "X1" shows "X1" as both the name and the caption.
            ProductName = AssociatedProduct.ProductNumber
            ProductNameCaption = ProductName
        End If


        Dim bgColor As System.Windows.Media.Color
        If toggleBackground = True Then
            ' Highlight the background
            bgColor = CType(ColorConverter.ConvertFromString("#EEEEEE"), System.Windows.Media.Color)
            Background = New SolidColorBrush(bgColor)
            ' Passes the same ARGB values as a System.Drawing.Color, so GetProductBitmapImage
            ' receives the shade used for Background; the white branch calls the parameterless
            ' overload.
            ProductImage = AssociatedProduct.GetProductBitmapImage(System.Drawing.Color.FromArgb(bgColor.A, bgColor.R, bgColor.G, bgColor.B))
        Else
            ' Set background to white.
            Background = New SolidColorBrush(Colors.White)
            ProductImage = AssociatedProduct.GetProductBitmapImage()
        End If

        ' Warranty Start/End Date
        SetDateTextboxValues(WSD, If(AssociatedProduct.Warranty Is Nothing, Date.MinValue, If(AssociatedProduct.IsEntitlementAvailable, AssociatedProduct.Warranty.WarrantyStartDate, Date.MinValue)))
        ' Both dates fall back to Date.MinValue, which is shown as not available, when Warranty is
        ' Nothing or entitlement is unavailable. The real start and end dates are used only when
        ' both checks pass.
        SetDateTextboxValues(WED, If(AssociatedProduct.Warranty Is Nothing, Date.MinValue, If(AssociatedProduct.IsEntitlementAvailable, AssociatedProduct.Warranty.WarrantyEndDate, Date.MinValue)))

        ' The discount elements are reset on each run because only the rebate and PC-offer
        ' branches below turn them on.
        ShowDiscount = Visibility.Collapsed
        ShowDiscountExpiry = Visibility.Collapsed

        'Suppressing carepack logic for monitors
        'Reason: Monitors always show Monitor OEMWarranty
        If (Not AssociatedProduct.ProductLineGroup = "MON" OrElse _
           Common.AppInstance.ComputerProductInst.Warranty Is Nothing OrElse _
           Common.AppInstance.ComputerProductInst.Warranty.carePackFound = False) Then
            ' Populate Carepack Dates if available
            If Not AssociatedProduct.Warranty Is Nothing Then
                ' This point is reached when the product is not in the MON line, or the computer
                ' product has no Warranty, or that warranty found no care pack. A monitor is
                ' skipped only when the computer's care pack was found. displayCarepackLink
                ' becomes True when no care pack was found, or when one was found and IsPCInOOW is
                ' True.
                Dim displayCarepackLink As Boolean = False
                If AssociatedProduct.Warranty.carePackFound Then
                    ' Adds a colon only when one is missing, so "Care Pack" becomes "Care Pack:"
                    ' and a caption already ending in ":" is left unchanged.
                    If CarePackMsgCaption.EndsWith(":") = False Then
                        CarePackMsgCaption = CarePackMsgCaption & ":"
                    End If
                    ShowCarepackMsg = Visibility.Visible
                    ShowCarepackDates = Visibility.Visible
                    ' CSD gets WarrantyStartDate and CED gets overallWarrantyEndDate; the
                    ' short-date strings are converted back to Date for the parameter before the
                    ' year-1 check.
                    SetDateTextboxValues(CSD, AssociatedProduct.Warranty.WarrantyStartDate.ToShortDateString())
                    SetDateTextboxValues(CED, AssociatedProduct.Warranty.overallWarrantyEndDate.ToShortDateString())
                    ' Always show the button for phone offers
                    If AssociatedProduct.Warranty.IsPCInOOW() Then
                        displayCarepackLink = True
                    End If
                Else
                    displayCarepackLink = True
                End If

                ' Display Carepack Link
                If displayCarepackLink Then
                    ' A CurrentUIType of 2 or more swaps the caption to txtPostWarrantyMsg and
                    ' turns the link red. This happens before the offer checks, so it applies even
                    ' to products that are not eligible for offers.
                    If AssociatedProduct.Warranty.CurrentUIType >= 2 Then
                        CarePackMsgCaption = Localization.GetLocalizedEntry("txtPostWarrantyMsg")
                        CarepackLinkColor = Brushes.Red
                    End If
                    ' The care-pack message and link, the phone offers, the rebate and the whole
                    ' schedule block run only when the product is eligible for offers and
                    ' entitlement is available; otherwise they keep their collapsed defaults.
                    If AssociatedProduct.IsEligbleForOffers() AndAlso AssociatedProduct.IsEntitlementAvailable Then
                        If AssociatedProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.InWarranty OrElse AssociatedProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.PostWarranty OrElse _
                                            AssociatedProduct.Warranty.IsPrinterInPw2ndCPOrOOW() OrElse AssociatedProduct.Warranty.IsPCInOOW() Then
                            ' The message is shown for the InWarranty and PostWarranty statuses,
                            ' for a printer in its second care pack or out of warranty, and for a
                            ' PC out of warranty.
                            ShowCarepackMsg = Visibility.Visible
                            If AssociatedProduct.Warranty.carePackFound = False Then
                                ShowCarepackLink = Visibility.Visible
                                ' Regions starting with EMEA get the partner link text whatever
                                ' the status. Elsewhere, InWarranty keeps txtUpgradeYour and any
                                ' other status switches to txtCarePackOneYearLink.
                                If ComputerProduct.Region.StartsWith("EMEA") Then
                                    CarePackLink = Localization.GetLocalizedEntry("txtCarePackLinkFromPartner")
                                Else
                                    If AssociatedProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.InWarranty Then
                                        ' Display Purchase pack msg as extended warranty is failed
                                        CarePackLink = Localization.GetLocalizedEntry("txtUpgradeYour")
                                    Else
                                        ' Display 1 year warranty msg as printer purchase happens 0-1.5 yrs 
                                        CarePackLink = Localization.GetLocalizedEntry("txtCarePackOneYearLink")
                                    End If
                                End If
                            End If
                            If AssociatedProduct.Warranty.IsPhoneOfferOnly() Then
                                If (AssociatedProduct.Warranty.carePackFound = False) Then
                                    ' Without a care pack, a phone-offer-only product gets red
                                    ' txtNoCarePackDetected text with no underline and no hand
                                    ' cursor. Only CreateView sets these two again, so later
                                    ' UpdateView calls leave them cleared.
                                    CarePackLink = Localization.GetLocalizedEntry("txtNoCarePackDetected")
                                    CarepackLinkColor = Brushes.Red
                                    CarepackUnderLine = Nothing
                                    CarepackMouseCursor = Nothing
                                End If
                                ' The printer check takes precedence if both checks are true. Only
                                ' the PC branch fills the discount-expiry and offer-details texts.
                                ' When there is no care pack, the PC branch collapses the message
                                ' and link again, leaving only the phone offer visible.
                                If (AssociatedProduct.Warranty.IsPrinterForPostwarranty()) Then
                                    PhoneOfferText = Localization.GetPhoneText("txtPhoneOfferPrinter", "RebateFontRun", AssociatedProduct)
                                    PhoneCouponText = Localization.GetPhoneText("txtPhoneCouponPrinter", "RebateFontRun", AssociatedProduct)
                                    ShowPhoneOffer = Visibility.Visible

                                ElseIf (AssociatedProduct.Warranty.IsPCForUpgradeOffers()) Then
                                    PhoneOfferText = Localization.GetPhoneText("txtPhoneOfferPC", "RebateFontRun", AssociatedProduct)
                                    PhoneCouponText = Localization.GetPhoneText("txtPhoneCouponPC", "RebateFontRun", AssociatedProduct)
                                    ShowPhoneOffer = Visibility.Visible
                                    ShowDiscountExpiry = Visibility.Visible
                                    DiscountExpiryText = Localization.GetPhoneText("txtPhoneOfferDiscountExpiryText", "CompactFontRun", AssociatedProduct)
                                    OfferDetailsLinkText = Localization.GetLocalizedEntry("txtOfferDetailsLink")
                                    If Not AssociatedProduct.Warranty.carePackFound Then
                                        ShowCarepackMsg = Visibility.Collapsed
                                        ShowCarepackLink = Visibility.Collapsed
                                    End If
                                End If
                            End If
                            ' With an empty rebate text the caption only gains a trailing colon.
                            ' Otherwise "*:" is appended, so "Care Pack" becomes "Care Pack*:",
                            ' and the rebate text is shown in the discount element.
                            Dim rebateText As String = AssociatedProduct.Warranty.GetRebateText()
                            If rebateText = String.Empty Then
                                If CarePackMsgCaption.EndsWith(":") = False Then
                                    CarePackMsgCaption = CarePackMsgCaption & ":"
                                End If
                            Else
                                CarePackMsgCaption = CarePackMsgCaption & "*:"
                                DiscountText = rebateText
                                ShowDiscount = Visibility.Visible
                            End If
                        End If


                        ' Populate Schedule elements if available

                        ' Disable schedule dates if invalid warranty dates are returned [DOKA-6FVV8H]
                        If Not (AssociatedProduct.Warranty.IsFinalReminderPeriod() Or AssociatedProduct.Warranty.IsPastEligibilityPeriod()) And Not (AssociatedProduct.Warranty.WarrantyEndDate.Year = 1) Then
                            ' Adding the next line of code to ensure that the next reminder text (scheduled date and reminder choice) are displayed
                            Dim userOptionsList As Collection = AssociatedProduct.Warranty.GetUserChoices(False)
                            ' The schedule block runs only when neither IsFinalReminderPeriod nor
                            ' IsPastEligibilityPeriod is True and WarrantyEndDate is not the
                            ' year-1 placeholder. Or and And do not short-circuit, so both period
                            ' methods are always called. The link is shown only when
                            ' GetUserChoices(False) returns at least one option, the same list
                            ' ProductView_OnSchedule turns into radio buttons.
                            If userOptionsList IsNot Nothing AndAlso userOptionsList.Count > 0 Then
                                ShowSchedule = Visibility.Visible
                            End If
                            ' A year-1 NextScheduledTaskDate, or a current task named
                            ' FutureCampaignTask, counts as nothing scheduled: the label reads
                            ' txtSchedule and NextReminderText keeps txtNotScheduled. Otherwise
                            ' the date is shown and the label becomes txtChange. Or evaluates both
                            ' sides here as well.
                            If AssociatedProduct.NextScheduledTaskDate.Year = 1 Or AssociatedProduct.CurrentScheduledTask = "FutureCampaignTask" Then
                                ScheduleText = Localization.GetLocalizedEntry("txtSchedule")
                            Else
                                NextReminderText = AssociatedProduct.NextScheduledTaskDate.ToShortDateString()
                                ScheduleText = Localization.GetLocalizedEntry("txtChange")
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Creates the View for the specified product model object. 
    ''' 
    ''' This function wires up the view with a reference to the model object and other post-layout parameters with necessary events.
    ''' </summary>
    ''' <param name="productInst">The model object associated with this View</param>
    Public Sub CreateView(ByRef productInst As GenericProductBase, ByVal containerDashboard As Dashboard, ByVal toggleBackground As Boolean)
        ' Toggle background to white.
        m_toggleBackground = toggleBackground

        ' Wire the associated Product object 
        AssociatedProduct = productInst

        ' Store the parent dashboard reference
        ParentDashboard = containerDashboard

        ' Initialize mouse & underline style
        CarepackUnderLine = TextDecorations.Underline
        ' The underline and hand cursor are set only here, not in UpdateView, so once UpdateView
        ' clears them they stay cleared for the life of this view.
        CarepackMouseCursor = Cursors.Hand

        ' AssociatedProduct and ParentDashboard must already be assigned at this point, because
        ' UpdateView reads the product immediately.
        UpdateView(toggleBackground)

        ' Handle custom events
        AddHandler OnSchedule, AddressOf ProductView_OnSchedule
        ' Only one link handler is attached: phone-offer-only products open the offer-details
        ' popup, and all others launch the care-pack URL. With no Warranty neither link responds,
        ' while OnSchedule is still wired. Each call to CreateView adds these handlers again.
        If AssociatedProduct.Warranty IsNot Nothing Then
            If AssociatedProduct.Warranty.IsPhoneOfferOnly() Then
                AddHandler OnOfferDetailsClick, AddressOf ProductView_OnOfferDetailsClick
            Else
                AddHandler OnCarepackLinkClick, AddressOf ProductView_OnCarepackLinkClick
            End If

        End If


    End Sub

#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' Has no parameters, which VB's relaxed delegate conversion allows when the method is stored
    ''' as a RoutedEventHandler in OKButtonAddress. It acts only while the popup is visible, and it
    ''' first detaches both popup handlers so later clicks on the shared popup cannot reach this
    ''' view.
    ''' </summary>
    Private Sub HandleScheduleOKButton()
        ' Get the active instance of the dashboard bound to this view.
        With ParentDashboard
            If .schedulerPopup.Visibility = Visibility.Visible Then

                ' Remove the event handler for this delegate
                RemoveHandler .schedulerPopup.txtOK.Click, OKButtonAddress
                RemoveHandler .schedulerPopup.btnExit.MouseLeftButtonUp, AddressOf SchedulerPopupExit_MouseLeftButtonUp

                ' Get the corresponding user reminder option
                Dim userReminderResponse As UserOptions
                ' The radio buttons come from ProductView_OnSchedule, each carrying its
                ' UserOptions in Tag, with the first one checked. If several are checked the last
                ' one wins; if none is, the variable keeps the enum's default value.
                For Each rBtn As RadioButton In .schedulerPopup.stpReminderOptions.Children
                    If rBtn.IsChecked Then
                        userReminderResponse = CType(rBtn.Tag, UserOptions)
                    End If
                Next

                ' Update the reminder task on the specified product
                System.Windows.Forms.Application.DoEvents()
                ' A wait cursor covers saving and redrawing. The first tracking id is 30 plus the
                ' option's numeric value, so an option whose value is 2 records 32.
                Me.Cursor = Cursors.Wait
                ' Add metrics
                Common.AppInstance.MetricsObj.AddTracking(30 + CInt(userReminderResponse))
                Common.AppInstance.MetricsObj.AddTracking(74)
                ' The diagnostic slot is the product's ProductBaseMetricsIndex plus 7, and it
                ' stores the chosen option's numeric value.
                Common.AppInstance.MetricsObj.AddDiagnosticInfo(AssociatedProduct.ProductBaseMetricsIndex + 7, CInt(userReminderResponse))
                ' Set the scheduled task.
                Common.AppInstance.SetUserReminder(userReminderResponse, AssociatedProduct)

                ' Update this component
                .IsSchedulerPopupVisible = False
                ' Redraws with the saved background flag, so NextReminderText and ScheduleText
                ' pick up the newly scheduled reminder before the cursor returns to Arrow.
                UpdateView(m_toggleBackground)
                Me.Cursor = Cursors.Arrow
            End If
        End With
    End Sub

    ''' <summary>
    ''' Fills the shared popup with this product's choices and opens it. The list is cleared first
    ''' so options from another view do not remain, and nothing opens when GetUserChoices returns no
    ''' options. The metric is skipped in the simulated sample UI.
    ''' </summary>
    Private Sub ProductView_OnSchedule(ByVal product As GenericProductBase)

        ' Add metrics
        If Not Common.IsSimulatedForSampleUI Then Common.AppInstance.MetricsObj.AddTracking(72)
        Dim userOptionsList As Collection = product.Warranty.GetUserChoices(False)
        If userOptionsList IsNot Nothing AndAlso userOptionsList.Count > 0 Then         ' Take userchoices that's applicable for the warranty type
            With ParentDashboard
                ' Wire the popup to respond to this product change.
                .schedulerPopup.stpReminderOptions.Children.Clear()
                For Each val As UserOptions In userOptionsList
                    Dim newItem As New RadioButton()
                    Dim newItemContent As New TextBlock()
                    newItemContent.Margin = New Thickness(4, 0, 0, 0)
                    ' CompactFont must exist in the dashboard's resources, because FindResource
                    ' throws when the key cannot be found.
                    newItemContent.Style = .FindResource("CompactFont")
                    ' The label text comes from a translation key chosen for this option and
                    ' product, then localized.
                    newItemContent.Text = Localization.GetLocalizedEntry(Localization.GetTranslationKeyForUserChoice(val, False, product))
                    newItem.Margin = New Thickness(4, 0, 0, 15)
                    newItem.Content = newItemContent
                    ' HandleScheduleOKButton reads the selected option back from Tag.
                    newItem.Tag = val
                    ' Children.Count is 0 only before the first Add, so exactly the first option
                    ' starts checked and OK always finds a selection.
                    If .schedulerPopup.stpReminderOptions.Children.Count = 0 Then newItem.IsChecked = True
                    .schedulerPopup.stpReminderOptions.Children.Add(newItem)
                Next
                ' In the simulated sample UI OK is not wired, so only the exit button responds.
                ' Both handlers stay attached until OK or exit removes them.
                If Not Common.IsSimulatedForSampleUI Then AddHandler .schedulerPopup.txtOK.Click, OKButtonAddress

                AddHandler .schedulerPopup.btnExit.MouseLeftButtonUp, AddressOf SchedulerPopupExit_MouseLeftButtonUp
                .IsSchedulerPopupVisible = True
            End With
        End If
    End Sub

    ''' <summary>
    ''' countryID is 3, or 4 when the application runs in DashboardView mode; it is passed unchanged
    ''' to LaunchWarrantyExtensionURL along with the product.
    ''' </summary>
    Private Sub ProductView_OnCarepackLinkClick(ByVal product As GenericProductBase)
        ' Add metrics
        If Not Common.IsSimulatedForSampleUI Then Common.AppInstance.MetricsObj.AddTracking(71)
        ' Launch the Carepack link weblink
        Dim countryID As Integer = 3
        If CommandLineOptions.ExecutionMode = CommandLineOptions.ExecutionModeType.DashboardView Then
            countryID = 4
        End If
        Common.AppInstance.LaunchWarrantyExtensionURL(countryID, product)
    End Sub

    ''' <summary>
    ''' Attaches the exit handler before showing the popup; the exit handler removes itself on
    ''' close, so each opening adds one handler and each close removes it.
    ''' </summary>
    Private Sub ProductView_OnOfferDetailsClick(ByVal product As GenericProductBase)
        ' Add metrics
        If Not Common.IsSimulatedForSampleUI Then Common.AppInstance.MetricsObj.AddTracking(73)
        With ParentDashboard
            AddHandler .offerDetailsPopup.btnExit.MouseLeftButtonUp, AddressOf OfferDetailsPopupExit_MouseLeftButtonUp
            .IsOfferDetailsPopupVisible = True
        End With
    End Sub

    ''' <summary>
    ''' Detaches both handlers that ProductView_OnSchedule attached, OK included, so closing without
    ''' choosing leaves the popup with no link to this view. Removing an OK handler that was never
    ''' added, as in the simulated UI, does nothing. The popup is hidden through
    ''' WarrantyWindow.HideOverlay rather than the IsSchedulerPopupVisible flag used to open it.
    ''' </summary>
    Private Sub SchedulerPopupExit_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        ' Add metrics
        If Not Common.IsSimulatedForSampleUI Then Common.AppInstance.MetricsObj.AddTracking(75)

        With ParentDashboard
            RemoveHandler .schedulerPopup.txtOK.Click, OKButtonAddress
            RemoveHandler .schedulerPopup.btnExit.MouseLeftButtonUp, AddressOf SchedulerPopupExit_MouseLeftButtonUp
            WarrantyWindow.HideOverlay(.schedulerPopup)
        End With
    End Sub

    ''' <summary>
    ''' Records the same tracking id as the scheduler exit, 75, then unhooks itself so the next
    ''' opening starts with a single handler, and hides the offer popup.
    ''' </summary>
    Private Sub OfferDetailsPopupExit_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        ' Add metrics
        If Not Common.IsSimulatedForSampleUI Then Common.AppInstance.MetricsObj.AddTracking(75)

        With ParentDashboard
            RemoveHandler .offerDetailsPopup.btnExit.MouseLeftButtonUp, AddressOf OfferDetailsPopupExit_MouseLeftButtonUp
            WarrantyWindow.HideOverlay(.offerDetailsPopup)
        End With
    End Sub

#End Region

End Class
