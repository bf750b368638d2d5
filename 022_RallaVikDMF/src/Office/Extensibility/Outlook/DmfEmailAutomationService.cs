using System.Runtime.InteropServices;

namespace RallaVik.DMF.Office.Extensibility.Outlook
{
	/// <summary>
	/// The coclass interface of DmfEmailAutomationServiceClass (024 holds its service through it).
	/// </summary>
	[ComVisible(true)]
	public interface DmfEmailAutomationService : IDmfEmailAutomationService
	{
	}
}
