/*
 * Represents one item of a shell namespace extension. It turns the item into an item ID list,
 * answers the shell's icon, info tip and thumbnail requests by calling virtual hooks that
 * subclasses override, compares items by column value and sends change notifications. Shell calls
 * come in pairs that share state through fields: an Enumerate call builds and stores the icon
 * arguments that the following Next call reads, and a Search call stores the thumbnail arguments
 * that the following Cancel call reads, so the second call of each pair relies on the first.
 * Absolute ID lists are built by walking up through ParentFolder.
 */
using System;
using System.Collections.Generic;

using System.Collections;
using System.Drawing;
using System.Runtime.InteropServices;
using System.IO;
using Marshal = System.Runtime.InteropServices.Marshal;

namespace LogicNP.EZNamespaceExtensions
{
	using NativeInterop;

	/// <summary>
	/// Implements the shell-facing interfaces explicitly, so the shell reaches them only through
	/// interface calls, while subclasses customise behaviour through the public virtual methods.
	/// </summary>
	[Guid("7fc15bfb-b668-47e2-807a-2c3e565e2f15")]
	public class NSEItem : IEventSource, IEventSourceLegacy, IHandleEnumerator, IRegionProvider, ISearchCallback
	{
		#region Members

		private const int S_OK = 0;
		private const int S_FALSE = 1;
		private const uint GIL_NOTFILENAME = 8;
		private const int BUFFER_SIZE = 200;
		private const int SHITEMID_HEADER_SIZE = 4;
		private const int PIDL_HEADER_SIZE = 6;
		private const int CLSID_STATIC = 31802;
		private const int IEIFLAG_CACHE = 2;
		private const uint SVSI_EDIT = 3;

		/// <summary>
		/// Owning folder. CreatePidl uses its allocator when it has one, and the parent chain is
		/// walked upward to build absolute ID lists and to find RootFolder.
		/// </summary>
		internal NSEFolder parentFolder;

		/// <summary>
		/// Set by either Enumerate method and read by the matching Next call, which has no other
		/// way to learn the extraction mode or icon file.
		/// </summary>
		private GetIconFileAndIndexEventArgs mGetIconFileAndIndexEventArgs;
		/// <summary>
		/// Set by GetLocationImpl and read later by ExtractImpl.
		/// </summary>
		private GetThumbnailEventArgs mGetThumbnailEventArgs;

		#endregion

        #region Constructor

		protected internal NSEItem()
		{
		}

        #endregion

        #region Pidl Implementation

        /// <summary>
        /// Defers to the allocator overload when the parent folder supplies one. Otherwise it
        /// allocates with COM task memory a single item followed by a zero terminator, and the
        /// caller owns the returned block.
        /// </summary>
        internal IntPtr CreatePidl()
		{
			if (parentFolder != null)
			{
				if (parentFolder.mPidlAllocator != null)
				{
					return CreatePidl(parentFolder.mPidlAllocator);
				}
			}

            BinaryWriter writer = null;
			IntPtr pidl = IntPtr.Zero;

			try
			{
				MemoryStream mem = new MemoryStream(BUFFER_SIZE);

				writer = new BinaryWriter(mem);

				// The subclass writes its identifying bytes here, and those bytes become the body
				// of the item ID.
				Serialize(writer);

				int length = (int)mem.Length;

				// Pads the body to a multiple of four. Example: a 10-byte body gives 10 % 4 = 2,
				// so padding is 4 - 2 = 2.
				int padding = length % 4;

				if (padding != 0)
					padding = 4 - (length % 4);

				// For a 10-byte body this is 6 + 10 + 2 = 18 bytes: a 4-byte item header, the body
				// and padding, then a 2-byte terminator.
				pidl = Marshal.AllocCoTaskMem(PIDL_HEADER_SIZE + length + padding);

				// The item size counts its own header. For the example it is 10 + 4 + 2 = 16,
				// which is also the offset of the terminator written below.
				Marshal.WriteInt16(pidl, (short)(length + SHITEMID_HEADER_SIZE + padding));
				Marshal.WriteInt16(pidl, 2, (short)CLSID_STATIC);

				// GetBuffer can return an array longer than the stream, so only the first length
				// bytes are copied.
				byte[] buffer = mem.GetBuffer();
				Marshal.Copy(buffer, 0, NativeMethods.AddOffset(pidl, SHITEMID_HEADER_SIZE), length);

				Marshal.WriteInt16(pidl, SHITEMID_HEADER_SIZE + length + padding, (short)0);
			}
			catch
			{
				// Any failure during serialisation or copying gives IntPtr.Zero instead of an
				// exception.
				pidl = IntPtr.Zero;
			}
			finally
			{
				if (writer != null)
					writer.Close();
			}

			return pidl;
		}

		/// <summary>
		/// Builds the same item header and body as the parameterless overload, but in memory from
		/// the given allocator, and writes them starting four bytes into the block. For a 10-byte
		/// body it allocates 4 + 4 + 10 + 2 = 20 bytes. Unlike the other overload, this code writes
		/// no zero terminator itself.
		/// </summary>
		internal IntPtr CreatePidl(IMemoryAllocator allocator)
		{
			BinaryWriter writer = null;
			IntPtr pidl = IntPtr.Zero;

			try
			{
				MemoryStream mem = new MemoryStream(BUFFER_SIZE);

				writer = new BinaryWriter(mem);

				Serialize(writer);

				int length = (int)mem.Length;

				int padding = length % 4;

				if (padding != 0)
					padding = 4 - (length % 4);

				pidl = allocator.Alloc(SHITEMID_HEADER_SIZE + SHITEMID_HEADER_SIZE + length + padding);

				IntPtr pointer = NativeMethods.AddOffset(pidl, SHITEMID_HEADER_SIZE);

				Marshal.WriteInt16(pointer, (short)(length + SHITEMID_HEADER_SIZE + padding));
				Marshal.WriteInt16(pointer, 2, (short)CLSID_STATIC);

				byte[] buffer = mem.GetBuffer();
				Marshal.Copy(buffer, 0, NativeMethods.AddOffset(pointer, SHITEMID_HEADER_SIZE), length);
			}
			catch
			{
				pidl = IntPtr.Zero;
			}
			finally
			{
				if (writer != null)
					writer.Close();
			}

			return pidl;
		}

		/// <summary>
		/// Empty by default, so an item that does not override it gets an ID with an empty body.
		/// </summary>
		public virtual void Serialize(BinaryWriter writer)
		{
		}

		#endregion

		#region Shell Extension Implementations

		/// <summary>
		/// Runs the GetIconFileAndIndex hook and turns the mode it chose into a Unicode icon file
		/// string written to pszIconFile (at most cchMax characters), an icon index and flags. It
		/// returns S_FALSE when no icon is offered or the hook throws. The stored arguments decide
		/// what the following Next call does.
		/// </summary>
		int IEventSource.Enumerate(uint flags, IntPtr pszIconFile, int cchMax, out int iIndex, out uint pwFlags)
		{
			iIndex = 0;
			pwFlags = 0;

			try
			{
				mGetIconFileAndIndexEventArgs = new GetIconFileAndIndexEventArgs((IconExtractFlags)flags);
				GetIconFileAndIndex(mGetIconFileAndIndexEventArgs);

				if (mGetIconFileAndIndexEventArgs.IconExtractMode == IconExtractMode.None)
				{
					return S_FALSE;
				}
				else if (mGetIconFileAndIndexEventArgs.IconExtractMode == IconExtractMode.IconFileAndIndex)
				{
					// A file-and-index mode with an empty file gives no usable location, so it is
					// reported the same way as None.
					if (mGetIconFileAndIndexEventArgs.IconFile == String.Empty)
					{
						return S_FALSE;
					}

					iIndex = mGetIconFileAndIndexEventArgs.IconIndex;
					int written = NativeMethods.WriteUnicodeString(mGetIconFileAndIndexEventArgs.IconFile, pszIconFile, (uint)cchMax);
				}
				else if (mGetIconFileAndIndexEventArgs.IconExtractMode == IconExtractMode.Icons)
				{
					// GIL_NOTFILENAME is set for every mode except file-and-index, because the
					// written string is not a real file to load an icon from, and the Next call
					// then has to supply the icons.
					pwFlags = GIL_NOTFILENAME;
					iIndex = mGetIconFileAndIndexEventArgs.IconIndex;
					int written = NativeMethods.WriteUnicodeString(mGetIconFileAndIndexEventArgs.IconFile, pszIconFile, (uint)cchMax);
				}
				else if (mGetIconFileAndIndexEventArgs.IconExtractMode == IconExtractMode.FromManagedResource)
				{
					pwFlags = GIL_NOTFILENAME;
					iIndex = 0;
					int written = NativeMethods.WriteUnicodeString(mGetIconFileAndIndexEventArgs.IconFile, pszIconFile, (uint)cchMax);
				}
				else if (mGetIconFileAndIndexEventArgs.IconExtractMode == IconExtractMode.SystemImageListIndexSpecified)
				{
					pwFlags = GIL_NOTFILENAME;
					iIndex = mGetIconFileAndIndexEventArgs.IconIndex;

					// Both system-image-list modes write the Shell32 resource string as the
					// location and differ only in how the index is found.
					int written = NativeMethods.WriteUnicodeString(Resource.GetResourceString(Resource.Key.Shell32), pszIconFile, (uint)cchMax);
				}
				else if (mGetIconFileAndIndexEventArgs.IconExtractMode == IconExtractMode.SystemImageListIndexFromPath)
				{
					pwFlags = GIL_NOTFILENAME;

					// Bit 0 of the request flags selects the file-attributes form of the index
					// lookup (flag value 2). Otherwise the lookup uses 0.
					bool useFileAttributes = ((flags & 1u) != 0);

					iIndex = NativeMethods.GetIconIndex(mGetIconFileAndIndexEventArgs.IconFile, useFileAttributes ? 2u : 0u);

					int written = NativeMethods.WriteUnicodeString(Resource.GetResourceString(Resource.Key.Shell32), pszIconFile, (uint)cchMax);
				}
			}
			catch
			{
				return S_FALSE;
			}

			return S_OK;
		}

		/// <summary>
		/// Supplies icon handles after Enumerate. For file-and-index mode it returns S_FALSE so the
		/// icon is loaded from the file given earlier. For a managed resource it loads and resizes
		/// the icon itself. For any other mode it asks the GetIcons hook for handles.
		/// </summary>
		int IEventSource.Next(IntPtr pszFile, uint nIconIndex, ref IntPtr phiconLarge, ref IntPtr phiconSmall, uint nIconSize)
		{
			try
			{
				if (mGetIconFileAndIndexEventArgs.extractMode == IconExtractMode.IconFileAndIndex)
				{
					return S_FALSE;
				}
				else if (mGetIconFileAndIndexEventArgs.extractMode == IconExtractMode.FromManagedResource)
				{
					phiconLarge = phiconSmall = IntPtr.Zero;

					// The requested sizes are packed into one value: the low word is the large
					// size and the high word is the small size. Example: 0x00100020 gives small 16
					// and large 32.
					int iconSizeSmall = (int)NativeMethods.HiWord(nIconSize);
					int iconSizeStandard = (int)NativeMethods.LoWord(nIconSize);

					// A string with no comma is a manifest resource name. Otherwise the part
					// before the comma names a resource set and the part after it names the entry.
					int pos = mGetIconFileAndIndexEventArgs.IconFile.IndexOf(',');
					Icon icon = null;

					if (pos == -1)
					{
						// Extract an icon embedded using Visual Studio as a resource file
						Stream iconStream = GetType().Assembly.GetManifestResourceStream(mGetIconFileAndIndexEventArgs.IconFile);
						if (iconStream != null)
						{
							icon = new Icon(iconStream);
							iconStream.Close();
						}
					}
					else
					{
						// Extract an icon embedded as a managed resource
						string resourceName = mGetIconFileAndIndexEventArgs.IconFile.Substring(0, pos);
						// Removes every "Resources." from the set name. Example:
						// "App.Resources.Icons,Folder" loads set "App.Icons" and entry "Folder".
						resourceName = resourceName.Replace(@"Resources.", "");

						string variableName = mGetIconFileAndIndexEventArgs.IconFile.Substring(pos + 1);

						System.Resources.ResourceManager resources = new System.Resources.ResourceManager(resourceName, GetType().Assembly);
						icon = resources.GetObject(variableName) as Icon;
						resources.ReleaseAllResources();
					}

					if (icon != null)
					{
						// The handles returned to the shell are copies, so the managed Icon
						// objects can be disposed straight after.
						phiconLarge = NativeMethods.CopyBitmap(icon.Handle, iconSizeStandard, iconSizeStandard);
						Icon iconSmall = new Icon(icon, new Size(iconSizeSmall, iconSizeSmall));
						phiconSmall = NativeMethods.CopyBitmap(iconSmall.Handle, 0, 0);
						iconSmall.Dispose();
						icon.Dispose();
					}
					else
					{
						return S_FALSE;
					}
				}
				else
				{
					phiconLarge = phiconSmall = IntPtr.Zero;

					int iconSizeSmall = (int)NativeMethods.HiWord(nIconSize);
					int iconSizeStandard = (int)NativeMethods.LoWord(nIconSize);

					GetIconsEventArgs e = new GetIconsEventArgs(iconSizeSmall, iconSizeStandard);

					GetIcons(e);

					// A handle the hook leaves at zero stays zero, because both outputs were
					// cleared above.
					if (e.HLargeIcon != IntPtr.Zero)
						phiconLarge = e.HLargeIcon;

					if (e.HSmallIcon != IntPtr.Zero)
						phiconSmall = e.HSmallIcon;
				}
			}
			catch
			{
				return NativeMethods.E_FAIL;
			}

			return S_OK;
		}

		/// <summary>
		/// Same flow as the Unicode Enumerate, but it writes the location as an ANSI string. One
		/// difference: managed-resource mode reports index 1 here instead of 0.
		/// </summary>
		int IEventSourceLegacy.Enumerate(uint flags, IntPtr pszIconFile, int cchMax, out int iIndex, out uint pwFlags)
		{
			iIndex = 0;
			pwFlags = 0;

			try
			{
				mGetIconFileAndIndexEventArgs = new GetIconFileAndIndexEventArgs((IconExtractFlags)flags);
				GetIconFileAndIndex(mGetIconFileAndIndexEventArgs);

				if (mGetIconFileAndIndexEventArgs.IconExtractMode == IconExtractMode.None)
				{
					return S_FALSE;
				}
				else if (mGetIconFileAndIndexEventArgs.IconExtractMode == IconExtractMode.IconFileAndIndex)
				{
					if (mGetIconFileAndIndexEventArgs.IconFile == String.Empty)
					{
						return S_FALSE;
					}

					iIndex = mGetIconFileAndIndexEventArgs.IconIndex;
					NativeMethods.WriteAnsiString(mGetIconFileAndIndexEventArgs.IconFile, pszIconFile, (uint)cchMax);
				}
				else if (mGetIconFileAndIndexEventArgs.IconExtractMode == IconExtractMode.Icons)
				{
					pwFlags = GIL_NOTFILENAME;
					iIndex = mGetIconFileAndIndexEventArgs.IconIndex;
					NativeMethods.WriteAnsiString(mGetIconFileAndIndexEventArgs.IconFile, pszIconFile, (uint)cchMax);
				}
				else if (mGetIconFileAndIndexEventArgs.IconExtractMode == IconExtractMode.FromManagedResource)
				{
					pwFlags = GIL_NOTFILENAME;
					iIndex = 1;
					NativeMethods.WriteAnsiString(mGetIconFileAndIndexEventArgs.IconFile, pszIconFile, (uint)cchMax);
				}
				else if (mGetIconFileAndIndexEventArgs.IconExtractMode == IconExtractMode.SystemImageListIndexSpecified)
				{
					pwFlags = GIL_NOTFILENAME;
					iIndex = mGetIconFileAndIndexEventArgs.IconIndex;

					NativeMethods.WriteAnsiString(Resource.GetResourceString(Resource.Key.Shell32), pszIconFile, (uint)cchMax);
				}
				else if (mGetIconFileAndIndexEventArgs.IconExtractMode == IconExtractMode.SystemImageListIndexFromPath)
				{
					pwFlags = GIL_NOTFILENAME;

					bool useFileAttributes = ((flags & 1u) != 0);

					iIndex = NativeMethods.GetIconIndex(mGetIconFileAndIndexEventArgs.IconFile, useFileAttributes ? 2u : 0u);

					NativeMethods.WriteAnsiString(Resource.GetResourceString(Resource.Key.Shell32), pszIconFile, (uint)cchMax);
				}
			}
			catch
			{
				return S_FALSE;
			}

			return S_OK;
		}

		/// <summary>
		/// Identical to the Unicode Next. It reads the arguments stored by whichever Enumerate ran
		/// last.
		/// </summary>
		int IEventSourceLegacy.Next(IntPtr pszFile, uint nIconIndex, ref IntPtr phiconLarge, ref IntPtr phiconSmall, uint nIconSize)
		{
			try
			{
				if (mGetIconFileAndIndexEventArgs.extractMode == IconExtractMode.IconFileAndIndex)
				{
					return S_FALSE;
				}
				else if (mGetIconFileAndIndexEventArgs.extractMode == IconExtractMode.FromManagedResource)
				{
					phiconLarge = phiconSmall = IntPtr.Zero;

					int iconSizeSmall = (int)NativeMethods.HiWord(nIconSize);
					int iconSizeStandard = (int)NativeMethods.LoWord(nIconSize);

					int pos = mGetIconFileAndIndexEventArgs.IconFile.IndexOf(',');
					Icon icon = null;

					if (pos == -1)
					{
						// Extract an icon embedded using Visual Studio as a resource file
						Stream iconStream = GetType().Assembly.GetManifestResourceStream(mGetIconFileAndIndexEventArgs.IconFile);
						if (iconStream != null)
						{
							icon = new Icon(iconStream);
							iconStream.Close();
						}
					}
					else
					{
						// Extract an icon embedded as a managed resource
						string resourceName = mGetIconFileAndIndexEventArgs.IconFile.Substring(0, pos);
						resourceName = resourceName.Replace(@"Resources.", "");

						string variableName = mGetIconFileAndIndexEventArgs.IconFile.Substring(pos + 1);

						System.Resources.ResourceManager resources = new System.Resources.ResourceManager(resourceName, GetType().Assembly);
						icon = resources.GetObject(variableName) as Icon;
						resources.ReleaseAllResources();
					}

					if (icon != null)
					{
						phiconLarge = NativeMethods.CopyBitmap(icon.Handle, iconSizeStandard, iconSizeStandard);
						Icon iconSmall = new Icon(icon, new Size(iconSizeSmall, iconSizeSmall));
						phiconSmall = NativeMethods.CopyBitmap(iconSmall.Handle, 0, 0);
						iconSmall.Dispose();
						icon.Dispose();
					}
					else
					{
						return S_FALSE;
					}
				}
				else
				{
					phiconLarge = phiconSmall = IntPtr.Zero;

					int iconSizeSmall = (int)NativeMethods.HiWord(nIconSize);
					int iconSizeStandard = (int)NativeMethods.LoWord(nIconSize);

					GetIconsEventArgs e = new GetIconsEventArgs(iconSizeSmall, iconSizeStandard);

					GetIcons(e);

					if (e.HLargeIcon != IntPtr.Zero)
						phiconLarge = e.HLargeIcon;

					if (e.HSmallIcon != IntPtr.Zero)
						phiconSmall = e.HSmallIcon;
				}
			}
			catch
			{
				return NativeMethods.E_FAIL;
			}

			return S_OK;
		}

		unsafe int IHandleEnumerator.Enumerate(uint dwFlags, IntPtr* ppwstrInfotip)
		{
			return GetInfoTipImpl(dwFlags, ppwstrInfotip);
		}

		/// <summary>
		/// Clears the output first, so an empty or null GetInfoTip result returns S_OK with a null
		/// pointer. A non-empty tip is copied into COM task memory, which the receiver has to free.
		/// </summary>
		private unsafe int GetInfoTipImpl(uint uFlags, IntPtr* wpszInfoTip)
		{
			try
			{
				(*wpszInfoTip) = IntPtr.Zero;
				string infotip = GetInfoTip();

				if (infotip == null || infotip == String.Empty)
				{
					return S_OK;
				}

				(*wpszInfoTip) = Marshal.StringToCoTaskMemUni(infotip);
			}
			catch
			{
				return S_FALSE;
			}

			return S_OK;
		}

		unsafe int IHandleEnumerator.ReadCount(uint* pdwFlags)
		{
			return GetInfoFlagsImpl(pdwFlags);
		}

		/// <summary>
		/// Reports no flags and E_NOTIMPL regardless of the input.
		/// </summary>
		private unsafe int GetInfoFlagsImpl(uint* pdwFlags)
		{
			*pdwFlags = 0;
			return NativeMethods.E_NOTIMPL;
		}

		/// <summary>
		/// Prepares a thumbnail request. It writes int.MaxValue as the priority when a priority
		/// pointer is given, stores the requested size range, color depth and flags for
		/// ExtractImpl, writes the thumbnail file path into the buffer, and sets or clears the
		/// cache flag according to GetThumbnailCachingPolicy.
		/// </summary>
		private int GetLocationImpl(IntPtr pszPathBuff, uint cchMax, IntPtr pdwPriority, ref IndexRange prgSize, int dwRecClrDepth, ref int pdwFlags)
		{
			try
			{
				if (!pdwPriority.Equals(IntPtr.Zero))
				{
					Marshal.WriteInt32(pdwPriority, int.MaxValue);
				}

				mGetThumbnailEventArgs = new GetThumbnailEventArgs(prgSize.Start, prgSize.End, dwRecClrDepth, (ThumbnailSettings)pdwFlags);

				// If the new arguments carry no file path, E_FAIL is returned before anything is
				// written to the buffer or flags.
				if (mGetThumbnailEventArgs.thumbnailFile == null)
					return NativeMethods.E_FAIL;

				int written = NativeMethods.WriteUnicodeString(mGetThumbnailEventArgs.thumbnailFile, pszPathBuff, cchMax);

				if (GetThumbnailCachingPolicy() == CachingPolicy.None)
				{
					// Indicate that the thumbnail will not be cached
					pdwFlags = pdwFlags & (~IEIFLAG_CACHE);
				}
				else
				{
					// Indicate that the thumbnail will be cached
					pdwFlags = pdwFlags | IEIFLAG_CACHE;
				}
			}
			catch
			{
				return S_FALSE;
			}

			return S_OK;
		}

		int IRegionProvider.Search(IntPtr pszPathBuff, uint cchMax, IntPtr pdwPriority, ref IndexRange prgSize, int dwRecClrDepth, ref int pdwFlags)
		{
			return GetLocationImpl(pszPathBuff, cchMax, pdwPriority, ref prgSize, dwRecClrDepth, ref pdwFlags);
		}

		int ISearchCallback.Search(IntPtr pszPathBuff, uint cchMax, IntPtr pdwPriority, ref IndexRange prgSize, int dwRecClrDepth, ref int pdwFlags)
		{
			return GetLocationImpl(pszPathBuff, cchMax, pdwPriority, ref prgSize, dwRecClrDepth, ref pdwFlags);
		}

		/// <summary>
		/// Calls the GetThumbnail hook with the arguments stored by the last Search call and writes
		/// a bitmap handle through hbmpThumbnail. A raw handle from the hook is preferred;
		/// otherwise the managed thumbnail is converted to a bitmap handle and disposed. E_FAIL is
		/// returned when neither is set.
		/// </summary>
		private int ExtractImpl(IntPtr hbmpThumbnail)
		{
			try
			{
				GetThumbnail(mGetThumbnailEventArgs);

				IntPtr handle = IntPtr.Zero;

				if (mGetThumbnailEventArgs.bitmapHandle != IntPtr.Zero)
				{
					handle = mGetThumbnailEventArgs.bitmapHandle;
				}
				else if (mGetThumbnailEventArgs.Thumbnail != null)
				{
					handle = mGetThumbnailEventArgs.thumbnail.GetHbitmap();
					mGetThumbnailEventArgs.thumbnail.Dispose();
				}
				else
				{
					return NativeMethods.E_FAIL;
				}

				Marshal.WriteIntPtr(hbmpThumbnail, handle);
			}
			catch
			{
			}
			return S_OK;
		}

		int IRegionProvider.Cancel(IntPtr phbmpThumbnail)
		{
			return ExtractImpl(phbmpThumbnail);
		}

		int ISearchCallback.Cancel(IntPtr phbmpThumbnail)
		{
			return ExtractImpl(phbmpThumbnail);
		}

		/// <summary>
		/// Default stamp is the current time, so every call reports a new value unless a subclass
		/// overrides it.
		/// </summary>
		public virtual DateTime GetThumbnailDateTimeStamp()
		{
			return DateTime.Now;
		}

		/// <summary>
		/// Returns the stamp as a FILETIME. With CachingPolicy.None it always uses the current time
		/// and ignores the override, so any cached copy looks out of date.
		/// </summary>
		int ISearchCallback.GetCount(ref long plStamp)
		{
			try
			{
				DateTime stamp;

				if (GetThumbnailCachingPolicy() == CachingPolicy.None)
				{
					stamp = DateTime.Now;
				}
				else
				{
					stamp = GetThumbnailDateTimeStamp();
				}

				plStamp = stamp.ToFileTime();
			}
			catch
			{
				return S_FALSE;
			}

			return S_OK;
		}

        #endregion

        #region Event and Callback Handlers

		/// <summary>
		/// The None default makes GetLocationImpl clear the cache flag and GetCount report the
		/// current time.
		/// </summary>
		public virtual CachingPolicy GetThumbnailCachingPolicy()
        {
            return CachingPolicy.None;
        }

		public virtual void GetIconFileAndIndex(GetIconFileAndIndexEventArgs e)
        {
        }

        public virtual void GetIcons(GetIconsEventArgs e)
        {
        }

        public virtual void DragEnter(NSEDragEventArgs e)
        {
        }

        public virtual void DragLeave(System.EventArgs e)
        {
        }

        public virtual void DragOver(NSEDragEventArgs e)
        {
        }

        public virtual void DragDrop(NSEDragEventArgs e)
        {
        }

		public virtual FileDescriptor GetFileDescriptor()
		{
			return null;
		}

		#endregion

		#region ShellColumn Sorting and Comparison Methods

		/// <summary>
		/// Orders plain NSEItem instances after folders and after items of subclass types, then
		/// compares the two items' values for the column. VarCmp reports less, equal and greater as
		/// 0, 1 and 2, and subtracting one gives -1, 0 and 1. Example: equal values give 1 - 1 = 0.
		/// </summary>
		public virtual int CompareTo(NSEItem otherItem, ShellColumn column)
		{
            // Exact type checks: an item of any subclass other than NSEFolder is not treated as a
            // plain item in these two branches.
            if (GetType().Equals(typeof(NSEItem)))
			{
				if (otherItem is NSEFolder)
				{
					return 1;
                }
			}
            else if (otherItem.GetType().Equals(typeof(NSEItem)))
			{
				return -1;
            }

			int result = 0;

			VARIANT myVariant = new VARIANT();
			myVariant.vt = VarType.VT_EMPTY;

			VARIANT otherVariant = new VARIANT();
			otherVariant.vt = VarType.VT_EMPTY;

			try
			{
				// When either item gives no value, result stays 0 and the items count as equal.
				if (GetColumnValueEx(ref myVariant, column))
				{
					if (otherItem.GetColumnValueEx(ref otherVariant, column))
					{
						result = NativeMethods.VarCmp(ref myVariant, ref otherVariant, 1024, 0);
					
						if (result >= 0)
						{
							result--;
						}
					}
				}
			}
			finally
			{
				// Both variants are cleared even when a value fetch throws, which frees any string
				// placed in them by GetColumnValueEx.
				int hr = NativeMethods.VariantClear(ref myVariant);
				hr = NativeMethods.VariantClear(ref otherVariant);
			}

			return result;
		}

		#endregion

		#region ShellColumn Overridable Methods

		public virtual bool IsValid()
		{
			return true;
		}

		public virtual NSEItemAttributes GetAttributes(NSEItemAttributes requested)
		{
			return NSEItemAttributes.None;
		}

		public virtual Stream GetStream()
		{
			return null;
		}

		public virtual bool OnChangeName(ChangeNameEventArgs e)
		{
			return false;
		}

		/// <summary>
		/// Default gives the display name for every column, so every column sorts by name unless
		/// overridden.
		/// </summary>
		public virtual object GetColumnValue(ShellColumn column)
		{
			return this.GetDisplayName();
		}

		/// <summary>
		/// Stores the column value as a string variant. A null value returns false, and CompareTo
		/// then treats the pair as equal.
		/// </summary>
		public virtual bool GetColumnValueEx(ref VARIANT value, ShellColumn column)
		{
			object columnValue = GetColumnValue(column);
			if (columnValue != null)
			{
				value.SetValue(columnValue.ToString());
				return true;
			}
			return false;
        }

		public virtual string GetInfoTip()
		{
			return this.GetDisplayName();
		}

		public virtual void GetOverlayIcon(GetOverlayIconEventArgs e)
		{
			e.OverlayIconType = OverlayIconType.None;
		}

		public virtual string GetDisplayName()
		{
			return String.Empty;
		}

		public virtual string GetDisplayNameEx(DisplayNameFlags flags)
		{
			return GetDisplayName();
		}

		public virtual int[] GetXPTaskPaneColumnIndices()
		{
			return new int[0];
		}

		public virtual int[] GetTileViewColumnIndices()
		{
			return new int[0];
		}

		public virtual int[] GetPreviewDetailsColumnIndices()
		{
			return new int[0];
		}

		public virtual int[] GetContentViewColumnIndices()
		{
			// Unlike the other view index lists, which are empty by default, this one names column
			// 0.
			return new int[] { 0 };
		}

		public virtual void GetThumbnail(GetThumbnailEventArgs e)
		{
		}

        #endregion

        #region Properties

		public NSEFolder ParentFolder
		{
			get
			{
				return parentFolder;
			}
			set
			{
				parentFolder = value;
			}
		}

		/// <summary>
		/// Climbs to the topmost ancestor. It returns that ancestor only when it is a folder that
		/// holds its own root ID list, and returns null otherwise.
		/// </summary>
		public NSEFolder RootFolder
		{
			get
			{
				NSEItem item = this;

				while (item.ParentFolder != null)
				{
					item = item.ParentFolder;
				}

				NSEFolder folder = item as NSEFolder;

				if (folder == null)
					return null;

				if (folder.mRootFolderPidl == null)
					return null;

				return folder;
			}
		}

        #endregion

        #region Public Methods

		/// <summary>
		/// Tells the shell this item was removed, with a different notification for folders and for
		/// other items. The absolute ID list is freed afterwards, and failures are swallowed.
		/// </summary>
		public void Delete()
        {
			IntPtr pidl = IntPtr.Zero;

			try
			{
				pidl = RootPidl;

				NativeMethods.SHChangeNotify((this is NSEFolder) ? ShellItemFlags.Bit4 : ShellItemFlags.Bit2, StatusCode.Large, pidl, IntPtr.Zero);
			}
			catch
			{
			}
			finally
			{
				if (pidl != IntPtr.Zero)
                    ComMemory.Free(pidl);
			}
        }

        /// <summary>
        /// Builds an absolute ID list from this item upward, stopping before stopAtItem. Passing
        /// null walks to the top. The caller owns the result, and IntPtr.Zero means nothing was
        /// collected.
        /// </summary>
        internal IntPtr BuildPidlPath(NSEItem stopAtItem)
        {
            // Stack holding the relative PIDLs of the items walked
            Stack stack = new Stack(5);

			IntPtr pidl = IntPtr.Zero;
			byte[] firstItem = null;

			// Step through the item and all of its parents. An item that
			// holds a root PIDL of its own supplies the leading part of
			// the result; every other item contributes its relative PIDL.
			NSEItem item = this;

			while (item != stopAtItem)
			{
				// If several ancestors hold a root ID list, the last one met, which is the highest
				// one, is used as the prefix.
				if (item is NSEFolder && ((NSEFolder)item).mRootFolderPidl != null)
				{
                    firstItem = ((NSEFolder)item).mRootFolderPidl;
				}
				else
				{
					pidl = item.CreatePidl();
					stack.Push(pidl);
				}

				item = item.ParentFolder;
			}

			// Example: an item whose only ancestor is a root folder with a stored root ID list
			// pushes one relative ID, and the result is the root list plus that ID.
			if (firstItem == null && stack.Count == 0)
                return IntPtr.Zero;

			// Compose the resulting absolute PIDL
			IntPtr[] pidls = null;

			int itemCount = stack.Count;

			if (itemCount > 0)
			{
				pidls = new IntPtr[stack.Count];
				// Popping reverses the order of the walk, so the array runs from the highest
				// ancestor down to this item, which is the order CombinePidls joins them in.
				for (int i = 0; i < itemCount; i++)
				{
					pidls[i] = (IntPtr)stack.Pop();
				}
			}

			return ComMemory.CombinePidls(firstItem, pidls);
        }

        /// <summary>
        /// Builds a new allocation on every read, so each value read has to be freed.
        /// </summary>
        internal IntPtr RootPidl
        {
            get
            {
                return BuildPidlPath(null);
            }
        }

		internal bool IsFolder()
		{
			return (this is NSEFolder);
		}

        /// <summary>
        /// Asks the parent folder's shell view to start editing this item's label. It does nothing
        /// when there is no parent or no view. The temporary relative ID is freed and the view
        /// reference is released once the call returns.
        /// </summary>
        public void BeginLabelEdit()
        {
			if (parentFolder == null)
				return;

			IStreamCursor shellView = parentFolder.GetShellView();
			if (shellView == null)
				return;

			IntPtr pidl = CreatePidl();
			shellView.Seek(pidl, SVSI_EDIT);
			ComMemory.Free(pidl);
			int bogus = System.Runtime.InteropServices.Marshal.ReleaseComObject(shellView);

			shellView = null;
        }

        /// <summary>
        /// Same sequence as BeginLabelEdit, but the selection command value is passed to the view
        /// as its flags.
        /// </summary>
        public void Select(ItemSelectionCommand command)
        {
			if (parentFolder == null)
				return;

			IStreamCursor shellView = parentFolder.GetShellView();
			if (shellView == null)
				return;

			IntPtr pidl = CreatePidl();
			shellView.Seek(pidl, (uint)command);
			ComMemory.Free(pidl);
			int bogus = System.Runtime.InteropServices.Marshal.ReleaseComObject(shellView);

			shellView = null;
        }

        /// <summary>
        /// Sends an update notification for this item's absolute ID list, frees the list and
        /// swallows any failure.
        /// </summary>
        public void NotifyUpdated()
        {
			IntPtr pidl = IntPtr.Zero;

			try
			{
				pidl = RootPidl;

				NativeMethods.SHChangeNotify(ShellItemFlags.Bit13, StatusCode.Large, pidl, IntPtr.Zero);
			}
			catch
			{
			}
			finally
			{
				if (pidl != IntPtr.Zero)
					ComMemory.Free(pidl);
			}
        }

		/// <summary>
		/// Each read allocates a new relative ID, which the caller has to free.
		/// </summary>
		public IntPtr Pidl
		{
			get
			{
				return CreatePidl();
			}
		}

		public IntPtr PidlAbsolute
		{
			get
			{
				return RootPidl;
			}
		}

        #endregion
    }
}
