using System.Globalization;
using System.Reflection;
using System.Resources;
using System.Security.Cryptography;
using System.Security.Cryptography.Xml;
using System.Xml;
using RallaVik.DMF.PnpCore;

namespace DMF.Tests.Provisioning
{
    /// <summary>
    /// The product's public key is not in the repository: the tests make their own key pair, give
    /// its public half to the engine's resources and sign their master files with it.
    /// </summary>
    internal static class ProvisioningTestKey
    {
        private static readonly RSA s_key = CreateAndInstall();

        private static RSA CreateAndInstall()
        {
            var key = new RSACryptoServiceProvider(2048);
            typeof(PackageProcessor).Assembly.GetType("RallaVik.DMF.PnpCore.Properties.Resources")
                .GetField("resourceMan", BindingFlags.NonPublic | BindingFlags.Static)
                .SetValue(null, new KeyResources(key.ToXmlString(false)));
            return key;
        }

        private class KeyResources : ResourceManager
        {
            private readonly string _publicKey;
            public KeyResources(string publicKey) { _publicKey = publicKey; }
            public override string GetString(string name, CultureInfo culture) => name == "dmfprovisioningpublic" ? _publicKey : null;
        }

        /// <summary>Adds an enveloped XML signature over the whole document.</summary>
        internal static string Sign(string xml)
        {
            var document = new XmlDocument();
            document.LoadXml(xml);
            var signedXml = new SignedXml(document) { SigningKey = s_key };
            var reference = new Reference { Uri = "" };
            reference.AddTransform(new XmlDsigEnvelopedSignatureTransform());
            signedXml.AddReference(reference);
            signedXml.ComputeSignature();
            document.DocumentElement.AppendChild(document.ImportNode(signedXml.GetXml(), true));
            return document.OuterXml;
        }
    }
}
