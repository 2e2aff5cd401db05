' A window with no behavior of its own beyond loading its XAML layout.
Imports System.Windows
Imports System.Windows.Controls
Public Class dummy
    Inherits Window

    Public Sub New()
        InitializeComponent()

    End Sub
End Class
