// Stand-in for the UDN add-in's automation services (RallaVik.UDN.Interop, a separate add-in not in the code base):
// the UDN add-in hands one out as its COMAddIn.Object; 022 only checks for its type.
namespace RallaVik.UDN.Interop.Word
{
    public interface UdnDocumentAutomationService
    {
    }
}

namespace RallaVik.UDN.Interop.Excel
{
    public interface UdnWorkbookAutomationService
    {
    }
}

namespace RallaVik.UDN.Interop.PowerPoint
{
    public interface UdnPresentationAutomationService
    {
    }
}
