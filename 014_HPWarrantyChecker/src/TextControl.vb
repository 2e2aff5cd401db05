Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents

''' <summary>
''' A TextBlock whose text is a list of formatted runs (InlineList), so it can be bound or set in one piece.
''' </summary>
Public Class TextControl
    Inherits TextBlock

    Public Shared ReadOnly InlineListProperty As DependencyProperty = DependencyProperty.Register("InlineList", GetType(List(Of Inline)), GetType(TextControl), New PropertyMetadata(Nothing, AddressOf OnInlineListChanged))

    Public Property InlineList As List(Of Inline)
        Get
            Return CType(GetValue(InlineListProperty), List(Of Inline))
        End Get
        Set(value As List(Of Inline))
            SetValue(InlineListProperty, value)
        End Set
    End Property

    Private Shared Sub OnInlineListChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim control As TextControl = CType(d, TextControl)
        control.Inlines.Clear()
        If e.NewValue IsNot Nothing Then control.Inlines.AddRange(CType(e.NewValue, List(Of Inline)))
    End Sub
End Class
