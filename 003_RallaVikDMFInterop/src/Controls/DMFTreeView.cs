/*
 * Creates a DMF TreeView, wraps it in a ProxyObject and returns the unwrapped TreeView as a
 * UserControl.
 */
using System.Windows.Controls;
using TreeView = RallaVik.DMF.WPFExtensions.TreeView.TreeView;

namespace RallaVik.DMF.Interop.Controls
{
  public class DMFTreeView : ProxyObject
  {
    private DMFTreeView() : base(new TreeView())
    {
    }

    protected TreeView Object => Unwrap<TreeView>();

    public static UserControl Create()
    {
      var tv = new DMFTreeView();
      return tv.Object;
    }

  }
}
