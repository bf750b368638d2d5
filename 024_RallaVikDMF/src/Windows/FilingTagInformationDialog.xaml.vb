Imports RallaVik.DMF.Outlook.Rules.Model

Namespace WPFExtensions.Windows.Dialogs.EmailFilingRules
    ''' <summary>
    ''' Shows the filing tags found on a mail, each with the location it files to. The tags are
    ''' loaded through the callback when the dialog opens; Show location navigates the given tree to
    ''' the picked tag's location and closes the dialog.
    ''' </summary>
    Partial Public Class FilingTagInformationDialog

        Private ReadOnly _treeView As RallaVik.DMF.WPFExtensions.TreeView.TreeView
        Private ReadOnly _loadTags As Func(Of Task(Of IList(Of EmailFilingTag)))

        Public Sub New(treeView As RallaVik.DMF.WPFExtensions.TreeView.TreeView, loadTags As Func(Of Task(Of IList(Of EmailFilingTag))))
            InitializeComponent()
            _treeView = treeView
            _loadTags = loadTags
            AddHandler Loaded, AddressOf LoadTagsAsync
        End Sub

        Private Async Sub LoadTagsAsync(sender As Object, e As System.Windows.RoutedEventArgs)
            Try
                Dim tags = Await _loadTags()
                TagList.ItemsSource = tags
                If tags IsNot Nothing AndAlso tags.Count > 0 Then TagList.SelectedIndex = 0
            Catch ex As Exception
                DMFUtilities.Trace.WriteError(ex)
            End Try
        End Sub

        Private Async Sub ShowLocationButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
            Dim tag = TryCast(TagList.SelectedItem, EmailFilingTag)
            If tag Is Nothing OrElse _treeView Is Nothing Then Return
            Try
                Await _treeView.NavigateToUrlAsync(tag.SavePath, False, False, True)
                Close()
            Catch ex As Exception
                DMFUtilities.Trace.WriteError(ex)
                DMFUtilities.DMFMessageBox.ShowInformation(DMFUtilities.DMFLanguageCentre._CannotNavigateToLocation(tag.SavePath))
            End Try
        End Sub
    End Class
End Namespace
