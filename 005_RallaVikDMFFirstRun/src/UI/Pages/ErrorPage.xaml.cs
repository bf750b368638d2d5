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
    public class ErrorPage : Page, IComponentConnector
    {
        internal ErrorPage page;
        private bool _contentLoaded;

        public ErrorPage(ExperienceViewModel experience, Exception ex)
        {
            this.InitializeComponent();
            this.DataContext = (object)new ErrorPageViewModel(experience)
            {
                Error = ex
            };
        }

        [DebuggerNonUserCode]
        [GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
        public void InitializeComponent()
        {
            if (this._contentLoaded)
                return;
            this._contentLoaded = true;
            Application.LoadComponent((object)this, new Uri("/RallaVik.DMF.FirstRun;component/ui/pages/errorpage.xaml", UriKind.Relative));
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
            if (connectionId == 1)
                this.page = (ErrorPage)target;
            else
                this._contentLoaded = true;
        }
    }
}
