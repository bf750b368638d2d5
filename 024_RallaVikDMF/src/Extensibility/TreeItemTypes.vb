' Defines bit flags for the kinds of node a tree can hold, so several kinds can be combined in one
' value.
Imports System.Runtime.InteropServices
Namespace Extensibility

    <Flags> <Guid("A306015E-1768-44FA-8042-E38DE57AD08D")>
    Public Enum TreeItemTypes
        None = 0
        WebApplication = 1
        SiteCollection = 2
        [Site] = 4
        Library = 8
        Folder = 16
        DocumentSet = 32
        MetadataNavigationFolderGroup = 64
        MetadataNavigationTaxonomyTerm = 128
        MetadataNavigationTaxonomyTermSet = 256
        MetadataNavigationContentType = 512
        MetadataNavigationContentTypeGroup = 1024
        MetadataNavigationChoice = 2048
        MetadataNavigationChoiceGroup = 4096
        Servers = 8192
        HubSite = 16384
        ''' <summary>
        ''' All is 32767, the sum of every flag from 1 to 16384 (2^15 - 1), so All And x equals x
        ''' for any combination.
        ''' </summary>
        All = 32767
    End Enum
End Namespace
