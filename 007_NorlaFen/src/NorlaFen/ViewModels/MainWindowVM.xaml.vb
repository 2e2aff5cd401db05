' Drives the main window by owning the current page and the overlay, wiring the window's commands
' and reacting to navigation events. The constructor creates the shared reporting agent, sets the
' overlay's visibility from the welcome setting, subscribes to three Navigator events and
' registers this instance in CommonUtils.MainVMInstance. Pages arrive through NavigationUpdated
' and go into the AppContent setter. Overlay content and visibility arrive the same way, with the
' new value carried in the event's sender rather than in EventArgs. Exit goes through
' HandleAppExit, which shows a feedback prompt at most once before shutting down.
Imports IXVEVO.SupportFramework.UI.Navigation
Imports System.Windows
Imports IXVEVO.SupportFramework.Localization
Imports IXVEVO.SupportFramework.UI.ViewModel
Imports IXVEVO.SupportFramework.UI.Utilities
Imports Ctrls = System.Windows.Controls
Imports System.ComponentModel

Namespace NorlaFen.ViewModels
    Partial Public Class MainWindowVM


        ''' <summary>
        ''' Set only through the AppContent setter. HandleAppExit and IsTestRunning read it to tell
        ''' which page is showing.
        ''' </summary>
        Private _currentusercontrol As Ctrls.UserControl
        Private _currentoverlaycontrol As Ctrls.UserControl

        ''' <summary>
        ''' Currently active user control
        ''' </summary>
        Public Property AppContent() As Ctrls.UserControl
            Get
                ' The getter never assigns this field. It asks the Navigator for a page, and the
                ' field changes through the setter, which HandleNavigationEvent calls with the
                ' sender of NavigationUpdated.
                If _currentusercontrol Is Nothing Then
                    Try

                        ' In the designer the network info page is requested. At run time the test
                        ' page is requested only after the overlay is collapsed, so while the
                        ' welcome overlay shows, this returns Nothing and each later read tries
                        ' again.
                        If DesignerProperties.GetIsInDesignMode(New DependencyObject) Then
                            Navigator.NavigateToUserControl(Models.CommonUtils.GetNetworkInfoPage)
                        Else
                            If _overlayvisible = Visibility.Collapsed Then Navigator.NavigateToUserControl(Models.CommonUtils.GetTestRunningPage(False))
                        End If

                    Catch ex As Exception
                        ' A failure while building the page or navigating is shown with its stack
                        ' trace. The getter then returns the field unchanged.
                        MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace)
                    End Try
                End If

                Return _currentusercontrol
            End Get
            Set(ByVal value As Ctrls.UserControl)
                _currentusercontrol = value
                OnPropertyChanged("AppContent")
                ' IsTestRunning and BackNavigatable are computed from the current page and
                ' CommonUtils state and raise no notices of their own, so they are refreshed here.
                OnPropertyChanged("IsTestRunning")
                OnPropertyChanged("BackNavigatable")
            End Set
        End Property


        Public Property OverlayContent() As Ctrls.UserControl
            Get
                If _currentoverlaycontrol Is Nothing Then
                    ' Creates the welcome overlay on the first read, so the binding never receives
                    ' Nothing.
                    _currentoverlaycontrol = New Views.Overlays.WelcomeOverlay()
                End If

                Return _currentoverlaycontrol
            End Get
            Set(ByVal value As Ctrls.UserControl)
                _currentoverlaycontrol = value
                OnPropertyChanged("OverlayContent")
            End Set
        End Property

        ''' <summary>
        ''' ICommand to handle closing the application.
        ''' </summary>
        Public Property CloseApp() As System.Windows.Input.ICommand
            Get
                Return m_CloseApp
            End Get
            Set(ByVal value As System.Windows.Input.ICommand)
                m_CloseApp = value
            End Set
        End Property
        Private m_CloseApp As System.Windows.Input.ICommand

        ''' <summary>
        ''' ICommand to handle launching the about dialog from FAQ menu bar
        ''' </summary>
        Public Property DispAboutCommand() As System.Windows.Input.ICommand
            Get
                Return m_DispAboutCommand
            End Get
            Set(ByVal value As System.Windows.Input.ICommand)
                m_DispAboutCommand = value
            End Set
        End Property
        Private m_DispAboutCommand As System.Windows.Input.ICommand

        ''' <summary>
        ''' Set message box text
        ''' </summary>
        Public Property MessageBoxText() As String
            Get
                Return m_MessageBoxText
            End Get
            Set(ByVal value As String)
                ' Raises no change notice, so a binding picks up a new value only when it reads
                ' the property again.
                m_MessageBoxText = value
            End Set
        End Property
        Private m_MessageBoxText As String

        'Doc ID for the context of the agent to be reported (defaulted to the main ND Doc ID by default)
        Public Property FeedbackContext() As Integer
            Get
                Return m_FeedbackContext
            End Get
            Set(ByVal value As Integer)
                m_FeedbackContext = value
                OnPropertyChanged("FeedbackContext")
            End Set
        End Property
        Private m_FeedbackContext As Integer

        ''' <summary>
        ''' Set when the feedback prompt is shown. After that, the next HandleAppExit call shuts
        ''' down at once, including the call made through the prompt's callback.
        ''' </summary>
        Private feedbackGiven As Boolean = False

#Region "Methods"

        Public Sub New()
            ' Created first so the reporting agent exists before any command handler calls
            ' addTracking on it.
            Models.CommonUtils.ReportingAgent = New Models.DataReporting()

            ' This decides what the first AppContent read does. If the welcome screen is hidden,
            ' the overlay starts Collapsed and the getter navigates to the test page at once.
            _overlayvisible = If(New WelcomeVM().IsHideWelcome, Visibility.Collapsed, Visibility.Visible)

            CloseApp = New RelayCommand(AddressOf HandleAppExit)
            DispAboutCommand = New RelayCommand(AddressOf HandleAboutCommand)
            BackCommand = New RelayCommand(AddressOf HandleBackButton)
            RecheckCommand = New RelayCommand(AddressOf HandleRecheckButton)

            AddHandler Navigator.NavigationUpdated, AddressOf HandleNavigationEvent
            AddHandler Navigator.OverlayVisibilityChanged, AddressOf HandleOverlayVisibilityChanged
            AddHandler Navigator.OverlayContentChanged, AddressOf HandleOverlayContentChanged

            ' Registered last, after the commands and handlers are in place, so code that reaches
            ' the view model through CommonUtils finds it fully set up.
            Models.CommonUtils.MainVMInstance = Me
        End Sub

        Private Sub HandleOverlayContentChanged(ByVal sender As Object, ByVal args As EventArgs)
            ' The new overlay arrives as the event's sender. A sender that is not a UserControl is
            ' ignored and the current overlay stays.
            If TypeOf sender Is Ctrls.UserControl Then
                OverlayContent = sender
            End If
        End Sub

        Private Sub HandleOverlayVisibilityChanged(ByVal sender As Object, ByVal args As EventArgs)
            ' The sender carries the requested visibility as a Boolean: True gives Visible and
            ' False gives Collapsed. Any other sender type leaves the visibility unchanged.
            If TypeOf sender Is Boolean Then
                If CBool(sender) Then
                    IsOverlayVisible = System.Windows.Visibility.Visible
                Else
                    IsOverlayVisible = System.Windows.Visibility.Collapsed
                End If
            End If
        End Sub

        ''' <summary>
        ''' Launches the about dialog from FAQ menu bar
        ''' </summary>
        Public Sub HandleAboutCommand(ByVal sender As Object)
            Dim helpPath As String = IXVEVO.SupportFramework.Common.AppProperties.SupportAssistantCommon.MainAppPath + "Resources\XmlViewerGARRIRA.exe"
            ' This builds: NorlaFen_FAQ "<AppPath>\Resources\MAML" ResourceName=<AppName>
            ' version=<AppVersion>. Only the path is quoted, so a space in the name or version
            ' splits that argument.
            Dim arguments As String = "NorlaFen_FAQ """ + Models.CommonUtils.AppPath + "\Resources\MAML"
            arguments += """ ResourceName=" + Models.CommonUtils.AppName
            arguments += " version=" + Models.CommonUtils.AppVersion

            ' The full command line is logged only when debug logging is on.
            If (debugLog.isDebug) Then
                debugLog.debugMessage("Launching xml viewer: " + helpPath + " " + arguments, False)
            End If

            ' A failure to start the viewer is swallowed, so the command then does nothing
            ' visible.
            Try
                Process.Start(helpPath, arguments)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Handle an app exit request
        ''' </summary>
        ''' <param name="sender">object</param>
        Private Sub HandleAppExit(ByVal sender As Object)
            ' Checks to see if feedback has already been given
            ' If feedback already provided then just exit.
            If Not feedbackGiven Then
                Dim cf As New IXVEVO.SupportFramework.Utilities.CustomerExperience.CustomerFeedback()
                ' Checks to see if the feedback prompt should be shown.
                ' If not then just exit.
                If (cf.ShowFeedbackPrompt(Models.CommonUtils.AppName)) Then
                    ' The prompt is skipped when no page has been shown yet or when the test page
                    ' is showing. In both cases the app exits without asking.
                    If (_currentusercontrol IsNot Nothing AndAlso _currentusercontrol IsNot Models.CommonUtils.TestRunningPage) Then
                        ' Set before the prompt opens. HandleAppExit is also passed to the message
                        ' box as a callback, and with this flag set that call shuts down directly
                        ' instead of prompting again.
                        feedbackGiven = True
                        Randomize()
                        IXVEVO.SupportFramework.UI.Utilities.MessageBox.Show(Translations.Instance.GetTranslationFromKey("GLB_FeedbackPrompt"), Translations.Instance.GetTranslationFromKey("NC_AppTitle"), MessageBoxButton.OKCancel, MessageBoxImage.Information, AddressOf LaunchCustomerFeedback,
                        Nothing, Nothing, AddressOf HandleAppExit, Translations.Instance.GetTranslationFromKey("GLB_FeedbackProvideFeedback"), "", "", Translations.Instance.GetTranslationFromKey("GLB_FeedbackNoThanks"))
                    Else
                        Application.Current.Shutdown(0)
                    End If
                Else
                    Application.Current.Shutdown(0)
                End If
            Else
                Application.Current.Shutdown(0)
            End If
        End Sub

        Private Sub LaunchCustomerFeedback()
            Dim cf As New IXVEVO.SupportFramework.UI.Utilities.CustomerFeedback()
            ' Called by the prompt as a callback. FeedbackContext sets the context for the
            ' feedback, and shutdown follows at once, so this call ends the exit path.
            cf.LaunchCustomerFeedback(FeedbackContext)
            Application.Current.Shutdown(0)
        End Sub

        Private Sub HandleBackButton(ByVal sender As Object)
            ' Records tracking code 6, then navigates to the page that CommonUtils.GetPreviousPage
            ' returns.
            Models.CommonUtils.ReportingAgent.addTracking(6)
            Navigator.NavigateToUserControl(Models.CommonUtils.GetPreviousPage())
        End Sub

        Private Sub HandleRecheckButton(ByVal sender As Object)
            Models.CommonUtils.ReportingAgent.addTracking(3)
            ' Tracking code 3 is recorded first. Then the current check's errors are reported
            ' before the test page is requested again with True.
            Models.CommonUtils.ReportNetworkErrors(Models.CommonUtils.NetworkCheckObj)
            Navigator.NavigateToUserControl(Models.CommonUtils.GetTestRunningPage(True))
        End Sub

        Public Sub HandleNavigationEvent(ByVal sender As Object, ByVal args As EventArgs)
            ' The navigation target arrives as the sender. Assigning it through AppContent raises
            ' the change notices for the page and for the flags derived from it.
            AppContent = sender
        End Sub

#End Region
    End Class
End Namespace
