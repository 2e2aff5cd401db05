Imports System.Windows.Controls

''' <summary>
''' The terms of the phone offer, opened from the reminder and the dashboard; whoever opens it wires its exit.
''' </summary>
Partial Public Class OfferDetails
    Inherits UserControl
End Class
