' Runs an opt-in window where the user picks whether to send data, logging choices and link clicks
' to the shared metrics object and closing on OK. On resize it can pin itself to the bottom-right
' of the primary screen's working area. Question icons inside the Always-use checkbox and the
' Don't-send option open info popups. Flags plus a saved prior state let the Checked handlers undo
' the toggle each icon click causes. Simulation mode suppresses metrics and blocks OK.
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading

Partial Public Class Optin
    Public userCosing As Boolean = False
    ''' <summary>
    ''' Stays True for up to 500 ms after the Always-use question icon is clicked; while set, a
    ''' Checked event restores previousAlwaysUse.
    ''' </summary>
    Dim isAlwaysUseImageClick As Boolean = False
    Dim previousAlwaysUse As Boolean
    Dim isDontSendImageClick As Boolean = False
    ''' <summary>
    ''' Pending timer that clears isAlwaysUseImageClick; Nothing when none is running.
    ''' </summary>
    Dim resetFlagTimer As DispatcherTimer = Nothing

    Private Sub OptIn_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        'Get the Source
        Dim source As PresentationSource = PresentationSource.FromVisual(Me)
        Dim regKey As String

        ' PresentationSource is Nothing until the window is shown, so no positioning happens
        ' before then.
        If Not IsNothing(source) Then
            ' A missing value defaults to "True", so auto-positioning is on unless the value says
            ' otherwise.
            regKey = CStr(Common.WarrantyChecerRegKey.GetValue("AutoPositionWindow", "True"))
            If CBool(regKey) Then
                'Then resize the window to scale based the monitor dpi
                Me.Left = (System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width * source.CompositionTarget.TransformFromDevice.M11) - Me.ActualWidth
                Me.Top = (System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height * source.CompositionTarget.TransformFromDevice.M11) - Me.ActualHeight
            End If
        End If
    End Sub

    Private Sub Move_Main(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Try
            Me.DragMove()
        Catch ex As Exception
            'Exception refers to clicking on the window!
        End Try
    End Sub

    'Click events
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' In simulation mode OK does nothing and the window stays open.
        If Common.IsSimulatedForSampleUI Then Exit Sub

        ' One of 41 or 43 is tracked per OK, plus 42 only when sending with Always-use checked; 47
        ' is always tracked.
        If optSendData.IsChecked Then
            Common.AppInstance.MetricsObj.AddTracking(41)
            If chkAlwaysUse.IsChecked Then
                Common.AppInstance.MetricsObj.AddTracking(42)
            End If
        Else
            Common.AppInstance.MetricsObj.AddTracking(43)
        End If
        Common.AppInstance.MetricsObj.AddTracking(47)

        userCosing = True
        Me.Close()
    End Sub

    Private Sub optSendData_Checked(sender As Object, e As RoutedEventArgs)
        Try
            ' Always-use only matters when sending, so Don't-send disables it below.
            chkAlwaysUse.IsEnabled = True
        Catch ex As Exception
        End Try
    End Sub

    Private Sub optDontSendData_Checked(sender As Object, e As RoutedEventArgs)
        Try
            ' An icon click would select Don't-send; when it was unchecked before, Send is
            ' reselected to undo that.
            If isDontSendImageClick Then
                optSendData.IsChecked = True
            Else
                chkAlwaysUse.IsEnabled = False
            End If
            ' Cleared every time so only the Checked event right after the icon click is undone.
            isDontSendImageClick = False
        Catch ex As Exception
        End Try
    End Sub

    Private Sub txtUpdateCountryCode_MouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If Not Common.IsSimulatedForSampleUI Then Common.AppInstance.MetricsObj.AddTracking(44)

        Try
            Dim windowsRegionalSettings As New ProcessStartInfo("control.exe")
            windowsRegionalSettings.Arguments = "intl.cpl,,1"
            Process.Start(windowsRegionalSettings)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub txtPrivacyLink_MouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If Not Common.IsSimulatedForSampleUI Then Common.AppInstance.MetricsObj.AddTracking(45)
        Common.AppInstance.LaunchPrivacy()
    End Sub

    Private Sub txtPDRN_MouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If Not Common.IsSimulatedForSampleUI Then Common.AppInstance.MetricsObj.AddTracking(46)

        Try
            Process.Start("http://welcome.example/country/privacy/privacynotice/index.html")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub questionAlwaysUse_MouseLeftButtonDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' Hit-testing inside the checkbox tells whether the icon itself was clicked rather than
        ' the rest of the checkbox.
        Dim result As HitTestResult = VisualTreeHelper.HitTest(chkAlwaysUse, e.GetPosition(sender))

        If result.VisualHit Is questionAlwaysUse Then
            If Not Common.IsSimulatedForSampleUI Then Common.AppInstance.MetricsObj.AddTracking(49)

            'Display the information popup
            alwaysUseInfoPopup.Visibility = Windows.Visibility.Visible
            dontSendInfoPopup.Visibility = Windows.Visibility.Collapsed
            WarrantyWindowInstance.OverlayVisibility = Windows.Visibility.Visible

            ' Saves the state before the click's toggle so chkAlwaysUse_Checked can put it back.
            previousAlwaysUse = chkAlwaysUse.IsChecked
            isAlwaysUseImageClick = True
            ' An earlier timer is stopped and replaced, so the window lasts 500 ms from the latest
            ' click.
            If resetFlagTimer IsNot Nothing Then resetFlagTimer.Stop()
            resetFlagTimer = New DispatcherTimer()
            resetFlagTimer.Interval = New TimeSpan(0, 0, 0, 0, 500)
            AddHandler resetFlagTimer.Tick, AddressOf OnTimerTick
            resetFlagTimer.Start()
            e.Handled = True
        End If
    End Sub

    Private Sub OnTimerTick(ByVal sender As Object, ByVal e As EventArgs)
        ' Clears the flag if no Checked event used it, so a later genuine click is not reverted.
        isAlwaysUseImageClick = False
        resetFlagTimer.Stop()
        resetFlagTimer = Nothing
    End Sub

    Private Sub questionDontSend_MouseLeftButtonDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim result As HitTestResult = VisualTreeHelper.HitTest(optDontSendData, e.GetPosition(sender))

        If result.VisualHit Is questionDontSend Then
            If Not Common.IsSimulatedForSampleUI Then Common.AppInstance.MetricsObj.AddTracking(50)

            'Display the information popup
            dontSendInfoPopup.Visibility = Windows.Visibility.Visible
            alwaysUseInfoPopup.Visibility = Windows.Visibility.Collapsed
            WarrantyWindowInstance.OverlayVisibility = Windows.Visibility.Visible

            e.Handled = True
            ' Set only when Don't-send was unchecked, since an already-checked option raises no
            ' Checked event to undo.
            isDontSendImageClick = Not optDontSendData.IsChecked.GetValueOrDefault()
        End If
    End Sub

    Private Sub chkAlwaysUse_Checked(sender As Object, e As RoutedEventArgs)
        ' Checked fires only on becoming checked, so this reverts an icon click on an unchecked
        ' box: previousAlwaysUse False sets it back to False.
        If isAlwaysUseImageClick Then
            isAlwaysUseImageClick = False
            chkAlwaysUse.IsChecked = previousAlwaysUse
        Else
            ' A real click's new state becomes the baseline for the next icon click.
            previousAlwaysUse = chkAlwaysUse.IsChecked
        End If
        isAlwaysUseImageClick = False
    End Sub
End Class
