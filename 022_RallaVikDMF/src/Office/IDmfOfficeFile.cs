/*
 * Joins the COM IDMFOfficeFile view with a file interface from another library and adds list,
 * permission, focus and format members. The new redeclarations let one public member on an
 * implementer satisfy both them and the inherited members.
 */
using System;
using System.Collections;
using RallaVik.DMF.Extensibility;
using RallaVik.SharePoint.Types;
using RallaVik.SharePoint.WebServices.DMF.EDLS;

namespace RallaVik.DMF.Office
{
	public interface IDmfOfficeFile : IDisposable, IDMFOfficeFile, rallavik.office.utilities.IOfficeFile
	{
		void SetFocus();

		int GetFileFormat(string name);

		ImvSpList CurrentList { get; set; }

		PrincipalPermissionCollection EDLSPermissions { get; set; }

		new Hashtable DefaultProperties { get; set; }

		new bool HideDefaultProperties { get; set; }

		new bool IsUdnEnabled();

		void RemoveDocumentInformation();
	}
}
