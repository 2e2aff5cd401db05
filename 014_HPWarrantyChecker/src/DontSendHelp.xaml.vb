Imports System.Windows.Controls
Imports System.Windows.Input

''' <summary>
''' Help on the opt-in dialog's "don't send" choice; its text links to the framework's settings.
''' </summary>
Partial Public Class DontSendHelp
    Inherits UserControl

    Private Sub btnExit_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        WarrantyWindow.HideOverlay(Me)
    End Sub

    Public Sub On_DORDALIOSettingsClick(sender As Object, e As MouseButtonEventArgs)
        AppInstance.LaunchDORDALIOSettings()
    End Sub
End Class
