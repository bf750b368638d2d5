Imports System.Windows
Imports RallaVik.DMF.WPFExtensions

Namespace Outlook
Partial Public Class SharePointItemView

    ''' <summary>
    ''' The folder's details are an item filter (written by FolderUtils; its root element names the
    ''' filter class): the list shows again, the view controls follow the filter and the files of
    ''' that location load.
    ''' </summary>
    Private Sub SetSupportedFilterVisibility(details As String)
        Dim rootName = Xml.Linq.XElement.Parse(details).Name.LocalName
        Dim filterType = GetType(ItemFilter).Assembly.GetTypes().First(Function(t) t.Name = rootName AndAlso GetType(ItemFilter).IsAssignableFrom(t))
        Dim filter = CType(DMFUtilities.Serializer.DataContractDeSerialize(details, filterType), ItemFilter)

        SharePointFileList.Visibility = Visibility.Visible
        SharePointFileList.FileList.HideViewSelect = False
        RallaVik.DMF.Outlook.AddinModule.Current.SetViewControlState(TryCast(filter, SPListFilter), True)
        SharePointFileList.FileList.RefreshFiles(filter)
    End Sub

End Class
End Namespace
