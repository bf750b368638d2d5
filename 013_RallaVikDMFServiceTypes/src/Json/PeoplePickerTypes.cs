/*
 * Property bags for people-picker lookup results: CsomPeoplePickerUserResult carries one entry,
 * resolved or not, and its EntityData holds the nested user details. Every member is a plain
 * settable property, filled by whoever builds or binds the object.
 */
using System;

// ReSharper disable once CheckNamespace
namespace RallaVik.DMF.ServiceTypes.Json
{
    public class CsomPeoplePickerUserResult
    {
        public String Key { get; set; }
        public String DisplayText { get; set; }
        public Boolean IsResolved { get; set; }
        public String Description { get; set; }
        public String EntityType { get; set; }
        public CsomPeoplePickerUserEntityData EntityData { get; set; }
        public Object[] MultipleMatches { get; set; }
        public String ProviderName { get; set; }
        public String ProviderDisplayName { get; set; }
    }

    public class CsomPeoplePickerUserEntityData
    {
        /// <summary>
        /// Kept as a string, not a bool, so any text value binds as it stands.
        /// </summary>
        public String IsAltSecIdPresent { get; set; }
        public String Title { get; set; }
        public String Email { get; set; }
        public String MobilePhone { get; set; }
        public String ObjectId { get; set; }
        public String Department { get; set; }
    }
}
