Imports System.Windows

Partial Public Class Optin
    ''' <summary>Wires dragging and Escape on the frame once the dialog is loaded.</summary>
    Private Sub OptIn_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        For Each element As FrameworkElement In WarrantyWindowInstance.MoveableElements
            AddHandler element.MouseLeftButtonDown, AddressOf Move_Main
        Next
        AddHandler KeyUp, AddressOf WarrantyWindowInstance.WarrantyWindow_KeyUp
    End Sub
End Class
