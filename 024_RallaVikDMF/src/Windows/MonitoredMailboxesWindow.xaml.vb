Imports RallaVik.DMF.ServiceTypes
Imports RallaVik.DMF.WPFExtensions.Windows.Dialogs.Model

Namespace WPFExtensions.Windows.Dialogs
    ''' <summary>
    ''' Lets the user pick which mailbox folders are monitored for automatic e-mail filing. OK
    ''' stores the choice per folder path in MailboxMonitoring and saves the user options; the
    ''' monitors follow the setting when Outlook next starts.
    ''' </summary>
    Partial Public Class MonitoredMailboxesWindow

        Private ReadOnly _mailboxItems As IList(Of MailboxItemModel)
        Private ReadOnly _options As UserOptions

        Public Sub New(mailboxItems As IList(Of MailboxItemModel), options As UserOptions)
            InitializeComponent()
            _mailboxItems = mailboxItems
            _options = options
            MailboxList.ItemsSource = mailboxItems
        End Sub

        Private Sub OkButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
            For Each item In _mailboxItems.Where(Function(i) i.IsFolder)
                _options.MailboxMonitoring.Values(item.Path) = item.IsSelected
            Next
            ServiceProxy.ServiceClient.RegistryServiceNoCallBack.RunOnChannel(Sub(proxy) proxy.SaveUserOptions(_options))
            DialogResult = True
        End Sub
    End Class
End Namespace
