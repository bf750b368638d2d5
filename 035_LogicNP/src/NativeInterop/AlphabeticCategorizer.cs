/*
 * Categorizes each item by the first character of its column value: 0 for no or empty value, 1 for
 * a non-letter, otherwise the uppercased letter's offset from 'A' plus 2. Categories are ordered
 * by ID.
 */
using System;
using System.Text;
using LogicNP.EZNamespaceExtensions;

namespace NativeInterop
{
	internal class AlphabeticCategorizer : Categorizer
	{
		internal AlphabeticCategorizer( NSEFolder folder, ShellColumn column )
			: base( folder, column )
		{
		}

		public override int OnGetCategory( NSEItem child )
		{
			VARIANT var = new VARIANT();
			var.vt = VarType.VT_EMPTY;

			if ( !child.GetColumnValueEx( ref var, ColumnDefinition ) )
				return ( 0 );

			String s = ShellFolderApi.VariantToString( ref var );
			if ( s == null || s == string.Empty )
				return ( 0 );

			char c = Char.ToUpper( s[ 0 ] );

			// 'b' becomes 'B', giving 66 - 65 + 2 = 3, and OnGetCategoryName(3) turns 3 back into
			// "B".
			if ( Char.IsLetter( c ) )
				return c - 'A' + 2;
			else
				return 1;
		}

		public override string OnGetCategoryName( int catID )
		{
			if ( catID == 0 )
				return ( LicenseKeyStore.GetString( 975 ) );
			else if ( catID == 1 )
				return ( LicenseKeyStore.GetString( 998 ) );
			else
				return ( ( (char)( catID + 'A' - 2 ) ).ToString() );
		}

		public override int OnCompareCategories( int catID1, int catID2 )
		{
			return ( catID1.CompareTo( catID2 ) );
		}
	}
}
