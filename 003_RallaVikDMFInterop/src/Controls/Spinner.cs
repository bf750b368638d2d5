/*
 * Wraps the extension Spinner and binds its Foreground to this control's Foreground, so the
 * wrapper's color reaches the inner spinner.
 */
using System.Windows.Controls;
using System.Windows.Data;

namespace RallaVik.DMF.Interop.Controls
{
  public class Spinner : UserControl
  {
    public Spinner()
    {
      var spinner = new WPFExtensions.Controls.Spinner();
      var b = new Binding("Foreground") { Source = this };

      BindingOperations.SetBinding(spinner, Spinner.ForegroundProperty, b);
      Content = spinner;
    }
  }
}
