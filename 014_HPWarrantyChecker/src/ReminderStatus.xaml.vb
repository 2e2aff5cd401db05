' Handles a reminder window's clicks and close requests. Most links record a tracking number when
' not in sample-UI mode, then hand the work to the shared application instance. The remind-later,
' no-thanks and exit handlers set UserClosingFromUI before calling Close, so the Closing handler
' can tell their closes apart from Alt+F4 or other closes. In sample-UI mode the window refuses to
' close, and the choices combo box shows an en-US tooltip naming the hovered or selected option.
' Each resize moves the window to the bottom-right corner of its screen.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Interop
Imports System.Windows.Threading
Imports System.Xml.XPath
Imports System.Windows.Controls.Primitives

Partial Public Class ReminderStatus

    ''' <summary>
    ''' Passed to LaunchWarrantyExtensionURL from the care-pack link. The combo box handlers declare
    ''' locals with the same name, which hide this field inside those handlers.
    ''' </summary>
    Public userChoice As Integer = 0
    ''' <summary>
    ''' The button handlers set this to True before Close. No code here sets it back to False, so
    ''' after one button close every later close skips the Alt+F4 path.
    ''' </summary>
    Public UserClosingFromUI As Boolean = False


    Private Sub ReminderStatus_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs)

        ' If the window is not loaded, don't proceed with closing logic
        If Not Me.IsLoaded Then Exit Sub

        ' Cancelling here means a sample-UI window stays open whatever tries to close it.
        If IsSimulatedForSampleUI Then
            e.Cancel = True
            Exit Sub
        End If

        If debugLog.isDebug Then debugLog.debugMessage("ReminderStatus_Closing: UserClosingFromUI= " & UserClosingFromUI.ToString(), debugLog.IndentType.None)

        ' A close that comes neither from Windows session end nor from a button is handled as
        ' Alt+F4. The window is hidden and pending messages are pumped first, so it vanishes
        ' before HandleAltF4 runs.
        If Not AppInstance.WindowsEnding Then
            If Not UserClosingFromUI Then
                Me.Hide()
                System.Windows.Forms.Application.DoEvents()
                AppInstance.HandleAltF4()
            End If
        End If


        ' While the status is WaitLoading or WaitInternet the process keeps running after the
        ' window closes. Otherwise the application shuts down only when no loaded dashboard window
        ' remains.
        If AppInstance.CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.WaitLoading Or AppInstance.CurrentProduct.Warranty.CurrentUIType = WarrantyWindow.StatusType.WaitInternet Then
            'Donot Proceed with Shuting this down
        Else
            If AppInstance.DashboardWindow Is Nothing OrElse Not AppInstance.DashboardWindow.IsLoaded Then
                System.Windows.Application.Current.Shutdown()
            End If
        End If
    End Sub
    ' To handle MaxHeight Issue
    Private Sub ReminderStatus_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs)

        ' PresentationSource is Nothing until the window is attached to a handle, so positioning
        ' waits for that. The registry value, which defaults to "True", is converted implicitly to
        ' Boolean.
        Dim source As PresentationSource = System.Windows.PresentationSource.FromVisual(Me)
        If source IsNot Nothing AndAlso WarrantyChecerRegKey.GetValue("AutoPositionWindow", "True") Then
            Dim wih As WindowInteropHelper = New WindowInteropHelper(Me)
            Dim screen As Forms.Screen = Forms.Screen.FromHandle(wih.Handle)
            ' M11 turns device pixels into device-independent units, and the same factor is used
            ' for both axes. Example: working area 1920 wide at 150% scaling with bounds X of 0
            ' gives M11 of about 0.667, so Left is 1280 minus ActualWidth.
            Me.Left = (screen.Bounds.X + screen.WorkingArea.Width) * source.CompositionTarget.TransformFromDevice.M11 - Me.ActualWidth
            Me.Top = (screen.Bounds.Y + screen.WorkingArea.Height) * source.CompositionTarget.TransformFromDevice.M11 - Me.ActualHeight
        End If

    End Sub

    Private Sub Move_Main(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        Try
            ' DragMove throws unless the left button is down, and the empty Catch lets such a
            ' stray event pass without crashing.
            Me.DragMove()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub txtRemindLater_MouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If Not IsSimulatedForSampleUI Then
            AppInstance.MetricsObj.AddTracking(58)
        End If
        If IsSimulatedForSampleUI Then Exit Sub
        ' The flag is set before Close so that Closing does not also run HandleAltF4. The window
        ' is hidden and messages pumped before HandleRemindMeLater does its work.
        UserClosingFromUI = True
        Me.Hide()
        System.Windows.Forms.Application.DoEvents()
        AppInstance.HandleRemindMeLater()
        Me.Close()
    End Sub
    Private Sub txtNoThanks_MouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If Not IsSimulatedForSampleUI Then
            AppInstance.MetricsObj.AddTracking(59)
        End If
        If IsSimulatedForSampleUI Then Exit Sub
        ' This follows the same sequence as remind-later, but ends in HandleNoThanks.
        UserClosingFromUI = True
        Me.Hide()
        System.Windows.Forms.Application.DoEvents()
        AppInstance.HandleNoThanks(Nothing)
        Me.Close()
    End Sub
    Private Sub btnExit_MouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' Unlike the other handlers, this one checks sample-UI mode before tracking, so no
        ' tracking call is made in that mode.
        If IsSimulatedForSampleUI Then Exit Sub
        UserClosingFromUI = True
        AppInstance.MetricsObj.AddTracking(61)
        ' No handler call is made here. The Closing handler then only decides whether to shut the
        ' application down.
        Me.Close()
    End Sub

    Private Sub txtUpdateCountryCode_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        If Not IsSimulatedForSampleUI Then
            AppInstance.MetricsObj.AddTracking(54)
        End If
        AppInstance.LaunchCountrySettings()
    End Sub

    Private Sub txtPrivacyLink_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        If Not IsSimulatedForSampleUI Then
            AppInstance.MetricsObj.AddTracking(55)
        End If
        AppInstance.LaunchPrivacy()
    End Sub

    Private Sub txtCarePackLink_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        ' A link with no cursor counts as disabled, so clicking it does nothing.
        If txtCarePackLink.Cursor Is Nothing Then Exit Sub
        If Not IsSimulatedForSampleUI Then
            AppInstance.MetricsObj.AddTracking(51)
        End If
        AppInstance.LaunchWarrantyExtensionURL(userChoice, Nothing)
    End Sub

    Private Sub txtLaunchDORDALIO_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        If Not IsSimulatedForSampleUI Then
            AppInstance.MetricsObj.AddTracking(53)
        End If
        AppInstance.LaunchGetAssist()
    End Sub

    Private Sub txtLaunchCPActivate_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        If Not IsSimulatedForSampleUI Then
            AppInstance.MetricsObj.AddTracking(56)
        End If
        AppInstance.LaunchCPActivationURL()
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' This runs with no sample-UI check.
        AppInstance.HandleOKButtonFromReminder()
    End Sub

    Private Sub btnExitPopup_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        ' Hides the shared overlay on the parent warranty window, which closes whichever popup is
        ' open.
        Me.WarrantyWindowInstance.OverlayVisibility = Visibility.Collapsed
    End Sub
    Private Sub txtAdditionalInfo_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        If Not IsSimulatedForSampleUI Then
            AppInstance.MetricsObj.AddTracking(62)
        End If
        ' Only one of the two popups is visible at a time. The additional-info and offer-details
        ' handlers both record tracking number 62.
        additionalInfoPopup.Visibility = Windows.Visibility.Visible
        offerDetailsPopup.Visibility = Windows.Visibility.Collapsed
        Me.WarrantyWindowInstance.OverlayVisibility = Visibility.Visible
    End Sub

    Private Sub txtOfferDetails_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        If Not IsSimulatedForSampleUI Then
            AppInstance.MetricsObj.AddTracking(62)
        End If
        offerDetailsPopup.Visibility = Windows.Visibility.Visible
        additionalInfoPopup.Visibility = Windows.Visibility.Collapsed
        Me.WarrantyWindowInstance.OverlayVisibility = Visibility.Visible
    End Sub
    Private Sub txtViewHPProducts_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        If Not IsSimulatedForSampleUI Then
            AppInstance.MetricsObj.AddTracking(63)
        End If
        AppInstance.ShowDashboard()
    End Sub

    ' ------ DO NOT REMOVE ---------------
    'To differentiate between enable and not enabled state of the combo box in sample UI Mode
    ' ------ DO NOT REMOVE ---------------
    Private Sub cboChoices_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles cboChoices.MouseMove

        Dim choicesPopup As Primitives.Popup
        Dim userChoice As warrantyInfo.UserOptions

        If Not IsSimulatedForSampleUI Then
            Return
        End If

        ' Only hovering over an item's text block counts. The dropdown popup is fetched from the
        ' template so the tooltip attaches to the open list, not the closed box.
        If e.OriginalSource.GetType IsNot GetType(TextBlock) Then Return
        choicesPopup = cboChoices.Template.FindName("PART_Popup", cboChoices)
        ' ContainerFromElement walks up from the hovered text to its ComboBoxItem. Each item's
        ' DataContext is a DictionaryEntry whose Key holds the UserOptions value.
        Dim itemContext As Object = DirectCast(ItemsControl.ContainerFromElement(cboChoices, e.OriginalSource), ComboBoxItem).DataContext
        Dim item As DictionaryEntry = If(itemContext Is Nothing, Nothing, CType(itemContext, DictionaryEntry))
        userChoice = CType(item.Key, warrantyInfo.UserOptions)

        ApplyToolTipForUserChoice(choicesPopup, userChoice)

    End Sub

    ' ------ DO NOT REMOVE ---------------
    'To indicate the user choice with tooltip.
    ' ------ DO NOT REMOVE ---------------
    Private Sub cboChoices_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboChoices.SelectionChanged

        If Not IsSimulatedForSampleUI Then
            Return
        End If

        Dim selected As Object = cboChoices.SelectedItem
        ' If nothing is selected, the entry's Key is Nothing, and CType turns it into the enum's
        ' zero value.
        Dim item As DictionaryEntry = If(selected Is Nothing, Nothing, CType(selected, DictionaryEntry))
        Dim userChoice As warrantyInfo.UserOptions = CType(item.Key, warrantyInfo.UserOptions)
        ApplyToolTipForUserChoice(cboChoices, userChoice)
    End Sub

    ' ------ DO NOT REMOVE ---------------
    ' To identify the user choice through tooltip.
    ' ------ DO NOT REMOVE ---------------
    Private Sub ApplyToolTipForUserChoice(target As FrameworkElement, userChoice As warrantyInfo.UserOptions)

        ' Reuses an existing ToolTip object so repeated hovering only swaps its content.
        Dim choiceToolTip As ToolTip = CType(target.ToolTip, ToolTip)
        If choiceToolTip Is Nothing Then
            choiceToolTip = New ToolTip
            target.ToolTip = choiceToolTip
        End If

        ' Always looks up the text in en-US, whatever the user's language. The True argument and
        ' the current product both shape the translation key.
        choiceToolTip.Content = Localization.GetLocalizedEntry(Localization.GetTranslationKeyForUserChoice(userChoice, True, AppInstance.CurrentProduct), "en-US")
    End Sub
End Class
