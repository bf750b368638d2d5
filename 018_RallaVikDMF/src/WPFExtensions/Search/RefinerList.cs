using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;

namespace RallaVik.DMF.WPFExtensions.Search
{
    /// <summary>
    /// One refiner of a search mask (a managed property the results are grouped on) and the
    /// values the user picked to narrow the results.
    /// </summary>
    [DataContract]
    public class Refiner
    {
        public Refiner(string name, string displayText)
        {
            Name = name;
            DisplayText = displayText;
        }

        [DataMember]
        public string Name { get; set; }

        [DataMember]
        public string DisplayText { get; set; }

        [DataMember]
        public bool IsExpanded { get; set; }

        /// <summary>
        /// Picked refinement values (lite servers) or the server's refinement tokens.
        /// </summary>
        [DataMember]
        public List<string> SelectedFilters { get; set; } = new List<string>();
    }

    /// <summary>
    /// The refiners of a search mask.
    /// </summary>
    [DataContract]
    public class RefinerList
    {
        [DataMember]
        public List<Refiner> Refiners { get; set; } = new List<Refiner>();

        /// <summary>
        /// Refiner names joined by commas, as the search request asks for them.
        /// </summary>
        public string GetDelimitedNames()
        {
            return string.Join(",", Refiners.Select(r => r.Name));
        }

        /// <summary>
        /// The picked refinements. Lite (REST) servers take a FQL refinement filter, e.g.
        /// FileType:equals("docx") or and(FileType:or("docx","pdf"),Author:equals("A")); other servers
        /// take their own tokens joined by spaces.
        /// </summary>
        public string GetDelimitedTokens(bool isLite)
        {
            var picked = Refiners.Where(r => r.SelectedFilters != null && r.SelectedFilters.Count > 0).ToList();
            if (!isLite)
                return string.Join(" ", picked.SelectMany(r => r.SelectedFilters));

            var conditions = picked.Select(r => r.SelectedFilters.Count == 1
                ? r.Name + ":equals(\"" + r.SelectedFilters[0] + "\")"
                : r.Name + ":or(" + string.Join(",", r.SelectedFilters.Select(v => "\"" + v + "\"")) + ")").ToList();
            return conditions.Count > 1 ? "and(" + string.Join(",", conditions) + ")" : conditions.FirstOrDefault() ?? "";
        }

        public void ClearRefinerFilters()
        {
            foreach (var refiner in Refiners)
                refiner.SelectedFilters?.Clear();
        }
    }
}
