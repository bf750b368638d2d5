/*
 * View details held as plain properties; ToString returns Title, so the view prints as its title,
 * and it returns null when Title is unset.
 */
using RallaVik.DMF.ServiceTypes.Rest;

namespace RallaVik.DMF.ServiceTypes
{
    public class ViewInfo
    {
        public bool Ascending { get; set; }
        public int BaseViewId { get; set; }

        public System.Guid Id { get; set; }
        public bool DefaultView { get; set; }
        public bool PersonalView { get; set; }

        public string OrderBy { get; set; }

        public ViewScope Scope { get; set; }
        public bool TabularView { get; set; }
        public string Title { get; set; }
        public string Group { get; set; }
        public string ViewQuery { get; set; }

        public override string ToString()
        {
            return Title;
        }
    }
}
