/*
 * A child window that shows the compliance details of one SharePoint file item: the constructor
 * stores the item and titles the window with its file name, and the Loaded handler passes the item
 * to the embedded compliance control.
 */
namespace RallaVik.DMF.WPFExtensions.Compliance
{
    /// <summary>
    /// Interaction logic for ComplianceDetailsWindow.xaml
    /// </summary>
    public partial class ComplianceDetailsWindow : DMF.WPFExtensions.Windows.ChildWindow
    {
        /// <summary>
        /// Reports whatever the embedded compliance control reports, so callers can check for edits
        /// after the window closes.
        /// </summary>
        internal bool HasChanges => ComplianceDataControl.HasChanges;

        private readonly DMF.Types.SPFileItem _item;
        
        public ComplianceDetailsWindow(DMF.Types.SPFileItem item)
        {
            _item = item;
            this.InitializeComponent();
            this.Title = $"Compliance Details - {item.FileName}";            
        }

        private void ComplianceDetailsWindow_Loaded(object sender, System.Windows.RoutedEventArgs e)
        {
            // An item already set on the control before the window loads is kept, not replaced.
            if (this.ComplianceDataControl.Item == null)
            {
                this.ComplianceDataControl.Item = _item;
            }
        }
    }
}
