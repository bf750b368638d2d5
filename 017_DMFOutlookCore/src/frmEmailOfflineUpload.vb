Imports System.Xml

''' <summary>
''' The offline upload dialog (clsOutlookExplorer.OfflineUploadAsync): lists the favourite folders holding offline e-mails
''' (cComboItem: the folder's entry id as Value, its item count as Tag); OK gives the selected ones in xmlFolderList as
''' &lt;selectedfolders totalitems="n"&gt;&lt;folder entryid=".." /&gt;...&lt;/selectedfolders&gt;, Cancel none.
''' </summary>
Public Class frmEmailOfflineUpload
    Inherits Form

    Friend ReadOnly lstOfflineFolders As New ListBox With {.Dock = DockStyle.Fill, .SelectionMode = SelectionMode.MultiExtended}
    Public Property xmlFolderList As New XmlDocument

    Public Sub New()
        Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Right}
        Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Right}
        Dim buttons As New Panel With {.Dock = DockStyle.Bottom, .Height = 30}
        buttons.Controls.AddRange({ok, cancel})
        Controls.AddRange({lstOfflineFolders, buttons})
        Text = DMFUtilities.DMFLanguageCentre.P208_OfflineMessageUpload()
        AcceptButton = ok
        CancelButton = cancel
        xmlFolderList.LoadXml("<selectedfolders totalitems=""0"" />")
        AddHandler ok.Click, Sub() SelectFolders()
    End Sub

    Private Sub SelectFolders()
        Dim total As Integer = 0
        For Each folder As DMFUtilities.cComboItem In lstOfflineFolders.SelectedItems
            Dim node As XmlElement = xmlFolderList.CreateElement("folder")
            node.SetAttribute("entryid", folder.Value)
            xmlFolderList.DocumentElement.AppendChild(node)
            total += CInt(folder.Tag)
        Next
        xmlFolderList.DocumentElement.SetAttribute("totalitems", total.ToString())
    End Sub

End Class
