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
    public partial class DiscoveryPage : Page, IComponentConnector
    {
        internal DiscoveryPage page;
        private bool _contentLoaded;

        public DiscoveryPage(ExperienceViewModel experience)
        {
            this.InitializeComponent();
            this.DataContext = (object)new DiscoveryPageViewModel(experience);
        }

        [DebuggerNonUserCode]
        [GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
        public void InitializeComponent()
        {
            if (this._contentLoaded)
                return;
            this._contentLoaded = true;
            Application.LoadComponent((object)this, new Uri("/RallaVik.DMF.FirstRun;component/ui/pages/discoverypage.xaml", UriKind.Relative));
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
                    this.page = (DiscoveryPage)target;
                    break;
                case 2:
                    this.ServerDiscovery = (RallaVik.DMF.Interop.Controls.ServerDiscoveryControl)target;
                    break;
                default:
                    this._contentLoaded = true;
                    break;
            }
        }
    }
}
