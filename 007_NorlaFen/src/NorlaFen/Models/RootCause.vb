Imports System.Xml

Namespace NorlaFen.Models
    ''' <summary>
    ''' A cause of the connection problem. A vendor code (hpCode, or the code whose RootCause element in
    ''' NorlaFen_RCActions.xml names the NDF cause's GUID in NdfGuid) gives the vendor title, description,
    ''' fault group and actions:
    ''' &lt;RootCauses&gt;&lt;RootCause Code="110" NdfGuid="{…}" FaultGroup="…" Title="key" Description="key"&gt;&lt;Action …/&gt;…
    ''' An NDF cause without a vendor entry gets code 999 and keeps the NDF repairs that NetworkDiag adds.
    ''' </summary>
    Public Class RootCause
        ''' <summary>Vendor actions by name: an action shared by causes of one scan is one Repair, so it runs once.</summary>
        Public Shared UniqueHPRepairs As New Dictionary(Of String, Repair)

        Public Property HPTitle As String
        Public Property HPDescription As String
        Public Property HPResultCode As Integer = 999
        Public Property isHPResolution As Boolean
        Public Property FaultGroup As String = ""
        Public Property ndfRootCauseInfoObj As NDFInterface.RootCauseInfo
        Public Property ndfRootCauseIndex As Integer
        Public Property Repairs As New ObservableCollectionKeys(Of Repair)

        ''' <summary>The title the pages show: the vendor title, else NDF's description.</summary>
        Public ReadOnly Property DisplayTitle As String
            Get
                Return If(HPTitle, ndfRootCauseInfoObj.pwszDescription)
            End Get
        End Property

        Public Sub New(ndfIndex As Integer, info As NDFInterface.RootCauseInfo, rcActionsDoc As XmlDocument, hpCode As String)
            ndfRootCauseIndex = ndfIndex
            ndfRootCauseInfoObj = info
            If IsNumeric(hpCode) Then HPResultCode = CInt(hpCode)
            If rcActionsDoc Is Nothing OrElse rcActionsDoc.DocumentElement Is Nothing Then Return
            Dim rcNode As XmlNode = Nothing
            For Each n As XmlNode In rcActionsDoc.DocumentElement.SelectNodes("RootCause")
                If If(hpCode = "", n.Attributes("NdfGuid")?.Value = info.rootCauseID.ToString, n.Attributes("Code")?.Value = hpCode) Then rcNode = n : Exit For
            Next
            If rcNode Is Nothing Then Return
            isHPResolution = True
            HPResultCode = CInt(rcNode.Attributes("Code").Value)
            FaultGroup = rcNode.Attributes("FaultGroup")?.Value
            HPTitle = CommonUtils.GetDefectCodeTranslationFor(rcNode.Attributes("Title").Value)
            HPDescription = CommonUtils.GetDefectCodeTranslationFor(rcNode.Attributes("Description").Value)
            For Each actionNode As XmlNode In rcNode.SelectNodes("Action")
                Dim name As String = actionNode.Attributes("Name")?.Value
                Dim repairObj As Repair = Nothing
                If name Is Nothing OrElse Not UniqueHPRepairs.TryGetValue(name, repairObj) Then
                    repairObj = New Repair(Repairs.Count, Nothing, actionNode)
                    repairObj.RootCauseObj = Me
                    If name IsNot Nothing Then UniqueHPRepairs.Add(name, repairObj)
                End If
                Repairs.Add(repairObj)
            Next
        End Sub
    End Class
End Namespace
