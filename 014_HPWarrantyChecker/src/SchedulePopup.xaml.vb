Imports System.Windows.Controls

''' <summary>
''' The dashboard's reminder choice popup: one radio button per choice in stpReminderOptions, OK and exit. The
''' product view that opens it wires OK and exit to its own handlers.
''' </summary>
Partial Public Class SchedulePopup
    Inherits UserControl
End Class
