namespace RallaVik.DMF.CommandExtensions.NewSite.View
{
    /// <summary>
    /// Asks the name, number and user of the new site; its view model creates it.
    /// </summary>
    public partial class NewSiteView
    {
        public NewSiteView()
        {
            InitializeComponent();

            OKButton.Content = System.Windows.Application.Current.Resources["_DMF_P80_OKAccept"].ToString();
            CloseButton.Content = System.Windows.Application.Current.Resources["_DMF_P163_Close"].ToString();
        }
    }
}
