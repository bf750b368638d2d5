/*
 * Turns shell context-menu calls into events on the owning NSEFolder. QueryContextMenuImpl has to
 * run first: it wraps the native menu and first command ID in a ShellMenu, lets GetMenuitems
 * handlers fill it, and keeps it in _shellMenu, where the command-string, invoke, measure, draw
 * and popup handlers later look items up. The three interfaces add no logic of their own. Every
 * path except the draw handler turns exceptions into return codes.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Drawing;
using NativeInterop;

namespace LogicNP.EZNamespaceExtensions
{
	/// <summary>
	/// Implementation of the shell context menu interfaces
	/// </summary>
	public class ContextMenuImpl : IChangeNotifier, IRenderTarget, IStreamBuffer
	{
		private NSEFolder				_folder;
		private NSEItem[]				_selectedItems;
		/// <summary>
		/// Null until QueryContextMenuImpl assigns it; every other handler dereferences it, so the
		/// query call must come first for the same menu.
		/// </summary>
		private ShellMenu				_shellMenu;

		protected internal ContextMenuImpl( NSEFolder parent, NSEItem[] children )
		{
			_folder = parent;
			_selectedItems = children;
			// A null selection becomes an empty array, so event handlers always receive a non-null
			// Children array.
			if( _selectedItems == null )
				_selectedItems = new NSEItem[] {};
		}

		#region Context Menu Members
		
		/// <summary>
		/// Writes the help text (GCS_HELPTEXT set) or else the command name of the item with this
		/// ID, as UTF-16 or ANSI per GCS_UNICODE. Unknown IDs write nothing and return 0; any
		/// exception returns 1.
		/// </summary>
		public virtual int GetCommandStringImpl( IntPtr idCmd, int uTypeP, IntPtr pwReserved, IntPtr pszName, int cchMax )
		{
			GetCommandStringFlags uType = (GetCommandStringFlags)uTypeP;
			
			try
			{
				if( ( uType & GetCommandStringFlags.GCS_HELPTEXT ) == GetCommandStringFlags.GCS_HELPTEXT )
				{
					ShellMenuItem item = _shellMenu.DotNetShellMenu.m_GetNETShellMenuItem( (int)idCmd );
					
					if( item != null )
					{
						// cchMax counts characters, so the UTF-16 write gets twice that as its
						// size: a 40-character buffer is passed as 80.
						if( ( uType & GetCommandStringFlags.GCS_UNICODE ) == GetCommandStringFlags.GCS_UNICODE )
							NativeMethods.WriteUnicodeString( item.Help, pszName, (uint)( cchMax * 2 ) );
						else
							NativeMethods.WriteAnsiString( item.Help, pszName, (uint)cchMax );
					}
				}
				else
				{
					ShellMenuItem item = _shellMenu.DotNetShellMenu.m_GetNETShellMenuItem( (int)idCmd );
					
					if( item != null )
					{
						if( ( uType & GetCommandStringFlags.GCS_UNICODE ) == GetCommandStringFlags.GCS_UNICODE )
						{
							int retVal = NativeMethods.WriteUnicodeString( item.CommandName, pszName, (uint)( cchMax * 2 ) );
						}
						else
							NativeMethods.WriteAnsiString( item.CommandName, pszName, (uint)cchMax );
					}
				}
			}
			catch
			{
				return( 1 );
			}
			
			return( 0 );
		}

		/// <summary>
		/// Resolves the menu item from lpVerb and hands it, with the selection, window handle, show
		/// style and mask, to the folder's ExecuteMenuitems event. Returns 1 if anything throws,
		/// otherwise 0.
		/// </summary>
		public virtual unsafe int InvokeCommandImpl( IntPtr lpiciP )
		{
			CMINVOKECOMMANDINFO* lpInvokeCommandInfo = (CMINVOKECOMMANDINFO*)lpiciP.ToPointer();
			bool setTime = FolderHelper.GetState( _folder, 6 );
			
			try
			{
				ShellMenuItem item = null;
				
				// A nonzero high word means lpVerb points to an ANSI verb; otherwise it holds a
				// command ID, so a lpVerb of 3 is looked up as menu ID 3.
				if( NativeMethods.HiWord( lpInvokeCommandInfo->lpVerb ) != 0 )
				{
					// Invoked by their command strings
					string	commandString =
						Marshal.PtrToStringAnsi( lpInvokeCommandInfo->lpVerb );
					// A verb string yields a standalone item built from the verb and -1, not one
					// looked up in _shellMenu.
					item = new ShellMenuItem( null, commandString, commandString, commandString, -1 );
				}
				else
				{
					// Invoked by the menu IDs
					int itemID = lpInvokeCommandInfo->lpVerb.ToInt32();
					// If the lookup returns null the event is still raised, with a null MenuItem.
					item = _shellMenu.DotNetShellMenu.m_GetNETShellMenuItem( itemID );
				}
				
				ShowWindowStyle	showWindowStyle = (ShowWindowStyle)lpInvokeCommandInfo->nShow;
				InvokeCommandMask mask = lpInvokeCommandInfo->fMask;
				
				ExecuteMenuitemsEventArgs executeMenuitemsEventArgs =
					new ExecuteMenuitemsEventArgs( item, _selectedItems, lpInvokeCommandInfo->hwnd,
						showWindowStyle, mask );
				
				_folder.RaiseExecuteMenuitemsEvent( executeMenuitemsEventArgs );
			}
			catch
			{
				return( 1 );
			}
			
			return( 0 );
		}

		public virtual int QueryContextMenuImpl( IntPtr hMenu, int indexMenu, int idCmdFirst, int idCmdLast, uint uFlags )
		{
			try
			{
				// Each query replaces any earlier ShellMenu, so later lookups see only items added
				// during this call.
				_shellMenu = new ShellMenu( hMenu, idCmdFirst );
				
				// The last argument is the size of the ID range Explorer allows: idCmdFirst 100
				// and idCmdLast 199 give 100 IDs.
				GetMenuitemsEventArgs getMenuItemsEventArgs = new GetMenuitemsEventArgs(
					_shellMenu, _selectedItems, (QueryContextMenuFlags)uFlags,
					indexMenu, idCmdLast - idCmdFirst + 1 );
					
				_folder.RaiseGetMenuitemsEvent( getMenuItemsEventArgs );
				
				// After the handlers run, m_iMenuItemEnd plus the extra IDs they reserved in
				// NumIDsUsed must not pass idCmdLast; the exception is caught below and reported
				// as QueryContextMenuFailed.
				if( ( _shellMenu.DotNetShellMenu.m_iMenuItemEnd +
					getMenuItemsEventArgs.NumIDsUsed ) > idCmdLast )
				{
					// Your app has used more menu item IDs than was provided by Windows Explorer
					throw new InvalidOperationException( LicenseKeyStore.GetString( 1009 ) );
				}
				
				// Returns the count of IDs consumed: m_iMenuItemStart 100, m_iMenuItemEnd 105 and
				// NumIDsUsed 2 give 7.
				return( _shellMenu.DotNetShellMenu.m_iMenuItemEnd - _shellMenu.DotNetShellMenu.m_iMenuItemStart +
					getMenuItemsEventArgs.NumIDsUsed );
			}
			catch
			{
				return( NativeMethods.QueryContextMenuFailed );
			}
		}

		#endregion
	
		/// <summary>
		/// Handles the measuring of rendered menu items.
		/// </summary>
		/// <param name="lParam1">The message's first parameter.</param>
		/// <param name="lParam2">A pointer to the structure that contains the information needed to determine the width and height of a menu item.</param>
		/// <returns>Always zero.</returns>
		private int HandleMeasureItemMsg( IntPtr lParam1, IntPtr lParam2 )
		{
			try
			{
				// Reads the measure structure, builds a Graphics on the screen DC, and finds the
				// item by the ID held in Right.
				LayoutBox measure = (LayoutBox)Marshal.PtrToStructure( lParam2, typeof( LayoutBox ) );

				IntPtr dc = NativeMethods.GetDC( IntPtr.Zero );
				Graphics graphics = Graphics.FromHdc( dc );

				ShellMenuItem item = _shellMenu.DotNetShellMenu.m_GetNETShellMenuItemByItemID( measure.Right );
				NSEMeasureItemEventArgs measureArgs = new NSEMeasureItemEventArgs( item, graphics,
					measure.Bottom, measure.Width );

				try
				{
					// Raise the event
					_folder.OnMeasureMenuItem( measureArgs );
				}
				finally
				{
					// The Graphics wraps dc, so it is disposed before ReleaseDC hands the DC back.
					graphics.Dispose();
				}
			
				int retVal = NativeMethods.ReleaseDC( IntPtr.Zero, dc );
				// Sizes go back crosswise to how they were read: the constructor took Bottom as
				// width and Width as height, so Width now gets ItemHeight and Bottom gets
				// ItemWidth.
				measure.Width = measureArgs.ItemHeight;
				measure.Bottom = measureArgs.ItemWidth;
				Marshal.StructureToPtr( measure, lParam2, false );
			}
			catch {}

			return( 0 );
		}

		/// <summary>
		/// Handles the drawing of owner-drawn menu items.
		/// </summary>
		/// <param name="lParam1">The message's first parameter.</param>
		/// <param name="lParam2">A pointer to the structure that contains the information needed to draw an owner-drawn menu item.</param>
		/// <returns>Always zero.</returns>
		private int HandleDrawItemMsg( IntPtr lParam1, IntPtr lParam2 )
		{
			// Tag supplies the device context and Right the item ID. This handler has no catch, so
			// an exception from the draw event reaches the caller after the Graphics is disposed.
			DisplayInfo draw = (DisplayInfo)Marshal.PtrToStructure( lParam2, typeof( DisplayInfo ) );
			Graphics graphics = Graphics.FromHdc( draw.Tag );

			try
			{
				ShellMenuItem item = _shellMenu.DotNetShellMenu.m_GetNETShellMenuItemByItemID( draw.Right );
				NSEDrawItemEventArgs drawArgs = new NSEDrawItemEventArgs( item, graphics,
					SystemInformation.MenuFont,
					Rectangle.FromLTRB( draw.Region.left, draw.Region.top, draw.Region.right, draw.Region.bottom ),
					(DrawItemState)draw.Depth );

				// Event
				_folder.OnDrawMenuItem( drawArgs );
			}
			finally
			{
				graphics.Dispose();
			}

			return( 0 );
		}

		private int HandleInitMenuPopupMsg( IntPtr wParam, IntPtr lParam )
		{
			try
			{
				// wParam is the handle of the submenu being opened; the folder is notified only
				// when ShellMenu knows that handle.
				ShellMenuItem item = _shellMenu.DotNetShellMenu.m_GetNETShellSubMenuItem( wParam );

				if( item != null )
				{
					_folder.OnPopupSubMenu( item );
				}
			}
			catch {}

			return( 0 );
		}

		/// <summary>
		/// Handles messages sent to owner-drawn menu items and submenus.
		/// </summary>
		/// <param name="uMsg">The received message.</param>
		/// <param name="wParam">The message's first parameter.</param>
		/// <param name="lParam">The message's second parameter.</param>
		/// <returns>Always zero.</returns>
		public virtual int HandleMenuMsgImpl( int uMsg, IntPtr wParam, IntPtr lParam )
		{
			switch( (WindowsMessage)uMsg )
			{
				case WindowsMessage.WM_MEASUREITEM:
					return HandleMeasureItemMsg( wParam, lParam );

				case WindowsMessage.WM_DRAWITEM:
					return HandleDrawItemMsg( wParam, lParam );

				case WindowsMessage.WM_INITMENUPOPUP:
					return HandleInitMenuPopupMsg( wParam, lParam );

				default:
					return( 0 );
			}
		}

		#region IChangeNotifier Members

		/// <summary>
		/// The explicit members in this and the next two regions only forward to the Impl method
		/// whose parameters they share.
		/// </summary>
		int IChangeNotifier.RegisterObserver( IntPtr idCmd, int uType, IntPtr pwReserved, IntPtr pszName, int cchMax )
		{
			return this.GetCommandStringImpl( idCmd, uType, pwReserved, pszName, cchMax );
		}

		int IChangeNotifier.UnadviseChange( IntPtr lpici )
		{
			return this.InvokeCommandImpl( lpici );
		}

		int IChangeNotifier.AdviseChange( IntPtr hMenu, int indexMenu, int idCmdFirst, int idCmdLast, uint uFlags )
		{
			return this.QueryContextMenuImpl( hMenu, indexMenu, idCmdFirst, idCmdLast, uFlags );
		}

		#endregion

		#region IRenderTarget Members
		
		int IRenderTarget.Blit( IntPtr idCmd, int uType, IntPtr pwReserved, IntPtr pszName, int cchMax )
		{
			return this.GetCommandStringImpl( idCmd, uType, pwReserved, pszName, cchMax );
		}

		int IRenderTarget.Release( IntPtr lpici )
		{
			return this.InvokeCommandImpl( lpici );
		}

		int IRenderTarget.Draw( IntPtr hMenu, int indexMenu, int idCmdFirst, int idCmdLast, uint uFlags )
		{
			return this.QueryContextMenuImpl( hMenu, indexMenu, idCmdFirst, idCmdLast, uFlags );
		}

		int IRenderTarget.SetPixel( int uMsg, IntPtr wParam, IntPtr lParam )
		{
			return this.HandleMenuMsgImpl( uMsg, wParam, lParam );
		}

		#endregion

		#region IStreamBuffer Members
		
		int IStreamBuffer.Lock( int uMsg, IntPtr wParam, IntPtr lParam )
		{
			return this.HandleMenuMsgImpl( uMsg, wParam, lParam );
		}

		int IStreamBuffer.Unlock( int uMsg, IntPtr wParam, IntPtr lParam, IntPtr plResult )
		{
			// plResult is ignored, so nothing is written to the caller's result slot.
			return this.HandleMenuMsgImpl( uMsg, wParam, lParam );
		}

		int IStreamBuffer.Write( IntPtr idCmd, int uType, IntPtr pwReserved, IntPtr pszName, int cchMax )
		{
			return this.GetCommandStringImpl( idCmd, uType, pwReserved, pszName, cchMax );
		}

		int IStreamBuffer.Flush( IntPtr lpici )
		{
			return this.InvokeCommandImpl( lpici );
		}

		int IStreamBuffer.Read( IntPtr hMenu, int indexMenu, int idCmdFirst, int idCmdLast, uint uFlags )
		{
			return this.QueryContextMenuImpl( hMenu, indexMenu, idCmdFirst, idCmdLast, uFlags );
		}

		#endregion
	}
}
