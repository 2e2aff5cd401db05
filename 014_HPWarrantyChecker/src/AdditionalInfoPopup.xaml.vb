' Handles clicks inside the additional-info overlay. Each handler first records a tracking event
' through AppInstance.MetricsObj unless IsSimulatedForSampleUI is set. It then either closes the
' overlay with WarrantyWindow.HideOverlay or asks AppInstance to open a settings page, the
' activation link or the assist link.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Windows.Input


Partial Public Class AdditionalInfoPopup
    Inherits UserControl
    Private Sub btnExit_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        If IsSimulatedForSampleUI = False Then AppInstance.MetricsObj.AddTracking(tracking.Additional_Info_exit_button)
        ' HideOverlay climbs the visual tree from this control, so the popup must be hosted inside
        ' a grid named grdOverlay.
        WarrantyWindow.HideOverlay(Me)
    End Sub

    Private Sub txtUpdateCountryCode_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        If IsSimulatedForSampleUI = False Then AppInstance.MetricsObj.AddTracking(tracking.Additional_Info_Launch_Country_Update_link)
        AppInstance.LaunchCountrySettings()
    End Sub

    Private Sub txtLaunchCPActivate_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        If IsSimulatedForSampleUI = False Then AppInstance.MetricsObj.AddTracking(tracking.Launched_link_To_Activate_CP)
        AppInstance.LaunchCPActivationURL()
    End Sub

    Private Sub txtLaunchDORDALIO_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        If IsSimulatedForSampleUI = False Then AppInstance.MetricsObj.AddTracking(tracking.Launched_link_To_Get_Assist)
        AppInstance.LaunchGetAssist()
    End Sub

    ''' <summary>
    ''' This handler is Public, unlike the others here, so code outside this class can also call it.
    ''' </summary>
    Public Sub On_DORDALIOSettingsClick(sender As Object, e As MouseButtonEventArgs)
        If IsSimulatedForSampleUI = False Then AppInstance.MetricsObj.AddTracking(tracking.Additional_Info_DORDALIO_optout_link)
        AppInstance.LaunchDORDALIOSettings()
    End Sub
End Class
