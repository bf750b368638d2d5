/*
 * Code-behind for a user control whose only logic is loading its XAML content in the constructor.
 */
using System.Windows;
using System.Windows.Controls;
using RallaVik.DMF.WPFExtensions.Properties;
using RallaVik.DMF.WPFExtensions.Windows.Dialogs;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// Interaction logic for FileBrowser.xaml
    /// </summary>
    public partial class FileBrowser : UserControl
    {
        public FileBrowser()
        {
            InitializeComponent();
        }

    }
}
