Imports System.Collections.ObjectModel
Imports System.Windows.Threading
Imports IXVEVO.SupportFramework.Common.Enums
Imports IXVEVO.SupportFramework.Localization
Imports IXVEVO.SupportFramework.UI.Navigation
Imports IXVEVO.SupportFramework.UI.ViewModel
Imports NorlaFen.NorlaFen.Models

Namespace NorlaFen.ViewModels
    ''' <summary>
    ''' View model of the test page. The first page creates CommonUtils.NetworkCheckObj; every page hands it the URL
    ''' of a "norlafen:launch?url=" start (Recheck's ResetCauses clears it), runs NetworkDiag.RunScan on a worker
    ''' thread, lists the scan's steps from its events, marks those still running as passed when the scan ends, and
    ''' then shows the Results page.
    ''' </summary>
    Public Class TestRunningVM
        Inherits ViewModelBase

        Public Property Steps As New ObservableCollection(Of DiagStep)
        Private WithEvents _diag As NetworkDiag
        Private ReadOnly _dispatcher As Dispatcher = Dispatcher.CurrentDispatcher

        Public Sub New()
            If CommonUtils.NetworkCheckObj Is Nothing Then
                CommonUtils.NetworkCheckObj = New NetworkDiag
            End If
            CommonUtils.NetworkCheckObj.hostOrURLToTest = CommonUtils.GetUrlFromProtocolLaunch()
            _diag = CommonUtils.NetworkCheckObj
            Dim scanThread As New Threading.Thread(AddressOf Scan) With {.IsBackground = True}
            scanThread.Start()
        End Sub

        Private Sub Scan()
            _diag.RunScan()
            _diag = Nothing
            _dispatcher.BeginInvoke(DispatcherPriority.Normal, New Action(
                Sub()
                    ' A diagnosis that finds nothing, or whose repairs follow it, raises no end event.
                    For Each openStep In Steps
                        If openStep.Status = DiagStatus.Running Then openStep.Status = DiagStatus.Passed
                    Next
                    Navigator.NavigateToUserControl(CommonUtils.GetResultsPage())
                End Sub))
        End Sub

        Private Sub AddStep(textKey As String, Optional isRepair As Boolean = False, Optional duration As Integer = 0)
            _dispatcher.BeginInvoke(DispatcherPriority.Normal, New Action(Sub() Steps.Add(New DiagStep(Translations.Instance.GetTranslationFromKey(textKey), DiagStatus.Running, isRepair, duration))))
        End Sub

        Private Sub EndStep(succeeded As Boolean)
            _dispatcher.BeginInvoke(DispatcherPriority.Normal, New Action(Sub() If Steps.Count > 0 Then Steps(Steps.Count - 1).Status = If(succeeded, DiagStatus.Passed, DiagStatus.Failed)))
        End Sub

        Private Sub OnUpdateStatusBegin() Handles _diag.OnUpdateStatusBegin
            AddStep("NC_Test_Status")
        End Sub

        Private Sub OnUpdateStatusEnd() Handles _diag.OnUpdateStatusEnd
            EndStep(True)
        End Sub

        Private Sub OnDiagnoseBegin(isFreshDiag As Boolean) Handles _diag.OnDiagnoseBegin
            AddStep("NC_Test_Diagnose")
        End Sub

        Private Sub OnDiagnoseEnd(succeeded As Boolean) Handles _diag.OnDiagnoseEnd
            EndStep(succeeded)
        End Sub

        Private Sub OnRepairBegin(repairDesc As String, repairCost As Integer) Handles _diag.OnRepairBegin
            AddStep(repairDesc, True, repairCost)
        End Sub

        Private Sub OnRepairEnd(succeeded As Boolean) Handles _diag.OnRepairEnd
            EndStep(succeeded)
        End Sub
    End Class
End Namespace
