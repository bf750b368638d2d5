using System.Windows.Controls;

namespace RallaVik.DMF.FirstRun.UI
{
    /// <summary>
    /// Interaction logic for ExperienceView.xaml
    /// </summary>
    public partial class ExperienceView : UserControl
    {
        /// <summary>
        /// The XAML creates a new ExperienceViewModel as DataContext, and that instance becomes
        /// Current.
        /// </summary>
        public ExperienceView()
        {
            InitializeComponent();
        }
    }
}
