namespace RallaVik.DMF.ServiceTypes.Rest.Search {

    /// <summary>
    /// The ranked rows of a search and how many rows matched in all.
    /// </summary>
    public class RelevantResults : RestObject {
        public Table Table { get; set; }

        public int TotalRows { get; set; }
    }
}
