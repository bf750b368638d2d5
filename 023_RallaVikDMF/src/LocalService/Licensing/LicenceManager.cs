using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Security.Cryptography.Xml;
using System.Xml;
using System.Xml.Linq;
using DMFUtilities;
using RallaVik.DMF.LocalService.Service;
using RallaVik.DMF.LocalService.Utilities;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.ServiceTypes;

namespace RallaVik.DMF.LocalService
{
    /// <summary>
    /// Server farm licences (rallavikproductdetails XML) of the DMF products: asked of the farm through DMFService.GetFarmLicence
    /// per product code and kept in the licence folder as FARMLICENCE_* files (cleared by ClearCachesAsync). A farm that
    /// answers no licence gives no licence: the caller treats that as unlicensed. As in LorneLor's RallaVikXMLLicensing,
    /// a licence, fetched or kept, counts only when its one signature covers the whole document and verifies against the
    /// product's public key (DMFLicenseKey.xml, embedded as there); the key is not shipped, so no licence verifies.
    /// </summary>
    public static class LicenceManager
    {
        private static readonly Lazy<ExtensionLicensing> s_extensionLicensing = new Lazy<ExtensionLicensing>(() => new ExtensionLicensing());

        public static ExtensionLicensing ExtensionLicensing => s_extensionLicensing.Value;

        public static RallaVikLicence GetLicence(Server server, List<string> licenceCodes, bool refresh)
        {
            return server?.path == null ? null : GetLicence(server.path.ToString(), licenceCodes, refresh, server.IsLite);
        }

        public static RallaVikLicence GetLicence(string farmUrl, List<string> licenceCodes, bool refresh, bool? isLite)
        {
            var root = ServiceUtils.ResolvePathToRoot(farmUrl);
            foreach (var code in licenceCodes ?? new List<string>())
            {
                var file = Path.Combine(WindowsUtils.LicenceLocation(), "FARMLICENCE_" + code + "_" + new Uri(root).Host);
                try
                {
                    // Whitespace is kept as received: the signature covers the original text.
                    var xml = new XmlDocument { PreserveWhitespace = true };
                    if (!refresh && File.Exists(file))
                    {
                        xml.Load(file);
                    }
                    else
                    {
                        var element = DMFService.Current.GetFarmLicence(root, code);
                        if (element == null)
                            continue;
                        xml.LoadXml(element.OuterXml);
                        Directory.CreateDirectory(WindowsUtils.LicenceLocation());
                        xml.Save(file);
                    }

                    if (!IsSignedByProduct(xml))
                    {
                        Trace.WriteWarning(string.Format("The {0} licence of farm {1} is not signed correctly.", code, root));
                        continue;
                    }

                    return new RallaVikLicence(XDocument.Parse(xml.OuterXml), root);
                }
                catch (Exception ex)
                {
                    Trace.WriteWarning(string.Format("No {0} licence from farm {1}: {2}", code, root, ex.Message));
                }
            }

            return null;
        }

        private static bool IsSignedByProduct(XmlDocument licence)
        {
            var assembly = typeof(LicenceManager).Assembly;
            string keyResource = assembly.GetManifestResourceNames().FirstOrDefault(n => n.EndsWith("DMFLicenseKey.xml", StringComparison.OrdinalIgnoreCase));
            var signatures = licence.GetElementsByTagName("Signature");
            if (keyResource == null || signatures.Count != 1)
                return false;

            using (var reader = new StreamReader(assembly.GetManifestResourceStream(keyResource)))
            using (var key = new RSACryptoServiceProvider())
            {
                key.FromXmlString(reader.ReadToEnd());
                var signed = new SignedXml(licence);
                signed.LoadXml((XmlElement)signatures[0]);
                return signed.CheckSignature(key) && signed.SignedInfo.References.Cast<Reference>().Any(r => r.Uri == "");
            }
        }

        public static Dictionary<Server, RallaVikLicence> GetPEFServerLicences(List<Server> servers)
        {
            var licences = new Dictionary<Server, RallaVikLicence>();
            foreach (var server in servers ?? new List<Server>())
            {
                licences[server] = GetLicence(server, DMFApplication.GetValidLicenceCodes(), false);
            }
            return licences;
        }

        /// <summary>
        /// Balloon for the first of the codes' products that has expired, else for one that expires within 10 days.
        /// </summary>
        public static void ShowLicenseExpiringOrExpiredBalloon(List<string> licenseCodes, RallaVikLicence license)
        {
            if (license?.Products == null)
            {
                ToastNotification.Show(DMFLanguageCentre._Licensing(), DMFLanguageCentre._NoProductLicenseForCodes(string.Join(", ", licenseCodes)));
                return;
            }

            var products = license.GetProducts(licenseCodes).ToList();
            var expired = products.FirstOrDefault(p => p.IsExpired);
            if (expired != null)
            {
                ToastNotification.Show(DMFLanguageCentre._Licensing(), DMFLanguageCentre._LicenceExpired(expired.Name, expired.ExpiryDate.ToShortDateString()));
                return;
            }

            var expiring = products.FirstOrDefault(p => p.IsExpiring);
            if (expiring != null)
            {
                ToastNotification.Show(DMFLanguageCentre._Licensing(), DMFLanguageCentre.P269_LicenceWarning(expiring.Name, expiring.ExpiryDate.ToShortDateString()));
            }
        }
    }
}
