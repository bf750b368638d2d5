/*
 * UserControl that shows a ServerDiscoveryView as its content and implements IServerDiscovery by
 * forwarding each property straight to that view. Callbacks and footer text set here are therefore
 * stored on, and invoked by, the view itself.
 */
using System;
using System.Windows.Controls;
using RallaVik.DMF.Extensibility.ServerDiscovery;
using RallaVik.DMF.WPFExtensions.Controls.ServerDiscovery;

namespace RallaVik.DMF.Interop.Controls
{
  public partial class ServerDiscoveryControl : UserControl, IServerDiscovery
  {
    private readonly ServerDiscoveryView _serverDiscoveryView;

    /// <summary>
    /// The view is created once and never replaced, so every forwarding property reads and writes
    /// the same instance.
    /// </summary>
    public ServerDiscoveryControl()
    {
      _serverDiscoveryView = new ServerDiscoveryView();
      Content = _serverDiscoveryView;
    }

    public string WelcomeFooterText
    {
      get { return _serverDiscoveryView.WelcomeFooterText; }
      set { _serverDiscoveryView.WelcomeFooterText = value; }
    }

    public IDiscoveryInfo DiscoveryInfo
    {
      // DiscoveryInfo has no setter here; only the view produces it.
      get { return _serverDiscoveryView.DiscoveryInfo; }
    }

    public Func<System.Threading.Tasks.Task> CompleteAction
    {
      get { return _serverDiscoveryView.CompleteAction; }
      set { _serverDiscoveryView.CompleteAction = value; }
    }

    public Func<Exception, System.Threading.Tasks.Task> ErrorAction
    {
      get { return _serverDiscoveryView.ErrorAction; }
      set { _serverDiscoveryView.ErrorAction = value; }
    }

    public Func<System.Threading.Tasks.Task> AdvancedOptionsAction
    {
      get { return _serverDiscoveryView.AdvancedOptionsAction; }
      set { _serverDiscoveryView.AdvancedOptionsAction = value; }
    }
  }
}
