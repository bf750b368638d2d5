using RallaVik.Solutions.Provisioning.Shared.Domain.SP;

namespace RallaVik.DMF.PnpCore.Domain.Catalogue
{
    public partial class PackageParameters
    {
        private SpDocumentSet _documentSet;
    }
}
