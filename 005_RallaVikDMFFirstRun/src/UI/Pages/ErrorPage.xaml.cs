/*
 * Builds the error page from its markup and binds it to an ErrorPageViewModel. Assigning the
 * exception through the initializer runs the Error setter, which records it in telemetry.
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
    /// <summary>Interaction logic for ErrorPage.xaml</summary>
    public partial class ErrorPage : Page
    {
        public ErrorPage(ExperienceViewModel experience, Exception ex)
        {
            this.InitializeComponent();
            this.DataContext = new ErrorPageViewModel(experience)
            {
                Error = ex
            };
        }
    }
}
