' Dashboard window code-behind that handles window closing, dragging the window from product list
' items, the exit button and three mutually exclusive popups. Closing depends on the app's shared
' StatusWindow: in the simulated sample UI build the dashboard stays open unless that window is
' loaded and visible, and otherwise the application shuts down or the status window is raised.
' Drag handlers are reattached after every layout pass. Each popup property shows its own popup
' and collapses the other two, and it toggles the overlay on WarrantyWindowInstance.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media.Animation

Public Class Dashboard
    Inherits Window
    Public userCosing As Boolean = False
    Public userChoice As Integer

#Region "Window Events"

    ''' <summary>
    ''' In the simulated build, a close is cancelled while the status window is missing, unloaded or
    ''' hidden, so the dashboard only hides.
    ''' </summary>
    Private Sub Dashboard_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        If Common.IsSimulatedForSampleUI Then
            If Common.AppInstance.StatusWindow Is Nothing OrElse _
                Not Common.AppInstance.StatusWindow.IsLoaded OrElse _
                Not Common.AppInstance.StatusWindow.IsVisible Then
                e.Cancel = True ' Just hide (not close) dashboard in case of Simulation build. This is do ensure only one instance of dashboard always exists to handle UIMessages sent by SimulatorClient library.
                Return
            End If
        End If
        ' A status window that is loaded but hidden is left untouched, and this dashboard simply
        ' closes.
        If (Common.AppInstance.StatusWindow Is Nothing OrElse Not Common.AppInstance.StatusWindow.IsLoaded) Then
            Application.Current.Shutdown() ' getting closing even without initializing the status window
        ElseIf Common.AppInstance.StatusWindow.IsVisible Then ' don't activate if hidden
            Common.AppInstance.StatusWindow.Topmost = True
        End If
    End Sub

    Public Sub ApplyDragHandlerToList()
        ' If you have scrolled to the bottom of the list and opened the accordion, during the update in layout, it causes
        ' a unfocus and shift of focus to the top of the list which triggers collapse in the opened view item

        'We need to set our own mouse down handlers
        For Each prod As FrameworkElement In stpProducts.Children
            ' Children that are not ProductView instances are skipped, so only MoveableElements of
            ' product views act as drag handles.
            If TypeOf (prod) Is ProductView Then
                Dim v = DirectCast(prod, ProductView)
                For Each element As FrameworkElement In v.MoveableElements
                    ' Removing before adding keeps exactly one Move_Main handler per element, even
                    ' though this runs on every LayoutUpdated. RemoveHandler does nothing when no
                    ' handler is attached.
                    RemoveHandler element.MouseLeftButtonDown, AddressOf Move_Main
                    AddHandler element.MouseLeftButtonDown, AddressOf Move_Main
                Next
            End If
        Next
    End Sub

    Public Sub Move_Main(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Try
            ' DragMove needs the left button to still be pressed, and any exception it raises is
            ' ignored, so the window just stays where it is.
            Me.DragMove()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Tracking is recorded only outside the simulated build. In the simulated build, Close is
    ''' called only when the status window is loaded and visible, the same condition under which
    ''' Dashboard_Closing would not cancel.
    ''' </summary>
    Private Sub btnExit_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        If Not Common.IsSimulatedForSampleUI Then Common.AppInstance.MetricsObj.AddTracking(GoogleAnalytics.Constants.CloseDashboard)

        If Common.IsSimulatedForSampleUI Then
            If Not Common.AppInstance.StatusWindow Is Nothing AndAlso Common.AppInstance.StatusWindow.IsLoaded AndAlso Common.AppInstance.StatusWindow.IsVisible Then
                Me.Close()
            End If
        Else
            Me.Close()
        End If
    End Sub

    Private m_IsAdditionalInfoPopupVisible As Boolean
    ''' <summary>
    ''' Setting True shows this popup, collapses the other two and shows the overlay. Setting False
    ''' collapses only this popup and hides the overlay.
    ''' </summary>
    Public Property IsAdditionalInfoPopupVisible() As Boolean
        Get
            Return m_IsAdditionalInfoPopupVisible
        End Get
        Set(ByVal p_VisibleValue As Boolean)
            m_IsAdditionalInfoPopupVisible = p_VisibleValue

            If (m_IsAdditionalInfoPopupVisible) Then
                additionalInfoPopup.Visibility = Visibility.Visible
                schedulerPopup.Visibility = Visibility.Collapsed
                offerDetailsPopup.Visibility = Visibility.Collapsed
                WarrantyWindowInstance.OverlayVisibility = Visibility.Visible
            Else
                additionalInfoPopup.Visibility = Visibility.Collapsed
                WarrantyWindowInstance.OverlayVisibility = Visibility.Collapsed
            End If
        End Set
    End Property

    Private m_IsSchedulerPopupVisible As Boolean
    ''' <summary>
    ''' Follows the same rules as IsAdditionalInfoPopupVisible, with the scheduler popup as the one
    ''' shown.
    ''' </summary>
    Public Property IsSchedulerPopupVisible() As Boolean
        Get
            Return m_IsSchedulerPopupVisible
        End Get
        Set(ByVal p_VisibleValue As Boolean)
            m_IsSchedulerPopupVisible = p_VisibleValue

            If (m_IsSchedulerPopupVisible) Then
                schedulerPopup.Visibility = Visibility.Visible
                additionalInfoPopup.Visibility = Visibility.Collapsed
                offerDetailsPopup.Visibility = Visibility.Collapsed
                WarrantyWindowInstance.OverlayVisibility = Visibility.Visible
            Else
                schedulerPopup.Visibility = Visibility.Collapsed
                WarrantyWindowInstance.OverlayVisibility = Visibility.Collapsed
            End If
        End Set
    End Property

    Private m_IsOfferDetailsPopupVisible As Boolean
    ''' <summary>
    ''' Follows the same rules as IsAdditionalInfoPopupVisible, with the offer details popup as the
    ''' one shown.
    ''' </summary>
    Public Property IsOfferDetailsPopupVisible() As Boolean
        Get
            Return m_IsOfferDetailsPopupVisible
        End Get
        Set(ByVal p_VisibleValue As Boolean)
            m_IsOfferDetailsPopupVisible = p_VisibleValue

            If (m_IsOfferDetailsPopupVisible) Then
                offerDetailsPopup.Visibility = Visibility.Visible
                schedulerPopup.Visibility = Visibility.Collapsed
                additionalInfoPopup.Visibility = Visibility.Collapsed
                WarrantyWindowInstance.OverlayVisibility = Visibility.Visible
            Else
                offerDetailsPopup.Visibility = Visibility.Collapsed
                WarrantyWindowInstance.OverlayVisibility = Visibility.Collapsed
            End If
        End Set
    End Property


#End Region
    Private Sub txtAdditionalInfo_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If Not Common.IsSimulatedForSampleUI Then Common.AppInstance.MetricsObj.AddTracking(GoogleAnalytics.Constants.OpenAdditionalInfo)

        ' Goes through the property rather than the control, so the other popups collapse and the
        ' overlay appears.
        IsAdditionalInfoPopupVisible = True

    End Sub


    ''' <summary>
    ''' Runs after each layout pass, so product views added to stpProducts since the last pass also
    ''' receive the drag handler.
    ''' </summary>
    Private Sub Dashboard_LayoutUpdated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LayoutUpdated
        Me.ApplyDragHandlerToList()
    End Sub

End Class
