/*
 * Builds the discovery page from its markup and gives it a DiscoveryPageViewModel over the shared
 * experience, which drives server discovery and the navigation that follows.
 */
using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

#nullable disable
namespace RallaVik.DMF.FirstRun.UI.Pages
{
    /// <summary>Interaction logic for DiscoveryPage.xaml</summary>
    public partial class DiscoveryPage : Page
    {
        public DiscoveryPage(ExperienceViewModel experience)
        {
            this.InitializeComponent();
            this.DataContext = new DiscoveryPageViewModel(experience);
        }
    }
}
