using System;
using System.Collections;
using LogicNP.EZNamespaceExtensions;

namespace NativeInterop
{
    /// <summary>
    /// Gives each distinct text value of the column its own category ID, in order of first
    /// appearance. _hashtable maps text to ID and _stringArray maps ID back to text; both grow
    /// together, so an ID is also its list index. Categories sort by name, not by ID.
    /// </summary>
    internal class ValueCategorizer : Categorizer
    {
		private Hashtable			_hashtable;
		private ArrayList			_stringArray;
		private static readonly string	RemainingCategoryName = LicenseKeyStore.GetString( 975 );
		private int					_lastCatId;

		internal ValueCategorizer( NSEFolder folder, ShellColumn column ) : base( folder, column )
		{
			_hashtable = new Hashtable(5);
			_stringArray = new ArrayList(5);
			_lastCatId = 0;
			
			// ID 0 is reserved for the name from string 975, which also receives items with no
			// value or empty text.
			_stringArray.Add( RemainingCategoryName );
			_hashtable[RemainingCategoryName] = _lastCatId;
			++_lastCatId;
		}

		public override int OnCompareCategories( int catID1, int catdID2 )
		{
			string s1 = (string)_stringArray[catID1];
			string s2 = (string)_stringArray[catdID2];
			
			return( s1.CompareTo( s2 ) );
		}

		public override int OnGetCategory( NSEItem child )
		{
			VARIANT var = new VARIANT();
			var.vt = VarType.VT_EMPTY;
			
			if( !child.GetColumnValueEx( ref var, ColumnDefinition ) )
				return( 0 );
			
			String s = ShellFolderApi.VariantToString( ref var );
			if( s == null || s == string.Empty )
				return( 0 );

			int itemCatId;
			if( _hashtable.ContainsKey( s ) )
			{
				itemCatId = (int)_hashtable[s];
			}
			else
			{
				// For example, a first "Red" gets 1, then "Blue" gets 2, and a later "Red" reuses
				// 1.
				_hashtable[s] = _lastCatId;
				int catID = _stringArray.Add( s );
				itemCatId = _lastCatId++;
			}
			return( itemCatId );
		}

		public override string OnGetCategoryName( int catID )
		{
			return( _stringArray[catID] as String );
		}
	}
}
