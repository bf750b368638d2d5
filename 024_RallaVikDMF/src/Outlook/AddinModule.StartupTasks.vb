' Performs the Outlook add-in's additional startup work. It keeps the host's Explorers collection
' in oExplorers and calls SetupDMFInOutlook2007. It then gives the explorer ribbon, context-menu,
' branded-tab and message-window controls their localized caption, screen tip and super tip. Text
' comes from two sources, DMFLanguageCentre properties and keys in the WPF application's resource
' dictionary, and a few controls take their visibility from DMFSettings.Current. Last, it sends an
' OutlookStart telemetry event carrying the Outlook version. Everything runs in one Try block in a
' fixed order, so the first exception skips all remaining steps and is only written to the trace
' log.
#Region " Imports "

Imports System.Collections.Generic
Imports RallaVik.DMF.Outlook.Forms
Imports RallaVik.DMF.OutlookShared
Imports Microsoft.Office.Core
Imports RallaVik.DMF.ServiceTypes
Imports RallaVik.DMF.SharePointArtifacts
Imports Microsoft.Office.Interop
Imports AddinExpress.MSO
Imports System.Windows.Forms
Imports DMFUtilities

#End Region

Namespace Outlook
    Partial Public Class AddinModule
        Inherits AddinExpress.MSO.ADXAddinModule

#Region "Private Functions"
        ''' <summary>
        ''' Takes no arguments and returns nothing; its effects land on AddinModule fields, on the
        ''' ribbon controls' properties, and on the trace and telemetry sinks. Any exception inside
        ''' is logged rather than propagated, so a caller cannot tell whether it finished.
        ''' </summary>
        Private Sub CallAdditionalStartupTasks()
            Try
                ' Err.Number and Err.Description come from the thread's legacy VB Err object.
                ' Nothing earlier in this method sets them, so they report whatever error was last
                ' recorded on the thread, or 0 if none was.
                Trace.WriteInformation("ThisAddIn_Startup" & Environment.NewLine & Err.Number & Environment.NewLine & Err.Description & Environment.NewLine & "Startup")

                ' Stored in a class field before SetupDMFInOutlook2007 runs, so anything in the
                ' partial class that reads oExplorers during or after that call sees the host's
                ' collection. Holding it in a field keeps the reference alive for the module's
                ' lifetime rather than only for this method.
                oExplorers = Me.HostApplication.Explorers

                ' Second trace marker; if the log shows the first marker but not this one, reading
                ' HostApplication.Explorers threw and control went straight to the Catch.
                Trace.WriteInformation("ThisAddIn_Startup" & Environment.NewLine & Err.Number & Environment.NewLine & Err.Description & Environment.NewLine & "Attempt setup")

                ' Runs before any caption is set. If it throws, every control below keeps its
                ' designer text and the telemetry event is not sent.
                SetupDMFInOutlook2007()


                '17959 translate from dmf language centre
                Me.OESharePointOpen.Caption = DMFLanguageCentre._Open
                Me.OESharePointOpen.ScreenTip = DMFLanguageCentre._Open
                ' System.Windows.Application.Current must already exist here; it is Nothing unless
                ' a WPF Application object was created in this AppDomain, and then this first
                ' lookup throws. A key missing from Application.Resources yields Nothing, and
                ' ToString on Nothing throws NullReferenceException, so one bad key stops every
                ' later assignment in the method.
                Me.OESharePointOpen.SuperTip = System.Windows.Application.Current.Resources("_DMF_OpenEmailMessage").ToString()
                Me.OESharePointSave.Caption = DMFLanguageCentre._SaveMessage
                Me.OESharePointSave.ScreenTip = DMFLanguageCentre._SaveMessage
                Me.OESharePointSave.SuperTip = System.Windows.Application.Current.Resources("_DMF_SaveEmailMessages").ToString()

                Me.OEAddToFavorites.Caption = DMFLanguageCentre._AddToFavorites
                Me.OEAddToFavorites.ScreenTip = DMFLanguageCentre._AddToFavorites
                Me.OEAddToFavorites.SuperTip = System.Windows.Application.Current.Resources("_DMF_AddToFavoritesTooltip").ToString()

                ' The label text is the current-view string followed by a colon and two spaces.
                ' The filter menu caption set next carries no suffix.
                Me.OELibraryViewsLabel.Caption = DMFLanguageCentre._CurrentView + ":  "
                Me.OELibraryFilterMenu.Caption = DMFLanguageCentre._FilterView

                ' Both context-menu variants, and btnDMFSaveToSharePoint below, show the same
                ' _RightClickMessageToSharePoint string, so changing that one DMFLanguageCentre
                ' entry relabels all three.
                Me.btnContextMenuSaveToSharePoint.Caption = DMFLanguageCentre._RightClickMessageToSharePoint
                Me.btnContextMenuSaveToSharePointMailItem.Caption = DMFLanguageCentre._RightClickMessageToSharePoint
                ' Only captions are set for the context-menu buttons in this block; they get no
                ' screen tip or super tip.
                Me.btnContextMenuOpenMessageLocation.Caption = System.Windows.Application.Current.Resources("_DMF_OpenMessageLocation").ToString()

                Me.btnDMFSaveToSharePoint.Caption = DMFLanguageCentre._RightClickMessageToSharePoint
                ' Caption and ScreenTip use different strings here (_ResetColumns and
                ' _ResetColumnWidths), unlike most controls in this method, where the two match.
                Me.OEDmfResetColumns.Caption = DMFLanguageCentre._ResetColumns
                Me.OEDmfResetColumns.ScreenTip = DMFLanguageCentre._ResetColumnWidths
                ' These explorer controls reuse the resource keys that dmfSaveTagAndSave and
                ' dmfSaveShowTagLocation use further down. Editing one of those resource entries
                ' changes both places.
                Me.OETagAndSaveMenu.Caption = System.Windows.Application.Current.Resources("_DMF_TagAndSave").ToString()
                Me.OETagAndSaveMenu.ScreenTip = System.Windows.Application.Current.Resources("_DMF_TagAndSave").ToString()
                Me.OETagAndSaveMenu.SuperTip = System.Windows.Application.Current.Resources("_DMF_TagAndSaveTooltip").ToString()
                Me.OEShowTagLocation.Caption = System.Windows.Application.Current.Resources("_DMF_ShowTagLocation").ToString()
                Me.OEShowTagLocation.ScreenTip = System.Windows.Application.Current.Resources("_DMF_ShowTagLocation").ToString()
                Me.OEShowTagLocation.SuperTip = System.Windows.Application.Current.Resources("_DMF_ShowTagLocationTooltip").ToString()
                ' The filing-rules menu is translated and then hidden unconditionally. Its text is
                ' still filled in, so if Visible is later set to True the menu shows translated
                ' text rather than designer text.
                OERunRulesMenu.Caption = System.Windows.Application.Current.Resources("_DMF_RunFilingRules").ToString()
                OERunRulesMenu.ScreenTip = System.Windows.Application.Current.Resources("_DMF_RunFilingRules").ToString()
                OERunRulesMenu.SuperTip = System.Windows.Application.Current.Resources("_DMF_RunEmailFilingRules").ToString()
                OERunRulesMenu.Visible = False
                ' btnRunReceivedRules and btnRunSentRules get text but no Visible assignment here,
                ' so they keep their existing visibility. All run-rules buttons in this method
                ' share the _DMF_RunEmailFilingRules super tip.
                btnRunReceivedRules.Caption = System.Windows.Application.Current.Resources("_DMF_RunReceivedRules").ToString()
                btnRunReceivedRules.ScreenTip = System.Windows.Application.Current.Resources("_DMF_RunReceivedRules").ToString()
                btnRunReceivedRules.SuperTip = System.Windows.Application.Current.Resources("_DMF_RunEmailFilingRules").ToString()
                btnRunSentRules.Caption = System.Windows.Application.Current.Resources("_DMF_RunSentRules").ToString()
                btnRunSentRules.ScreenTip = System.Windows.Application.Current.Resources("_DMF_RunSentRules").ToString()
                btnRunSentRules.SuperTip = System.Windows.Application.Current.Resources("_DMF_RunEmailFilingRules").ToString()

                OERunReceivedRules.Caption = System.Windows.Application.Current.Resources("_DMF_RunReceivedRules").ToString()
                OERunReceivedRules.ScreenTip = System.Windows.Application.Current.Resources("_DMF_RunReceivedRules").ToString()
                OERunReceivedRules.SuperTip = System.Windows.Application.Current.Resources("_DMF_RunEmailFilingRules").ToString()
                ' Hidden unconditionally, whatever the settings say. The tab-group equivalents,
                ' OERallaVikTabRunReceivedRules and OERallaVikTabRunSentRules, are left visible.
                OERunReceivedRules.Visible = False

                ' Same treatment as OERunReceivedRules above: translated, then hidden regardless
                ' of settings.
                OERunSentRules.Caption = System.Windows.Application.Current.Resources("_DMF_RunSentRules").ToString()
                OERunSentRules.ScreenTip = System.Windows.Application.Current.Resources("_DMF_RunSentRules").ToString()
                OERunSentRules.SuperTip = System.Windows.Application.Current.Resources("_DMF_RunEmailFilingRules").ToString()
                OERunSentRules.Visible = False

                ' Start of the branded tab. Each group gets only a caption, and each button in it
                ' gets caption, screen tip and super tip.
                Me.OERallaVikTabActionsGroup.Caption = DMFLanguageCentre._Actions
                ' Uses P15_Open rather than the _Open string given to OESharePointOpen, so the two
                ' Open buttons can show different text.
                Me.OERallaVikTabSharePointOpen.Caption = DMFLanguageCentre.P15_Open
                Me.OERallaVikTabSharePointOpen.ScreenTip = DMFLanguageCentre.P15_Open
                Me.OERallaVikTabSharePointOpen.SuperTip = System.Windows.Application.Current.Resources("_DMF_OpenEmailMessage").ToString()

                ' Likewise, _MenuSaveMessages here differs from the _SaveMessage string on
                ' OESharePointSave.
                Me.OERallaVikTabSharePointSave.Caption = DMFLanguageCentre._MenuSaveMessages
                Me.OERallaVikTabSharePointSave.ScreenTip = DMFLanguageCentre._MenuSaveMessages
                Me.OERallaVikTabSharePointSave.SuperTip = System.Windows.Application.Current.Resources("_DMF_SaveEmailMessages").ToString()

                ' Both offline upload buttons are translated unconditionally. Only
                ' OERallaVikTabOfflineUpload can later be hidden, by
                ' DisableUploadEmailOfflineButton.
                Me.OERallaVikTabOfflineUpload.Caption = DMFLanguageCentre._MenuUploadOfflineMessages
                Me.OERallaVikTabOfflineUpload.ScreenTip = DMFLanguageCentre._MenuUploadOfflineMessages
                Me.OERallaVikTabOfflineUpload.SuperTip = System.Windows.Application.Current.Resources("_DMF_UploadOfflineEmails").ToString()

                Me.OERallaVikTabOfflineFileUpload.Caption = DMFLanguageCentre._DMF_UploadOfflineFiles
                Me.OERallaVikTabOfflineFileUpload.ScreenTip = DMFLanguageCentre._DMF_UploadOfflineFiles
                Me.OERallaVikTabOfflineFileUpload.SuperTip = System.Windows.Application.Current.Resources("_DMF_UploadOfflineFilesToSharePoint").ToString()

                ' The key is looked up exactly as written, with two underscores after _DMF. A
                ' resource entry spelled any other way would not match, and the ToString call
                ' would throw.
                Me.OERallaVikTabEmailFilingRulesGroup.Caption = System.Windows.Application.Current.Resources("_DMF__EmailFilingRules").ToString()

                ' These tab buttons are the visible counterparts of OERunReceivedRules and
                ' OERunSentRules and take the same three resource keys each.
                Me.OERallaVikTabRunReceivedRules.Caption = System.Windows.Application.Current.Resources("_DMF_RunReceivedRules").ToString()
                Me.OERallaVikTabRunReceivedRules.ScreenTip = System.Windows.Application.Current.Resources("_DMF_RunReceivedRules").ToString()
                Me.OERallaVikTabRunReceivedRules.SuperTip = System.Windows.Application.Current.Resources("_DMF_RunEmailFilingRules").ToString()

                Me.OERallaVikTabRunSentRules.Caption = System.Windows.Application.Current.Resources("_DMF_RunSentRules").ToString()
                Me.OERallaVikTabRunSentRules.ScreenTip = System.Windows.Application.Current.Resources("_DMF_RunSentRules").ToString()
                Me.OERallaVikTabRunSentRules.SuperTip = System.Windows.Application.Current.Resources("_DMF_RunEmailFilingRules").ToString()

                Me.OERallaVikTabSharePointRule.Caption = System.Windows.Application.Current.Resources("_DMF_ManageRules").ToString()
                Me.OERallaVikTabSharePointRule.ScreenTip = System.Windows.Application.Current.Resources("_DMF_ManageRules").ToString()
                Me.OERallaVikTabSharePointRule.SuperTip = System.Windows.Application.Current.Resources("_DMF_OpenEmailFilingRules").ToString()

                Me.OERallaVikTabToolsGroup.Caption = DMFLanguageCentre.P33_Tools
                Me.OERallaVikTabOptions.Caption = DMFLanguageCentre._Options
                Me.OERallaVikTabOptions.ScreenTip = DMFLanguageCentre._Options
                Me.OERallaVikTabOptions.SuperTip = System.Windows.Application.Current.Resources("_DMF_OpenOptions").ToString()

                ' All three strings for this button come from resources; no DMFLanguageCentre
                ' entry is involved.
                Me.OERallaVikTabMonitoredMailboxes.Caption = System.Windows.Application.Current.Resources("_DMF_MonitoredMailboxes").ToString()
                Me.OERallaVikTabMonitoredMailboxes.ScreenTip = System.Windows.Application.Current.Resources("_DMF_MonitoredMailboxes").ToString()
                Me.OERallaVikTabMonitoredMailboxes.SuperTip = System.Windows.Application.Current.Resources("_DMF_MonitoredMailboxesTooltip").ToString()

                Me.OERallaVikTabRefreshFavorites.Caption = DMFLanguageCentre._RefreshFavorites
                Me.OERallaVikTabRefreshFavorites.ScreenTip = DMFLanguageCentre._RefreshFavorites
                Me.OERallaVikTabRefreshFavorites.SuperTip = System.Windows.Application.Current.Resources("_DMF_RefreshFavoritesTreeView").ToString()

                ' The support group and its buttons take their text entirely from the resource
                ' dictionary.
                Me.OERallaVikTabSupportGroup.Caption = System.Windows.Application.Current.Resources("_DMF_Support").ToString()
                Me.OERallaVikTabTutorial.Caption = System.Windows.Application.Current.Resources("_DMF_HowTo").ToString()
                Me.OERallaVikTabTutorial.ScreenTip = System.Windows.Application.Current.Resources("_DMF_HowTo").ToString()
                Me.OERallaVikTabTutorial.SuperTip = System.Windows.Application.Current.Resources("_DMF_OpenHowTo").ToString()
                Me.OERallaVikTabFeedback.Caption = System.Windows.Application.Current.Resources("_DMF_Feedback").ToString()
                ' String.Format receives the resource objects without ToString and formats a
                ' Nothing argument as an empty string, so a missing key here gives text with a
                ' stray space instead of an exception. If _DMF_BrandNameLong held X and
                ' _DMF_Feedback held Y, the screen tip is "X Y". The super tip puts
                ' _DMF_ProvideFeedback first and the brand second.
                Me.OERallaVikTabFeedback.ScreenTip = String.Format("{0} {1}", System.Windows.Application.Current.Resources("_DMF_BrandNameLong"), System.Windows.Application.Current.Resources("_DMF_Feedback"))
                Me.OERallaVikTabFeedback.SuperTip = String.Format("{0} {1}", System.Windows.Application.Current.Resources("_DMF_ProvideFeedback"), System.Windows.Application.Current.Resources("_DMF_BrandNameLong"))
                Me.OERallaVikTabWhatsNew.Caption = System.Windows.Application.Current.Resources("_DMF_WhatsNew").ToString()
                ' ScreenTip and SuperTip receive the resource Object without ToString, relying on
                ' VB's implicit conversion to String. A missing key here therefore sets Nothing
                ' instead of throwing.
                Me.OERallaVikTabWhatsNew.ScreenTip = System.Windows.Application.Current.Resources("_DMF_WhatsNew")
                Me.OERallaVikTabWhatsNew.SuperTip = System.Windows.Application.Current.Resources("_DMF_OpenWhatsNew")
                ' Visibility follows the setting in both directions, unlike the offline-upload
                ' check further down, which can only hide its button.
                Me.OERallaVikTabWhatsNew.Visible = DMFSettings.Current.ShowWhatsNewButton.Value
                Me.OERallaVikTabSupport.Caption = System.Windows.Application.Current.Resources("_DMF_OpenHelpCentre").ToString()
                Me.OERallaVikTabSupport.ScreenTip = System.Windows.Application.Current.Resources("_DMF_OpenHelpCentre").ToString()
                Me.OERallaVikTabSupport.SuperTip = System.Windows.Application.Current.Resources("_DMF_OpenHelpCentreInBrowser").ToString()


                ' Message-window controls begin here. The dmfMailItem, dmfMessageTab and
                ' dmfMailInsert prefixes mark parallel sets that receive nearly the same strings,
                ' so a new or changed string usually has to be applied to all three sets.
                Me.dmfMailItemSaveAs.Caption = DMFLanguageCentre._RibbonSaveDraftMessage
                Me.dmfMailItemSaveAs.ScreenTip = DMFLanguageCentre._RibbonSaveDraftMessage
                Me.dmfMailItemSaveAs.SuperTip = System.Windows.Application.Current.Resources("_DMF_SaveDraftEmail").ToString()
                Me.dmfSaveAndSend.Caption = DMFLanguageCentre._RibbonSaveAndSend
                Me.dmfSaveAndSend.ScreenTip = DMFLanguageCentre._RibbonSaveAndSend
                Me.dmfSaveAndSend.SuperTip = System.Windows.Application.Current.Resources("_DMF_SendAndSaveTooltip").ToString()
                Me.dmfMailItemInsertAttachment.Caption = DMFLanguageCentre._RibbonFullInsertAttachment
                Me.dmfMailItemInsertAttachment.ScreenTip = DMFLanguageCentre._RibbonFullInsertAttachment
                Me.dmfMailItemInsertAttachment.SuperTip = System.Windows.Application.Current.Resources("_DMF_InsertFileAttachmentFromSharePoint").ToString()
                Me.dmfMailItemInsertLinkMenu.Caption = DMFLanguageCentre.P96_InsertLink
                Me.dmfMailItemInsertLinkMenu.ScreenTip = DMFLanguageCentre.P96_InsertLink
                Me.dmfMailItemInsertLinkMenu.SuperTip = System.Windows.Application.Current.Resources("_DMF_InsertLinkToFileOrLocation").ToString()
                ' For the link submenu items, the caption is a short resource string while the
                ' ScreenTip is the fuller DMFLanguageCentre._InsertLinkToAFile text.
                Me.dmfMailItemInsertLinkToFile.Caption = System.Windows.Application.Current.Resources("_DMF_ToFile").ToString()
                Me.dmfMailItemInsertLinkToFile.ScreenTip = DMFLanguageCentre._InsertLinkToAFile
                Me.dmfMailItemInsertLinkToFile.SuperTip = System.Windows.Application.Current.Resources("_DMF_InsertLinkToFileFromSharePoint").ToString()
                Me.dmfMailItemInsertLinkToLocation.Caption = System.Windows.Application.Current.Resources("_DMF_ToLocation").ToString()
                Me.dmfMailItemInsertLinkToLocation.ScreenTip = System.Windows.Application.Current.Resources("_DMF_InsertLinkToLocation").ToString()
                Me.dmfMailItemInsertLinkToLocation.SuperTip = System.Windows.Application.Current.Resources("_DMF_InsertLinkToLocationInSharePoint").ToString()
                Me.dmfNewMailInsertPicture.Caption = DMFLanguageCentre._RibbonFullInsertPicture
                Me.dmfNewMailInsertPicture.ScreenTip = DMFLanguageCentre._RibbonFullInsertPicture
                Me.dmfNewMailInsertPicture.SuperTip = System.Windows.Application.Current.Resources("_DMF_InsertImageFromSharePoint").ToString()
                Me.dmfNewMailInsertCorporateFilingTag.Caption = System.Windows.Application.Current.Resources("_DMF_InsertTag").ToString()
                Me.dmfNewMailInsertCorporateFilingTag.ScreenTip = System.Windows.Application.Current.Resources("_DMF_InsertTag").ToString()
                Me.dmfNewMailInsertCorporateFilingTag.SuperTip = System.Windows.Application.Current.Resources("_DMF_InsertTagTooltip").ToString()
                Me.dmfSaveOpenMessage.Caption = DMFLanguageCentre._RibbonMessageToSharePoint
                Me.dmfSaveOpenMessage.ScreenTip = DMFLanguageCentre._RibbonMessageToSharePoint
                Me.dmfSaveOpenMessage.SuperTip = System.Windows.Application.Current.Resources("_DMF_SaveSingleEmailMessage").ToString()
                Me.dmfSaveOpenMessageAttachments.Caption = DMFLanguageCentre._RibbonAttachmentToSharePoint
                Me.dmfSaveOpenMessageAttachments.ScreenTip = DMFLanguageCentre._RibbonAttachmentToSharePoint
                Me.dmfSaveOpenMessageAttachments.SuperTip = System.Windows.Application.Current.Resources("_DMF_SaveAttachmentsToSharePoint").ToString()
                ' These share resource keys with explorer controls: dmfSaveTagAndSave with
                ' OETagAndSaveMenu, dmfSaveShowTagLocation with OEShowTagLocation, and
                ' dmfOpenMessageSaveLocation's caption with btnContextMenuOpenMessageLocation.
                Me.dmfSaveTagAndSave.Caption = System.Windows.Application.Current.Resources("_DMF_TagAndSave").ToString()
                Me.dmfSaveTagAndSave.ScreenTip = System.Windows.Application.Current.Resources("_DMF_TagAndSave").ToString()
                Me.dmfSaveTagAndSave.SuperTip = System.Windows.Application.Current.Resources("_DMF_TagAndSaveTooltip").ToString()
                Me.dmfSaveShowTagLocation.Caption = System.Windows.Application.Current.Resources("_DMF_ShowTagLocation").ToString()
                Me.dmfSaveShowTagLocation.ScreenTip = System.Windows.Application.Current.Resources("_DMF_ShowTagLocation").ToString()
                Me.dmfSaveShowTagLocation.SuperTip = System.Windows.Application.Current.Resources("_DMF_ShowTagLocationTooltip").ToString()
                Me.dmfOpenMessageSaveLocation.Caption = System.Windows.Application.Current.Resources("_DMF_OpenMessageLocation").ToString()
                Me.dmfOpenMessageSaveLocation.ScreenTip = System.Windows.Application.Current.Resources("_DMF_OpenMessageLocation").ToString()
                Me.dmfOpenMessageSaveLocation.SuperTip = System.Windows.Application.Current.Resources("_DMF_OpenMessageLocationTooltip").ToString()

                Me.dmfMessageTabSaveAs.Caption = DMFLanguageCentre._RibbonSaveDraftMessage
                Me.dmfMessageTabSaveAs.ScreenTip = DMFLanguageCentre._RibbonSaveDraftMessage
                Me.dmfMessageTabSaveAs.SuperTip = System.Windows.Application.Current.Resources("_DMF_SaveDraftEmail").ToString()
                Me.dmfMessageTabSendAndSave.Caption = DMFLanguageCentre._RibbonSaveAndSend
                Me.dmfMessageTabSendAndSave.ScreenTip = DMFLanguageCentre._RibbonSaveAndSend
                Me.dmfMessageTabSendAndSave.SuperTip = System.Windows.Application.Current.Resources("_DMF_SendAndSaveTooltip").ToString()
                Me.dmfMessageTabInsertAttachment.Caption = DMFLanguageCentre._RibbonFullInsertAttachment
                Me.dmfMessageTabInsertAttachment.ScreenTip = DMFLanguageCentre._RibbonFullInsertAttachment
                ' This super tip uses _DMF_InsertAttachmentFromSharePoint, whereas
                ' dmfMailItemInsertAttachment and dmfMailInsertAttachment use
                ' _DMF_InsertFileAttachmentFromSharePoint. Both keys must exist in the resources.
                Me.dmfMessageTabInsertAttachment.SuperTip = System.Windows.Application.Current.Resources("_DMF_InsertAttachmentFromSharePoint").ToString()
                Me.dmfMessageTabInsertLinkMenu.Caption = DMFLanguageCentre.P96_InsertLink
                Me.dmfMessageTabInsertLinkMenu.ScreenTip = DMFLanguageCentre.P96_InsertLink
                Me.dmfMessageTabInsertLinkMenu.SuperTip = System.Windows.Application.Current.Resources("_DMF_InsertLinkToFileOrLocation").ToString()
                Me.dmfMessageTabInsertLinkToFile.Caption = System.Windows.Application.Current.Resources("_DMF_ToFile").ToString()
                Me.dmfMessageTabInsertLinkToFile.ScreenTip = DMFLanguageCentre._InsertLinkToAFile
                Me.dmfMessageTabInsertLinkToFile.SuperTip = System.Windows.Application.Current.Resources("_DMF_InsertLinkToFileFromSharePoint").ToString()
                Me.dmfMessageTabInsertLinkToLocation.Caption = System.Windows.Application.Current.Resources("_DMF_ToLocation").ToString()
                Me.dmfMessageTabInsertLinkToLocation.ScreenTip = System.Windows.Application.Current.Resources("_DMF_InsertLinkToLocation").ToString()
                Me.dmfMessageTabInsertLinkToLocation.SuperTip = System.Windows.Application.Current.Resources("_DMF_InsertLinkToLocationInSharePoint").ToString()
                Me.dmfMessageTabInsertPicture.Caption = DMFLanguageCentre._RibbonFullInsertPicture
                Me.dmfMessageTabInsertPicture.ScreenTip = DMFLanguageCentre._RibbonFullInsertPicture
                Me.dmfMessageTabInsertPicture.SuperTip = System.Windows.Application.Current.Resources("_DMF_InsertImageFromSharePoint").ToString()
                Me.dmfMessageTabInsertCorporateFilingTag.Caption = System.Windows.Application.Current.Resources("_DMF_InsertTag").ToString()
                Me.dmfMessageTabInsertCorporateFilingTag.ScreenTip = System.Windows.Application.Current.Resources("_DMF_InsertTag").ToString()
                Me.dmfMessageTabInsertCorporateFilingTag.SuperTip = System.Windows.Application.Current.Resources("_DMF_InsertTagTooltip").ToString()
                ' The dmfMailInsert set uses the shorter DMFLanguageCentre strings
                ' (_RibbonInsertAttachment, _RibbonInsertPicture and Link) where the other two
                ' sets use the _RibbonFull variants and P96_InsertLink. The dmfMailInsert menu
                ' itself gets only a caption.
                Me.dmfMailInsert.Caption = DMFLanguageCentre._Insert
                Me.dmfMailInsertAttachment.Caption = DMFLanguageCentre._RibbonInsertAttachment
                Me.dmfMailInsertAttachment.ScreenTip = DMFLanguageCentre._RibbonInsertAttachment
                Me.dmfMailInsertAttachment.SuperTip = System.Windows.Application.Current.Resources("_DMF_InsertFileAttachmentFromSharePoint").ToString()
                Me.dmfMailInsertPicture.Caption = DMFLanguageCentre._RibbonInsertPicture
                Me.dmfMailInsertPicture.ScreenTip = DMFLanguageCentre._RibbonInsertPicture
                Me.dmfMailInsertPicture.SuperTip = System.Windows.Application.Current.Resources("_DMF_InsertImageFromSharePoint").ToString()
                Me.dmfMailInsertLinkMenu.Caption = DMFLanguageCentre.Link
                Me.dmfMailInsertLinkMenu.ScreenTip = DMFLanguageCentre.Link
                Me.dmfMailInsertLinkMenu.SuperTip = System.Windows.Application.Current.Resources("_DMF_InsertLinkToFileOrLocation").ToString()
                Me.dmfMailInsertLinkToFile.Caption = System.Windows.Application.Current.Resources("_DMF_ToFile").ToString()
                Me.dmfMailInsertLinkToFile.ScreenTip = DMFLanguageCentre._InsertLinkToAFile
                Me.dmfMailInsertLinkToFile.SuperTip = System.Windows.Application.Current.Resources("_DMF_InsertLinkToFileFromSharePoint").ToString()
                Me.dmfMailInsertLinkToLocation.Caption = System.Windows.Application.Current.Resources("_DMF_ToLocation").ToString()
                Me.dmfMailInsertLinkToLocation.ScreenTip = System.Windows.Application.Current.Resources("_DMF_InsertLinkToLocation").ToString()
                Me.dmfMailInsertLinkToLocation.SuperTip = System.Windows.Application.Current.Resources("_DMF_InsertLinkToLocationInSharePoint").ToString()

                ' This only ever hides the button. When the setting is False, the button keeps its
                ' designer visibility. OERallaVikTabOfflineFileUpload is not affected by this
                ' setting.
                If DMFSettings.Current.DisableUploadEmailOfflineButton.Value = True Then
                    OERallaVikTabOfflineUpload.Visible = False
                End If

                ' Both preview-pane buttons are translated first; the block below then decides
                ' which one is shown.
                Me.OEShowPreviewPaneButton.Caption = DMFLanguageCentre._ShowPreviewPane
                Me.OEShowPreviewPaneButton.ScreenTip = DMFLanguageCentre._ShowPreviewPane
                Me.OEHidePreviewPane.Caption = DMFLanguageCentre._HidePreviewPane
                Me.OEHidePreviewPane.ScreenTip = DMFLanguageCentre._HidePreviewPane
                ' Exactly one of the pair ends up visible. With DisableOutlookPreview True, the
                ' Show button is visible and the Hide button is hidden; with False, the reverse.
                If DMFSettings.Current.DisableOutlookPreview.Value = True Then
                    Me.OEShowPreviewPaneButton.Visible = True
                    Me.OEHidePreviewPane.Visible = False
                Else
                    Me.OEShowPreviewPaneButton.Visible = False
                    Me.OEHidePreviewPane.Visible = True
                End If

                ' telemetry tracking
                Dim telemetryProperties = New Dictionary(Of String, String) From {
                    {"Outlook version", Trace.GetProcessVersionWithBitness(Diagnostics.Process.GetCurrentProcess.ProcessName)}
                }

                ' Reached only if every step above succeeded, so no OutlookStart event is sent
                ' after a failed startup step. The single property holds the Outlook version with
                ' bitness, looked up through the current process name by
                ' Trace.GetProcessVersionWithBitness.
                RallaVik.DMF.ServiceProxy.TelemetryServiceClient.TrackEventWithProperties("OutlookStart", telemetryProperties)

            Catch ex As Exception
                ' The exception is logged with its full ToString text, including the stack trace,
                ' and is not rethrown. Outlook keeps running with whichever controls were updated
                ' before the failure. This entry is tagged AddinModule_Startup while the earlier
                ' markers say ThisAddIn_Startup, so search for both when reading the log.
                Trace.WriteError("AddinModule_Startup" & Environment.NewLine & ex.ToString)
            End Try
        End Sub

#End Region

    End Class
End Namespace
