using System;

namespace LogicNP.EZNamespaceExtensions
{
	/// <summary>
	/// Provides data for the event raised when a menu item is executed.
	/// </summary>
	public class ExecuteMenuitemsEventArgs : EventArgs
	{
		private ShellMenuItem			_menuItem;
		private NSEItem[]				_selectedItems;
		private IntPtr					_hWnd;
		/// <summary>
		/// These fields are internal, so code in this assembly can change them after construction
		/// even though the properties are read-only.
		/// </summary>
		internal ShowWindowStyle		showWindowStyle;
		internal InvokeCommandMask		mask;

		public ExecuteMenuitemsEventArgs( ShellMenuItem menuitem, NSEItem[] children,
			IntPtr hWnd, ShowWindowStyle showWindowStyle, InvokeCommandMask mask )
		{
			_menuItem = menuitem;
			_selectedItems = children;
			_hWnd = hWnd;
			this.showWindowStyle = showWindowStyle;
			this.mask = mask;
		}


		/// <summary>
		/// Gets the ShellMenuItem that was clicked.
		/// </summary>
		public ShellMenuItem MenuItem
		{
			// Null when the invoked ID matched no item. For a verb-string invocation, this is an
			// item built from the verb rather than one from the menu.
			get { return( _menuItem ); }
		}

		/// <summary>
		/// Gets the NSEItems that were selected when this menuitems was clicked.
		/// </summary>
		public NSEItem[] Children
		{
			// Never null when raised by ContextMenuImpl, which substitutes an empty array.
			get { return( _selectedItems ); }
		}
		
		/// <summary>
		/// Gets the handle of the application window
		/// </summary>
		public IntPtr HWnd
		{
			get { return( _hWnd ); }
		}
		
		/// <summary>
		/// Gets a value specifying how to show the window
		/// </summary>
		public ShowWindowStyle ShowWindowStyle
		{
			get { return( showWindowStyle ); }
		}
		
		/// <summary>
		/// Gets the flags passed with the command invocation
		/// </summary>
		public InvokeCommandMask Mask
		{
			get { return( mask ); }
		}
	}
}
