/*
 * One named refiner together with its entries.
 */
namespace RallaVik.DMF.ServiceTypes.Rest.Search {
    
    public class Refiner {
        public Entries Entries { get; set; }

        public string Name { get; set; }
    }
}
