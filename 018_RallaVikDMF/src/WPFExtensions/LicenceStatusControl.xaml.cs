/*
 * Hosts a LicenceStatusViewModel as its DataContext and gives it a back-reference to the control.
 * Any value bound to the Server dependency property is forwarded to that view model, which then
 * runs its licence check.
 */
using RallaVik.DMF.ServiceTypes;
using System.Diagnostics.CodeAnalysis;
using System.Windows;
using System.Windows.Controls;

namespace RallaVik.DMF.WPFExtensions
{
    public partial class LicenceStatusControl : UserControl
    {
        public static readonly DependencyProperty ServerProperty = DependencyProperty.Register(
            nameof(Server),
            typeof(Server),
            typeof(LicenceStatusControl),
            new UIPropertyMetadata(null, ServerChangedCallBack));
        public LicenceStatusControl()
        {
            // DataContext must already be a LicenceStatusViewModel once InitializeComponent
            // returns, or the cast on the next line throws.
            InitializeComponent();
            ((LicenceStatusViewModel)DataContext).Owner = this;
        }


        public Server Server
        {
            get { return (Server)GetValue(ServerProperty); }
            set { SetValue(ServerProperty, value); }
        }

        /// <summary>
        /// A new value that is not a Server reaches the view model as null.
        /// </summary>
        private static void ServerChangedCallBack(DependencyObject property, DependencyPropertyChangedEventArgs args)
        {
            ((LicenceStatusViewModel)((LicenceStatusControl)property).DataContext).Server = args.NewValue as Server;
        }
    }
}
