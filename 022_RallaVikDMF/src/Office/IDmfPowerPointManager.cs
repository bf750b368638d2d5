/*
 * Non-COM contract that DmfPresentationAutomationServiceClass uses for PowerPoint work. The
 * service owns and disposes the instance, reads Application for the active presentation, and
 * passes into SaveFileAsync a callback that raises its after-save event.
 */
using System;
using System.Collections;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using RallaVik.DMF.WPFExtensions;
using Microsoft.Win32;
using Microsoft.Office.Interop.PowerPoint;
using Presentation = Microsoft.Office.Interop.PowerPoint.Presentation;

namespace RallaVik.DMF.Office
{
	[ComVisible(false)]
	public interface IDmfPowerPointManager : IDisposable
	{

		Application Application { get; }
		bool OpenFile();
		bool OpenFile(Uri location, bool isRecentLocation = false);
		Task<bool> SaveFileAsync();
		Task<bool> SaveFileAsync(Hashtable properties, string path = null, bool suppressProfiling = false, bool isRecentLocation = false, Action<bool> saveCompleteAction = null, bool hideProperties = false);
		void InsertPicture();
	}
}
