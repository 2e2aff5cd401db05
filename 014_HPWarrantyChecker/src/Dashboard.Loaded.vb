Imports System.Windows

Partial Public Class Dashboard
    ''' <summary>
    ''' Wires the frame (X button, dragging, Escape) and fills the rows once the window is loaded; the header
    ''' counts the rows, so localizing waits for this.
    ''' </summary>
    Private Sub Dashboard_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        WarrantyWindowInstance.ShowXButton = True
        AddHandler WarrantyWindowInstance.ExitButton.MouseLeftButtonUp, AddressOf btnExit_MouseLeftButtonUp
        For Each element As FrameworkElement In WarrantyWindowInstance.MoveableElements
            AddHandler element.MouseLeftButtonDown, AddressOf Move_Main
        Next
        AddHandler KeyUp, AddressOf WarrantyWindowInstance.WarrantyWindow_KeyUp
        Common.AppInstance.UpdateDashboard()
    End Sub
End Class
