' Defines a templated content control that frames content with text, header, footer and an overlay
' area, all exposed as dependency properties. Most behaviour depends on named template parts. The
' exit button, the overlay grid and a fixed list of layout elements are looked up by name with
' Template.FindName once the template is applied. The close-button flag is kept in a field and
' pushed to btnExit both when it is set and in OnApplyTemplate. Overlays are hidden either by
' HideOverlay, called from content inside the overlay, or by the Escape key through
' WarrantyWindow_KeyUp.
#Region " Imports "

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation

#End Region

Public Class WarrantyWindow
    Inherits ContentControl

#Region " Dependency Text Properties "
    ''' <summary>
    ''' Every property is registered without metadata, so none has a default value or a change
    ''' callback, and the CLR wrappers below only read and write these slots.
    ''' </summary>
    Public Shared TextProperty As DependencyProperty = DependencyProperty.Register("Text", GetType(System.String), GetType(WarrantyWindow))
    Public Shared GoldTextProperty As DependencyProperty = DependencyProperty.Register("GoldText", GetType(System.String), GetType(WarrantyWindow))
    Public Shared ReadOnly HeaderContentProperty As DependencyProperty = DependencyProperty.Register("HeaderContent", GetType(System.Windows.UIElement), GetType(WarrantyWindow))
    Public Shared ReadOnly FooterContentProperty As DependencyProperty = DependencyProperty.Register("FooterContent", GetType(System.Windows.UIElement), GetType(WarrantyWindow))
    Public Shared ReadOnly OverlayContentProperty As DependencyProperty = DependencyProperty.Register("OverlayContent", GetType(System.Windows.UIElement), GetType(WarrantyWindow))
    Public Shared ReadOnly OverlayMarginProperty As DependencyProperty = DependencyProperty.Register("OverlayMargin", GetType(System.Windows.Thickness), GetType(WarrantyWindow))
    Public Shared ReadOnly OverlayMaxWidthProperty As DependencyProperty = DependencyProperty.Register("OverlayMaxWidth", GetType(Double), GetType(WarrantyWindow))
    Public Shared ReadOnly OverlayMinWidthProperty As DependencyProperty = DependencyProperty.Register("OverlayMinWidth", GetType(Double), GetType(WarrantyWindow))
    Public Shared ReadOnly OverlayVisibilityProperty As DependencyProperty = DependencyProperty.Register("OverlayVisibility", GetType(Visibility), GetType(WarrantyWindow))
    Public Shared ReadOnly GoldBoxMarginProperty As DependencyProperty = DependencyProperty.Register("GoldBoxMargin", GetType(System.Windows.Thickness), GetType(WarrantyWindow))
    Public Shared ReadOnly GoldBoxContentsMarginProperty As DependencyProperty = DependencyProperty.Register("GoldBoxContentsMargin", GetType(System.Windows.Thickness), GetType(WarrantyWindow))
    Public Shared ReadOnly HeaderMarginProperty As DependencyProperty = DependencyProperty.Register("HeaderMargin", GetType(System.Windows.Thickness), GetType(WarrantyWindow))
    Public Shared ReadOnly FooterMarginProperty As DependencyProperty = DependencyProperty.Register("FooterMargin", GetType(System.Windows.Thickness), GetType(WarrantyWindow))
#End Region

#Region " Dependency Property Wrappers "
    Public Property Text As String
        Get
            Return CType(GetValue(TextProperty), String)
        End Get
        Set(value As String)
            SetValue(TextProperty, value)
        End Set
    End Property
    Public Property GoldText As String
        Get
            Return CType(GetValue(GoldTextProperty), String)
        End Get
        Set(value As String)
            SetValue(GoldTextProperty, value)
        End Set
    End Property
    Public Property HeaderContent As System.Windows.UIElement
        Get
            Return CType(GetValue(HeaderContentProperty), UIElement)
        End Get
        Set(value As System.Windows.UIElement)
            SetValue(HeaderContentProperty, value)
        End Set
    End Property
    Public Property FooterContent As System.Windows.UIElement
        Get
            Return CType(GetValue(FooterContentProperty), UIElement)
        End Get
        Set(value As System.Windows.UIElement)
            SetValue(FooterContentProperty, value)
        End Set
    End Property
    Public Property OverlayContent As System.Windows.UIElement
        Get
            Return CType(GetValue(OverlayContentProperty), UIElement)
        End Get
        Set(value As System.Windows.UIElement)
            SetValue(OverlayContentProperty, value)
        End Set
    End Property
    Public Property OverlayMargin As System.Windows.Thickness
        Get
            ' A Nothing slot maps to Nothing, which for the Thickness structure gives a default
            ' Thickness rather than a null; the other margin properties repeat this pattern.
            Dim thick = GetValue(OverlayMarginProperty)
            If thick IsNot Nothing Then
                Return CType(thick, Thickness)
            Else
                Return Nothing
            End If
        End Get
        Set(value As System.Windows.Thickness)
            SetValue(OverlayMarginProperty, value)
        End Set
    End Property
    Public Property OverlayMaxWidth As Double
        Get
            Return CType(GetValue(OverlayMaxWidthProperty), Double)
        End Get
        Set(value As Double)
            SetValue(OverlayMaxWidthProperty, value)
        End Set
    End Property
    Public Property OverlayMinWidth As Double
        Get
            Return CType(GetValue(OverlayMinWidthProperty), Double)
        End Get
        Set(value As Double)
            SetValue(OverlayMinWidthProperty, value)
        End Set
    End Property
    Public Property OverlayVisibility As Visibility
        Get
            Return CType(GetValue(OverlayVisibilityProperty), Byte)
        End Get
        Set(value As Visibility)
            ' Only assignments through this setter also change grdOverlay; XAML attributes,
            ' bindings and direct SetValue calls update the property value alone.
            SetValue(OverlayVisibilityProperty, value)
            ' Requires the template to be applied already and to contain an element named
            ' grdOverlay.
            Template.FindName("grdOverlay", Me).Visibility = value
        End Set
    End Property
    Public Property GoldBoxMargin As System.Windows.Thickness
        Get
            Dim thick = GetValue(GoldBoxMarginProperty)
            If thick IsNot Nothing Then
                Return CType(thick, Thickness)
            Else
                Return Nothing
            End If
        End Get
        Set(value As System.Windows.Thickness)
            SetValue(GoldBoxMarginProperty, value)
        End Set
    End Property
    Public Property GoldBoxContentsMargin As System.Windows.Thickness
        Get
            Dim thick = GetValue(GoldBoxContentsMarginProperty)
            If thick IsNot Nothing Then
                Return CType(thick, Thickness)
            Else
                Return Nothing
            End If
        End Get
        Set(value As System.Windows.Thickness)
            SetValue(GoldBoxContentsMarginProperty, value)
        End Set
    End Property
    Public Property HeaderMargin As System.Windows.Thickness
        Get
            Dim thick = GetValue(HeaderMarginProperty)
            If thick IsNot Nothing Then
                Return CType(thick, Thickness)
            Else
                Return Nothing
            End If
        End Get
        Set(value As System.Windows.Thickness)
            SetValue(HeaderMarginProperty, value)
        End Set
    End Property
    Public Property FooterMargin As System.Windows.Thickness
        Get
            Dim thick = GetValue(FooterMarginProperty)
            If thick IsNot Nothing Then
                Return CType(thick, Thickness)
            Else
                Return Nothing
            End If
        End Get
        Set(value As System.Windows.Thickness)
            SetValue(FooterMarginProperty, value)
        End Set
    End Property
#End Region

#Region " Constructors & Other "

    ''' <summary>
    ''' Names of template parts. A name missing from the template is skipped by
    ''' MoveableElements rather than failing.
    ''' </summary>
    Private moveableElementsList As String() = {"grdTitle", "grdHeader", "rectOrange", "rectGreenHead", _
                                                "rectWhite", "rectWhiteHP", "rectWhiteBody", "PsdLayer", "rectShadow"}
    ''' <summary>
    ''' Resolves each name against the applied template every time the property is enumerated, so
    ''' results follow the current template and each pass costs one FindName per name.
    ''' </summary>
    Public ReadOnly Iterator Property MoveableElements() As System.Collections.IEnumerable
        Get
            For Each element In moveableElementsList
                Dim part = CType(Template.FindName(element, Me), FrameworkElement)
                If part IsNot Nothing Then
                    Yield part
                End If
            Next
        End Get
    End Property
    Public ReadOnly Property ExitButton() As Grid
        Get
            ' btnExit must be a Grid; a name that cannot be found yields Nothing, which the
            ' ShowXButton setter checks for.
            Return CType(Template.FindName("btnExit", Me), Grid)
        End Get
    End Property

    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()
        ' Re-applies the stored ShowXButton flag, because a value set before the template existed
        ' could not reach btnExit; unlike the setter, this line assumes btnExit is present.
        ExitButton.Visibility = If(m_ShowXButton = True, Visibility.Visible, Visibility.Collapsed)
    End Sub

    ''' <summary>
    ''' Climbs the visual tree from sender until it reaches a Grid named grdOverlay and collapses
    ''' that grid, so sender must lie inside one. It sets the grid's Visibility directly, so the
    ''' OverlayVisibility property keeps its previous value.
    ''' </summary>
    Public Shared Sub HideOverlay(sender As DependencyObject)
        Dim myParent = sender
        ' The type test matches Grid exactly and not its subclasses, and it runs first, so the
        ' cast to Grid only happens on an actual Grid.
        Do While myParent.GetType IsNot GetType(Grid) OrElse CType(myParent, Grid).Name <> "grdOverlay"
            myParent = VisualTreeHelper.GetParent(myParent)
        Loop
        CType(myParent, Grid).Visibility = Visibility.Collapsed
    End Sub

    Public Sub WarrantyWindow_KeyUp(sender As System.Object, e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Escape Then
            ' This goes through the OverlayVisibility setter, so both the property and the
            ' grdOverlay element are collapsed.
            OverlayVisibility = Visibility.Collapsed
        End If
    End Sub
    Public Sub New()
        MyBase.New()
        ' Keeps the control itself from taking keyboard focus.
        Focusable = False
    End Sub
#End Region

#Region "X button Show or hide"
    ''' <summary>
    ''' Backing field read by both the ShowXButton setter and OnApplyTemplate. It defaults to False,
    ''' so the exit button is collapsed once the template is applied unless the flag is set.
    ''' </summary>
    Private m_ShowXButton As Boolean
    Public Property ShowXButton() As Boolean
        Get
            Return m_ShowXButton
        End Get
        Set(ByVal value As Boolean)
            m_ShowXButton = value
            ' Skips the update while btnExit cannot be found; OnApplyTemplate applies the stored
            ' value once the template is in place.
            If ExitButton IsNot Nothing Then
                ExitButton.Visibility = If(m_ShowXButton = True, Visibility.Visible, Visibility.Collapsed)
            End If

        End Set
    End Property
#End Region

#Region " Enum "
    ''' <summary>
    ''' Values are explicit and run without gaps from -2 to 9, so an Integer in that range converts
    ''' to a named member; the two waiting states sit below zero.
    ''' </summary>
    Public Enum StatusType As Integer
        None = -2
        WaitLoading = -1
        WaitInternet = 0
        InWarranty = 1
        PostWarranty = 2
        InWarrantyStatusOnly = 3
        PostWarrantyStatusOnly = 4
        ErrorMessage = 5
        SecondCP = 6
        OutOfWarranty = 7
        SecondCPStatusOnly = 8
        OOWStatusOnly = 9
    End Enum
#End Region


End Class
