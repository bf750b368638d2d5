/*
 * A taxonomy field value that reports a fixed Id of -1 and a title joined from label and term ID.
 */
namespace RallaVik.DMF.ServiceTypes.Rest.Rldas
{
    public class TaxonomyValue : ItemLookupValue
    {
        public string __type { get; set; }

        public string Label { get; set; }

        public string TermID { get; set; }

        protected override int Id => -1;

        protected override string Title
        {
            get
            {
                // If either part is blank the title is empty; otherwise Label "Finance" and TermID
                // "abc" give "Finance|abc".
                if (string.IsNullOrWhiteSpace(Label) || string.IsNullOrWhiteSpace(TermID))
                {
                    return string.Empty;
                }
                return Label + "|" + TermID;
            }
        }
    }
}
