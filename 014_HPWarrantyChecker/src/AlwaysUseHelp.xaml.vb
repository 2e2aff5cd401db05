' Closes the overlay this help panel sits in when its exit button is released.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Windows.Input

Partial Public Class AlwaysUseHelp
    Inherits UserControl
    Private Sub btnExit_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        WarrantyWindow.HideOverlay(Me)
    End Sub
End Class
