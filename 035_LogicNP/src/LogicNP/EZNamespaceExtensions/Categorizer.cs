/*
 * Supplies per-item categories for one column of a folder by answering the native IBlockAllocator
 * calls through virtual hooks that subclasses override. By default every item falls in category 0
 * with an empty name, and any two categories compare as equal.
 */
using System;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using System.Drawing.Design;
using NativeInterop;
using IBlockAllocator = NativeInterop.IBlockAllocator;

namespace LogicNP.EZNamespaceExtensions
{
	public class Categorizer : IBlockAllocator
	{
		internal NSEFolder ParentFolder;
		internal ShellColumn ColumnDefinition;

		// Prevent client from creating this category
		private Categorizer() { }

		/// <summary>
		/// This is the only constructor subclasses can reach. Both fields are set once here and
		/// then read by the explicit interface methods.
		/// </summary>
		protected internal Categorizer( NSEFolder parent , ShellColumn column )
		{
			ParentFolder = parent;
			ColumnDefinition = column;
		}

		public NSEFolder Parent { get{ return ParentFolder; } }
		public ShellColumn Column { get{ return ColumnDefinition; } }

		int IBlockAllocator.AllocateBuffer( IntPtr buffer , uint size )
		{
			int result = NativeMethods.WriteUnicodeString( LicenseKeyStore.GetString( 952 ) , buffer , size );
			return 0;
		}

		public virtual int OnGetCategory( NSEItem child )
		{
			return 0;
		}

		/// <summary>
		/// Writes one int per PIDL into unmanaged memory, so categories must hold at least count
		/// ints. An item the folder can't resolve gets category 0.
		/// </summary>
		unsafe int IBlockAllocator.FillHandles( int count , IntPtr[] pidls , IntPtr categories )
		{
			int* categoryIds = (int*) categories;

			for( int i = 0 ; i < count ; i++ )
			{
				NSEItem child = ParentFolder.ChildFromPIDL( pidls[ i ] );
				if( child != null )
					categoryIds[ i ] = OnGetCategory( child );
				else
					categoryIds[ i ] = 0;
			}

			return 0;
		}

		public virtual string OnGetCategoryName( int catID ) { return string.Empty; }

		int IBlockAllocator.QueryItem( int categoryId, ref PathEntry entry )
		{
			entry.Source = SortOrder.None;
			entry.FilePath = OnGetCategoryName( categoryId );
			return 0;
		}

		public virtual int OnCompareCategories( int catID1 , int catID2 ) { return 0; }

		/// <summary>
		/// The comparison result from the hook is passed straight back to the caller; mode is not
		/// used.
		/// </summary>
		int IBlockAllocator.ApplyChange( LoadMode mode , int catID1, int catID2 )
		{
			return OnCompareCategories( catID1 , catID2 );
		}
	}
}
