/*
 * Code-behind for a child window that asks the user to sign in to each given server with the same
 * account. It fills the button captions and two instructions from application resources when the
 * window is constructed.
 */
using System.Linq;
using System.Windows;
using RallaVik.DMF.CommandExtensions.NewSiteCollection.ViewModel;
using RallaVik.DMF.CommandExtensions.View;

namespace RallaVik.DMF.CommandExtensions.NewSiteCollection.View
{
    public partial class AccountManagementView : ChildWindow
    {
        public AccountManagementView(Server[] servers)
        {
            InitializeComponent();
            OKButton.Content = Application.Current.Resources["_DMF_P80_OKAccept"].ToString();
            CloseButton.Content = Application.Current.Resources["_DMF_P163_Close"].ToString();
            // Each lookup is followed by ToString with no null check, so every resource key used
            // here must exist. Server names are quoted and joined with " and ", so A, B, C becomes
            // "'A' and 'B' and 'C'".
            SignInTextBlock.Text = string.Format(Application.Current.Resources["_DMF_AlignAccountsSignInWithSameAccount"].ToString(), string.Join(" and ", servers.Select(s => $"'{s.Name}'")));
            SwitchTextBlock.Text = string.Format(Application.Current.Resources["_DMF_AlignAccountsClickToAlignAccounts"].ToString(), Application.Current.Resources["_DMF_ManageAccountsSwitchAccount"].ToString());
        }
    }
}
