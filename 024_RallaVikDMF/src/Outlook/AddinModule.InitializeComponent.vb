Imports AddinExpress.MSO
Imports AddinExpress.OL
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core


Namespace Outlook
	Partial Public Class AddinModule
		Inherits AddinExpress.MSO.ADXAddinModule


#Region "Add-in Express automatic code"

	'Required by Add-in Express
    Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AddinModule))
		Me.adxOutlookEvents = New AddinExpress.MSO.ADXOutlookAppEvents(Me.components)
		Me.DMFOutlookFormsManager = New AddinExpress.OL.ADXOlFormsManager(Me.components)
		Me.frmDMFMySharePoint = New AddinExpress.OL.ADXOlFormsCollectionItem(Me.components)
		Me.DMFContextMenu = New AddinExpress.MSO.ADXContextMenu(Me.components)
		Me.btnDMFSaveToSharePoint = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
		Me.OERallaVikTab = New AddinExpress.MSO.ADXRibbonTab(Me.components)
		Me.OERallaVikTabActionsGroup = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
		Me.OERallaVikTabEmailFilingRulesGroup = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
		Me.OERallaVikTabSharePointOpen = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.OERallaVikTabSharePointSave = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.OERallaVikTabOfflineUpload = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.OERallaVikTabOfflineFileUpload = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.OERallaVikTabRunReceivedRules = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.OERallaVikTabRunSentRules = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.OERallaVikTabToolsGroup = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
		Me.OERallaVikTabOptions = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.OERallaVikTabSharePointRule = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.OERallaVikTabMonitoredMailboxes = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.OERallaVikTabRefreshFavorites = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.OERallaVikTabSupportGroup = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
		Me.OERallaVikTabSupport = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.OERallaVikTabTutorial = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.OERallaVikTabFeedback = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.OERallaVikTabWhatsNew = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.OETabMail = New AddinExpress.MSO.ADXRibbonTab(Me.components)
		Me.OERallaVikGroup = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
		Me.OESharePointOpen = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.OESharePointSave = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.OEAddToFavorites = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.OETagAndSaveMenu = New AddinExpress.MSO.ADXRibbonMenu(Me.components)
		Me.OEShowTagLocation = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.OERunRulesMenu = New AddinExpress.MSO.ADXRibbonMenu(Me.components)
		Me.OERunReceivedRules = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.OERunSentRules = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.btnRunReceivedRules = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.btnRunSentRules = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.OELibraryViewsLabel = New AddinExpress.MSO.ADXRibbonMenu(Me.components)
		Me.OEDmfResetColumns = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.OEShowPreviewPaneButton = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.OEHidePreviewPane = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.OELibraryViews = New AddinExpress.MSO.ADXRibbonDropDown(Me.components)
		Me.OELibraryFilterMenu = New AddinExpress.MSO.ADXRibbonMenu(Me.components)
		Me.dmfMailItemRibbon = New AddinExpress.MSO.ADXRibbonTab(Me.components)
		Me.MailComposeRallaVikGroup = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
		Me.dmfMailItemSaveAs = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.dmfSaveAndSend = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.dmfMailItemInsertLinkMenu = New AddinExpress.MSO.ADXRibbonMenu(Me.components)
		Me.dmfMailItemInsertLinkToFile = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.dmfMailItemInsertLinkToLocation = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.dmfMailItemInsertAttachment = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.dmfNewMailInsertPicture = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.dmfNewMailInsertCorporateFilingTag = New AddinExpress.MSO.ADXRibbonMenu(Me.components)
		Me.dmfReadMailRibbon = New AddinExpress.MSO.ADXRibbonTab(Me.components)
		Me.MailReadRallaVikGroup = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
		Me.dmfSaveOpenMessage = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.dmfSaveOpenMessageAttachments = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.dmfSaveTagAndSave = New AddinExpress.MSO.ADXRibbonMenu(Me.components)
		Me.dmfSaveShowTagLocation = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.dmfOpenMessageSaveLocation = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.dmfMailInsert = New AddinExpress.MSO.ADXRibbonTab(Me.components)
		Me.dmfMailInsertGroup = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
		Me.dmfMailInsertAttachment = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.dmfMailInsertLinkMenu = New AddinExpress.MSO.ADXRibbonMenu(Me.components)
		Me.dmfMailInsertLinkToFile = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.dmfMailInsertLinkToLocation = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.dmfMailInsertPicture = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.DeleteFolderRibbonCommand = New AddinExpress.MSO.ADXRibbonCommand(Me.components)
		Me.MoveFolderRibbonCommand = New AddinExpress.MSO.ADXRibbonCommand(Me.components)
		Me.CopyFolderRibbonCommand = New AddinExpress.MSO.ADXRibbonCommand(Me.components)
		Me.NewFolderRibbonCommand = New AddinExpress.MSO.ADXRibbonCommand(Me.components)
		Me.RenameFolderRibbonCommand = New AddinExpress.MSO.ADXRibbonCommand(Me.components)
		Me.CopyShortCut = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
		Me.CutShortCut = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
		Me.PasteShortcut = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
		Me.RefreshShortCut = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
		Me.DMFMultipleItemsContextRibbonMenu = New AddinExpress.MSO.ADXRibbonContextMenu(Me.components)
		Me.DMFMailItemContextRibbonMenu = New AddinExpress.MSO.ADXRibbonContextMenu(Me.components)
		Me.btnContextMenuSaveToSharePoint = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.btnContextMenuSaveToSharePointMailItem = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.btnContextMenuOpenMessageLocation = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.OERallaVikMessageTab = New AddinExpress.MSO.ADXRibbonTab(Me.components)
		Me.dmfMessageTabSharePointGroup = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
		Me.dmfMessageTabSaveAs = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.dmfMessageTabSendAndSave = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.dmfMessageTabInsertAttachment = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.dmfMessageTabInsertLinkMenu = New AddinExpress.MSO.ADXRibbonMenu(Me.components)
		Me.dmfMessageTabInsertLinkToFile = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.dmfMessageTabInsertLinkToLocation = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.dmfMessageTabInsertPicture = New AddinExpress.MSO.ADXRibbonButton(Me.components)
		Me.dmfMessageTabInsertCorporateFilingTag = New AddinExpress.MSO.ADXRibbonMenu(Me.components)
		Me.DMFOutlookFormsManager.SetOwner(Me)
		Me.DMFContextMenu.CommandBarName = "Context Menu"
		Me.DMFContextMenu.CommandBarTag = "59a30a28-7cdf-4080-b80c-56eae0623be2"
		Me.DMFContextMenu.Controls.Add(Me.btnDMFSaveToSharePoint)
		Me.DMFContextMenu.SupportedApp = AddinExpress.MSO.ADXOfficeHostApp.ohaOutlook
		Me.DMFContextMenu.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaOutlook
		Me.DMFContextMenu.UpdateCounter = 6
		Me.btnDMFSaveToSharePoint.Caption = "Save Message to SharePoint"
		Me.btnDMFSaveToSharePoint.ControlTag = "8dac3881-a921-48d4-9807-140637ebd2f3"
		Me.btnDMFSaveToSharePoint.FaceID = 3122
		Me.btnDMFSaveToSharePoint.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.btnDMFSaveToSharePoint.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
		Me.btnDMFSaveToSharePoint.Temporary = True
		Me.btnDMFSaveToSharePoint.UpdateCounter = 9
		Me.OERallaVikTab.Caption = "RallaVik"
		Me.OERallaVikTab.Controls.Add(Me.OERallaVikTabActionsGroup)
		Me.OERallaVikTab.Controls.Add(Me.OERallaVikTabEmailFilingRulesGroup)
		Me.OERallaVikTab.Controls.Add(Me.OERallaVikTabToolsGroup)
		Me.OERallaVikTab.Controls.Add(Me.OERallaVikTabSupportGroup)
		Me.OERallaVikTab.Id = "OERallaVikTab"
		Me.OERallaVikTab.InsertAfterIdMso = "TabView"
		Me.OERallaVikTab.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.OERallaVikTab.Shared = True
		Me.OERallaVikTabActionsGroup.AutoScale = True
		Me.OERallaVikTabActionsGroup.Caption = "Actions"
		Me.OERallaVikTabActionsGroup.Controls.Add(Me.OERallaVikTabSharePointOpen)
		Me.OERallaVikTabActionsGroup.Controls.Add(Me.OERallaVikTabSharePointSave)
		Me.OERallaVikTabActionsGroup.Controls.Add(Me.OERallaVikTabOfflineUpload)
		Me.OERallaVikTabActionsGroup.Controls.Add(Me.OERallaVikTabOfflineFileUpload)
		Me.OERallaVikTabActionsGroup.Id = "OERallaVikTabActionsGroup"
		Me.OERallaVikTabActionsGroup.ImageMso = "FileOpen"
		Me.OERallaVikTabActionsGroup.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.OERallaVikTabActionsGroup.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.OERallaVikTabActionsGroup.Shared = True
		Me.OERallaVikTabSharePointOpen.Caption = "&Open..."
		Me.OERallaVikTabSharePointOpen.Id = "OERallaVikTabSharePointOpen"
		Me.OERallaVikTabSharePointOpen.ImageMso = "FileOpen"
		Me.OERallaVikTabSharePointOpen.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.OERallaVikTabSharePointOpen.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.OERallaVikTabSharePointOpen.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
		Me.OERallaVikTabSharePointSave.Caption = "&Save Message(s)..."
		Me.OERallaVikTabSharePointSave.Id = "OERallaVikTabSharePointSave"
		Me.OERallaVikTabSharePointSave.ImageMso = "FileSave"
		Me.OERallaVikTabSharePointSave.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.OERallaVikTabSharePointSave.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.OERallaVikTabSharePointSave.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
		Me.OERallaVikTabOfflineUpload.Caption = "&Upload Offline Emails..."
		Me.OERallaVikTabOfflineUpload.Id = "OERallaVikTabOfflineUpload"
		Me.OERallaVikTabOfflineUpload.ImageMso = "EmailPublish"
		Me.OERallaVikTabOfflineUpload.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.OERallaVikTabOfflineUpload.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.OERallaVikTabOfflineFileUpload.Caption = "&Upload Offline Files..."
		Me.OERallaVikTabOfflineFileUpload.Id = "OERallaVikTabOfflineFileUpload"
		Me.OERallaVikTabOfflineFileUpload.ImageMso = "RecurrenceEdit"
		Me.OERallaVikTabOfflineFileUpload.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.OERallaVikTabOfflineFileUpload.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.OERallaVikTabEmailFilingRulesGroup.AutoScale = True
		Me.OERallaVikTabEmailFilingRulesGroup.Caption = "&Email Filing Rules"
		Me.OERallaVikTabEmailFilingRulesGroup.Controls.Add(Me.OERallaVikTabSharePointRule)
		Me.OERallaVikTabEmailFilingRulesGroup.Controls.Add(Me.OERallaVikTabRunReceivedRules)
		Me.OERallaVikTabEmailFilingRulesGroup.Controls.Add(Me.OERallaVikTabRunSentRules)
		Me.OERallaVikTabEmailFilingRulesGroup.Controls.Add(Me.OERallaVikTabMonitoredMailboxes)
		Me.OERallaVikTabEmailFilingRulesGroup.Id = "OERallaVikTabEmailFilingRulesGroup"
		Me.OERallaVikTabEmailFilingRulesGroup.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.OERallaVikTabEmailFilingRulesGroup.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.OERallaVikTabEmailFilingRulesGroup.Shared = True
		Me.OERallaVikTabRunReceivedRules.Caption = "&Run Received Rules"
		Me.OERallaVikTabRunReceivedRules.Id = "OERallaVikTabRunReceivedRules"
		Me.OERallaVikTabRunReceivedRules.ImageMso = "RunRulesNow"
		Me.OERallaVikTabRunReceivedRules.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.OERallaVikTabRunReceivedRules.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.OERallaVikTabRunSentRules.Caption = "&Run Sent Rules"
		Me.OERallaVikTabRunSentRules.Id = "OERallaVikTabRunSentRules"
		Me.OERallaVikTabRunSentRules.ImageMso = "RunRulesNow"
		Me.OERallaVikTabRunSentRules.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.OERallaVikTabRunSentRules.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.OERallaVikTabSharePointRule.Caption = "&Email Filing Rules"
		Me.OERallaVikTabSharePointRule.Id = "OERallaVikTabSharePointSentEmailRules"
		Me.OERallaVikTabSharePointRule.ImageMso = "CreateMailRule"
		Me.OERallaVikTabSharePointRule.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.OERallaVikTabSharePointRule.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.OERallaVikTabSharePointRule.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
		Me.OERallaVikTabToolsGroup.AutoScale = True
		Me.OERallaVikTabToolsGroup.Caption = "Tools"
		Me.OERallaVikTabToolsGroup.Controls.Add(Me.OERallaVikTabOptions)
		Me.OERallaVikTabToolsGroup.Controls.Add(Me.OERallaVikTabRefreshFavorites)
		Me.OERallaVikTabToolsGroup.Id = "OERallaVikTabToolsGroup"
		Me.OERallaVikTabToolsGroup.ImageMso = "ApplicationOptionsDialog"
		Me.OERallaVikTabToolsGroup.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.OERallaVikTabToolsGroup.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.OERallaVikTabToolsGroup.Shared = True
		Me.OERallaVikTabOptions.Caption = "Options"
		Me.OERallaVikTabOptions.Id = "OERallaVikTabOptions"
		Me.OERallaVikTabOptions.ImageMso = "ApplicationOptionsDialog"
		Me.OERallaVikTabOptions.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.OERallaVikTabOptions.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.OERallaVikTabOptions.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
		Me.OERallaVikTabMonitoredMailboxes.Caption = "Monitored Mailboxes"
		Me.OERallaVikTabMonitoredMailboxes.Id = "OERallaVikTabMonitoredMailboxes"
		Me.OERallaVikTabMonitoredMailboxes.ImageMso = "WatchWindow"
		Me.OERallaVikTabMonitoredMailboxes.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.OERallaVikTabMonitoredMailboxes.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.OERallaVikTabRefreshFavorites.Caption = "Refresh Favorites"
		Me.OERallaVikTabRefreshFavorites.Id = "OERallaVikTabRefreshFavorites"
		Me.OERallaVikTabRefreshFavorites.ImageMso = "UpdateFolder"
		Me.OERallaVikTabRefreshFavorites.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.OERallaVikTabRefreshFavorites.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.OERallaVikTabRefreshFavorites.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
		Me.OERallaVikTabSupportGroup.Caption = "Support"
		Me.OERallaVikTabSupportGroup.Controls.Add(Me.OERallaVikTabSupport)
		Me.OERallaVikTabSupportGroup.Controls.Add(Me.OERallaVikTabTutorial)
		Me.OERallaVikTabSupportGroup.Controls.Add(Me.OERallaVikTabFeedback)
		Me.OERallaVikTabSupportGroup.Controls.Add(Me.OERallaVikTabWhatsNew)
		Me.OERallaVikTabSupportGroup.Id = "OERallaVikTabSupportGroup"
		Me.OERallaVikTabSupportGroup.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.OERallaVikTabSupportGroup.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.OERallaVikTabSupportGroup.Shared = True
		Me.OERallaVikTabSupport.Caption = "&Open Help Centre"
		Me.OERallaVikTabSupport.Id = "OERallaVikTabContactUs"
		Me.OERallaVikTabSupport.ImageMso = "Help"
		Me.OERallaVikTabSupport.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.OERallaVikTabSupport.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.OERallaVikTabSupport.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
		Me.OERallaVikTabTutorial.Caption = "Tutorial"
		Me.OERallaVikTabTutorial.Id = "OERallaVikTabTutorial"
		Me.OERallaVikTabTutorial.ImageMso = "GroupDocumentViews"
		Me.OERallaVikTabTutorial.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.OERallaVikTabTutorial.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.OERallaVikTabTutorial.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
		Me.OERallaVikTabFeedback.Caption = "Feedback"
		Me.OERallaVikTabFeedback.Id = "OERallaVikTabFeedback"
		Me.OERallaVikTabFeedback.ImageMso = "OfficeFeedbackIcon"
		Me.OERallaVikTabFeedback.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.OERallaVikTabFeedback.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.OERallaVikTabFeedback.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
		Me.OERallaVikTabWhatsNew.Caption = "What's New"
		Me.OERallaVikTabWhatsNew.Id = "OERallaVikTabWhatsNew"
		Me.OERallaVikTabWhatsNew.ImageMso = "WhatsNewRecentUpdates"
		Me.OERallaVikTabWhatsNew.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.OERallaVikTabWhatsNew.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.OERallaVikTabWhatsNew.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
		Me.OETabMail.Caption = "RallaVik"
		Me.OETabMail.Controls.Add(Me.OERallaVikGroup)
		Me.OETabMail.Id = "adxRibbonTab_9ceaa919e97e401e8f514613ec10bd1a"
		Me.OETabMail.IdMso = "TabMail"
		Me.OETabMail.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.OERallaVikGroup.Caption = "RallaVik"
		Me.OERallaVikGroup.Controls.Add(Me.OESharePointOpen)
		Me.OERallaVikGroup.Controls.Add(Me.OESharePointSave)
		Me.OERallaVikGroup.Controls.Add(Me.OEAddToFavorites)
		Me.OERallaVikGroup.Controls.Add(Me.OETagAndSaveMenu)
		Me.OERallaVikGroup.Controls.Add(Me.OEShowTagLocation)
		Me.OERallaVikGroup.Controls.Add(Me.OERunReceivedRules)
		Me.OERallaVikGroup.Controls.Add(Me.OERunSentRules)
		Me.OERallaVikGroup.Controls.Add(Me.OERunRulesMenu)
		Me.OERallaVikGroup.Id = "adxRibbonGroup_9f1cca0640d64656beeb16d4578b1e08"
		Me.OERallaVikGroup.ImageMso = "OpenSubsite"
		Me.OERallaVikGroup.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.OERallaVikGroup.InsertAfterIdMso = "GroupQuickSteps"
		Me.OERallaVikGroup.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.OESharePointOpen.Caption = "Open"
		Me.OESharePointOpen.Id = "DMFOpenMessage"
		Me.OESharePointOpen.ImageMso = "FileOpen"
		Me.OESharePointOpen.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.OESharePointOpen.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.OESharePointSave.Caption = "Save Message(s)"
		Me.OESharePointSave.Id = "OESharePointSave"
		Me.OESharePointSave.ImageMso = "FileSave"
		Me.OESharePointSave.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.OESharePointSave.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.OEAddToFavorites.Caption = "Add to Favorites"
		Me.OEAddToFavorites.Id = "OEAddToFavorites"
		Me.OEAddToFavorites.ImageMso = "AddFolderToFavorites"
		Me.OEAddToFavorites.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.OEAddToFavorites.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.OETagAndSaveMenu.Caption = "Tag and Save"
		Me.OETagAndSaveMenu.Dynamic = True
		Me.OETagAndSaveMenu.Id = "OETagAndSaveMenu"
		Me.OETagAndSaveMenu.ImageMso = "DataGraphicIconSet"
		Me.OETagAndSaveMenu.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.OETagAndSaveMenu.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.OEShowTagLocation.Caption = "Show Tag Location"
		Me.OEShowTagLocation.Id = "OEShowTagLocation"
		Me.OEShowTagLocation.ImageMso = "GroupOrganizationChartSelect"
		Me.OEShowTagLocation.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.OEShowTagLocation.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.OERunRulesMenu.Caption = "Run Filing Rules Menu"
		Me.OERunRulesMenu.Id = "OERunRulesMenu"
		Me.OERunRulesMenu.ImageMso = "RunRulesNow"
		Me.OERunRulesMenu.Controls.Add(Me.btnRunReceivedRules)
		Me.OERunRulesMenu.Controls.Add(Me.btnRunSentRules)
		Me.OERunRulesMenu.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.OERunRulesMenu.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.btnRunReceivedRules.Caption = "&Run Received Rules"
		Me.btnRunReceivedRules.Id = "btnRunReceivedRules"
		Me.btnRunReceivedRules.ImageMso = "RunRulesNow"
		Me.btnRunReceivedRules.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.btnRunReceivedRules.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.btnRunSentRules.Caption = "&Run Sent Rules"
		Me.btnRunSentRules.Id = "btnRunSentRules"
		Me.btnRunSentRules.ImageMso = "RunRulesNow"
		Me.btnRunSentRules.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.btnRunSentRules.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.OERunReceivedRules.Caption = "&Run Received Rules"
		Me.OERunReceivedRules.Id = "OERunReceivedRules"
		Me.OERunReceivedRules.ImageMso = "RunRulesNow"
		Me.OERunReceivedRules.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.OERunReceivedRules.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.OERunSentRules.Caption = "&Run Sent Rules"
		Me.OERunSentRules.Id = "OERunSentRules"
		Me.OERunSentRules.ImageMso = "RunRulesNow"
		Me.OERunSentRules.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.OERunSentRules.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.OELibraryViewsLabel.Id = "adxRibbonMenu_68ca101b84e24248b4fe5f7e0cee5735"
		Me.OELibraryViewsLabel.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.OELibraryViewsLabel.Ribbons = CType(63895502851, AddinExpress.MSO.ADXRibbons)
		Me.OEDmfResetColumns.Id = "adxRibbonButton_e12bbb1f2bf047bdbca4a73a3e76f6d1"
		Me.OEDmfResetColumns.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.OEDmfResetColumns.Ribbons = CType(63895502851, AddinExpress.MSO.ADXRibbons)
		Me.OEShowPreviewPaneButton.Id = "adxRibbonButton_71700bfe1f314ab0abd1834741280cd0"
		Me.OEShowPreviewPaneButton.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.OEShowPreviewPaneButton.Ribbons = CType(63895502851, AddinExpress.MSO.ADXRibbons)
		Me.OEHidePreviewPane.Id = "adxRibbonButton_e22bf1a0e4bb4fe28d42d106c1b11d6d"
		Me.OEHidePreviewPane.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.OEHidePreviewPane.Ribbons = CType(63895502851, AddinExpress.MSO.ADXRibbons)
		CType(Me.OELibraryViews, AddinExpress.MSO.ADXRibbonCustomDropDown).Id = "adxRibbonDropDown_926c33784f4a436ba0a2c988b538761e"
		CType(Me.OELibraryViews, AddinExpress.MSO.ADXRibbonCustomDropDown).ImageTransparentColor = System.Drawing.Color.Transparent
		CType(Me.OELibraryViews, AddinExpress.MSO.ADXRibbonCustomDropDown).Ribbons = CType(63895502851, AddinExpress.MSO.ADXRibbons)
		Me.OELibraryFilterMenu.Id = "adxRibbonMenu_961640c9413a4e4582dadb2cb5da2c53"
		Me.OELibraryFilterMenu.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.OELibraryFilterMenu.Ribbons = CType(63895502851, AddinExpress.MSO.ADXRibbons)
		Me.dmfMailItemRibbon.Caption = "RallaVik"
		Me.dmfMailItemRibbon.Controls.Add(Me.MailComposeRallaVikGroup)
		Me.dmfMailItemRibbon.Id = "dmfMailItemRibbon"
		Me.dmfMailItemRibbon.IdMso = "TabNewMailMessage"
		Me.dmfMailItemRibbon.Ribbons = CType(10, AddinExpress.MSO.ADXRibbons)
		Me.MailComposeRallaVikGroup.AutoScale = True
		Me.MailComposeRallaVikGroup.Caption = "RallaVik"
		Me.MailComposeRallaVikGroup.Controls.Add(Me.dmfMailItemSaveAs)
		Me.MailComposeRallaVikGroup.Controls.Add(Me.dmfSaveAndSend)
		Me.MailComposeRallaVikGroup.Controls.Add(Me.dmfMailItemInsertAttachment)
		Me.MailComposeRallaVikGroup.Controls.Add(Me.dmfMailItemInsertLinkMenu)
		Me.MailComposeRallaVikGroup.Controls.Add(Me.dmfNewMailInsertPicture)
		Me.MailComposeRallaVikGroup.Controls.Add(Me.dmfNewMailInsertCorporateFilingTag)
		Me.MailComposeRallaVikGroup.Id = "dmfMailItemSharePointGroup"
		Me.MailComposeRallaVikGroup.ImageMso = "OpenSubsite"
		Me.MailComposeRallaVikGroup.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.MailComposeRallaVikGroup.InsertAfterIdMso = "GroupNames"
		Me.MailComposeRallaVikGroup.Ribbons = CType(10, AddinExpress.MSO.ADXRibbons)
		Me.dmfMailItemSaveAs.Caption = "Save Draft Message"
		Me.dmfMailItemSaveAs.Description = "Save current item to SharePoint"
		Me.dmfMailItemSaveAs.Id = "dmfMailItemSaveAs"
		Me.dmfMailItemSaveAs.ImageMso = "FileSave"
		Me.dmfMailItemSaveAs.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.dmfMailItemSaveAs.Ribbons = CType(10, AddinExpress.MSO.ADXRibbons)
		Me.dmfMailItemSaveAs.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
		Me.dmfSaveAndSend.Caption = "Send and Save"
		Me.dmfSaveAndSend.Id = "dmfSaveAndSend"
		Me.dmfSaveAndSend.ImageMso = "SaveSentItemsMenu"
		Me.dmfSaveAndSend.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.dmfSaveAndSend.Ribbons = CType(10, AddinExpress.MSO.ADXRibbons)
		Me.dmfSaveAndSend.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
		Me.dmfMailItemInsertAttachment.Caption = "Insert Attachment"
		Me.dmfMailItemInsertAttachment.Id = "dmfMailItemInsertAttachment"
		Me.dmfMailItemInsertAttachment.ImageMso = "AttachFile"
		Me.dmfMailItemInsertAttachment.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.dmfMailItemInsertAttachment.Ribbons = CType(10, AddinExpress.MSO.ADXRibbons)
		Me.dmfMailItemInsertAttachment.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
		Me.dmfMailItemInsertLinkMenu.Caption = "Insert Link"
		Me.dmfMailItemInsertLinkMenu.Id = "dmfMailItemInsertLinkMenu"
		Me.dmfMailItemInsertLinkMenu.ImageMso = "HyperlinkInsert"
		Me.dmfMailItemInsertLinkMenu.Controls.Add(Me.dmfMailItemInsertLinkToFile)
		Me.dmfMailItemInsertLinkMenu.Controls.Add(Me.dmfMailItemInsertLinkToLocation)
		Me.dmfMailItemInsertLinkMenu.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.dmfMailItemInsertLinkMenu.Ribbons = CType(10, AddinExpress.MSO.ADXRibbons)
		Me.dmfMailItemInsertLinkMenu.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
		Me.dmfMailItemInsertLinkToFile.Caption = "Insert Link to File"
		Me.dmfMailItemInsertLinkToFile.Id = "dmfMailItemInsertLinkToFile"
		Me.dmfMailItemInsertLinkToFile.ImageMso = "FileNew"
		Me.dmfMailItemInsertLinkToFile.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.dmfMailItemInsertLinkToFile.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
		Me.dmfMailItemInsertLinkToLocation.Caption = "Insert Link to Location"
		Me.dmfMailItemInsertLinkToLocation.Id = "dmfMailItemInsertLinkToLocation"
		Me.dmfMailItemInsertLinkToLocation.ImageMso = "OpenFolder"
		Me.dmfMailItemInsertLinkToLocation.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.dmfMailItemInsertLinkToLocation.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
		Me.dmfNewMailInsertPicture.Caption = "Insert Picture"
		Me.dmfNewMailInsertPicture.Id = "dmfNewMailInsertPicture"
		Me.dmfNewMailInsertPicture.ImageMso = "PictureInsertFromFile"
		Me.dmfNewMailInsertPicture.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.dmfNewMailInsertPicture.Ribbons = CType(10, AddinExpress.MSO.ADXRibbons)
		Me.dmfNewMailInsertPicture.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
		Me.dmfNewMailInsertCorporateFilingTag.Caption = "Insert Tag"
		Me.dmfNewMailInsertCorporateFilingTag.Dynamic = True
		Me.dmfNewMailInsertCorporateFilingTag.Id = "dmfNewMailInsertCorporateFilingTag"
		Me.dmfNewMailInsertCorporateFilingTag.ImageMso = "DataGraphicIconSet"
		Me.dmfNewMailInsertCorporateFilingTag.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.dmfNewMailInsertCorporateFilingTag.Ribbons = CType(10, AddinExpress.MSO.ADXRibbons)
		Me.dmfNewMailInsertCorporateFilingTag.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
		Me.dmfReadMailRibbon.Caption = "RallaVik"
		Me.dmfReadMailRibbon.Controls.Add(Me.MailReadRallaVikGroup)
		Me.dmfReadMailRibbon.Id = "dmfReadMailRibbon"
		Me.dmfReadMailRibbon.IdMso = "TabReadMessage"
		Me.dmfReadMailRibbon.Ribbons = CType(1, AddinExpress.MSO.ADXRibbons)
		Me.MailReadRallaVikGroup.AutoScale = True
		Me.MailReadRallaVikGroup.Caption = "RallaVik"
		Me.MailReadRallaVikGroup.Controls.Add(Me.dmfSaveOpenMessage)
		Me.MailReadRallaVikGroup.Controls.Add(Me.dmfSaveOpenMessageAttachments)
		Me.MailReadRallaVikGroup.Controls.Add(Me.dmfOpenMessageSaveLocation)
		Me.MailReadRallaVikGroup.Controls.Add(Me.dmfSaveTagAndSave)
		Me.MailReadRallaVikGroup.Controls.Add(Me.dmfSaveShowTagLocation)
		Me.MailReadRallaVikGroup.Id = "dmfReadMailTabGroup"
		Me.MailReadRallaVikGroup.ImageMso = "OpenSubsite"
		Me.MailReadRallaVikGroup.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.MailReadRallaVikGroup.InsertAfterIdMso = "GroupRespond"
		Me.MailReadRallaVikGroup.Ribbons = CType(1, AddinExpress.MSO.ADXRibbons)
		Me.dmfSaveOpenMessage.Caption = "Save Message"
		Me.dmfSaveOpenMessage.Id = "dmfSaveOpenMessage"
		Me.dmfSaveOpenMessage.ImageMso = "FileSave"
		Me.dmfSaveOpenMessage.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.dmfSaveOpenMessage.Ribbons = CType(1, AddinExpress.MSO.ADXRibbons)
		Me.dmfSaveOpenMessage.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
		Me.dmfSaveOpenMessageAttachments.Caption = "Save Attachments"
		Me.dmfSaveOpenMessageAttachments.Description = "Save Attachments to SharePoint"
		Me.dmfSaveOpenMessageAttachments.Id = "dmfSaveOpenMessageAttachments"
		Me.dmfSaveOpenMessageAttachments.ImageMso = "SaveAttachments"
		Me.dmfSaveOpenMessageAttachments.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.dmfSaveOpenMessageAttachments.Ribbons = CType(1, AddinExpress.MSO.ADXRibbons)
		Me.dmfSaveOpenMessageAttachments.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
		Me.dmfOpenMessageSaveLocation.Caption = "&Open Message Location"
		Me.dmfOpenMessageSaveLocation.Id = "dmfOpenMessageSaveLocation"
		Me.dmfOpenMessageSaveLocation.ImageMso = "FileOpen"
		Me.dmfOpenMessageSaveLocation.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.dmfOpenMessageSaveLocation.Ribbons = CType(1, AddinExpress.MSO.ADXRibbons)
		Me.dmfOpenMessageSaveLocation.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
		Me.dmfSaveTagAndSave.Caption = "Tag and Save"
		Me.dmfSaveTagAndSave.Dynamic = True
		Me.dmfSaveTagAndSave.Id = "dmfSaveTagAndSave"
		Me.dmfSaveTagAndSave.ImageMso = "DataGraphicIconSet"
		Me.dmfSaveTagAndSave.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.dmfSaveTagAndSave.Ribbons = CType(1, AddinExpress.MSO.ADXRibbons)
		Me.dmfSaveTagAndSave.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
		Me.dmfSaveShowTagLocation.Caption = "Show Tag Location"
		Me.dmfSaveShowTagLocation.Id = "dmfSaveShowTagLocation"
		Me.dmfSaveShowTagLocation.ImageMso = "GroupOrganizationChartSelect"
		Me.dmfSaveShowTagLocation.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.dmfSaveShowTagLocation.Ribbons = CType(1, AddinExpress.MSO.ADXRibbons)
		Me.dmfSaveShowTagLocation.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
		Me.dmfMailInsert.Caption = "Insert"
		Me.dmfMailInsert.Controls.Add(Me.dmfMailInsertGroup)
		Me.dmfMailInsert.Id = "dmfMailInsert"
		Me.dmfMailInsert.IdMso = "TabInsert"
		Me.dmfMailInsert.Ribbons = CType(18, AddinExpress.MSO.ADXRibbons)
		Me.dmfMailInsertGroup.AutoScale = True
		Me.dmfMailInsertGroup.Caption = "RallaVik"
		Me.dmfMailInsertGroup.Controls.Add(Me.dmfMailInsertAttachment)
		Me.dmfMailInsertGroup.Controls.Add(Me.dmfMailInsertLinkMenu)
		Me.dmfMailInsertGroup.Controls.Add(Me.dmfMailInsertPicture)
		Me.dmfMailInsertGroup.Id = "dmfMailInsertGroup"
		Me.dmfMailInsertGroup.ImageMso = "OpenSubsite"
		Me.dmfMailInsertGroup.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.dmfMailInsertGroup.InsertAfterIdMso = "GroupInclude"
		Me.dmfMailInsertGroup.Ribbons = CType(18, AddinExpress.MSO.ADXRibbons)
		Me.dmfMailInsertAttachment.Caption = "Attachment"
		Me.dmfMailInsertAttachment.Id = "dmfMailInsertAttachment"
		Me.dmfMailInsertAttachment.ImageMso = "AttachFile"
		Me.dmfMailInsertAttachment.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.dmfMailInsertAttachment.Ribbons = CType(18, AddinExpress.MSO.ADXRibbons)
		Me.dmfMailInsertAttachment.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
		Me.dmfMailInsertLinkMenu.Caption = "Insert Link"
		Me.dmfMailInsertLinkMenu.Id = "dmfMailInsertLinkMenu"
		Me.dmfMailInsertLinkMenu.ImageMso = "HyperlinkInsert"
		Me.dmfMailInsertLinkMenu.Controls.Add(Me.dmfMailInsertLinkToFile)
		Me.dmfMailInsertLinkMenu.Controls.Add(Me.dmfMailInsertLinkToLocation)
		Me.dmfMailInsertLinkMenu.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.dmfMailInsertLinkMenu.Ribbons = CType(18, AddinExpress.MSO.ADXRibbons)
		Me.dmfMailInsertLinkMenu.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
		Me.dmfMailInsertLinkToFile.Caption = "Insert Link to File"
		Me.dmfMailInsertLinkToFile.Id = "dmfMailInsertLinkToFile"
		Me.dmfMailInsertLinkToFile.ImageMso = "FileNew"
		Me.dmfMailInsertLinkToFile.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.dmfMailInsertLinkToFile.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
		Me.dmfMailInsertLinkToLocation.Caption = "Insert Link to Location"
		Me.dmfMailInsertLinkToLocation.Id = "dmfMailInsertLinkToLocation"
		Me.dmfMailInsertLinkToLocation.ImageMso = "OpenFolder"
		Me.dmfMailInsertLinkToLocation.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.dmfMailInsertLinkToLocation.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
		Me.dmfMailInsertPicture.Caption = "Picture"
		Me.dmfMailInsertPicture.Id = "dmfMailInsertPicture"
		Me.dmfMailInsertPicture.ImageMso = "PictureInsertFromFile"
		Me.dmfMailInsertPicture.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.dmfMailInsertPicture.Ribbons = CType(18, AddinExpress.MSO.ADXRibbons)
		Me.dmfMailInsertPicture.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
		Me.DeleteFolderRibbonCommand.Id = "DeleteFolder_DAC23191-A9E2-492C-A830-A2C498594D4E"
		Me.DeleteFolderRibbonCommand.IdMso = "DeleteThisFolder"
		Me.DeleteFolderRibbonCommand.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.MoveFolderRibbonCommand.Id = "adxRibbonCommand_08a0a27df6b54783849bc456024671ad"
		Me.MoveFolderRibbonCommand.IdMso = "MoveThisFolder"
		Me.MoveFolderRibbonCommand.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.CopyFolderRibbonCommand.Id = "adxRibbonCommand_8d0d1eb3377e4a06ac74c97c5947f9a0"
		Me.CopyFolderRibbonCommand.IdMso = "CopyThisFolder"
		Me.CopyFolderRibbonCommand.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.NewFolderRibbonCommand.Id = "adxRibbonCommand_ed85263791524fddaae1ef01098308db"
		Me.NewFolderRibbonCommand.IdMso = "NewFolder"
		Me.NewFolderRibbonCommand.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.RenameFolderRibbonCommand.Id = "adxRibbonCommand_02066627ae47402e814c468e97a3c77d"
		Me.RenameFolderRibbonCommand.IdMso = "RenameThisFolder"
		Me.RenameFolderRibbonCommand.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.CopyShortCut.Enabled = False
		Me.CopyShortCut.ShortcutText = "Ctrl+C"
		Me.CopyShortCut.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaOutlook
		Me.CutShortCut.Enabled = False
		Me.CutShortCut.ShortcutText = "Ctrl+X"
		Me.CutShortCut.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaOutlook
		Me.PasteShortcut.Enabled = False
		Me.PasteShortcut.ShortcutText = "Ctrl+V"
		Me.PasteShortcut.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaOutlook
		Me.RefreshShortCut.Enabled = False
		Me.RefreshShortCut.ShortcutText = "F5"
		Me.RefreshShortCut.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaOutlook
		Me.DMFMultipleItemsContextRibbonMenu.ContextMenuNames.AddRange(New String() {"Outlook.Explorer.ContextMenuMultipleItems"})
		Me.DMFMultipleItemsContextRibbonMenu.Controls.Add(Me.btnContextMenuSaveToSharePoint)
		Me.DMFMultipleItemsContextRibbonMenu.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.DMFMailItemContextRibbonMenu.ContextMenuNames.AddRange(New String() {"Outlook.Explorer.ContextMenuMailItem"})
		Me.DMFMailItemContextRibbonMenu.Controls.Add(Me.btnContextMenuSaveToSharePointMailItem)
		Me.DMFMailItemContextRibbonMenu.Controls.Add(Me.btnContextMenuOpenMessageLocation)
		Me.DMFMailItemContextRibbonMenu.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.btnContextMenuSaveToSharePoint.Caption = "Save Message to SharePoint"
		Me.btnContextMenuSaveToSharePoint.Id = "adxRibbonButton_e2731c297d5445afab25206c73e1830b"
		Me.btnContextMenuSaveToSharePoint.ImageMso = "FileSave"
		Me.btnContextMenuSaveToSharePoint.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.btnContextMenuSaveToSharePoint.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.btnContextMenuSaveToSharePointMailItem.Caption = "Save Message to SharePoint"
		Me.btnContextMenuSaveToSharePointMailItem.Id = "adxRibbonButton_SaveMessageToSharePointMailItem"
		Me.btnContextMenuSaveToSharePointMailItem.ImageMso = "FileSave"
		Me.btnContextMenuSaveToSharePointMailItem.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.btnContextMenuSaveToSharePointMailItem.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.btnContextMenuOpenMessageLocation.Caption = "Open Message Location"
		Me.btnContextMenuOpenMessageLocation.Id = "adxRibbonButton_OpenMessageLocation"
		Me.btnContextMenuOpenMessageLocation.ImageMso = "FileOpen"
		Me.btnContextMenuOpenMessageLocation.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.btnContextMenuOpenMessageLocation.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.OERallaVikMessageTab.Caption = "RallaVik"
		Me.OERallaVikMessageTab.Context = "Context.TabComposeTools"
		Me.OERallaVikMessageTab.Controls.Add(Me.dmfMessageTabSharePointGroup)
		Me.OERallaVikMessageTab.Id = "OERallaVikMessageTab"
		Me.OERallaVikMessageTab.IdMso = "TabMessage"
		Me.OERallaVikMessageTab.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.dmfMessageTabSharePointGroup.AutoScale = True
		Me.dmfMessageTabSharePointGroup.Caption = "RallaVik"
		Me.dmfMessageTabSharePointGroup.Controls.Add(Me.dmfMessageTabSaveAs)
		Me.dmfMessageTabSharePointGroup.Controls.Add(Me.dmfMessageTabSendAndSave)
		Me.dmfMessageTabSharePointGroup.Controls.Add(Me.dmfMessageTabInsertAttachment)
		Me.dmfMessageTabSharePointGroup.Controls.Add(Me.dmfMessageTabInsertLinkMenu)
		Me.dmfMessageTabSharePointGroup.Controls.Add(Me.dmfMessageTabInsertPicture)
		Me.dmfMessageTabSharePointGroup.Controls.Add(Me.dmfMessageTabInsertCorporateFilingTag)
		Me.dmfMessageTabSharePointGroup.Id = "dmfMessageTabSharePointGroup"
		Me.dmfMessageTabSharePointGroup.ImageMso = "OpenSubsite"
		Me.dmfMessageTabSharePointGroup.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.dmfMessageTabSharePointGroup.InsertAfterIdMso = "GroupNames"
		Me.dmfMessageTabSharePointGroup.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.dmfMessageTabSaveAs.Caption = "Save Draft Message"
		Me.dmfMessageTabSaveAs.Description = "Save current item to SharePoint"
		Me.dmfMessageTabSaveAs.Id = "dmfMessageTabSaveAs"
		Me.dmfMessageTabSaveAs.ImageMso = "FileSave"
		Me.dmfMessageTabSaveAs.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.dmfMessageTabSaveAs.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.dmfMessageTabSaveAs.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
		Me.dmfMessageTabSendAndSave.Caption = "Send and Save"
		Me.dmfMessageTabSendAndSave.Id = "dmfMessageTabSendAndSave"
		Me.dmfMessageTabSendAndSave.ImageMso = "SaveSentItemsMenu"
		Me.dmfMessageTabSendAndSave.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.dmfMessageTabSendAndSave.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.dmfMessageTabSendAndSave.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
		Me.dmfMessageTabInsertAttachment.Caption = "Insert Attachment"
		Me.dmfMessageTabInsertAttachment.Id = "dmfMessageTabInsertAttachment"
		Me.dmfMessageTabInsertAttachment.ImageMso = "AttachFile"
		Me.dmfMessageTabInsertAttachment.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.dmfMessageTabInsertAttachment.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.dmfMessageTabInsertAttachment.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
		Me.dmfMessageTabInsertLinkMenu.Caption = "Insert Link"
		Me.dmfMessageTabInsertLinkMenu.Id = "dmfMessageTabInsertLinkMenu"
		Me.dmfMessageTabInsertLinkMenu.ImageMso = "HyperlinkInsert"
		Me.dmfMessageTabInsertLinkMenu.Controls.Add(Me.dmfMessageTabInsertLinkToFile)
		Me.dmfMessageTabInsertLinkMenu.Controls.Add(Me.dmfMessageTabInsertLinkToLocation)
		Me.dmfMessageTabInsertLinkMenu.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.dmfMessageTabInsertLinkMenu.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.dmfMessageTabInsertLinkMenu.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
		Me.dmfMessageTabInsertLinkToFile.Caption = "Insert Link to File"
		Me.dmfMessageTabInsertLinkToFile.Id = "dmfMessageTabInsertLinkToFile"
		Me.dmfMessageTabInsertLinkToFile.ImageMso = "FileNew"
		Me.dmfMessageTabInsertLinkToFile.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.dmfMessageTabInsertLinkToFile.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
		Me.dmfMessageTabInsertLinkToLocation.Caption = "Insert Link to Location"
		Me.dmfMessageTabInsertLinkToLocation.Id = "dmfMessageTabInsertLinkToLocation"
		Me.dmfMessageTabInsertLinkToLocation.ImageMso = "OpenFolder"
		Me.dmfMessageTabInsertLinkToLocation.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.dmfMessageTabInsertLinkToLocation.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
		Me.dmfMessageTabInsertPicture.Caption = "Insert Picture"
		Me.dmfMessageTabInsertPicture.Id = "dmfMessageTabInsertPicture"
		Me.dmfMessageTabInsertPicture.ImageMso = "PictureInsertFromFile"
		Me.dmfMessageTabInsertPicture.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.dmfMessageTabInsertPicture.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.dmfMessageTabInsertPicture.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
		Me.dmfMessageTabInsertCorporateFilingTag.Caption = "Insert Tag"
		Me.dmfMessageTabInsertCorporateFilingTag.Dynamic = True
		Me.dmfMessageTabInsertCorporateFilingTag.Id = "dmfMessageTabInsertCorporateFilingTag"
		Me.dmfMessageTabInsertCorporateFilingTag.ImageMso = "DataGraphicIconSet"
		Me.dmfMessageTabInsertCorporateFilingTag.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.dmfMessageTabInsertCorporateFilingTag.Ribbons = CType(16777216, AddinExpress.MSO.ADXRibbons)
		Me.dmfMessageTabInsertCorporateFilingTag.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
		Me.AddinName = "RallaVik.DMF.Outlook"
		Me.HandleShortcuts = True
		Me.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaOutlook
		Me.[Namespace] = "RallaVik.DMF.Outlook"
    End Sub

#End Region

	End Class

End Namespace
