using RallaVik.DMF.PnpCore.Properties;
using System;
using System.Reflection;
using System.Security.Cryptography;
using System.Security.Cryptography.Xml;
using System.Xml;

namespace RallaVik.DMF.PnpCore.Helpers
{
    internal static class XmlSecurityHelper
    {
        /// <summary>
        /// Verify the signature of the DMF Provisioning xml file.
        /// </summary>
        /// <param name="xml">The xml of the DMF Provisioning file.</param>
        /// <returns>True if the signature is verified.</returns>
        /// <exception cref="ProvisioningException"></exception>
        internal static bool VerifySignature(string xml, string filePath)
        {
            try
            {
                var doc = new XmlDocument();
                doc.LoadXml(xml);

                // Create a new RSA key.
                var key = new RSACryptoServiceProvider(2048);

                // Use the public key xml that is part of the product.
                key.FromXmlString(Resources.dmfprovisioningpublic);

                // Verify the signature of the signed XML.
                if (!VerifyXml(doc, key))
                {
                    throw new System.Security.SecurityException("CheckSignature failed");
                }

                return true;
            }
            // Any exception thrown during verification, including a failed CheckSignature, means a failure.
            catch (Exception ex)
            {
                throw new ProvisioningException($"{MethodBase.GetCurrentMethod().Name}(filePath:'{filePath}') failed. " + ex.Message);
            }
        }



        // Verify the signature of an XML file against an asymmetric algorithm and 
        // return the result.
        private static Boolean VerifyXml(XmlDocument xmlDocument, RSA csp)
        {
            // Check arguments.
            if (xmlDocument == null)
                throw new ArgumentNullException(nameof(xmlDocument));
            if (csp == null)
                throw new ArgumentNullException(nameof(csp));

            // Find the "Signature" node and create a new
            // XmlNodeList object.
            var nodeList = xmlDocument.GetElementsByTagName(nameof(Signature));

            // Throw an exception if no signature was found.
            if (nodeList.Count <= 0)
            {
                throw new CryptographicException("Verification failed: No Signature was found in the document.");
            }

            // This example only supports one signature for
            // the entire XML document.  Throw an exception 
            // if more than one signature was found.
            if (nodeList.Count > 1)
            {
                throw new CryptographicException("Verification failed: More than one signature was found in the document.");
            }

            // Create a new SignedXml object and pass it
            // the XML document class.
            var signedXml = new SignedXml(xmlDocument);

            // Load the first <signature> node.  
            signedXml.LoadXml((XmlElement)nodeList[0]);

            // Check the signature and return the result.
            return signedXml.CheckSignature(csp);

        }



    }
}
