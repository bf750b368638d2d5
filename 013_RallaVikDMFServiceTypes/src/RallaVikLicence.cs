/*
 * Models a licence read from XML: the server it was read for, a farm Guid, and the products it
 * grants. Each product has a code, name, expiry and optional extension types. The XML constructors
 * parse everything up front, while the parameterless ones let a serializer build instances. Lookup
 * methods filter products by the caller's licence codes and then by expiry, measured against the
 * local clock when the result is enumerated.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using RallaVik.DMF.ServiceTypes.Exceptions;

namespace RallaVik.DMF.ServiceTypes
{
    [Serializable]
    public class RallaVikLicence
    {
        public RallaVikLicence() { }

        /// <summary>
        /// Only the first rallavikproductdetails element anywhere in the document is read; without
        /// one, an InvalidLicenseException is thrown. A missing farmid attribute, or one that is
        /// not a Guid, makes the Guid constructor throw.
        /// </summary>
        public RallaVikLicence(XDocument licenceXml, string serverUrl)
        {
            var productDetails = licenceXml.Descendants("rallavikproductdetails").FirstOrDefault();

            if (productDetails == null)
            {
                throw new InvalidLicenseException("No licence found. Server may not be activated.");
            }

            ServerUrl = serverUrl;
            FarmId = new Guid((string)productDetails.Attribute("farmid"));

            // Starts empty, so a licence with no product elements still has a usable empty list.
            // Product elements are collected from any depth below the details element.
            Products = new List<Product>();
            var productsXml = productDetails.Descendants("product");
            if (productsXml.Any())
            {
                foreach (var productXml in productsXml)
                {
                    Products.Add(new Product(productXml));
                }
            }
        }

        public string ServerUrl { get; set; }

        public Guid FarmId { get; set; }

        public List<Product> Products { get; set; }

        public IEnumerable<Product> GetValidProducts(List<string> licenceCodes)
        {
            return GetValidProducts(licenceCodes, true);
        }

        /// <summary>
        /// Expired products are always dropped; expiring ones are dropped only when the flag is
        /// false. For example, a product due in 5 days is kept with true and dropped with false,
        /// while one due in 30 days is kept either way.
        /// </summary>
        public IEnumerable<Product> GetValidProducts(List<string> licenceCodes, bool includeExpiringProducts)
        {
            var validProducts = GetProducts(licenceCodes).Where(p => !p.IsExpired);

            if (!includeExpiringProducts)
            {
                validProducts = validProducts.Where(p => !p.IsExpiring);
            }
            return validProducts;
        }

        public IEnumerable<Product> GetExpiredProducts(List<string> licenceCodes)
        {
            return GetProducts(licenceCodes).Where(p => p.IsExpired);
        }

        /// <summary>
        /// Matches codes by case-sensitive string equality. The query is lazy, so expiry checks
        /// chained onto it use the time of enumeration, not of this call.
        /// </summary>
        public IEnumerable<Product> GetProducts(List<string> licenceCodes)
        {
            return Products.Where(p => licenceCodes.Contains(p.Code));
        }

        [Serializable]

        public class Product
        {
            public string Code { get; set; }
            public string Name { get; set; }
            public DateTime ExpiryDate { get; set; }
            public List<ProductExtension> Extensions { get; set; }

            public Product() { }

            public Product(XElement productXml)
            {
                Code = (string)productXml.Attribute("code");
                Name = (string)productXml.Attribute("name");
                // Convert.ToDateTime parses with the current culture. A missing expirydate
                // attribute gives DateTime.MinValue, so that product counts as expired.
                ExpiryDate = Convert.ToDateTime((string)productXml.Attribute("expirydate"));

                // Extensions stays null when there is no extensions element, which is why
                // HasExtensions checks for null. Every child element becomes an extension,
                // whatever its element name.
                var extensionsXml = productXml.Element("extensions");
                if (extensionsXml != null)
                {
                    var extensionsList = new List<ProductExtension>();
                    foreach (var extensionXml in extensionsXml.Elements())
                    {
                        extensionsList.Add(new ProductExtension
                        {
                            Name = (string)extensionXml.Attribute("name"),
                            AssemblyQualifiedTypeName = (string)extensionXml.Attribute("assemblyqualifiedtypename")
                        });
                    }
                    Extensions = extensionsList;
                }
            }

            public bool HasExtensions()
            {
                return Extensions != null && Extensions.Any();
            }

            public bool IsExpired 
            { 
                get
                {
                    return ExpiryDate < DateTime.Now;
                }
            }

            public bool IsExpiring
            {
                get
                {
                    // True when fewer than 10 days remain by the local clock. An already expired
                    // product also counts, because its remaining days are negative. For example,
                    // an expiry 2.5 days ahead gives 2.5, which is under 10, so true.
                    return (ExpiryDate - DateTime.Now).TotalDays < 10.0;
                }
            }
        }
    }

    [Serializable]

    public class ProductExtension
    {
        public string Name { get; set; }
        public string AssemblyQualifiedTypeName { get; set; }
    }
}
