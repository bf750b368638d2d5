' Ribbon handlers for an Outlook mail inspector that put a filing tag into an email's subject and
' file it through the corporate rules, or open the folder named in the email's categories. Each
' handler gets the inspector item from the clicked control's context, passes it to the async
' tagging and saving functions, logs and shows an error on any exception, and releases the COM
' item in Finally. Tagging prompts for a location first, then reads the most recent tag and
' matching-rule fields. Saving runs one filing job, incoming rules then outgoing rules.
Imports System.Runtime.InteropServices
Imports AddinExpress.MSO
Imports RallaVik.DMF.Extensibility.Email
Imports RallaVik.DMF.OutlookShared
Imports RallaVik.DMF.WPFExtensions
Imports DMFUtilities

Namespace Outlook
    Partial Public Class AddinModule
        Inherits AddinExpress.MSO.ADXAddinModule
        Implements IDmfOutlookAddIn, Microsoft.Office.Core.IRibbonExtensibility

        ''' <summary>
        ''' The tag comes from InsertFilingTagFromSender and the clicked control, not from a
        ''' location prompt, and the item is then saved as a one-element list.
        ''' </summary>
        Private Async Sub TagAndSaveButtonMailInspectorOnClick(sender As Object, control As IRibbonControl, pressed As Boolean)
            Dim inspectorItem As Object = Nothing
            Try
                ' Runs before the item is fetched and before any Await in this handler.
                DMFApplication.Current.EnsureSynchronizationContext()
                inspectorItem = MessageHelper.GetInspectorItem(CType(CurrentInstance.HostApplication, Microsoft.Office.Interop.Outlook.Application), control?.Context)
                InsertFilingTagFromSender(sender, control, New List(Of Object)({inspectorItem}))
                Await SaveEmailUsingCorporateFilingRulesAsync(inspectorItem)
            Catch ex As Exception
                DMFUtilities.Trace.WriteError(ex)

                DMFMessageBox.ShowError()
            Finally
                If inspectorItem IsNot Nothing Then
                    ' Finally in an Async Sub runs only after the awaited save finishes or throws,
                    ' so the COM item stays alive for the whole filing job.
                    Marshal.ReleaseComObject(inspectorItem)
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Unlike the handler above, this one prompts for a filing location through
        ''' TagAndSaveEmailAsync.
        ''' </summary>
        Private Async Sub TagAndSaveInspectorSearchFilingTagOnClick(sender As Object, control As IRibbonControl, pressed As Boolean)
            Dim inspectorItem As Object = Nothing
            Try
                DMFApplication.Current.EnsureSynchronizationContext()
                inspectorItem = MessageHelper.GetInspectorItem(CType(CurrentInstance.HostApplication, Microsoft.Office.Interop.Outlook.Application), control?.Context)
                Await TagAndSaveEmailAsync(inspectorItem)
            Catch ex As Exception
                DMFUtilities.Trace.WriteError(ex)

                DMFMessageBox.ShowError()
            Finally
                If inspectorItem IsNot Nothing Then
                    Marshal.ReleaseComObject(inspectorItem)
                End If
            End Try
        End Sub

        Private Async Sub DmfOpenMessageSaveLocation_Click(sender As Object, control As IRibbonControl, pressed As Boolean) _
            Handles dmfOpenMessageSaveLocation.OnClick
            DMFApplication.Current.EnsureSynchronizationContext()
            ' Fetched before Try, so an exception here skips this handler's Catch and Finally.
            Dim inspectorItem As Object = MessageHelper.GetInspectorItem(CType(CurrentInstance.HostApplication, Microsoft.Office.Interop.Outlook.Application), control?.Context)
            Try
                ' A blank or whitespace result counts as no location.
                Dim saveLocation As String = DMFOutlookCore.Utils.GetSaveLocationFromCategories(inspectorItem)
                If Not String.IsNullOrWhiteSpace(saveLocation) Then
                    ' The inspector is closed with olSave before navigating, so the email is saved
                    ' when its folder is opened.
                    inspectorItem.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olSave)
                    Await NavigateToMessageSaveLocationAsync(saveLocation)
                Else
                    DMFUtilities.Trace.WriteError("There is no valid save location category on the current email. Unable to navigate to message save location.")
                    ' The button is hidden when the current email has no save location category.
                    dmfOpenMessageSaveLocation.Visible = False
                End If
            Catch ex As Exception
                DMFUtilities.Trace.WriteError(ex)

                DMFMessageBox.ShowError()
            Finally
                If inspectorItem IsNot Nothing Then
                    Marshal.ReleaseComObject(inspectorItem)
                End If
            End Try
        End Sub

        ''' <summary>
        ''' One location prompt and one name lookup serve the whole selection.
        ''' </summary>
        Private Async Function TagAndSaveSelectedEmailsAsync(selectedMails As Microsoft.Office.Interop.Outlook.Selection) As Task
            Dim firstSelected As Object = Nothing
            If Not (IsNothing(selectedMails)) AndAlso selectedMails.Count > 0 Then
                ' Outlook Selection indexes from 1, so this is the first selected item; an empty
                ' or Nothing selection returns without prompting.
                firstSelected = selectedMails(1)
            End If

            If IsNothing(firstSelected) Then
                Return
            End If

            Dim workflowRules = EmailFilingUtilities.GetCorporateFilingRules()
            Dim mostRecentTagNode = PromptForLocationAndGenerateFilingTag(workflowRules)

            ' A Nothing tag node ends the method before any subject is changed.
            If IsNothing(mostRecentTagNode) Then
                Return
            End If

            ' Reads _mostRecentMatchingRuleForInsertingTag after the prompt, so it must follow
            ' PromptForLocationAndGenerateFilingTag.
            Dim nameInformation = EmailFilingUtilities.GetNameInformationForTag(mostRecentTagNode, _mostRecentMatchingRuleForInsertingTag)
            For Each mailItem As Object In selectedMails
                Dim outlookItem = New WorkflowOutlookItem(mailItem)
                EmailFilingUtilities.InsertFilingTagIntoEmailSubject(workflowRules, outlookItem, _mostRecentCorporateFilingTag, nameInformation)
            Next

            ' OfType(Of Object) copies the COM selection into a List so every mail is filed by a
            ' single job.
            Await SaveEmailsUsingCorporateFilingRulesAsync(selectedMails.OfType(Of Object)().ToList())
        End Function

        ''' <summary>
        ''' Returns without prompting for a Nothing item, and without tagging or saving when the
        ''' prompt yields no tag node.
        ''' </summary>
        Private Async Function TagAndSaveEmailAsync(mailObject As Object) As Task

            If IsNothing(mailObject) Then
                Return
            End If

            Dim workflowRules = EmailFilingUtilities.GetCorporateFilingRules()
            Dim mostRecentTagNode = PromptForLocationAndGenerateFilingTag(workflowRules)

            If IsNothing(mostRecentTagNode) Then
                Return
            End If

            Dim workflowOutlookItem = New WorkflowOutlookItem(mailObject)
            Dim nameInformation = EmailFilingUtilities.GetNameInformationForTag(mostRecentTagNode, _mostRecentMatchingRuleForInsertingTag)
            EmailFilingUtilities.InsertFilingTagIntoEmailSubject(workflowRules, workflowOutlookItem, _mostRecentCorporateFilingTag, nameInformation)
            Await SaveEmailUsingCorporateFilingRulesAsync(mailObject)
        End Function

        Private Async Function SaveEmailUsingCorporateFilingRulesAsync(mailObject As Object) As Task
            ' Wraps the single item so one and many emails take the same filing path.
            Await SaveEmailsUsingCorporateFilingRulesAsync(New List(Of Object)({mailObject}))
        End Function

        Private Async Function SaveEmailsUsingCorporateFilingRulesAsync(mailObjects As List(Of Object)) As Task
            Dim emailFilingJob = New EmailFilingJob(Me, mailObjects, RulesProvider.Corporate, True)
            ' The outgoing rules start only after the incoming rules have finished on the same
            ' job.
            Await emailFilingJob.RunIncomingRulesAsync()
            Await emailFilingJob.RunOutgoingRulesAsync()
        End Function

    End Class
End Namespace
