/*
 * Wizard window that loads its XAML and removes its title-bar icon.
 */
using System;
using System.Windows;
using System.Windows.Interop;

namespace RallaVik.DMF.FirstRun.UI
{
    /// <summary>
    /// Interaction logic for ExperienceWindow.xaml
    /// </summary>
    public partial class ExperienceWindow : Window
    {
        public ExperienceWindow()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Runs after the native window handle has been created, and the icon is removed at that
        /// point.
        /// </summary>
        protected override void OnSourceInitialized(EventArgs e)
        {
            base.OnSourceInitialized(e);
            WindowUtility.RemoveIcon(this);
        }
    }
}
