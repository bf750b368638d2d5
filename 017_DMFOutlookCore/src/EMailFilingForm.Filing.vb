Imports RallaVik.DMF.Extensibility.PEF

''' <summary>
''' What filing by rules (016 EmailFilingJob) takes from the filing form: the automation markers and the
''' To / CC cloning onto the item data that is saved.
''' </summary>
Partial Public Class EMailFilingForm

    ''' <summary>Markers of non-interactive filing runs (e.g. "FilingViaRules"), one per filed item.</summary>
    Public Shared ReadOnly FiledViaAutomation As New List(Of String)

    ''' <summary>Adds one "display name, logon name" entry to the To fields of the item data.</summary>
    Public Shared Sub CloneAndSetToField(data As IOutlookData, displayName As String, logonName As String)
        Dim props = data.EmailProperties
        props.To = If(String.IsNullOrEmpty(props.To), displayName, props.To & "; " & displayName)
        props.ToAddress = If(String.IsNullOrEmpty(props.ToAddress), logonName, props.ToAddress & "; " & logonName)
    End Sub

    ''' <summary>Copies the mail item's To and CC onto the item data.</summary>
    Public Shared Sub CloneAndSetToFields(data As IOutlookData, item As Object)
        data.EmailProperties.To = CStr(item.To)
        data.EmailProperties.Cc = CStr(item.CC)
    End Sub

End Class
