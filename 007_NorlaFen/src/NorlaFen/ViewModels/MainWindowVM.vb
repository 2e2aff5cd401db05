' Holds the main window state that the bindings read: the back and recheck commands, the overlay's
' visibility and two flags derived from shared state in Models.CommonUtils. The class is partial.
' Its other part assigns the commands in the constructor and owns _currentusercontrol. The setter
' of _currentusercontrol raises change notices for IsTestRunning and BackNavigatable, because
' neither property raises one itself.
Imports IXVEVO.SupportFramework.UI.Navigation
Imports System.Windows
Imports IXVEVO.SupportFramework.Localization
Imports IXVEVO.SupportFramework.UI.ViewModel
Imports IXVEVO.SupportFramework.UI.Utilities
Imports Ctrls = System.Windows.Controls
Imports System.ComponentModel

Namespace NorlaFen.ViewModels


    Public Class MainWindowVM
        Inherits IXVEVO.SupportFramework.UI.ViewModel.ViewModelBase

        ''' <summary>
        ''' ICommand to handle the back button event
        ''' </summary>
        Public Property BackCommand() As System.Windows.Input.ICommand
            Get
                Return m_BackCommand
            End Get
            Set(ByVal value As System.Windows.Input.ICommand)
                m_BackCommand = value
            End Set
        End Property
        Private m_BackCommand As System.Windows.Input.ICommand

        ''' <summary>
        ''' ICommand to handle the Recheck button event
        ''' </summary>
        Public Property RecheckCommand() As System.Windows.Input.ICommand
            Get
                Return m_RecheckCommand
            End Get
            Set(ByVal value As System.Windows.Input.ICommand)
                m_RecheckCommand = value
            End Set
        End Property
        Private m_RecheckCommand As System.Windows.Input.ICommand

        ''' <summary>
        ''' Starts as Visible, but the constructor replaces it from the welcome setting before any
        ''' binding reads it. Writing the field directly skips the change notice.
        ''' </summary>
        Private _overlayvisible As Visibility = Visibility.Visible

        ''' <summary>
        ''' Overlay Visibility
        ''' </summary>
        Public Property IsOverlayVisible() As Visibility
            Get
                Return _overlayvisible
            End Get
            Set(ByVal value As Visibility)
                _overlayvisible = value
                OnPropertyChanged("IsOverlayVisible")
            End Set
        End Property

        Public ReadOnly Property BackNavigatable() As Boolean
            Get
                ' Reads shared state, so a binding sees a new value only when the AppContent
                ' setter raises its notice for this property.
                Return Not (Models.CommonUtils.PreviousPage Is Nothing)
            End Get
        End Property

        Public ReadOnly Property IsTestRunning() As Boolean
            Get
                ' This is a reference comparison. It is true only when the shown page is the same
                ' instance held in CommonUtils.TestRunningPage.
                Return (_currentusercontrol Is Models.CommonUtils.TestRunningPage)
            End Get
        End Property

    End Class
End Namespace
