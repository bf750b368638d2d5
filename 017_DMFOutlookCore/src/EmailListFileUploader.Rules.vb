Imports System.Threading.Tasks
Imports RallaVik.DMF.Extensibility.PEF

''' <summary>
''' Rules filing API of the e-mail uploader (016 EmailFilingJob): built from the rules options or a rule's
''' save location, reports SaveStarted / SaveCompleted around UploadAsync.
''' </summary>
Partial Public Class EmailListFileUploader
    Public Event SaveStarted As EventHandler(Of SaveCompleteEventArgs)
    Public Event SaveCompleted As EventHandler(Of SaveCompleteEventArgs)

    Public Property UploadedData As UploaderData
    Public Property RulesOptions As EmailRulesOptions
    Public Property RuleProperties As Dictionary(Of String, String)
    Public Property UseAsyncImplementation As Boolean
    Public Property Context As BackstageContext

    Public Sub New(rulesOptions As EmailRulesOptions, context As BackstageContext)
        MyBase.New(String.Empty, String.Empty, CType(Nothing, RallaVik.DMF.ServiceTypes.Server))
        Me.RulesOptions = rulesOptions
        Me.Context = context
    End Sub

    ''' <summary>saveLocation: a rule's save location (Path, ServerUrl, DestinationListName), read late bound.</summary>
    Public Sub New(saveLocation As Object, context As BackstageContext)
        MyBase.New(CStr(saveLocation?.Path), CStr(saveLocation?.DestinationListName), CStr(saveLocation?.ServerUrl))
        Location = listPath
        ListName = listTitle
        Me.Context = context
    End Sub

    ''' <summary>
    ''' Uploads item to the uploader's location; without a location nothing is uploaded and Cancel is returned.
    ''' SaveCompleted carries the error, if any.
    ''' </summary>
    Public Async Function UploadAsync(context As BackstageContext, item As Object, options As UploadOptions) As Task(Of CallbackResult)
        RaiseEvent SaveStarted(Me, New SaveCompleteEventArgs())
        Dim done As New SaveCompleteEventArgs()
        Try
            If String.IsNullOrEmpty(listPath) OrElse args Is Nothing Then
                done.Error = "No save location."
                Return CallbackResult.Cancel
            End If
            IsInteractive = options.IsInteractive
            ' Saved as the core saves e-mails (clsOutlookExplorer.SaveEmailObjectsAsync), their files found as its other saves
            ' find them (DMFOutlookFolder, OfflineChecker).
            Using explorer As New clsOutlookExplorer()
                Await explorer.SaveEmailObjectsAsync(Me, New RallaVik.DMF.WPFExtensions.Outlook.ClsOutlookExplorerExtension, context?.CurrentUser,
                                                     options.IsAutomaticChecking, RulesOptions, options.ShowUploadDialog, RuleProperties)
            End Using
            Return If(Cancelled, CallbackResult.Cancel, CallbackResult.OK)
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex)
            done.Error = ex.Message
            Return CallbackResult.Failed
        Finally
            RaiseEvent SaveCompleted(Me, done)
        End Try
    End Function
End Class

Public Enum CallbackResult
    OK
    Cancel
    Failed
End Enum

''' <summary>Progress / result of a save, shown on the Outlook backstage.</summary>
Public Class SaveCompleteEventArgs
    Inherits EventArgs
    Public Property ConfigurationInformationText As String
    Public Property [Error] As String
End Class

''' <summary>The backstage the save runs for: the user, and whether the new save UI is in use.</summary>
Public Class BackstageContext
    Public Property CurrentUser As String
    Public Property IsNewSaveMode As Boolean
End Class

Public Class UploadOptions
    Public Property IsInteractive As Boolean
    Public Property IsAutomaticChecking As Boolean
    Public Property IsPlainMessage As Boolean
    Public Property RequestAnalysisResult As Boolean
    Public Property ShowCheckoutIfNeeded As Boolean
    Public Property ShowUploadDialog As Boolean
End Class

''' <summary>What the save dialog / rules chose for the upload.</summary>
Public Class UploaderData
    Public Property TagListItemData As IEnumerable(Of IOutlookData)
    Public Property SelectedMetadataDestination As MetadataDestination
    Public Property CategoriesCustomData As String
    Public Property RecentsCustomData As String
End Class

Public Class MetadataDestination
    Public Property Url As String
    Public Property Metadata As Dictionary(Of String, String)
End Class
