/*
 * Carries a user field value; its lower-case id and title back the base class's Id and Title
 * overrides, while the other properties are plain data.
 */
namespace RallaVik.DMF.ServiceTypes.Rest.Rldas
{
    public class UserValue : ItemLookupValue
    {
        public string department { get; set; }

        public string email { get; set; }

        public string jobTitle { get; set; }

        public int id { get; set; }

        public string picture { get; set; }

        public string sip { get; set; }

        public string title { get; set; }

        protected override int Id => id;

        protected override string Title => title;

    }
}
