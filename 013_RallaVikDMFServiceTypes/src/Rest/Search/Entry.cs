/*
 * One refiner entry: its name, value, token and count, all kept as strings.
 */
namespace RallaVik.DMF.ServiceTypes.Rest.Search {
    
    public class Entry {
        public string RefinementCount { get; set; }

        public string RefinementName { get; set; }

        public string RefinementToken { get; set; }

        public string RefinementValue { get; set; }
    }
}
