' Enumerates the WarrantyWindow template parts named in moveableElementsList, leaving out names
' that the current template does not define.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class WarrantyWindow
    Inherits ContentControl

    Private ReadOnly Iterator Property moveableElements As IEnumerable(Of Object)
        Get
            For Each item In moveableElementsList
                ' A Nothing result means no part carries that name, and the loop moves on without
                ' yielding it.
                Dim part = CType(Template.FindName(item, Me), FrameworkElement)
                If part IsNot Nothing Then
                    Yield Template.FindName(item, Me)
                End If
            Next
        End Get
    End Property
End Class
