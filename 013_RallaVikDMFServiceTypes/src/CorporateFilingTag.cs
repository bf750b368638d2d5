/*
 * Plain data pairing a tag string with a name string.
 */
namespace RallaVik.DMF.ServiceTypes
{
    public class CorporateFilingTag
    {
        public string Tag { get; set; }
        public string Name { get; set; }
    }
}
