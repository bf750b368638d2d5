using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.Exceptions;
using Xunit;

namespace DMF.Tests.ServiceTypes
{
    public class RallaVikLicenceTests
    {
        // The licence as the server hands it out; the parser reads only fields and dates.
        static XDocument Licence(params (string Code, double Days)[] products) =>
            new XDocument(new XElement("rallavikproductdetails", new XAttribute("farmid", Guid.NewGuid()),
                products.Select(p => new XElement("product", new XAttribute("code", p.Code), new XAttribute("name", p.Code),
                    new XAttribute("expirydate", DateTime.Now.AddDays(p.Days).ToString(CultureInfo.CurrentCulture))))));

        [Fact]
        public void ValidExpiredAndExpiringProductsAreToldApart()
        {
            var licence = new RallaVikLicence(Licence(("VALID", 60), ("EXPIRED", -1), ("EXPIRING", 5), ("OTHER", 60)), "http://127.0.0.1/");
            var codes = new List<string> { "VALID", "EXPIRED", "EXPIRING" };

            Assert.Equal(new[] { "VALID", "EXPIRING" }, licence.GetValidProducts(codes).Select(p => p.Code));
            Assert.Equal(new[] { "VALID" }, licence.GetValidProducts(codes, false).Select(p => p.Code));
            Assert.Equal(new[] { "EXPIRED" }, licence.GetExpiredProducts(codes).Select(p => p.Code));
            Assert.True(licence.Products.Single(p => p.Code == "EXPIRED").IsExpiring);
        }

        [Fact]
        public void ALicenceWithoutProductDetailsIsRefused()
        {
            Assert.Throws<InvalidLicenseException>(() => new RallaVikLicence(XDocument.Parse("<licence/>"), "http://127.0.0.1/"));
        }
    }
}
