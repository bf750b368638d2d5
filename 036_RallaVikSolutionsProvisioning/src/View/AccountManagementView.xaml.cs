/*
 * Dialog asking the user to sign into the given servers with one shared account; its button and
 * prompt texts are set once in the constructor.
 */
using RallaVik.Solutions.Provisioning.ViewModel;
using System.Linq;

namespace RallaVik.Solutions.Provisioning.View
{
    /// <summary>
    /// Interaction logic for AccountManagementView.xaml
    /// </summary>
    public partial class AccountManagementView : ChildWindow
    {
        public AccountManagementView(Server[] servers)
        {
            InitializeComponent();

            OKButton.Content = "OK";
            CloseButton.Content = "Close";

            // Each name is quoted and joined, so servers A and B give 'A' and 'B'.
            SignInTextBlock.Text = $"Please sign into {(string.Join(" and ", servers.Select(s => $"'{s.Name}'")))} with the same account.";
            SwitchTextBlock.Text = $"Click the 'Switch Account' or 'Sign In' links below to align the accounts.";
        }
    }
}
