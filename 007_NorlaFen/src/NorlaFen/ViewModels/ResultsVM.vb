Imports System.Windows.Input
Imports IXVEVO.SupportFramework.UI.Navigation
Imports IXVEVO.SupportFramework.UI.ViewModel
Imports NorlaFen.NorlaFen.Models

Namespace NorlaFen.ViewModels
    ''' <summary>
    ''' View model of the Results page: the root causes of the last scan; a cause opens its Actions page,
    ''' and the network information page is one command away.
    ''' </summary>
    Public Class ResultsVM
        Inherits ViewModelBase

        Public Property ShowActionsCommand As ICommand = New RelayCommand(AddressOf ShowActions)
        Public Property ShowNetworkInfoCommand As ICommand = New RelayCommand(Sub(p) Navigator.NavigateToUserControl(CommonUtils.GetNetworkInfoPage()))
        Public Property GraphicalStatus As New GraphicalStatusVM

        ''' <summary>A copy: the page is built after the scan, and a later scan changes the list on its worker thread.</summary>
        Public ReadOnly Property RootCauses As List(Of RootCause)
            Get
                Return New List(Of RootCause)(CommonUtils.NetworkCheckObj.RootCauses)
            End Get
        End Property

        Private Sub ShowActions(rootCauseObj As Object)
            CommonUtils.SelectedRootCause = CType(rootCauseObj, RootCause)
            Navigator.NavigateToUserControl(CommonUtils.GetActionsPage())
        End Sub
    End Class
End Namespace
