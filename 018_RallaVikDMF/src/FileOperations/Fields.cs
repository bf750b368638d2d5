/*
 * Holds a private list of built-in field internal names, with IsBuiltInField testing whether a
 * name is one of them. It also defines constants for the Title field and for five custom fields
 * recording a file's original author, creation and modification dates, first creation date and
 * file name. The list is static and is only read here.
 */
using System.Collections.Generic;

namespace RallaVik.DMF.FileOperations
{
	internal class Fields
	{
		/// <summary>
		/// Lookups go through List.Contains, so matching is exact and case-sensitive and each call
		/// scans the list in order.
		/// </summary>
		private static readonly List<string> _BuiltInFieldInternalNames = new List<string>()
		{
			@"_CheckinComment",
			@"_CopySource",
			@"_dlc_DocId",
			@"_dlc_DocIdPersistId",
			@"_dlc_DocIdUrl",
			@"_EditMenuTableEnd",
			@"_EditMenuTableStart",
			@"_EditMenuTableStart2",
			@"_HasCopyDestinations",
			@"_IsCurrentVersion",
			@"_Level",
			@"_ModerationComments",
			@"_ModerationStatus",
			@"_SharedFileIndex",
			@"_SourceUrl",
			@"_UIVersion",
			@"_UIVersionString",
			@"Author",
			@"BaseName",
			@"CheckedOutTitle",
			@"CheckedOutUserId",
			@"CheckoutUser",
			@"Combine",
			@"ContentType",
			@"ContentTypeId",
			@"Created",
			@"Created_x0020_By",
			@"Created_x0020_Date",
			@"DocConcurrencyNumber",
			@"DocIcon",
			@"Edit",
			@"Editor",
			@"EncodedAbsUrl",
			@"File_x0020_Size",
			@"File_x0020_Type",
			@"FileDirRef",
			@"FileLeafRef",
			@"FileRef",
			@"FileSizeDisplay",
			@"FolderChildCount",
			@"FSObjType",
			@"GUID",
			@"HTML_x0020_File_x0020_Type",
			@"ID",
			@"InstanceID",
			@"IsCheckedoutToLocal",
			@"ItemChildCount",
			@"Last_x0020_Modified",
			@"LinkCheckedOutTitle",
			@"LinkFilename",
			@"LinkFilename2",
			@"LinkFilenameNoMenu",
			@"MetaInfo",
			@"Modified",
			@"Modified_x0020_By",
			@"Order",
			@"owshiddenversion",
			@"ParentLeafName",
			@"ParentVersionString",
			@"PermMask",
			@"ProgId",
			@"RepairDocument",
			@"ScopeId",
			@"SelectFilename",
			@"SelectTitle",
			@"ServerUrl",
			@"SortBehavior",
			@"SyncClientId",
			@"TemplateUrl",
			@"Title",
			@"UniqueId",
			@"VirusStatus",
			@"WorkflowInstanceID",
			@"WorkflowVersion",
			@"xd_ProgID",
			@"xd_Signature",
		};

		/// <summary>
		/// Same text as the Title entry in the list above, so IsBuiltInField(Title) returns true.
		/// </summary>
		internal const string Title = "Title";
		/// <summary>
		/// None of these five names is in the built-in list, so IsBuiltInField returns false for
		/// each; _x0020_ is the XML-name encoding of a space.
		/// </summary>
		internal const string OriginalAuthor = "Original_x0020_Author";
		internal const string OriginalCreated = "Original_x0020_Created";
		internal const string OriginalModified = "Original_x0020_Modified";
		internal const string FirstCreated = "First_x0020_Created";
		internal const string OriginalFileName = "Original_x0020_FileName";

		internal static bool IsBuiltInField(string internalName)
		{
			// "Title" matches but "title" does not, and null returns false because the list holds
			// no null entry.
			return _BuiltInFieldInternalNames.Contains(internalName);
		}
	}
}
