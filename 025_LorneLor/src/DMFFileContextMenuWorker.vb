' Carries out context-menu actions on server file items: showing version history in a browser,
' checking a file in, and opening files for editing or read-only. The URL and read-only entry
' points all build or pass an SPFileItem down to File_Open(item, openAsReadonly), which decides
' whether to check the file out, hands the path to DMFXMLTaskWorker.OpenFile and records a
' recent-file entry. Check-in first runs a dialog through FileCheckInHelper and then calls
' DMFServiceClient with its comment and type. Version history and check-in log errors and stop,
' while File_Open logs and rethrows to its caller.
Imports System
Imports System.Xml
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Windows
Imports RallaVik.DMF.Types
Imports RallaVik.DMF.ServiceTypes
Imports RallaVik.DMF.ServiceProxy
Imports RallaVik.DMF.FileOperations
Imports RallaVik.DMF.WPFExtensions

Public Class DMFFileContextMenuWorker

    ''' <summary>
    ''' Shared, so every instance of this worker uses the same DMFWindowsUtils to launch the
    ''' browser.
    ''' </summary>
    Shared oWindowsUtils As DMFWindowsUtils = New DMFWindowsUtils
    Dim oSettings As RallaVikSettings
    Public propertiesChanged As Boolean = False

    Public Sub SetSettings(ByRef oNewSet As RallaVikSettings)
        oSettings = oNewSet
    End Sub

    Public Function GetSettings() As RallaVikSettings
        Return oSettings
    End Function

    ''' <summary>
    ''' Both overloads trim surrounding whitespace from the path before delegating to
    ''' FilePropertiesHelper; this one passes no list ID.
    ''' </summary>
    Public Function GetActualOrLinkedUrl(originalPath As String, server As Server) As String
        Return FilePropertiesHelper.GetActualOrLinkedUrl(originalPath:=originalPath.Trim, server:=server)
    End Function

    Public Function GetActualOrLinkedUrl(originalPath As String, listId As String, server As Server) As String
        Return FilePropertiesHelper.GetActualOrLinkedUrl(originalPath:=originalPath.Trim, listId:=listId, server:=server)
    End Function

    ''' <summary>
    ''' Builds the server's Versions.aspx URL for the item and opens it in the browser.
    ''' </summary>
    Public Sub File_ViewHistory(ByVal currentItem As SPFileItem)
        Try
            ' VB's Trim returns an empty string for Nothing, so a missing or blank name shows the
            ' message instead of failing.
            If Trim(currentItem.FileName) = "" Then
                MsgBox(DMFUtilities.DMFLanguageCentre.P154_NoFileIsCurrentlySelected, MsgBoxStyle.Information, Application.Current.Resources("_DMF_BrandNameLong").ToString)
                Exit Sub
            End If
            Dim sFileName As String = Trim(currentItem.FileName)
            ' Removes whatever GetPathAuthority returns, plus a trailing slash, from the container
            ' path so that only the path relative to the authority remains.
            Dim sPath As String = Replace(currentItem.ContainerPath, DMFUtilities.DMFStringProcessing.GetPathAuthority(currentItem.ContainerPath) & "/", "")
            ' The whole file path, container path included, is URL-encoded, and the
            ' list ID is wrapped in braces.
            Dim versionsUrl As String = currentItem.SitePath & "/_layouts/Versions.aspx?list={" & currentItem.ListID & "}&ID=" & currentItem.ID & "&FileName=" & System.Web.HttpUtility.UrlEncode("/" & sPath & "/" & sFileName)
            ' For example, sPath "Docs" and file "a b.docx" give FileName=%2fDocs%2fa+b.docx,
            ' because UrlEncode escapes slashes and turns spaces into "+".
            oWindowsUtils.OpenWebPageInBrowser(versionsUrl)
        Catch ex As Exception
            DMFUtilities.Trace.WriteError($"File_ViewHistory Error -  Message: {ex}  StackTrace: {ex.StackTrace}")
        End Try
    End Sub

    Public Sub File_CheckIn(ByVal currentItem As SPFileItem, ByVal parentHandle As IntPtr, ByVal server As Server, ByVal weburl As String)
        Try
            If Trim(currentItem.FileName) = "" Then
                MsgBox(DMFUtilities.DMFLanguageCentre.P154_NoFileIsCurrentlySelected, MsgBoxStyle.Information, Application.Current.Resources("_DMF_BrandNameLong").ToString)
                Exit Sub
            End If
            Dim sFullName As String = currentItem.FullFilePath
            ' Pumps pending window messages so the UI can update before the dialog and the
            ' blocking service calls.
            System.Windows.Forms.Application.DoEvents()
            Dim oDMFServiceProcessor As DMFServiceClient = New DMFServiceClient(currentItem.RootServerURL, server)

            ' run check-in flow with the CheckInDialog
            Dim result = FileCheckInHelper.CheckInWithVersionPrompt(currentItem, parentHandle)
            ' A check-in type of -1 from the dialog ends the method before the service is
            ' contacted.
            If CType(result.checkInType, Integer) = -1 Then
                Return
            End If

            Dim outcome As String = oDMFServiceProcessor.CheckInWithTypeAndWebUrl(currentItem.FullFilePath, currentItem.UniqueID, result.Comment, result.checkInType, weburl)
            Dim sCheck As String = "You must fill out all required properties before checking in this document"
            ' Only an outcome that begins with exactly this text is treated as a failure; any
            ' other returned text is ignored.
            If outcome.StartsWith(sCheck) Then
                DMFUtilities.Trace.WriteError(String.Concat(sCheck, Application.Current.Resources("_DMF_BrandNameLong").ToString, currentItem.FullFilePath, server))
                DMFUtilities.DMFMessageBox.ShowError()
            End If

        Catch ex As Exception
            DMFUtilities.Trace.WriteError(String.Concat(ex.ToString, Application.Current.Resources("_DMF_BrandNameLong").ToString, currentItem.FullFilePath, server))
            DMFUtilities.DMFMessageBox.ShowError()
        End Try
    End Sub

    Public Async Function File_Open(ByVal currentItem As SPFileItem, openAsReadonly As Boolean) As Task
        Try
            ' The resolved item supplies the path, site and list, while the folder and
            ' checked-out-to-me checks still read currentItem.
            Dim fileItem As SPFileItem = CType(currentItem.GetActualItem(), SPFileItem)

            If currentItem.IsFolder Then
                Throw New InvalidOperationException("Item is a folder, not a file and cannot be opened.")
            End If

            If String.IsNullOrWhiteSpace(fileItem.FullFilePath) Then
                MsgBox(DMFUtilities.DMFLanguageCentre.P153_NoFilesSelected, MsgBoxStyle.Information, Application.Current.Resources("_DMF_BrandNameLong").ToString)
                Exit Function
            End If

            ' Checking out on open needs all four conditions: an Office document, open-as-process
            ' on, read-only-by-default off, and auto check-out allowed for the file type.
            Dim openAsProcess As Boolean = fileItem.IsOfficeDocument AndAlso DMFUtilities.DMFSettings.Current.OpenDocsAsProcess.Value AndAlso Not DMFUtilities.DMFSettings.Current.OpenDocsAsReadOnlyByDefault.Value AndAlso Not DMFUtilities.FileHelper.IsAutoCheckOutDisabledForFileType(fileItem.FullFilePath)
            Dim isCheckedOut As Object = fileItem.IsCheckedOut
            ' This flag is passed to OpenFile so that a file locked by someone else can be handled
            ' there.
            Dim checkedOutByOther As Boolean = CBool(isCheckedOut) AndAlso Not currentItem.CheckedOutToMe

            ' The checkout happens only for an edit open of a file not already checked out, before
            ' the file is launched.
            If openAsProcess AndAlso Not openAsReadonly AndAlso Not isCheckedOut Then
                fileItem.CheckOut()
            End If

            ' Without a site path or list ID, the path-only overload is used and no recent-file
            ' entry is added.
            If String.IsNullOrWhiteSpace(fileItem.SitePath) OrElse String.IsNullOrEmpty(fileItem.ListID) Then
                Await DMFXMLTaskWorker.OpenFile(fileItem.FullFilePath, openAsReadonly, checkedOutByOther)
            Else
                Await DMFXMLTaskWorker.OpenFile(fileItem.FullFilePath, fileItem.SitePath, fileItem.ListID, openAsReadonly, checkedOutByOther)
                ' update recent file
                LocalServiceClient.LocalServiceNoCallback.RunOnChannel(Sub(proxy) proxy.AddRecentFile(New RecentFileItem(fileItem, AccessTypes.ViewAccess)))
            End If
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex)
            ' Rethrows after logging so that awaiting callers see the failure.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Opens a file given by URL for editing, going through the same flow as an item.
    ''' </summary>
    Public Async Function File_Open(ByVal fileUrl As String) As Task
        Dim currentItem As SPFileItem = SPFileItem.CreateFileFromUrl(fileUrl)
        Await File_Open(currentItem, openAsReadOnly:=False)
    End Function

    ''' <summary>
    ''' Shared-list items bypass the checkout and recent-file logic and open for editing as not
    ''' checked out by another user.
    ''' </summary>
    Public Async Function File_OpenSharedListItem(ByVal currentItem As SharedListItem) As Task
        Await DMFXMLTaskWorker.OpenFile(currentItem.FullFilePath, False, False)
    End Function

    Public Async Function File_OpenReadOnly(fileUrl As String) As Task
        Dim currentItem As SPFileItem = SPFileItem.CreateFileFromUrl(fileUrl)
        Await File_OpenReadOnly(currentItem)
    End Function

    Public Async Function File_OpenReadOnly(ByVal currentItem As SPFileItem) As Task
        Await File_Open(currentItem, openAsReadOnly:=True)
    End Function

    ''' <summary>
    ''' Opens the item read-only without checkout or a recent-file entry.
    ''' </summary>
    Public Async Sub File_OpenReadOnlySharedListItem(ByVal currentItem As SharedListItem)
        Await DMFXMLTaskWorker.OpenFile(currentItem.FullFilePath, True, False)
    End Sub
End Class
