Namespace NorlaFen.Models
    ''' <summary>Which wireless switch a WLAN repair turns on (EnableWLANSW = 0, EnableWLANHW = 1).</summary>
    Public Enum WlanSwitchType As Integer
        SoftSwitch = 0
        HardSwitch = 1
    End Enum

    ''' <summary>The page the user is on, handed to the feedback form as its context.</summary>
    Public Enum FeedbackOrigin As Integer
        NetworkCheck
        NetworkInfo
        Results
        Actions
    End Enum
End Namespace
