Imports System.Windows.Input
Imports IXVEVO.SupportFramework.UI.Navigation
Imports IXVEVO.SupportFramework.UI.ViewModel
Imports NorlaFen.NorlaFen.Models

Namespace NorlaFen.ViewModels
    ''' <summary>
    ''' View model of the welcome overlay. "Do not show again" is kept as HideWelcome under
    ''' HKCU\Software\MellaDor\NorlaFen; Start closes the overlay and starts the test page.
    ''' </summary>
    Public Class WelcomeVM
        Inherits ViewModelBase

        Private Const WelcomeKey As String = "Software\MellaDor\NorlaFen"

        Public Property IsHideWelcome As Boolean
            Get
                Using key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(WelcomeKey)
                    Return key IsNot Nothing AndAlso CStr(key.GetValue("HideWelcome", "False")) = "True"
                End Using
            End Get
            Set(value As Boolean)
                Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(WelcomeKey)
                    key.SetValue("HideWelcome", value.ToString)
                End Using
                OnPropertyChanged("IsHideWelcome")
            End Set
        End Property

        Public Property StartCommand As ICommand = New RelayCommand(AddressOf Start)

        Private Sub Start(param As Object)
            Navigator.SetOverlayVisibility(False)
            Navigator.NavigateToUserControl(CommonUtils.GetTestRunningPage(False))
        End Sub
    End Class
End Namespace
