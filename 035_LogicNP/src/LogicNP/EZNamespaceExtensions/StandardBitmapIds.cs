/*
 * Numbers standard bitmap indexes from 0 in declaration order, Cut at 0 through HistoryViewTree at
 * 32.
 */
namespace LogicNP.EZNamespaceExtensions
{
	public enum StandardBitmapIds : int
	{
		/// <summary>
		/// Values follow declaration order, so inserting a member shifts every later index up by
		/// one.
		/// </summary>
		Cut,
		Copy,
		Paste,
		Undo,
		Redo,
		Delete,
		FileNew,
		FileOpen,
		FileSave,
		PrintPreview,
		Properties,
		Help,
		Find,
		Replace,
		Print,
		ViewLargeIcons,
		ViewSmallIcons,
		ViewList,
		ViewDetails,
		ViewSortname,
		ViewSortSize,
		ViewSortDate,
		ViewSortType,
		ViewParentFolder,
		ViewNetConnect,
		ViewNetDisconnect,
		ViewNewFolder,
		ViewMenu,
		HistoryBack,
		HistoryForward,
		HistoryFavorites,
		HistoryAddToFavorites,
		HistoryViewTree,
	}
}
