' Declares the COM-visible Add-in Express module that Outlook loads. It inherits ADXAddinModule
' and implements both IDmfOutlookAddIn and IRibbonExtensibility. The WithEvents fields hold the
' ribbon tabs, groups, buttons, menus, commands, keyboard shortcuts, context menus and the Outlook
' application-events component, so any handler declared with a Handles clause binds as soon as the
' field is assigned. Shared members hold state common to the whole AppDomain: a lock object, the
' module instance slot, a cache flag, a servers tree, a logger and three helper objects that are
' created once during type initialization. The shared constructor sets the default TLS versions
' before any instance of the module exists.
Option Strict Off

Imports DMFOutlookCore
Imports DMFUtilities

Imports AddinExpress.MSO
Imports AddinExpress.OL


Namespace Outlook
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.Guid("1B97A4F1-012B-4AC7-A6C0-60D3456CFF04")>
<System.Runtime.InteropServices.ProgId("RallaVik.DMF.Outlook.AddinModule")>
Partial Public Class AddinModule
    Inherits ADXAddinModule
    Implements RallaVik.DMF.Extensibility.Email.IDmfOutlookAddIn, Microsoft.Office.Core.IRibbonExtensibility

    ''' <summary>
    ''' Because it is Public and Shared, one lock object is common to every instance and to any
    ''' caller that can see the class, so SyncLock on it serializes work across all of them.
    ''' </summary>
    Public Shared ItemSelectLock As New Object()
    ''' <summary>
    ''' Has no initializer, so it stays Nothing until some code assigns a sequence; enumerating it
    ''' before then throws.
    ''' </summary>
    Private outlookItemsObj As IEnumerable(Of RallaVik.DMF.Extensibility.PEF.IOutlookItems)
    Private clsOutlookExplorerObj As IEnumerable(Of RallaVik.DMF.Extensibility.IOutlookExplorer)


#Region "Component Designer generated code"

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents dmfNewMailInsertCorporateFilingTag As ADXRibbonMenu
    Friend WithEvents dmfMessageTabInsertCorporateFilingTag As ADXRibbonMenu
    Friend WithEvents dmfSaveTagAndSave As ADXRibbonMenu
    Friend WithEvents OETagAndSaveMenu As ADXRibbonMenu
    ''' <summary>
    ''' Starts as Nothing, so readers must handle the case where no rule has been stored yet.
    ''' </summary>
    Private _mostRecentMatchingRuleForInsertingTag As RallaVik.DMF.Extensibility.Outlook.IWorkflowRule

    ''' <summary>
    ''' Holds a live Outlook Selection COM object; the runtime callable wrapper and the Outlook
    ''' object behind it stay alive for as long as this field references them.
    ''' </summary>
    Private _explorerSelection As Microsoft.Office.Interop.Outlook.Selection
    ''' <summary>
    ''' Typed as the Office Core IRibbonUI, which is separate from the Add-in Express IRibbonUI held
    ''' in adxThisRibbon below; code must use the matching field for each interface.
    ''' </summary>
    Private ribbon As Microsoft.Office.Core.IRibbonUI
    Friend WithEvents adxThisRibbon As AddinExpress.MSO.IRibbonUI
    Friend WithEvents OETabMail As AddinExpress.MSO.ADXRibbonTab
    Friend WithEvents OERallaVikGroup As AddinExpress.MSO.ADXRibbonGroup
    Friend WithEvents OESharePointSave As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents dmfMailItemRibbon As AddinExpress.MSO.ADXRibbonTab
    Friend WithEvents MailComposeRallaVikGroup As AddinExpress.MSO.ADXRibbonGroup
    Friend WithEvents dmfMailItemSaveAs As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents dmfReadMailRibbon As AddinExpress.MSO.ADXRibbonTab
    Friend WithEvents MailReadRallaVikGroup As AddinExpress.MSO.ADXRibbonGroup
    Friend WithEvents dmfSaveOpenMessage As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents dmfSaveAndSend As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents dmfSaveOpenMessageAttachments As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents dmfMailInsert As AddinExpress.MSO.ADXRibbonTab
    Friend WithEvents dmfMailInsertGroup As AddinExpress.MSO.ADXRibbonGroup
    Friend WithEvents dmfMailInsertAttachment As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents dmfMailInsertPicture As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents dmfMailItemInsertAttachment As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents dmfNewMailInsertPicture As AddinExpress.MSO.ADXRibbonButton
    Private oSettings As LorneLor.RallaVikSettings
    Friend WithEvents OERallaVikTabRefreshFavorites As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents MoveFolderRibbonCommand As AddinExpress.MSO.ADXRibbonCommand
    Friend WithEvents CopyFolderRibbonCommand As AddinExpress.MSO.ADXRibbonCommand
    Friend WithEvents NewFolderRibbonCommand As AddinExpress.MSO.ADXRibbonCommand
    Friend WithEvents RenameFolderRibbonCommand As AddinExpress.MSO.ADXRibbonCommand
    Friend WithEvents OELibraryFilterMenu As AddinExpress.MSO.ADXRibbonMenu
    Friend WithEvents OESharePointOpen As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents OEAddToFavorites As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents OERallaVikTab As AddinExpress.MSO.ADXRibbonTab
    Friend WithEvents OERallaVikTabActionsGroup As AddinExpress.MSO.ADXRibbonGroup
    Friend WithEvents OERallaVikTabEmailFilingRulesGroup As AddinExpress.MSO.ADXRibbonGroup
    Friend WithEvents OERallaVikTabToolsGroup As AddinExpress.MSO.ADXRibbonGroup
    Friend WithEvents OERallaVikTabSharePointOpen As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents OERallaVikTabSharePointSave As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents OERallaVikTabOfflineUpload As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents OERallaVikTabOfflineFileUpload As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents OERallaVikTabRunReceivedRules As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents OERallaVikTabRunSentRules As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents OERallaVikTabOptions As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents CopyShortCut As AddinExpress.MSO.ADXKeyboardShortcut
    Friend WithEvents CutShortCut As AddinExpress.MSO.ADXKeyboardShortcut
    Friend WithEvents PasteShortcut As AddinExpress.MSO.ADXKeyboardShortcut
    Friend WithEvents RefreshShortCut As AddinExpress.MSO.ADXKeyboardShortcut
    Friend WithEvents DMFMultipleItemsContextRibbonMenu As AddinExpress.MSO.ADXRibbonContextMenu
    Friend WithEvents DMFMailItemContextRibbonMenu As AddinExpress.MSO.ADXRibbonContextMenu
    Friend WithEvents btnContextMenuSaveToSharePoint As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents btnContextMenuSaveToSharePointMailItem As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents btnContextMenuOpenMessageLocation As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents OERallaVikTabSharePointRule As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents OERallaVikMessageTab As AddinExpress.MSO.ADXRibbonTab
    Friend WithEvents dmfMessageTabSharePointGroup As AddinExpress.MSO.ADXRibbonGroup
    Friend WithEvents dmfMessageTabSaveAs As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents dmfMessageTabSendAndSave As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents dmfMessageTabInsertAttachment As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents dmfMessageTabInsertPicture As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents dmfMailItemInsertLinkMenu As AddinExpress.MSO.ADXRibbonMenu
    Friend WithEvents dmfMailItemInsertLinkToFile As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents dmfMailItemInsertLinkToLocation As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents dmfMailInsertLinkMenu As AddinExpress.MSO.ADXRibbonMenu
    Friend WithEvents dmfMailInsertLinkToFile As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents dmfMailInsertLinkToLocation As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents dmfMessageTabInsertLinkMenu As AddinExpress.MSO.ADXRibbonMenu
    Friend WithEvents dmfMessageTabInsertLinkToFile As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents dmfMessageTabInsertLinkToLocation As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents OELibraryViewsLabel As AddinExpress.MSO.ADXRibbonMenu
    Friend WithEvents OEDmfResetColumns As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents OERallaVikTabSupportGroup As AddinExpress.MSO.ADXRibbonGroup
    Friend WithEvents OERallaVikTabSupport As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents OERallaVikTabTutorial As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents OERallaVikTabFeedback As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents OERallaVikTabWhatsNew As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents OEShowPreviewPaneButton As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents OEHidePreviewPane As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents dmfSaveShowTagLocation As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents dmfOpenMessageSaveLocation As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents OEShowTagLocation As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents OERunRulesMenu As AddinExpress.MSO.ADXRibbonMenu
    Friend WithEvents OERunReceivedRules As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents OERunSentRules As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents btnRunReceivedRules As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents btnRunSentRules As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents OERallaVikTabMonitoredMailboxes As AddinExpress.MSO.ADXRibbonButton
    ''' <summary>
    ''' Keeping the timer in a field keeps it reachable, because an unreferenced
    ''' System.Threading.Timer can be garbage-collected and then stop firing. Its callbacks run on
    ''' thread-pool threads, not on Outlook's UI thread.
    ''' </summary>
    Private favSyncTimer As System.Threading.Timer
    Friend WithEvents DMFContextMenu As AddinExpress.MSO.ADXContextMenu
    Friend WithEvents btnDMFSaveToSharePoint As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents adxOutlookEvents As AddinExpress.MSO.ADXOutlookAppEvents

#End Region


    Private FavHandler As clsFolderEvents

    ''' <summary>
    ''' This is a single shared slot for the whole AppDomain, and it is Nothing until some code
    ''' assigns it.
    ''' </summary>
    Public Shared staticInstance As AddinModule

    ''' <summary>
    ''' A Shared Boolean defaults to False, so this flag is off until code sets it.
    ''' </summary>
    Public Shared UseFileListCache As Boolean


#Region "Ribbon"

#End Region

#Region "Declarations"

    ''' <summary>
    ''' Declared with no initializer, so it is Nothing until assigned; SyncLock on Nothing throws
    ''' ArgumentNullException, so it must be set before any lock on it.
    ''' </summary>
    Dim syncFavLock As Object

    ''' <summary>
    ''' Shared field initializers run in declaration order as part of type initialization, before
    ''' the body of Shared Sub New. These helpers therefore exist before the TLS defaults are
    ''' applied, and if any of them throws, the class fails with TypeInitializationException.
    ''' </summary>
    Private Shared oAdvancedOutlook As DMFAdvancedOutlookProcessing = New DMFAdvancedOutlookProcessing()
    Private Shared oDMFRegInterface As DMFUtilities.DMFRegistryInterface = New DMFRegistryInterface()
    Private Shared oTerminals As DMFStringTerminals = New DMFStringTerminals()

    ''' <summary>
    ''' Shared and public, so every instance and any outside caller see the same servers tree; it
    ''' stays Nothing until some code assigns it.
    ''' </summary>
    Public Shared ServersTree As RallaVik.DMF.WPFExtensions.Models.ServersVM

    ''' <summary>
    ''' Reflection gets the declaring type, so the logger is named after this class's full type name
    ''' without hard-coding that name.
    ''' </summary>
    Private Shared ReadOnly log As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    Private _automationService As RallaVik.DMF.Office.Extensibility.Outlook.DmfEmailAutomationService


#End Region

#Region "Change Events"

#End Region

    ''' <summary>
    ''' Runs once per AppDomain, before the first instance is created and before the first Shared
    ''' member is accessed, so the TLS defaults apply before any instance code runs.
    ''' </summary>
    Shared Sub New()
        DMFUtilities.AppContextHelper.SetDefaultTlsVersions()
    End Sub


#Region "Console"

    ''' <summary>
    ''' The Ansi modifier marshals both strings as ANSI for FindWindowA. Passing Nothing for either
    ''' argument sends a null pointer, which matches any class or title, and the function returns
    ''' IntPtr.Zero when no window matches.
    ''' </summary>
    Private Declare Ansi Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As String,
                ByVal lpWindowName As String) As IntPtr

    ''' <summary>
    ''' Returns the active window attached to the calling thread's message queue, or IntPtr.Zero if
    ''' there is none. Setting SetLastError to True lets Marshal.GetLastWin32Error read the error
    ''' code afterwards.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="GetActiveWindow", SetLastError:=True)>
    Private Shared Function GetActiveWindow() As IntPtr
    End Function

#End Region

End Class

End Namespace
