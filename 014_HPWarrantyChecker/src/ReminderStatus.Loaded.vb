Imports System.Windows

Partial Public Class ReminderStatus
    ''' <summary>Wires the frame (X button, dragging, Escape) once the window is loaded.</summary>
    Private Sub ReminderStatus_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        AddHandler WarrantyWindowInstance.ExitButton.MouseLeftButtonUp, AddressOf btnExit_MouseLeftButtonUp
        For Each element As FrameworkElement In WarrantyWindowInstance.MoveableElements
            AddHandler element.MouseLeftButtonDown, AddressOf Move_Main
        Next
        AddHandler KeyUp, AddressOf WarrantyWindowInstance.WarrantyWindow_KeyUp
    End Sub
End Class
