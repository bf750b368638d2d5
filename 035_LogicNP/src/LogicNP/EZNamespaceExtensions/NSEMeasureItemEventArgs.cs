/*
 * Adds the ShellMenuItem being measured to WinForms MeasureItemEventArgs; the index is always -1,
 * and the width is set after the base constructor takes the height.
 */
using System.Drawing;
using System.Windows.Forms;

namespace LogicNP.EZNamespaceExtensions
{
	public class NSEMeasureItemEventArgs : MeasureItemEventArgs
	{
		private ShellMenuItem _menuItem;

		internal NSEMeasureItemEventArgs( ShellMenuItem menuItem, Graphics graphics, int width, int height ) : base ( graphics, -1, height )
		{
			_menuItem = menuItem;
			base.ItemWidth = width;
		}

		public ShellMenuItem MenuItem { get { return this._menuItem; } }
	}
}
