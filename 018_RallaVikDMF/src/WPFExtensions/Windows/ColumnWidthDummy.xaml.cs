using System.Windows.Controls;

namespace RallaVik.DMF.WPFExtensions.Windows
{
    /// <summary>
    /// A dummy control used to toggle visibility of columns.
    /// </summary>
    public partial class ColumnWidthDummy
    {
        /// <summary>
        /// Default constructor.
        /// </summary>
        public ColumnWidthDummy()
        {
            // Only loads the empty XAML; the control has no content of its own.
            InitializeComponent();
        }
    }
}
