/*
 * Exception that carries the product whose licence has expired. Its message is rebuilt on each
 * read from the product's name and long-form expiry date, through the language centre.
 */
using RallaVik.DMF.ServiceTypes;
using static RallaVik.DMF.ServiceTypes.RallaVikLicence;

namespace RallaVik.DMF.LocalService.Service
{
    public class ExpiryException : System.Exception
    {
        public RallaVik.DMF.ServiceTypes.RallaVikLicence.Product ExpiredProduct { get; set; }

        public override string Message
        {
            get { return DMFUtilities.DMFLanguageCentre._LicenceExpired(ExpiredProduct.Name, ExpiredProduct.ExpiryDate.ToLongDateString()); }
        }

        public ExpiryException(Product product)
        {
            ExpiredProduct = product;
        }
    }
}
