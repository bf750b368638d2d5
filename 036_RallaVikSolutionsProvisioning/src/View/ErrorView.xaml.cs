namespace RallaVik.Solutions.Provisioning.View
{
    /// <summary>
    /// The error of a dialog, with the temporary log as its details (ErrorViewModel).
    /// </summary>
    public partial class ErrorView : ChildWindow
    {
        public ErrorView()
        {
            InitializeComponent();
        }
    }
}
