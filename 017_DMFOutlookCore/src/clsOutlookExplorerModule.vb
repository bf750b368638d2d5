' Runs a bulk save of Outlook items selected in the explorer. BulkEmailSave_DMFPipeAsync builds a
' list of file types from the action XML and the standard email types, then asks ProcessEmailAsync
' for an EmailListFileUploader. If one comes back, it hands that uploader to
' SaveEmailObjectsAsync. SaveEmailObjectsAsync initializes the uploader, subscribes to its
' completion event, and then starts the upload. The class fields saveCancelled and lfu carry the
' outcome and the uploader beyond these calls.
Imports System.Collections.Generic
Imports System.Diagnostics.CodeAnalysis
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.ServiceModel
Imports System.Windows
Imports RallaVik.DMF.Extensibility.PEF
Imports RallaVik.DMF.WPFExtensions.Outlook.Mail
Imports RallaVik.DMF.WPFExtensions.Outlook.Composer
Imports System.Windows.Interop
Imports System.Threading.Tasks

Imports RallaVik.DMF.Extensibility
Imports RallaVik.DMF.FileOperations
Imports RallaVik.DMF.OutlookCore
Imports RallaVik.DMF.WPFExtensions.Outlook
Imports RallaVik.Enums
Imports RallaVik.Types
Imports RallaVik.ServiceTypes
Imports RallaVik.DMF.ServiceProxy
Imports RallaVik.DMF.Office
Imports RallaVik.DMF.DMFToolManagement

Imports CK = RallaVik.DMF.Extensibility.EF.CommandKeys
Imports Microsoft.Office.Interop.Outlook
Imports System.IO.File

Imports TSM = RallaVik.DMF.WPFExtensions.ToolStripMenu
Imports OBJ = RallaVik.DMF.WPFExtensions.Outlook.Composer
Imports SOM = RallaVik.DMF.WPFExtensions.Outlook.Mail

Partial Public Class clsOutlookExplorer
    Implements IDisposable

    Async Function BulkEmailSave_DMFPipeAsync(oSettings As LorneLor.RallaVikSettings, _
                                              oOutlookApp As Object, _
                                              ByVal sCurrentUser As String, _
                                              oItems As PEF.IOutlookItems,
                                              outlookMefExplorer As IOutlookExplorer) As Task(Of LorneLor.RallaVikSettings)

        Try

            ' Reset at the start of every run so that only a failure in this run leaves the flag
            ' set.
            saveCancelled = False

            Dim oIncludeTypes As New List(Of String)

            ' The node text is pipe-separated, so "msg|pdf" adds two entries; the node is looked
            ' up a second time on the next line.
            If oSettings.ActionXML.SelectSingleNode("multisave/options/type") IsNot Nothing Then
                For Each sType As String In oSettings.ActionXML.SelectSingleNode("multisave/options/type").InnerText.Split("|".ToCharArray)
                    oIncludeTypes.Add(sType)
                Next
            Else
                ' With no type node, only the standard email file types added below are included.
                oIncludeTypes.Clear()
            End If

            ' The standard types are appended after any configured ones, and duplicates are kept.
            oIncludeTypes.AddRange(EmailUtility.GetEmailFileTypes)

            'get base email an listfileuploader object 
            lfu = Await ProcessEmailAsync(oOutlookApp, oItems, outlookMefExplorer, Nothing, Nothing, sCurrentUser, oIncludeTypes, oItems.IncomingFieldCondition, False, False)

            ' No uploader means nothing was prepared to save, so the drag object is released
            ' instead.
            If Not IsNothing(lfu) Then
                ' This is a manual save, not automatic filing: no rule options are applied and the
                ' upload dialog is shown.
                Await SaveEmailObjectsAsync(lfu, outlookMefExplorer, sCurrentUser, False, EmailRulesOptions.None, True)
            Else
                DisposeDragObject()
            End If

        Catch ex As Exception
            ' The exception is absorbed here: the caller sees only this flag, the trace entry and
            ' the error box.
            saveCancelled = True
            DMFUtilities.Trace.WriteError(ex.ToString)

            DMFUtilities.DMFMessageBox.ShowError()

        End Try

        ' The same settings object that came in is returned on both the success path and the error
        ' path.
        Return oSettings

    End Function

    ''' <summary>
    ''' This is the first step in the save process
    ''' </summary>
    ''' <param name="lfu"></param>
    ''' <param name="outlookMefExplorer"></param>
    ''' <param name="currentUser"></param>
    ''' <returns></returns>
    Async Function SaveEmailObjectsAsync(lfu As EmailListFileUploader,
                                         outlookMefExplorer As IOutlookExplorer,
                                         currentUser As String,
                                         isAutomaticFiling As Boolean,
                                         emailRulesOptions As EmailRulesOptions,
                                         showUploadDialog As Boolean,
                                         Optional ruleProperties As Dictionary(Of String, String) = Nothing) As Task(Of EmailUploadResult)

        'always start by initializing the lfu object
        Await lfu.InitializeAsync()

        ' The handler is attached before the upload starts, so a completion raised during the
        ' upload reaches lfu_uploadCompleted.
        AddHandler lfu.uploadCompletedFromDerived, AddressOf lfu_uploadCompleted

        lfu.DeleteLocalFilesOnComplete()

        'first step is to upload the email.
        'this may not complete right away.
        'It will fire off a seperate task if user chooses to upload attachments
        Await lfu.UploadEmailsAsync(currentUser,
                                    ruleProperties,
                                    isAutomaticFiling,
                                    showUploadDialog,
                                    outlookMefExplorer,
                                    emailRulesOptions)

        ' The result is built as soon as UploadEmailsAsync returns, even if attachment work is
        ' still running.
        Return EmailUploadResult.Create(lfu)

    End Function

End Class
