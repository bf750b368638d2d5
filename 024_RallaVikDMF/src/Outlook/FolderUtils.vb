' Keeps a named Outlook folder next to the Inbox (under the Inbox's parent) and records a tree
' item's filter against it. The filter is serialized, older temp filter files are deleted, the new
' XML goes to a fresh ItemFilter{guid}.xml file in the temp location, and that file's path is
' stored in the folder's Description. AddFilterToSharePointFolder and
' CreateSelectedItemFilterAndFolder both end in SetFolderDescriptionToFilter; the tree path first
' goes through AddItemFilterToFolder, which can copy view settings into the filter first. Errors
' are logged and come back as Nothing, False or a failed tuple, never as exceptions.
Imports RallaVik.DMF.WPFExtensions
Imports RallaVik.DMF.WPFExtensions.Models

Imports RallaVik.DMF.Extensibility.Settings
Imports RallaVik.DMF.Outlook.Extensions
Imports System.IO
Imports Microsoft.Office.Interop.Outlook
Imports System.Collections.Generic
Imports Microsoft.VisualBasic.CompilerServices
Imports System.Collections
Imports RallaVik.DMF.Types.ServiceTypes
Imports System.Runtime.InteropServices

Namespace Outlook

    Public Class FolderUtils
        ''' <summary>
        ''' Read once, when the class is first used, from the WPF application's resources; a missing
        ''' resource gives Nothing here.
        ''' </summary>
        Private Shared ReadOnly s_platformLabel As String = System.Windows.Application.Current.Resources("_DMF_PlatformLabel")?.ToString()
        ''' <summary>
        ''' For a label "Docs" the folder name is "&lt;Docs&gt;"; a missing or empty label falls
        ''' back to the fixed default name.
        ''' </summary>
        Private Shared ReadOnly s_sharePointFolderName As String = If(String.IsNullOrEmpty(s_platformLabel), "<SharePoint>", $"<{s_platformLabel}>")


        ''' <summary>
        ''' Returns the folder only when the filter file was written and its path set; any other
        ''' outcome gives Nothing.
        ''' </summary>
        Overloads Shared Function AddFilterToSharePointFolder(app As Application, filter As ItemFilter) As MAPIFolder
            Try

                If app Is Nothing Then
                    DMFUtilities.Trace.WriteError("app is Nothing")
                    Return Nothing
                End If

                Dim diySharePointFolder As MAPIFolder = EnsureSharePointFolder(app)

                If Not SetFolderDescriptionToFilter(filter, diySharePointFolder) Then
                    Return Nothing
                Else
                    Return diySharePointFolder
                End If
            Catch ex As System.Exception
                DMFUtilities.Trace.WriteError(ex)
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Returns False on a missing filter or folder, or when serializing or writing throws; the
        ''' Description is changed only after the file has been written.
        ''' </summary>
        Private Shared Function SetFolderDescriptionToFilter(filter As ItemFilter, folder As MAPIFolder) As Boolean
            Dim result As Boolean

            Try

                If filter Is Nothing Then
                    DMFUtilities.Trace.WriteError("itemfilter is Nothing")
                    Return False
                End If

                If folder Is Nothing Then
                    DMFUtilities.Trace.WriteWarning("EnsureSharePointFolder Returned Nothing")
                    Return False
                End If

                Dim sData As String = DMFUtilities.Serializer.DataContractSerialize(filter)

                DMFUtilities.Trace.WriteInformation($"Serialized item filter: {sData}")

                Dim fileGuid As Guid = Guid.NewGuid()
                Dim sTF As String = Path.Combine(DMFUtilities.WindowsUtils.TempLocation(), $"ItemFilter{fileGuid.ToString()}.xml")

                ' Old files are removed before the new one is written, because the "ItemFilter*.*"
                ' pattern would match and delete the new file as well.
                DeleteTempItemFilters()

                File.WriteAllText(sTF, sData)

                ' The Description holds the file path, not the XML itself.
                folder.Description = sTF
                result = True

            Catch ex As System.Exception
                DMFUtilities.Trace.WriteError(ex)
                result = False
            End Try

            Return result
        End Function

        ''' <summary>
        ''' An exception from listing the folder or from any delete ends the loop, and is only
        ''' logged as a warning.
        ''' </summary>
        Private Shared Sub DeleteTempItemFilters()

            Try
                Dim sTempFld As String = DMFUtilities.WindowsUtils.TempLocation()
                Dim sFiles As IEnumerable(Of String) = Directory.EnumerateFiles(sTempFld, "ItemFilter*.*")

                For Each sFile In sFiles
                    DMFUtilities.FileHelper.DeleteFile(sFile)
                Next

            Catch ex As System.Exception
                DMFUtilities.Trace.WriteWarning($"Temporary list item filter files not deleted. ")
                DMFUtilities.Trace.WriteWarning(ex.ToString())
            End Try

        End Sub

        Overloads Shared Function EnsureSharePointFolder(app As Application) As MAPIFolder
            Return EnsureSharePointFolder(app, s_sharePointFolderName)
        End Function

        ''' <summary>
        ''' Indexing Folders by a name that does not exist throws, and the inner catch then creates
        ''' the folder. The namespace, Inbox and parent objects are released in Finally, but the
        ''' returned folder is not; it stays with the caller.
        ''' </summary>
        Private Overloads Shared Function EnsureSharePointFolder(app As _Application, sharePointFolderName As String) As MAPIFolder
            Dim name As [NameSpace] = Nothing
            Dim defaultFolder As MAPIFolder = Nothing
            Dim parentFolder As MAPIFolder = Nothing

            Try
                name = app.GetNamespace("MAPI")

                defaultFolder = name.GetDefaultFolder(OlDefaultFolders.olFolderInbox)
                parentFolder = CType(defaultFolder.Parent, MAPIFolder)

                Try
                    Return parentFolder.Folders(sharePointFolderName)
                Catch ex As System.Exception
                    DMFUtilities.Trace.WriteWarning(ex.ToString())
                    ' Does not exist
                    Return parentFolder.Folders.Add(sharePointFolderName)
                End Try

            Catch ex As System.Exception
                DMFUtilities.Trace.WriteError(ex)
                Return Nothing

            Finally
                If defaultFolder IsNot Nothing Then
                    Marshal.ReleaseComObject(defaultFolder)
                End If
                If parentFolder IsNot Nothing Then
                    Marshal.ReleaseComObject(parentFolder)
                End If
                If name IsNot Nothing Then
                    Marshal.ReleaseComObject(name)
                End If
            End Try

        End Function

        ''' <summary>
        ''' Copies sort order, order-by and view name from the file list's current filter into the
        ''' new one, only when both are list filters for the same location. Locations are compared
        ''' case-insensitively and without trailing slashes, so ".../Docs/" matches ".../docs".
        ''' Otherwise the filter stays as it is.
        ''' </summary>
        Private Shared Sub PersistFileListFilterProperties(filter As ItemFilter)
            Try
                Dim fileListFilter = TryCast(filter, SPListFilter)
                If fileListFilter Is Nothing Then
                    Return
                End If

                Dim fileList As FileList = AddinModule.Current.GetFileList()
                Dim existingFileListFilter = TryCast(fileList?.ItemData?.CurrentItemFilter, SPListFilter)
                If String.IsNullOrWhiteSpace(existingFileListFilter?.LocationUriString) Then
                    Return
                End If

                If Not existingFileListFilter.LocationUriString.TrimEnd("/"c).Equals(fileListFilter.LocationUriString.TrimEnd("/"c), StringComparison.OrdinalIgnoreCase) Then
                    Return
                End If

                fileListFilter.SortAscending = existingFileListFilter.SortAscending
                fileListFilter.OrderBy = existingFileListFilter.OrderBy
                fileListFilter.ViewName = existingFileListFilter.ViewName

            Catch ex As System.Exception
                DMFUtilities.Trace.WriteWarning(ex.ToString())
            End Try
        End Sub

        Shared Function CreateSelectedItemFilterAndFolder(app As Application, treeView As TreeView.TreeView) As (Boolean, ItemFilter, MAPIFolder)
            ' If the folder cannot be found or created, it arrives as Nothing and the result is
            ' the failed tuple.
            Return CreateSelectedItemFilterAndFolder(EnsureSharePointFolder(app), treeView)
        End Function

        Shared Function CreateSelectedItemFilterAndFolder(folder As MAPIFolder, treeView As TreeView.TreeView) As (Boolean, ItemFilter, MAPIFolder)
            Dim item As TreeItemVM
            item = TryCast(treeView?.SelectedItem, TreeItemVM)

            Return AddItemFilterToFolder(folder, item)
        End Function

        ''' <summary>
        ''' Returns (True, filter, folder) on success; every failure gives (False, Nothing,
        ''' Nothing), so callers only need to check the first value.
        ''' </summary>
        Shared Function AddItemFilterToFolder(folder As MAPIFolder, item As TreeItemVM) As (Boolean, ItemFilter, MAPIFolder)

            If item Is Nothing Then
                DMFUtilities.Trace.WriteInformation("Selected item is Nothing")
                Return (False, Nothing, Nothing)
            End If

            If folder Is Nothing Then
                DMFUtilities.Trace.WriteInformation("SharePointFolder is Nothing")
                Return (False, Nothing, Nothing)
            End If

            Dim itemFilter As ItemFilter = item.CreateFilter()

            ' forcing compiler to call Is Nothing, not '= Nothing'
            If itemFilter Is Nothing Then
                DMFUtilities.Trace.WriteInformation("ItemFilter is Nothing")
                Return (False, Nothing, Nothing)
            End If

            ' Must run before SetFolderDescriptionToFilter so the copied view settings end up in
            ' the serialized file.
            PersistFileListFilterProperties(itemFilter)

            If Not SetFolderDescriptionToFilter(itemFilter, folder) Then
                Return (False, Nothing, Nothing)
            End If

            ' For such items the Description ends up holding item.Path in place of the temp file
            ' path; the file itself stays on disk.
            If item.SupportsWebNavigation Then
                ' SupportsWebNavigation indicates: This is a SharePoint item supports web navigation (folder path for list).
                folder.Description = item.Path
            End If

            Return (True, itemFilter, folder)
        End Function


    End Class

End Namespace
