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
    /// <summary>Interaction logic for LaunchPage.xaml</summary>
    public class LaunchPage : Page, IComponentConnector
    {
        internal LaunchPage page;
        internal Grid VideoGrid;
        internal WebViewControl WebView;
        private bool _contentLoaded;

        public LaunchPage(ExperienceViewModel experience)
        {
            this.InitializeComponent();
            this.DataContext = (object)new LaunchPageViewModel(experience);
        }

        [DebuggerNonUserCode]
        [GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
        public void InitializeComponent()
        {
            if (this._contentLoaded)
                return;
            this._contentLoaded = true;
            Application.LoadComponent((object)this, new Uri("/RallaVik.DMF.FirstRun;component/ui/pages/launchpage.xaml", UriKind.Relative));
        }

        [DebuggerNonUserCode]
        [GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
        internal Delegate _CreateDelegate(Type delegateType, string handler)
        {
            return Delegate.CreateDelegate(delegateType, (object)this, handler);
        }

        [DebuggerNonUserCode]
        [GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
        [EditorBrowsable(EditorBrowsableState.Never)]
        void IComponentConnector.Connect(int connectionId, object target)
        {
            switch (connectionId)
            {
                case 1:
                    this.page = (LaunchPage)target;
                    break;
                case 2:
                    this.VideoGrid = (Grid)target;
                    break;
                case 3:
                    this.WebView = (WebViewControl)target;
                    break;
                default:
                    this._contentLoaded = true;
                    break;
            }
        }
    }
}
