' Exposes the add-in module's Outlook item and explorer collections, the running module instance
' and an explorer helper, and declares ribbon controls whose events this partial class can handle.
Imports System.ComponentModel.Composition
Imports AddinExpress.MSO
Imports RallaVik.DMF.Common
Imports RallaVik.DMF.Extensibility
Imports RallaVik.DMF.Extensibility.Email
Imports RallaVik.DMF.Extensibility.Main
Imports RallaVik.DMF.Extensibility.PEF
Imports RallaVik.DMF.Extensibility.Settings
Imports RallaVik.DMF.Extensibility.UI
Imports RallaVik.DMF.Messaging
Imports RallaVik.DMF.Outlook
Imports RallaVik.DMF.Utilities
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop

Namespace Outlook
Partial Public Class AddinModule
    Inherits ADXAddinModule

    Implements IDmfOutlookAddIn, IRibbonExtensibility

    ''' <summary>
    ''' Only code inside AddinModule can replace this collection, and callers read whatever sequence
    ''' was last assigned to the backing field.
    ''' </summary>
    Public Property OutlookItems As IEnumerable(Of IOutlookItems)
        Get
            Return outlookItemsObj
        End Get
        Private Set
            outlookItemsObj = Value
        End Set
    End Property

    Public Property OutlookExplorerObj As IEnumerable(Of IOutlookExplorer)
        Get
            Return clsOutlookExplorerObj
        End Get
        Private Set
            clsOutlookExplorerObj = Value
        End Set
    End Property

    ''' <summary>
    ''' Shadows hides any inherited Current member. DirectCast throws if the running instance is
    ''' another ADXAddinModule type, and returns Nothing if none is set.
    ''' </summary>
    Public Shared Shadows ReadOnly Property Current() As AddinModule
        Get
            Return DirectCast(ADXAddinModule.CurrentInstance, AddinModule)
        End Get
    End Property

    Public ReadOnly Property ExplorerCode As DMFOutlookCore.clsOutlookExplorer
        Get
            Return oExplorerCode
        End Get
    End Property

    '"Ribbon" extensibility

    Private WithEvents DeleteFolderRibbonCommand As ADXRibbonCommand
    ''' <summary>
    ''' WithEvents lets Handles clauses bind to this drop-down's events.
    ''' </summary>
    Public WithEvents OELibraryViews As AddinExpress.MSO.ADXRibbonDropDown

End Class
End Namespace
