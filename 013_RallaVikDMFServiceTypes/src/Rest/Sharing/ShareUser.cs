namespace RallaVik.DMF.ServiceTypes.Rest.Sharing
{
    /// <summary>
    /// One member of a sharing link.
    /// </summary>
    public class ShareUser : RestObject
    {
        public string name { get; set; }
        public string email { get; set; }
    }
}
