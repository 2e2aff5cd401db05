Imports System.Windows.Input
Imports IXVEVO.SupportFramework.UI.Navigation
Imports IXVEVO.SupportFramework.UI.ViewModel
Imports NorlaFen.NorlaFen.Models

Namespace NorlaFen.ViewModels
    ''' <summary>
    ''' View model of the Actions page for one root cause: its repairs, each with its programs and help
    ''' topics. Running a repair is the user's consent: NetworkDiag.SetRepairToAttempt, then a new test page.
    ''' </summary>
    Public Class ActionsVM
        Inherits ViewModelBase

        Private _rootCauseObject As RootCause = CommonUtils.SelectedRootCause
        Public Property RootCauseObject As RootCause
            Get
                Return _rootCauseObject
            End Get
            Set(value As RootCause)
                _rootCauseObject = value
                OnPropertyChanged("RootCauseObject")
                OnPropertyChanged("Repairs")
            End Set
        End Property

        ''' <summary>A copy of the cause's repairs: a later scan may add to them on its worker thread.</summary>
        Public ReadOnly Property Repairs As List(Of Repair)
            Get
                Return New List(Of Repair)(RootCauseObject.Repairs)
            End Get
        End Property

        Public Property RunRepairCommand As ICommand = New RelayCommand(AddressOf RunRepair)
        Public Property LaunchResourceCommand As ICommand = New RelayCommand(AddressOf LaunchResource)
        Public Property LaunchHelpCommand As ICommand = New RelayCommand(Sub(p) CommonUtils.LaunchHelpTopic(CType(p, HelpLink).URL))

        Private Sub RunRepair(repairObj As Object)
            CommonUtils.SelectedRepair = CType(repairObj, Repair)
            CommonUtils.NetworkCheckObj.SetRepairToAttempt(CommonUtils.SelectedRepair)
            Navigator.NavigateToUserControl(CommonUtils.GetTestRunningPage(False))
        End Sub

        Private Sub LaunchResource(resource As Object)
            Try
                Process.Start(CType(resource, ActionResource).CommandLine, CType(resource, ActionResource).Arguments)
            Catch ex As Exception
                If debugLog.isDebug Then debugLog.debugMessage("Exception launching action resource: " & ex.Message)
            End Try
        End Sub
    End Class
End Namespace
