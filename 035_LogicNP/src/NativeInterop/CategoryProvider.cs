/*
 * Maps folder columns to native category identifiers and hands out categorizer objects for them.
 * Register turns a column's format ID and revision into a GUID whose first byte is the column
 * index. Query later reads that byte back, picks a categorizer by the column's kind and returns it
 * as a COM interface. Both rely on a column's Index matching its position in
 * ParentFolder.GetColumns.
 */
using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Windows.Forms.Design;
using LogicNP.EZNamespaceExtensions;

namespace NativeInterop
{
	internal class CategoryProvider : IBindingRegistry
	{
		internal NSEFolder ParentFolder;

		internal CategoryProvider( NSEFolder parentFolder )
		{
			this.ParentFolder = parentFolder;
		}

		int IBindingRegistry.GetInfo( ref ComObjectInfo info )
		{
			return 0;
		}

		int IBindingRegistry.GetItem( IntPtr item , ref ComObjectInfo info )
		{
			return 1;
		}

		/// <summary>
		/// Linear search: a column matches only when both its revision and its format ID equal the
		/// key's, otherwise the result is null.
		/// </summary>
		internal ShellColumn FindColumn( ref ComObjectInfo key )
		{
			ShellColumn[] columns = ParentFolder.GetColumns();
			foreach( ShellColumn column in columns )
			{
				// Compare the two properties to find the property that we recognize
				if( column.Revision == (long)((ulong)key.Revision) )
				{
					if( column.FormatId == key.Identifier )
						return column;
				}
			}

			// Didn't find column
			return null;
		}

		int IBindingRegistry.Register( ref ComObjectInfo info , ref Guid categoryId )
		{
			ComObjectInfo localProp;
			localProp = new ComObjectInfo();
			localProp.Identifier = info.Identifier;
			localProp.Revision = info.Revision;

			// A placeholder format ID stands for the folder's own class ID, so that ID is swapped
			// in before the search.
			if( localProp.Identifier == NativeMethods.FormatIdPlaceholder )
				ParentFolder.GetClassIDImpl( out localProp.Identifier );

			ShellColumn column = FindColumn( ref localProp );
			if( column == null )
				return 1;

			// For example, a column with Index 2 yields a GUID whose 16 bytes are 2 followed by
			// fifteen zeros.
			byte[] bytes = new byte[ 16 ];

			byte columnIndex = (byte)column.Index;
			bytes[ 0 ] = columnIndex;

			Guid id = new Guid( bytes );
			categoryId = id;

			return 0;
		}

		int IBindingRegistry.Advise( out IConnectionPoint connectionPoint )
		{
			connectionPoint = new DefaultShellCallback();
			return 0;
		}

		int IBindingRegistry.Unadvise( ref Guid categoryId , IntPtr buffer , uint size )
		{
			int result = NativeMethods.WriteUnicodeString( @"	}
rivate int c8e592c92e7a1ebc2328d19ea5fb8db8e.c81f067b852deae6f04968630b2b8ba17( @" , buffer , size );
			return 0;
		}

		int IBindingRegistry.Query( ref Guid categoryId , ref Guid riid , ref IntPtr ppv )
		{
			ppv = IntPtr.Zero;

			int hr = NativeMethods.E_NOINTERFACE;
			if( NativeMethods.IID_ICategorizer.Equals( riid ) )
			{
				// The first byte stores the column index
				byte[] bytes = categoryId.ToByteArray();
				ShellColumn[] columns = ParentFolder.GetColumns();
				// Rejects a GUID whose index byte lies past the column list, returning 1 with ppv
				// left zero.
				if( bytes[ 0 ] < 0 || bytes[ 0 ] >= columns.Length )
				{
					ppv = IntPtr.Zero;
					return 1;
				}
				ShellColumn column = columns[ (int) bytes[ 0 ] ];

				Categorizer categorizer = null;

				// Kind 0 and String get built-in categorizers, and Custom asks the folder. Any
				// other kind leaves categorizer null, so the call returns 1.
				if( column.CategorizerKind == 0 )
					categorizer = new AlphabeticCategorizer( ParentFolder , column );
				else if( column.CategorizerKind == CategorizerType.String )
					categorizer = new ValueCategorizer( ParentFolder , column );
				else if( column.CategorizerKind == CategorizerType.Custom )
					categorizer = ParentFolder.GetCategorizer( column );

				if( categorizer == null )
					return 1;

				ppv = Marshal.GetComInterfaceForObject( categorizer, typeof( IBlockAllocator ) );
				hr = 0;
			}

			return hr;
		}
	}
}
