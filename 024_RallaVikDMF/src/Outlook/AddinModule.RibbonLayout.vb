' Ribbon callbacks and helpers for the Outlook add-in module. They insert a link to a user-chosen
' location into a mail, launch or run the offline upload, rebuild the library filter menu, switch
' the pane's view mode, and edit the ribbon XML before Outlook loads it. On that before-load path
' the XML is parsed, five built-in folder commands are pointed at getEnabledForDMF, and the
' compose and read ribbons then have tab getVisible callbacks replaced and selected control
' visible attributes set from DMFSettings.Current; each step writes e.Xml back, so the next step
' reparses the latest text. The interface members reach the file list through FileListForm, then
' SharePointItemView, then FileListHost.Child as a FileListWithPreview. Other state shared here is
' blnUploadingFiles, adxThisRibbon and the search panel's server list, which the server helpers
' keep in step with the settings window.
Imports System.IO
Imports System.Xml
Imports AddinExpress.MSO
Imports RallaVik.DMF.OutlookShared
Imports RallaVik.DMF.ServiceTypes
Imports RallaVik.DMF.WPFExtensions
Imports RallaVik.DMF.WPFExtensions.Dialogs
Imports RallaVik.DMF.WPFExtensions.Models
Imports RallaVik.DMF.WPFExtensions.TreeView
Imports RallaVik.DMF.WPFExtensions.Utilities
Imports RallaVik.DMF.WPFExtensions.Windows

Namespace Outlook
Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule
    Implements RallaVik.DMF.Extensibility.Email.IDmfOutlookAddIn
    Implements Microsoft.Office.Core.IRibbonExtensibility

#Region "Private RibbonUI helper functions"

#Region "InsertLink"

    ''' <summary>
    ''' Insert link to a location chosen by the user into the current email.
    ''' </summary>
    ''' <param name="isInlineResponse">Is the email is inline response</param>
    ''' <remarks>.</remarks>
    Private Sub InsertLinkToLocation(ByVal isInlineResponse As Boolean)
        ' Any failure in the steps below is logged and shown with the generic error box. That
        ' includes an active item that cannot be cast to MailItem.
        Try
            'Let the user select the location.
            Dim treeItemToInsertLink As TreeItemVM = SelectLocationToInsertLink()
            'If there is no location selected we skip inserting the link
            If IsNothing(treeItemToInsertLink) Then
                DMFUtilities.Trace.WriteInformation("Selected location is null. Skipping inserting link to location.")
                Exit Sub
            End If

            'Get the email object for the Active Explorer Selection
            Dim objMailItem As Object = MessageHelper.GetMailItem(CType(CurrentInstance.HostApplication, Microsoft.Office.Interop.Outlook.Application), isInlineResponse, False, Nothing)

            ' Get the address of the selected location.
            Dim absoluteUri As String = SendUtils.GetAbsoluteUriForTreeItem(treeItemToInsertLink)

            ' Go and Insert the hyperlink into the mail.
            SendUtils.InsertLinkIntoEmail(CType(objMailItem, Microsoft.Office.Interop.Outlook.MailItem), absoluteUri, treeItemToInsertLink.Name)

        Catch ex As Exception
            ' Errors are handled here rather than passed back to the ribbon handler that called
            ' this method.
            DMFUtilities.Trace.WriteError(ex)
            DMFUtilities.DMFMessageBox.ShowError()
        End Try
    End Sub

    ''' <summary>The location the user selects (the WPF dialog stays out of InsertLinkToLocation, whose Try then also
    ''' catches a dialog that cannot be shown).</summary>
    Private Shared Function SelectLocationToInsertLink() As TreeItemVM
        ' ShowDialog blocks until the user closes the window, so SelectedLocation is read only
        ' after the dialog has closed.
        Dim selectLocationDialog As New SelectLocation()
        selectLocationDialog.ShowDialog()
        ' This can be Nothing, which InsertLinkToLocation treats as "no location chosen" and
        ' handles by returning without touching the mail.
        Return selectLocationDialog.SelectedLocation
    End Function


#End Region


#Region "Offline Ribbon Callbacks"
    Private Sub OERallaVikTabOfflineFileUpload_OnClick(sender As System.Object, control As AddinExpress.MSO.IRibbonControl, pressed As Boolean) Handles OERallaVikTabOfflineFileUpload.OnClick

        ' Called before any other work, as in the other ribbon handlers in this file.
        DMFApplication.Current.EnsureSynchronizationContext()

        ' Starts the offline manager executable from the install folder. There is no Try here, so
        ' a failure to start it leaves this handler as an exception.
        Process.Start(Path.Combine(DMFUtilities.ReflectionHelper.GetDmsInstallLocation(), "RallaVikOfflineManager.exe"))
    End Sub

    Private Sub OERallaVikTabOfflineUpload_OnClick(sender As System.Object, control As AddinExpress.MSO.IRibbonControl, pressed As Boolean) Handles OERallaVikTabOfflineUpload.OnClick
        DMFApplication.Current.EnsureSynchronizationContext()

        Try

            ' Set for the whole upload and cleared in Finally, so it goes back to False even when
            ' a step below throws.
            Me.blnUploadingFiles = True


            ' The default Inbox of the MAPI namespace is the folder passed to the upload.
            Dim oFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = CType(CurrentInstance.HostApplication.GetNamespace("MAPI"), Microsoft.Office.Interop.Outlook.NameSpace).GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)

            ' get the settings from the config file
            Dim mySettings As LorneLor.RallaVikSettings

            ' The settings make a round trip: load them, fill in the standard multi-save options,
            ' hand them to oExplorerCode, run the upload, then read them back and save them. Any
            ' change the upload makes to the settings is persisted this way.
            mySettings = LorneLor.CommonFunctions.getSettings()

            mySettings.InitialiseStandardMultiSaveOptions()

            oExplorerCode.SetSettings(mySettings)


            ' Passes the current user's display name, the Inbox folder and this module's Outlook
            ' items and explorer wrapper. Nothing is awaited here, so the next line runs as soon
            ' as this call returns.
            oExplorerCode.OfflineUploadAsync(oFolder, CurrentExplorer.Session.CurrentUser.Name, True, Me.GetOutlookItems(), Me.GetClsOutlookExplorer())

            ' Read back from oExplorerCode rather than reusing mySettings, so the saved copy is
            ' whatever oExplorerCode holds now.
            mySettings = oExplorerCode.GetSettings()

            LorneLor.CommonFunctions.saveSettings(mySettings)
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex)
            DMFUtilities.DMFMessageBox.ShowError()
        Finally
            ' Runs on success and on failure alike.
            blnUploadingFiles = False

        End Try
    End Sub

#End Region


#Region "Ribbon Layout"

    ''' <summary>
    ''' Loops over a ToList snapshot, so the Servers collection is not enumerated directly while the
    ''' loop body works on each server.
    ''' </summary>
    Private Sub UpdateServers(settingsWindowTemp As SettingsWindow, searchPanel As Search.SearchPanel)
        For Each srv As Server In settingsWindowTemp.Servers.ToList()
            ' IsLite set to Nothing counts as not lite. Only new lite servers are queried for
            ' their capabilities.
            If srv.IsLite.HasValue AndAlso Convert.ToBoolean(srv.IsLite) AndAlso srv.isNew Then
                Try
                    ' Builds a service client from the server's original path and uses it to fetch
                    ' the server config that EnsureServerCapabilities applies.
                    Dim serviceClient As New ServiceProxy.DMFServiceClient(srv.path.OriginalString, srv)
                    srv.EnsureServerCapabilities(serviceClient.GetServerConfig(), True)

                    ' Both saved entries are keyed by the path with slashes trimmed from both ends
                    ' and lower-cased. For example, "Srv/A/" becomes "srv/a".
                    settingsWindowTemp.SaveExcludedSiteCollections(srv.path.OriginalString.Trim("/"c).ToLower, srv.ExcludedSiteCollections)
                    settingsWindowTemp.SaveSearchSiteTreeConfig(srv.path.OriginalString.Trim("/"c).ToLower, srv.SearchSiteTreeConfig)
                Catch ex As Exception
                    ' A failing server is logged as a warning and the loop moves on. Search panel
                    ' membership and the display name below are still updated for it.
                    DMFUtilities.Trace.WriteWarning("EnsureServerCapabilities() failed For " + srv.path.OriginalString + ex.ToString())
                End Try
            End If

            ' Runs for every server, not just new lite ones.
            UpdateSearchServers(srv, searchPanel)
            ' Indexes ServerCollection.Current by the server's path and sets WebAppName from the
            ' title and original path.
            DMFUtilities.ServerCollection.Current(srv.path).WebAppName = DMFUtilities.ServerUtils.GetServerDisplayName(srv.Title, srv.path.OriginalString)
        Next

    End Sub
    ''' <summary>
    ''' Does nothing when there is no panel or no server list. Otherwise it adds or removes one
    ''' server so that membership follows its search flag.
    ''' </summary>
    Private Sub UpdateSearchServers(server As Server, searchPanel As Search.SearchPanel)
        If Not IsNothing(searchPanel) AndAlso Not IsNothing(searchPanel.SearchServers) Then
            ' Servers are matched by path, not by object identity.
            Dim existingSearchServer As Server = searchPanel.SearchServers.FirstOrDefault(Function(v) v.path = server.path)
            ' The call is idempotent. A search server already listed, or a non-search server not
            ' listed, leaves the panel unchanged.
            If server.search AndAlso existingSearchServer Is Nothing Then
                searchPanel.SearchServers.Add(server)
            ElseIf Not server.search AndAlso Not existingSearchServer Is Nothing Then
                searchPanel.SearchServers.Remove(existingSearchServer)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes panel entries whose path no longer appears in the settings window's Servers.
    ''' </summary>
    Private Sub RemoveDeletedServersFromSearchPanel(settingsWindowTemp As SettingsWindow, searchPanel As Search.SearchPanel)
        Dim searchServersToRemove As New List(Of Server)
        If Not IsNothing(searchPanel) Then
            ' Matches are collected first so the collection is not changed while it is being
            ' enumerated.
            For Each searchServer In searchPanel.SearchServers
                If Not settingsWindowTemp.Servers.Any(Function(s) s.path = searchServer.path) Then
                    searchServersToRemove.Add(searchServer)
                End If
            Next

            ' The removal runs as a second pass over the separate list.
            For Each searchServer In searchServersToRemove
                searchPanel.SearchServers.Remove(searchServer)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Insert a picture into the new mail
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="control"></param>
    ''' <param name="pressed"></param>
    ''' <remarks></remarks>
    Private Sub dmfNewMailInsertPicture_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles dmfNewMailInsertPicture.OnClick

        DMFApplication.Current.EnsureSynchronizationContext()

        Try
            ' The Add-in Express control is cast to the Office Core IRibbonControl that
            ' InsertPicture takes.
            InsertPicture(CType(control, Microsoft.Office.Core.IRibbonControl), False)
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex)
            DMFUtilities.DMFMessageBox.ShowError()
        End Try
    End Sub

    ''' <summary>
    ''' Handle FilterMenu OnCreate event
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DMFLibraryFilterMenu_OnCreate(ByVal sender As System.Object, ByVal e As AddinExpress.MSO.ADXRibbonCreateMenuEventArgs) Handles OELibraryFilterMenu.OnCreate
        ' The menu is rebuilt from scratch each time this event fires, so state read below
        ' reflects the current file list.
        e.Clear()

        Dim clearMenuItem = New AddinExpress.MSO.ADXRibbonButton()
        clearMenuItem.Caption = DMFUtilities.DMFLanguageCentre.P40_Clear()
        clearMenuItem.Id = "DMFLibraryFilterMenuClearMenuItem"
        clearMenuItem.ImageMso = "FilterClear"
        clearMenuItem.Size = AddinExpress.MSO.ADXRibbonXControlSize.ADXRibbonXControlSizeRegular
        clearMenuItem.ImageTransparentColor = System.Drawing.Color.Transparent
        clearMenuItem.Ribbons = CType(16777216L, AddinExpress.MSO.ADXRibbons)
        ' Enabled only when the current file list reports that a filter can be cleared.
        clearMenuItem.Enabled = WPFExtensions.FileList.ClearFilterCanExecute(GetDmfFileList())

        If clearMenuItem.Enabled Then
            ' The click handler is attached only to an enabled Clear item.
            AddHandler clearMenuItem.OnClick, AddressOf ClearFilterMenuItem_OnClick
        End If

        Dim filterMenuItem = New AddinExpress.MSO.ADXRibbonButton()
        filterMenuItem.Caption = DMFUtilities.DMFLanguageCentre.P4_Filter()
        filterMenuItem.Id = "DMFLibraryFilterMenuFilterMenuItem"
        filterMenuItem.ImageMso = "Filter"
        filterMenuItem.Size = AddinExpress.MSO.ADXRibbonXControlSize.ADXRibbonXControlSizeRegular
        filterMenuItem.ImageTransparentColor = System.Drawing.Color.Transparent
        filterMenuItem.Ribbons = CType(16777216L, AddinExpress.MSO.ADXRibbons)

        ' While a filter is clearable, the Filter item shows as a pressed toggle button, marking
        ' the filter as active.
        If clearMenuItem.Enabled Then
            filterMenuItem.ToggleButton = True
            filterMenuItem.Pressed = True
        End If

        AddHandler filterMenuItem.OnClick, AddressOf FilterMenuItem_OnClick

        ' Filter is added before Clear, so it appears first in the menu although it was built
        ' second.
        e.AddControl(filterMenuItem)
        e.AddControl(clearMenuItem)
    End Sub

    Private Sub FilterMenuItem_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean)
        ShowFilterDialog()
    End Sub

    Private Sub ClearFilterMenuItem_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean)
        ' The second argument is True only when the tree view's selected item is a ChoiceVM.
        WPFExtensions.FileList.ClearFilterExecuted(GetDmfFileList(), TypeOf GetDmfTreeView().miveRenTreeView.SelectedItem Is ChoiceVM)
    End Sub

    Public Sub ShowFilterDialog()
        Try
            Dim treeView = GetDmfTreeView()
            ' Passes the tree view's current selection to the file list's filter dialog.
            GetDmfFileList().ShowFilterDialog(treeView.SelectedItem)
        Catch ex As Exception
            ' Errors are written twice, once with the detail and once with the generic message
            ' text. Nothing is shown to the user.
            DMFUtilities.Trace.WriteError(String.Format("Error showing filter dialog For library. {0}", ex))
            DMFUtilities.Trace.WriteError(DMFUtilities.DMFLanguageCentre._GenericError())
        End Try
    End Sub


    '''Refresh the Favorites
    Private Sub RefreshFavorites()

        ' Each call builds a new synchronizer on the host application.
        Dim fs As New DMFOutlookCore.FavoritesSynchronizer(HostApplication)

        'Add event to FavoritesSynchronizer once it calls completed
        AddHandler fs.synchComplete, AddressOf synchComplete
        ' The completion handler is attached before the threaded work starts, so synchComplete is
        ' subscribed from the first moment the work can finish.
        fs.synchronizeThreaded(True)

    End Sub

    '''Delete the SharePoint sub folder Favorites
    Private Sub DeleteSharepointSubFavourites()

        Dim fs As New DMFOutlookCore.FavoritesSynchronizer(HostApplication)

        'Add event to FavoritesSynchronizer once it calls completed
        AddHandler fs.synchComplete, AddressOf synchComplete
        ' Uses the same completion handler as RefreshFavorites.
        fs.deleteSharepointSubFoldersThreaded()

    End Sub

#End Region

    ''' <summary>
    ''' Handle Folder Context Menu. Enabled only if the folder is not SharePoint or a Child of SharePoint
    ''' </summary>
    ''' <param name="control"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getEnabledForDMF(control As AddinExpress.MSO.IRibbonControl) As Boolean
        ' Context is the folder the command was invoked on when it is a MAPIFolder, and Nothing
        ' otherwise.
        Dim context As Microsoft.Office.Interop.Outlook.MAPIFolder = TryCast(control.Context, Microsoft.Office.Interop.Outlook.MAPIFolder)

        If Not context Is Nothing Then
            ' The command is enabled exactly when Item3 of the returned tuple is False.
            Return Not IsSharePointFolderOrChildOf(context).Item3
        Else
            ' With no folder context, this falls back to the current explorer's folder. The
            ' null-conditional chain may pass Nothing when there is no current module or explorer.
            Return Not IsSharePointFolderOrChildOf(Current?.CurrentExplorer?.CurrentFolder).Item3
        End If
    End Function

    Private Sub AddinModule_OnRibbonBeforeLoad(sender As Object, e As ADXRibbonBeforeLoadEventArgs) Handles Me.OnRibbonBeforeLoad
        Try
            DMFUtilities.Trace.WriteInformation("Ribbon before : " & e.Xml)
            Dim xmlDoc = New XmlDocument()
            ' Parsed into a DOM only so the folder commands below can be found with XPath.
            xmlDoc.LoadXml(e.Xml)
            Dim nsmgr As XmlNamespaceManager = New XmlNamespaceManager(xmlDoc.NameTable)

            'Use the customUI namespace of the ribbon Xml
            If e.Xml.ToLowerInvariant.Contains("http://schemas.microsoft.com/office/2006/01/customui") Then
                ' The ribbon XML uses a default namespace, so XPath needs the prefix "ns" bound to
                ' it. The older customUI namespace is chosen when it appears anywhere in the text;
                ' otherwise the newer one is used.
                nsmgr.AddNamespace("ns", "http://schemas.microsoft.com/office/2006/01/customui")
            Else
                nsmgr.AddNamespace("ns", "http://schemas.microsoft.com/office/2009/07/customui")
            End If

            'Editing ribbon to allow Favorite folder operations if not a SharePoint folder
            Dim node = xmlDoc.SelectSingleNode("//ns:command[@idMso='DeleteThisFolder']", nsmgr)
            If Not IsNothing(node) Then
                ' Points the built-in command's getEnabled callback at getEnabledForDMF. A command
                ' without a getEnabled attribute throws here, and the catch below then leaves
                ' e.Xml unchanged by this block.
                node.Attributes("getEnabled").Value = "getEnabledForDMF"
            End If
            node = xmlDoc.SelectSingleNode("//ns:command[@idMso='MoveThisFolder']", nsmgr)
            If Not IsNothing(node) Then
                node.Attributes("getEnabled").Value = "getEnabledForDMF"
            End If
            node = xmlDoc.SelectSingleNode("//ns:command[@idMso='CopyThisFolder']", nsmgr)
            If Not IsNothing(node) Then
                node.Attributes("getEnabled").Value = "getEnabledForDMF"
            End If
            node = xmlDoc.SelectSingleNode("//ns:command[@idMso='NewFolder']", nsmgr)
            If Not IsNothing(node) Then
                node.Attributes("getEnabled").Value = "getEnabledForDMF"
            End If
            node = xmlDoc.SelectSingleNode("//ns:command[@idMso='RenameThisFolder']", nsmgr)
            If Not IsNothing(node) Then
                node.Attributes("getEnabled").Value = "getEnabledForDMF"
            End If
            ' Only now are the five command edits written back, all at once.
            e.Xml = xmlDoc.OuterXml

            ' replace the getVisible flags for the tab button and groups with the word 'true'
            ' then set the visible flag depending on saved option settings
            If e.RibbonId = "Microsoft.Outlook.Mail.Compose" Then
                ' Swaps the getVisible callback on these two tabs for a fixed visible attribute,
                ' before the control visibility is set.
                e.Xml = ReplaceGetVisibleAttribute(dmfMailItemRibbon, e.Xml)
                e.Xml = ReplaceGetVisibleAttribute(dmfMailInsert, e.Xml)

                ' This receives the already rewritten e.Xml, which it reparses.
                SetControlVisibility(e, nsmgr)
            End If

            ' The read-mail ribbon gets the same treatment, with its own tab and controls.
            If e.RibbonId = "Microsoft.Outlook.Mail.Read" Then
                e.Xml = ReplaceGetVisibleAttribute(dmfReadMailRibbon, e.Xml)
                SetControlVisibilityOnReadWindow(e, nsmgr)
            End If

            DMFUtilities.Trace.WriteInformation("Ribbon after : " & e.Xml)
        Catch ex As Exception
            ' Any failure above is only logged. e.Xml keeps whatever was assigned before the
            ' exception.
            DMFUtilities.Trace.WriteInformation("Error modifying ribbon. Some Favorite folder operations will be allowed." & ex.ToString())
        End Try
    End Sub

    Private Sub SetControlVisibilityOnReadWindow(e As ADXRibbonBeforeLoadEventArgs, ns As XmlNamespaceManager)
        Try

            ' Reparsed because e.Xml may have changed since the caller's document was built.
            Dim formattedXml As New XmlDocument()
            formattedXml.LoadXml(e.Xml)

            ' Tag and Save and Show Tag Location depend on the Corporate Filing Rules
            SetVisibilityOfCorporateEmailFilingControl(formattedXml, e, ns, "//ns:dynamicMenu", "dmfSaveTagAndSave")

            ' Both calls share formattedXml, so the second one's output to e.Xml also carries the
            ' first one's change.
            SetVisibilityOfCorporateEmailFilingControl(formattedXml, e, ns, "//ns:button", "dmfSaveShowTagLocation")
        Catch ex As Exception
            DMFUtilities.Trace.WriteWarning("Exception occurred while trying to set button visibility of Tag and Save button in MailRead window" + ex.ToString())
        End Try
    End Sub
    ''' <summary>
    ''' Set visibility of the New Controls on Compose Window
    ''' This is part of the Ribbon onload and we set the visibility of the differnt buttons/menu
    ''' </summary>
    ''' <param name="e"></param>
    ''' <param name="ns"></param>
    ''' <remarks></remarks>
    Private Sub SetControlVisibility(e As ADXRibbonBeforeLoadEventArgs, ns As XmlNamespaceManager)
        Try

            ' One document is shared by all three setters below, so each write to e.Xml includes
            ' the earlier edits.
            Dim formattedXml As New XmlDocument()
            formattedXml.LoadXml(e.Xml)

            ' Send and save button depends on setting "Save On Send"
            SetVisibilityOfSendAndSaveButton(formattedXml, e, ns)

            ' Insert Tag and Show Tag Location depend on the Corporate Filing Rules
            SetVisibilityOfCorporateEmailFilingControl(formattedXml, e, ns, "//ns:dynamicMenu", "dmfNewMailInsertCorporateFilingTag")

            ' Failures in any of the three setters are caught together here and only logged as a
            ' warning.
            SetVisibilityOfCorporateEmailFilingControl(formattedXml, e, ns, "//ns:button", "dmfNewMailShowTagLocation")
        Catch ex As Exception
            DMFUtilities.Trace.WriteWarning("Exception occurred while trying to set button visibility of Send And Save Button and/or Insert Tag button" + ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Generic method for setting visibility of the Corporate Filing controls
    ''' This is decided based on whether the Corporate Filing Rules are enabled and a Rule file is configured
    ''' </summary>
    ''' <param name="formattedXml"></param>
    ''' <param name="e"></param>
    ''' <param name="ns"></param>
    ''' <remarks></remarks>
    Private Sub SetVisibilityOfCorporateEmailFilingControl(formattedXml As XmlDocument, e As ADXRibbonBeforeLoadEventArgs, ns As XmlNamespaceManager, xPath As String, controlId As String)
        ' Selects every element of the given kind, and then searches them for the one with the
        ' given id.
        Dim nodes = formattedXml.SelectNodes(xPath, ns)

        If Not IsNothing(nodes) AndAlso nodes.Count > 0 Then
            For Each node As XmlNode In nodes
                ' Only the first element with a matching id is changed.
                If Not IsNothing(node.Attributes.GetNamedItem("id")) AndAlso node.Attributes.GetNamedItem("id").Value = controlId Then
                    Dim areCorpRulesEnabled = GetAreCorporateRulesEnabled()
                    ' The visible attribute is set only when it already exists. An element without
                    ' one keeps its default.
                    If Not IsNothing(node.Attributes.GetNamedItem("visible")) Then
                        If areCorpRulesEnabled Then
                            node.Attributes.GetNamedItem("visible").Value = "true"
                        Else
                            node.Attributes.GetNamedItem("visible").Value = "false"
                        End If
                    End If
                    ' Stops after the first match, so duplicate ids further on are left untouched.
                    Exit For
                End If
            Next
            ' Written back whenever any element of that kind exists, even when no id matched.
            e.Xml = formattedXml.OuterXml
        End If
    End Sub

    ''' <summary>
    ''' Determines Whether "Tag and Save' and "Insert Tag' Buttons control visibility should depend on the configuartion of CorporateRules Config
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetAreCorporateRulesEnabled() As Boolean
        ' True only when corporate filing rules are switched on and a rules file path is set.
        ' Whether that file exists is not checked here.
        Return DMFUtilities.DMFSettings.Current?.EnableCorporateFilingRules?.Value AndAlso
            Not String.IsNullOrEmpty(DMFUtilities.DMFSettings.Current?.CorporateRulesFilePath?.Value)
    End Function

    ''' <summary>
    ''' Determines whether the Corporate Rules Configuration file defined in the Settings exists or not
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CorporateRulesConfigurationFileExists() As Boolean
        ' The rules must be enabled first. Otherwise the local service is not called at all and
        ' the result is False.
        If GetAreCorporateRulesEnabled() Then
            Dim xmlString As String = String.Empty
            ' The lambda writes into xmlString, which is read after RunOnChannel returns. An empty
            ' or missing reply counts as "file absent".
            ServiceProxy.LocalServiceClient.LocalServiceNoCallback.RunOnChannel(Sub(proxy) xmlString = proxy.GetCorporateEmailFilingConfig())
            'Depending on the presence of the file we should show/hide the CorporateFiling layers
            Return Not String.IsNullOrEmpty(xmlString)
        End If

        Return False
    End Function


    ''' <summary>
    ''' Set visibility of the Send and Save button
    ''' This is decided based on the "Save On Send" setting
    ''' </summary>
    ''' <param name="formattedXml"></param>
    ''' <param name="e"></param>
    ''' <param name="ns"></param>
    ''' <remarks></remarks>
    Private Sub SetVisibilityOfSendAndSaveButton(formattedXml As XmlDocument, e As ADXRibbonBeforeLoadEventArgs, ns As XmlNamespaceManager)
        ' Follows the same pattern as the corporate filing setter, but for one fixed button id.
        Dim nodes = formattedXml.SelectNodes("//ns:button", ns)

        If Not IsNothing(nodes) AndAlso nodes.Count > 0 Then
            For Each node As XmlNode In nodes
                If Not IsNothing(node.Attributes.GetNamedItem("id")) AndAlso node.Attributes.GetNamedItem("id").Value = "dmfSaveAndSend" Then
                    If Not IsNothing(node.Attributes.GetNamedItem("visible")) Then
                        ' The logic is inverted. With SaveOnSendNoRules True the Save and Send
                        ' button is hidden, and with it False the button is shown.
                        If DMFUtilities.DMFSettings.Current.SaveOnSendNoRules.Value Then
                            node.Attributes.GetNamedItem("visible").Value = "false"
                        Else
                            node.Attributes.GetNamedItem("visible").Value = "true"
                        End If
                    End If
                    Exit For
                End If
            Next
            ' As in the other setter, e.Xml is rewritten whenever any button element exists.
            e.Xml = formattedXml.OuterXml
        End If
    End Sub


    Private Function ReplaceGetVisibleAttribute(ribbonTab As AddinExpress.MSO.ADXRibbonTab, xml As String) As String

        ' A tab with no IdMso, or empty XML, is returned unchanged.
        If String.IsNullOrEmpty(ribbonTab.IdMso) Then
            Return xml
        End If

        If String.IsNullOrEmpty(xml) Then
            Return xml
        End If

        ' parse the Xml into a List of Xml rows so we can identify the Module callback for getVisible best
        Dim xmlList As New List(Of String)(xml.Split({Environment.NewLine}, StringSplitOptions.None))
        ' All three markers must appear on the same line for a tab to match. A tab element spread
        ' over several lines, or XML without Environment.NewLine breaks, is left as it is.
        Dim tabMarker As String = "<tab "
        Dim tabIdMso As String = " idMso=""" & Convert.ToString(ribbonTab.IdMso) & """"
        ' Matches the getVisible attribute text exactly, including its spacing. It is replaced
        ' with a fixed visible attribute.
        Dim tabGetVisible As String = " getVisible="" getVisible_Callback"""
        xml = String.Empty
        For i As Integer = 0 To xmlList.Count - 1
            If xmlList(i).Contains(tabMarker) AndAlso xmlList(i).Contains(tabIdMso) AndAlso xmlList(i).Contains(tabGetVisible) Then
                xmlList(i) = xmlList(i).Replace(tabGetVisible, " visible="" true""")
            End If
            ' Every line, changed or not, is appended with a trailing newline. For example, "a" +
            ' NewLine + "b" comes back as "a" + NewLine + "b" + NewLine.
            xml &= xmlList(i) & Environment.NewLine
        Next

        Return xml
    End Function

    ''' <summary>
    ''' Handle OnRibbonLoaded event
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="ribbon"></param>
    ''' <remarks></remarks>
    Private Sub AddinModule_OnRibbonLoaded(ByVal sender As System.Object, ByVal ribbon As AddinExpress.MSO.IRibbonUI) Handles Me.OnRibbonLoaded
        ' Keeps the loaded ribbon object in adxThisRibbon.
        Me.adxThisRibbon = ribbon
    End Sub

#End Region


#Region "IDmfAddIn interface"

    Public Function GetFileList() As WPFExtensions.FileList
        ' Any exception while resolving the list is swallowed, so callers get Nothing both on
        ' error and when no view exists.
        Try
            Return GetDmfFileList()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function GetFileListWithPreview() As FileListWithPreview
        Try
            Return GetDmfFileListWithPreview()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Sub NavigateTreeView(location As String, enforceNavigateToLocation As Boolean)
        ' Uses the pane's currently visible form. DirectCast of Nothing gives Nothing, which the
        ' next line handles.
        Dim dmfOutlookPane = DirectCast(Me.OutlookPane.GetCurrentForm(AddinExpress.OL.EmbeddedFormStates.Visible), RallaVik.DMF.Outlook.OutlookPane)
        If dmfOutlookPane Is Nothing Then Return
        ' Always switches to Outlook explorer mode and passes on the location and the enforce
        ' flag.
        dmfOutlookPane.DMFOutlookTabs.SetMode(ViewMode.OutlookExplorerMode, location, enforceNavigateToLocation)
    End Sub

    Public Sub SetMode(treeMode As RallaVik.DMF.WPFExtensions.TreeView.TreeMode)
        Dim dmfOutlookPane = DirectCast(Me.OutlookPane.GetCurrentForm(AddinExpress.OL.EmbeddedFormStates.Visible), RallaVik.DMF.Outlook.OutlookPane)

        If dmfOutlookPane Is Nothing Then Return

        ' FolderTree and AppsAndDocs map to the same view mode. Any TreeMode not listed leaves the
        ' pane unchanged.
        Select Case treeMode
            Case TreeMode.FolderTree, TreeMode.AppsAndDocs
                dmfOutlookPane.DMFOutlookTabs.SetMode(ViewMode.OutlookExplorerMode, Nothing, False)
            Case TreeMode.Favorites
                dmfOutlookPane.DMFOutlookTabs.SetMode(ViewMode.FavoritesExplorerMode, Nothing, False)
            Case TreeMode.Queries
                dmfOutlookPane.DMFOutlookTabs.SetMode(ViewMode.QuickSearchExplorerMode, Nothing, False)
            Case TreeMode.SearchPanel
                dmfOutlookPane.DMFOutlookTabs.SetMode(ViewMode.LibraryMode, Nothing, False)
        End Select
    End Sub

    Private Sub DMFLibraryViews_OnAction(ByVal sender As System.Object, ByVal Control As AddinExpress.MSO.IRibbonControl, ByVal selectedId As String, ByVal selectedIndex As Integer) Handles OELibraryViews.OnAction

        ' Each call re-resolves the form and its list, so the Nothing check guards only this
        ' block.
        If Not IsNothing(GetDmfFileListWithPreview()) Then
            GetDmfFileListWithPreview().PreviewPanel.ClearPreview()
            Dim fileList As WPFExtensions.FileList = GetDmfFileListWithPreview().FileList
            ' Clear the Expanded state on selection of a view as it will be used only once
            If Not IsNothing(fileList) AndAlso Not IsNothing(fileList.ItemData) AndAlso Not IsNothing(fileList.ItemData.Items) AndAlso Not IsNothing(fileList.ItemData.Items.GroupBy) Then
                ' The expanded-group store is cleared only when the list's items are grouped.
                PersistGroupExpandedStateBehavior.ClearExpandedStateStore(fileList.FilesListView)
            End If
        End If

        ' The view is chosen by the caption of the selected item. For example, selectedIndex 2
        ' applies the third item's caption.
        WPFExtensions.FileList.ViewSelectExecuted(GetDmfFileList(), DirectCast(OELibraryViews.Items(selectedIndex), AddinExpress.MSO.ADXRibbonItem).Caption)

        ' persist selected view
        DMFUtilities.DMFSettings.Current.OutlookView.Value = DirectCast(OELibraryViews.Items(selectedIndex), AddinExpress.MSO.ADXRibbonItem).Caption
        ' The same caption is saved as the Outlook view option, and the whole settings object is
        ' persisted through the registry service.
        ServiceProxy.ServiceClient.RegistryServiceNoCallBack.RunOnChannel(Sub(proxy As ServiceTypes.ServiceContracts.IRegistryServicesNoCallBack)
                                                                              proxy.SaveUserOptions(DMFUtilities.DMFSettings.Current)
                                                                          End Sub)
    End Sub

    Public Function GetDmfFileList() As WPFExtensions.FileList
        Dim fileListWithPreview = GetDmfFileListWithPreview()
        ' Nothing propagates when no SharePointItemView can be found.
        If fileListWithPreview Is Nothing Then Return Nothing

        Return fileListWithPreview.FileList
    End Function

    Private Function GetCurrentSharePointItemView() As SharePointItemView
        ' Prefers the current form and falls back to the first existing instance. It returns
        ' Nothing when neither exists.
        If FileListForm Is Nothing Then Return Nothing

        Dim form = FileListForm.GetCurrentForm()
        If form Is Nothing Then
            ' Only index 0 is tried. Other instances are not searched.
            If FileListForm.FormInstanceCount > 0 Then
                form = FileListForm.FormInstances(0)
                If form Is Nothing Then Return Nothing
            Else
                Return Nothing
            End If
        End If

        If form Is Nothing Then
            Return Nothing
        Else
            ' CType throws if the form found is not a SharePointItemView.
            Return CType(form, SharePointItemView)
        End If
    End Function

    Private Function GetDmfFileListWithPreview() As FileListWithPreview
        Dim view = GetCurrentSharePointItemView()
        ' The null-conditional covers both a missing view and a view without a host.
        If view?.FileListHost Is Nothing Then Return Nothing
        ' The host's child must be a FileListWithPreview, or this cast throws.
        Return CType(view.FileListHost.Child, FileListWithPreview)
    End Function
#End Region

End Class
End Namespace
