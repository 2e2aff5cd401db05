' Declares the main window class; its body here is empty.
Imports System.Management

Class MainWindow
End Class
