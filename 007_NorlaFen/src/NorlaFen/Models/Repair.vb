Imports System.Xml

Namespace NorlaFen.Models
    Public Enum ActionType As Integer
        Auto
        UserAction
    End Enum

    ''' <summary>A program the user can start for an action (title, command line, arguments).</summary>
    Public Class ActionResource
        Public Property Title As String
        Public Property CommandLine As String
        Public Property Arguments As String
        Public Sub New(title As String, commandLine As String, args As String)
            Me.Title = title
            Me.CommandLine = commandLine
            Me.Arguments = args
        End Sub
    End Class

    ''' <summary>A help topic for an action; URL is handed to CommonUtils.LaunchHelpTopic.</summary>
    Public Class HelpLink
        Public Property Title As String
        Public Property URL As String
        Public Sub New(title As String, url As String)
            Me.Title = title
            Me.URL = url
        End Sub
    End Class

    ''' <summary>
    ''' One action for a root cause: either an NDF repair (info, with its index in the NDF root cause)
    ''' or a vendor action, read from an Action element of NorlaFen_RCActions.xml:
    ''' &lt;Action Name="ResetAdapter" Type="Auto" Cost="15" Description="key"&gt; with optional
    ''' &lt;Resource Title="key" CommandLine="" Arguments=""/&gt; and &lt;Help Title="key" URL=""/&gt;.
    ''' Texts are keys into Defectcode_Trans.xml.
    ''' </summary>
    Public Class Repair
        Public Property RepairType As ActionType
        Public Property IsHPRepair As Boolean
        Public Property HPActionName As String = ""
        Public Property HPActionDescription As String = ""
        Public Property HPActionCost As Integer
        Public Property RepairApplicable As Boolean = True
        Public Property RepairAttempted As Boolean
        Public Property RepairSucceeded As Boolean
        Public Property RepairFailed As Boolean
        Public Property NdfRepairInfoObj As NDFInterface.RepairInfoEx
        Public Property NdfRepairIndex As Integer
        Public Property RootCauseObj As RootCause
        Public Property FenraNix As List(Of ActionResource)
        Public Property HPHelpTopics As List(Of HelpLink)

        ''' <summary>The text the Actions page shows: the vendor description, else NDF's.</summary>
        Public ReadOnly Property DisplayDescription As String
            Get
                Return If(IsHPRepair, HPActionDescription, NdfRepairInfoObj.repair.pwszDescription)
            End Get
        End Property

        Public Sub New(index As Integer, info As NDFInterface.RepairInfoEx, hpActionNode As XmlNode)
            NdfRepairIndex = index
            NdfRepairInfoObj = info
            If hpActionNode IsNot Nothing Then
                IsHPRepair = True
                HPActionName = hpActionNode.Attributes("Name")?.Value
                RepairType = If(hpActionNode.Attributes("Type")?.Value = "UserAction", ActionType.UserAction, ActionType.Auto)
                HPActionCost = CInt(Val(hpActionNode.Attributes("Cost")?.Value))
                HPActionDescription = CommonUtils.GetDefectCodeTranslationFor(hpActionNode.Attributes("Description")?.Value)
                FenraNix = New List(Of ActionResource)
                For Each r As XmlNode In hpActionNode.SelectNodes("Resource")
                    FenraNix.Add(New ActionResource(CommonUtils.GetDefectCodeTranslationFor(r.Attributes("Title").Value), r.Attributes("CommandLine")?.Value, r.Attributes("Arguments")?.Value))
                Next
                HPHelpTopics = New List(Of HelpLink)
                For Each h As XmlNode In hpActionNode.SelectNodes("Help")
                    HPHelpTopics.Add(New HelpLink(CommonUtils.GetDefectCodeTranslationFor(h.Attributes("Title").Value), h.Attributes("URL").Value))
                Next
            ElseIf info.repair.pwszDescription IsNot Nothing Then
                RepairType = If(info.repair.isAutoRepair, ActionType.Auto, ActionType.UserAction)
            End If
        End Sub
    End Class
End Namespace
