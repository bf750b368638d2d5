' Handles a change to an Outlook folder by marking items that arrive while the session is offline
' and, when any item still needs uploading, running the offline save pipeline in
' clsOutlookExplorer. oSettings is shared state: SetByRefSettings supplies it, and
' EnsureSettingsInitialized can replace it. The offline branch reads oSettings before
' EnsureSettingsInitialized runs, so settings should be supplied first. A separate helper builds
' an XML manifest of the folder's items, with titles, item positions, file names and properties.
Imports Outlook = Microsoft.Office.Interop.Outlook

Public Class DMFOutlookFolder

#Region " Class Level Declarations "

    ''' <summary>
    ''' Runs the offline save pipeline and is told NotifyUploadCompleted when a folder change ends
    ''' without an upload or with an exception.
    ''' </summary>
    Public WithEvents oExplorerCode As New clsOutlookExplorer
    ''' <summary>
    ''' Shared by every method here. EnsureSettingsInitialized takes it ByRef and may swap it for a
    ''' new instance.
    ''' </summary>
    Dim oSettings As LorneLor.RallaVikSettings

    Private WithEvents lfu As RallaVik.DMF.FileOperations.ListFileUploader

#End Region

#Region " ByRef "

    ''' <summary>
    ''' Stores the caller's settings object itself, so flags set later through oSettings, such as
    ''' bUserWarnedOutlookOffline, are visible to the caller until EnsureSettingsInitialized
    ''' replaces the reference.
    ''' </summary>
    Sub SetByRefSettings(ByRef oNewSettings As LorneLor.RallaVikSettings)
        On Error Resume Next

        oSettings = oNewSettings

    End Sub

#End Region

#Region "Functions and Methods"

    ''' <summary>
    ''' Returns an items root element with one item child for each accepted folder item. Each item
    ''' holds title, itemindex, filename and props. Names that are rejected are gathered into an
    ''' errors attribute on the root instead of producing an item.
    ''' </summary>
    Private Function CollectBulkNonEmailSaveItemInfoFromOfflineFolder(ByRef oFolder As Object, ByVal sCurrentUser As String) As Xml.XmlDocument
        ' A failing COM or string call moves on to the next line rather than aborting. Err is
        ' cleared at ItemSkip so that each item starts clean.
        On Error Resume Next

        Dim sErrors As String = Nothing
        Dim lNumItems As Long = 0

        Dim lFolderCount As Long = oFolder.Items.Count
        Dim oProperties As Object
        Dim oProperty As Object

        Dim oXmlDoc As New Xml.XmlDocument
        Dim oXmlNode As Xml.XmlNode

        Dim oXmlNodeItems As Xml.XmlNode

        oXmlNodeItems = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, "", "items", "")
        oXmlDoc.AppendChild(oXmlNodeItems)

        lNumItems = oFolder.Items.Count

        ' Walks from the last item down to 1, and itemindex stores that 1-based position so the
        ' item can be fetched again with Items.Item(index).
        Do While lNumItems >= 1

            oProperty = Nothing
            oProperty = oFolder.Items.Item(lNumItems)

            ' Supported classes without the offline marker get full property XML and a formatted
            ' file name. Anything else goes to the Else branch.
            If SupportedEmailTypes.IsClassSupported(oProperty.Class) And _
                (Not oProperty.Subject.Contains("[RallaVik State=Offline]")) Then

                Dim oNewProperties As Xml.XmlDocument
                oNewProperties = clsOutlook.CreateFormattedOutlookXMLExtra(oProperty, sCurrentUser, DMFUtilities.DMFRegistryInterface.GetLastServer(), oSettings, True, Nothing)

                Dim sTitle As String
                sTitle = DMFUtilities.DMFStringProcessing.ListContentEncode(oProperty.Subject.ToString)
                ' A 300-character encoded subject keeps its first 252 characters plus "...",
                ' giving exactly 255.
                If Len(sTitle) > 255 Then sTitle = Left(sTitle, 255 - 3) & "..."

                Dim sFileName As String
                Dim sFileNameQuery As String = String.Empty
                sFileName = Utils.GetClsOutlook().GetFormattedFilename(CObj(oProperty), False, sFileNameQuery, "")
                ' Trimming dots first stops a name such as "Report." from becoming "Report..msg";
                ' it becomes "Report.msg".
                sFileName = sFileName.Trim("."c) & ".msg"

                ' The 128 limit includes the ".msg" suffix, so a 125-character base name gives 129
                ' and is rejected with an error line and no item node.
                If Len(sFileName) > 128 Then
                    sErrors &= "*Item '" & oProperty.Subject & "' was not saved because the filename '" & sFileName & _
                        "' it exceeds 128 characters (current name length:" & Len(sFileName) & "). Please adjust your system email filename format." & vbNewLine
                    GoTo ItemSkip
                Else

                    Dim oXmlNodeItem As Xml.XmlNode
                    oXmlNodeItem = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, "", "item", "")
                    oXmlNodeItems.AppendChild(oXmlNodeItem)

                    Dim oXMLChild As Xml.XmlNode
                    oXMLChild = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, "", "title", "")
                    oXMLChild.InnerText = sTitle
                    oXmlNodeItem.AppendChild(oXMLChild)

                    oXMLChild = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, "", "itemindex", "")
                    oXMLChild.InnerText = lNumItems
                    oXmlNodeItem.AppendChild(oXMLChild)

                    oXMLChild = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, "", "filename", "")
                    oXMLChild.InnerText = sFileName
                    oXmlNodeItem.AppendChild(oXMLChild)

                    Dim oInsertXMLNode As Xml.XmlNode
                    ' props receives the InnerXml of the property document's first child, so its
                    ' children sit directly under props rather than under a copied root.
                    oInsertXMLNode = oNewProperties.ChildNodes.Item(0).Clone
                    ' Pumps pending window messages so the UI keeps responding while large folders
                    ' are processed.
                    Application.DoEvents()

                    oXMLChild = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, "", "props", "")
                    oXMLChild.InnerXml = oInsertXMLNode.InnerXml
                    oXmlNodeItem.AppendChild(oXMLChild)
                    Application.DoEvents()

                    oInsertXMLNode = Nothing
                    oXMLChild = Nothing
                    oXmlNodeItem = Nothing
                    oNewProperties = Nothing

                End If
            Else
                Dim oAppointmentItem As Object
                oAppointmentItem = oProperty
                ' Err.Number is nonzero if any earlier statement for this item failed, because Err
                ' was cleared at the end of the previous item.
                If Err.Number <> 0 Then GoTo ItemSkip
                If oAppointmentItem.Subject.Contains("[RallaVik State=Offline]") Then GoTo ItemSkip

                Dim oNewProperties As Xml.XmlDocument = Nothing

                Dim sFileName As String
                Dim sTitle As String

                ' The file name is the cleaned subject cut to 124 characters and then trimmed,
                ' with no ".msg" appended. The title is the raw subject, not list-encoded.
                sFileName = DMFUtilities.DMFStringProcessing.RemoveInvalidCharacters(oAppointmentItem.Subject)
                sFileName = Trim(Left(sFileName, 128 - 4))
                sTitle = oAppointmentItem.Subject

                Dim oXmlNodeItem As Xml.XmlNode

                oXmlNodeItem = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, "", "item", "")
                oXmlNodeItems.AppendChild(oXmlNodeItem)

                Dim oXMLChild As Xml.XmlNode

                oXMLChild = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, "", "title", "")
                oXMLChild.InnerText = sTitle
                oXmlNodeItem.AppendChild(oXMLChild)

                oXMLChild = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, "", "itemindex", "")
                oXMLChild.InnerText = lNumItems
                oXmlNodeItem.AppendChild(oXMLChild)

                oXMLChild = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, "", "filename", "")
                oXMLChild.InnerText = sFileName
                oXmlNodeItem.AppendChild(oXMLChild)

                Dim oInsertXMLNode As Xml.XmlNode
                ' oNewProperties is left Nothing in this branch, so the Else path appends an empty
                ' props element.
                If Not IsNothing(oNewProperties) Then
                    oInsertXMLNode = oNewProperties.ChildNodes.Item(0).Clone
                    Application.DoEvents()

                    oXMLChild = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, "", "props", "")
                    oXMLChild.InnerXml = oInsertXMLNode.InnerXml
                Else
                    oXMLChild = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, "", "props", "")
                End If
                oXmlNodeItem.AppendChild(oXMLChild)
                Application.DoEvents()

                oInsertXMLNode = Nothing
                oXMLChild = Nothing
                oXmlNodeItem = Nothing
                oNewProperties = Nothing

            End If

            Application.DoEvents()

ItemSkip:

            Err.Clear()
            ' Releases the COM wrapper for each item once it is handled, including items that were
            ' skipped.
            If Not IsNothing(oProperty) Then Runtime.InteropServices.Marshal.ReleaseComObject(oProperty)
            lNumItems -= 1
        Loop

        Application.DoEvents()

        ' In VB a string that is Nothing compares equal to "", so no errors attribute is added
        ' when every name fit.
        If sErrors <> "" Then
            Dim oXMLAttribute As Xml.XmlAttribute
            oXMLAttribute = oXmlDoc.CreateAttribute("errors")
            oXMLAttribute.InnerText = sErrors
            oXmlDoc.ChildNodes.Item(0).Attributes.Append(oXMLAttribute)
        End If
        Application.DoEvents()


        CollectBulkNonEmailSaveItemInfoFromOfflineFolder = oXmlDoc
        Application.DoEvents()

    End Function

    ''' <summary>
    ''' Ensures a valid RallaVikSettings instance is available.
    ''' </summary>
    ''' <param name="settings">Existing settings instance (may be Nothing).</param>
    ''' <returns>True when settings are available; otherwise False.</returns>
    Private Shared Function EnsureSettingsInitialized(ByRef settings As LorneLor.RallaVikSettings) As Boolean
        If settings Is Nothing Then
            settings = LorneLor.CommonFunctions.getSettings
        End If

        If settings Is Nothing Then Return False

        ' A non-empty brand name counts as usable settings. Otherwise the settings are rebuilt
        ' from the WPF resource.
        If settings.GetBrandName <> "" Then Return True

        ' Create brand settings from resources
        settings = New LorneLor.RallaVikSettings(
            System.Windows.Application.Current.Resources("_DMF_BrandNameLong").ToString, _
            "Outlook", "12", "[DMF]/[DMFPro]/[Message]")

        Return settings.GetBrandName <> ""
    End Function


#End Region

    ''' <summary>
    ''' As an Async Sub it cannot be awaited by callers. Exceptions are handled by the outer Try
    ''' rather than passed back.
    ''' </summary>
    Public Async Sub OutlookFoldersFolderChange(ByVal Folder As Object)

        Dim blnFilesToUpload As Boolean = False
        Dim blnOfflineFilesToUpload As Boolean = False

        Try
            DMFUtilities.Trace.WriteInformation("_folders_FolderChange" & Environment.NewLine &
                                                Err.Number & Environment.NewLine &
                                                Err.Description & Environment.NewLine &
                                                "START FUNCTION")

            Dim oItem As Object = Nothing
            ' While Outlook is offline, items are tagged so that later passes can tell which ones
            ' were saved offline.
            If Folder.Session.Offline Then

                For Each oItem In Folder.Items
                    Dim objTarget As Object = oItem
                    If oItem.Class = Outlook.OlObjectClass.olDocument Or _
                         SupportedEmailTypes.IsClassSupported(oItem.Class) Then

                        ' The Contains check keeps the marker from being appended again on later
                        ' folder changes.
                        If Not objTarget.Subject.Contains("[RallaVik State=Offline]") Then
                            objTarget.Subject &= "[RallaVik State=Offline]"
                            objTarget.Save()

                            blnOfflineFilesToUpload = True

                        End If
                    ElseIf SupportedEmailTypes.IsClassSupported(oItem.Class) Then
                        objTarget.UserProperties.Add("RallaVik State", 1).Value = "Offline"
                        objTarget.Save()
                    End If
                Next

                If blnOfflineFilesToUpload Then
                    ' The message is shown once per settings object, since the flag stays set
                    ' after the first warning.
                    If Not oSettings.bUserWarnedOutlookOffline Then
                        MsgBox(DMFUtilities.DMFLanguageCentre.P244_OutlookIsOfflineSoUploadEmailsLater, MsgBoxStyle.Information, System.Windows.Application.Current.Resources("_DMF_BrandNameLong").ToString)
                        oSettings.bUserWarnedOutlookOffline = True
                    End If
                End If

            End If

            ' With no usable settings the method returns here without calling
            ' NotifyUploadCompleted.
            If (Not EnsureSettingsInitialized(oSettings)) Then Exit Sub


            ' Collect whether we need to upload email items
            For Each oItem In Folder.Items
                ' An item needs upload if its "RallaVik State" user property exists with any value
                ' other than "Offline", or if there is no such property and the subject lacks the
                ' marker. The scan stops at the first match.
                If oItem.Class = Outlook.OlObjectClass.olDocument Or _
                    SupportedEmailTypes.IsClassSupported(oItem.Class) Then

                    Dim objTarget As Object = oItem
                    If Not IsNothing(objTarget.UserProperties("RallaVik State")) Then
                        If objTarget.UserProperties("RallaVik State").value <> "Offline" Then
                            blnFilesToUpload = True
                            Exit For
                        End If
                    ElseIf Not objTarget.Subject.Contains("[RallaVik State=Offline]") Then
                        blnFilesToUpload = True
                        Exit For
                    End If
                End If
            Next

            ' When nothing needs uploading, control goes to PROC_NOUPLOAD, which notifies the
            ' explorer and writes the end trace.
            If blnFilesToUpload = False Then GoTo PROC_NOUPLOAD

            DMFUtilities.Trace.WriteError("_folders_FolderChange" & Environment.NewLine &
                                          Err.Number & Environment.NewLine &
                                          Err.Description & Environment.NewLine &
                                          "blnFilesToUpload = True")

            'Upload all email items - including offline submissions
            Try

                ' Resets the multi-save options on oSettings before the pipeline reads them.
                oSettings.InitialiseStandardMultiSaveOptions()

                Dim strCurrentUser As String = Folder.Session.CurrentUser.Name
                Await Me.oExplorerCode.SaveFromOffline_DMFPipeAsync(Folder, strCurrentUser, New RallaVik.DMF.WPFExtensions.OutlookItems, New RallaVik.DMF.WPFExtensions.Outlook.ClsOutlookExplorerExtension)
                ' If the pipeline leaves ActionXML equal to the cancelled action, every item
                ' without the offline marker is deleted from the folder.
                If oSettings.ActionXML.OuterXml = LorneLor.RallaVikSettings.ActionCancelled Then
                    ' Counts down because deleting item i shifts later items one place lower.
                    ' Counting up would skip the item after each deletion.
                    For lItem As Integer = Folder.Items.Count To 1 Step -1

                        Dim objTarget As Object = Folder.Items.Item(lItem)
                        If Not objTarget.Subject.Contains("[RallaVik State=Offline]") Then
                            objTarget.Delete()
                            System.Windows.Forms.Application.DoEvents()
                        End If
                    Next
                End If

            Catch ex As Exception
                ' The exception is swallowed after notifying, and execution continues to the jump
                ' to PROC_SKIP.
                Me.oExplorerCode.NotifyUploadCompleted()
                'Swallow any exceptions
            End Try

            ' After the awaited pipeline, this jump skips PROC_NOUPLOAD, so NotifyUploadCompleted
            ' is not called here on that path.
            GoTo PROC_SKIP

PROC_NOUPLOAD:
            Me.oExplorerCode.NotifyUploadCompleted()
PROC_SKIP:
            DMFUtilities.Trace.WriteInformation("_folders_FolderChange" & Environment.NewLine &
                                                Err.Number & Environment.NewLine &
                                                Err.Description & Environment.NewLine &
                                                "END FUNCTION")
        Catch ex As Exception
            ' Any failure outside the inner Try, including a settings access in the offline
            ' branch, ends here, notifies the explorer and logs the exception text.
            Me.oExplorerCode.NotifyUploadCompleted()
            DMFUtilities.Trace.WriteError("OutlookFoldersFolderChange" & Environment.NewLine &
                                          Err.Number & Environment.NewLine &
                                          Err.Description & Environment.NewLine &
                                          "EXCEPTION:" & ex.ToString)
        End Try

    End Sub

End Class
