using System;
using System.IO;
using RallaVik.DMF.PnpCore.Domain.Data;
using RallaVik.DMF.PnpCore.Helpers;
using Xunit;

namespace DMF.Tests.Provisioning
{
    public class MasterXmlSignatureTests
    {
        private static PackageData Load(string xml)
        {
            string file = Path.GetTempFileName();
            try
            {
                File.WriteAllText(file, xml);
                return DeserialisationHelper.DeserialiseFile<PackageData>(file, true, true, null);
            }
            finally
            {
                File.Delete(file);
            }
        }

        [Fact]
        public void SignedFileLoads_TamperedOrUnsignedFileIsRejected()
        {
            string signed = ProvisioningTestKey.Sign("<Catalogue><Package Key=\"hr\" Title=\"Human Resources\" /></Catalogue>");

            Assert.Equal("HR", Load(signed).Packages[0].Key);
            Assert.Contains("CheckSignature failed", Assert.Throws<ApplicationException>(() => Load(signed.Replace("Human Resources", "Finance"))).Message);
            Assert.Contains("No Signature", Assert.Throws<ApplicationException>(() => Load("<Catalogue><Package Key=\"hr\" /></Catalogue>")).Message);
        }
    }
}
