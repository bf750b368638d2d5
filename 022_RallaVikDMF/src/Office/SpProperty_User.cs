/*
 * Writes person fields. The XML gets one UserInfo element for each selected person, holding the
 * display name and id. The custom property gets either a single id or a list of "id;#name" pairs,
 * depending on the field's Mult property. UserUtility also calls GetDisplayValue to refresh
 * DisplayValue once ids have been resolved.
 */
using DMFUtilities;
using rallavik.office.utilities;
using RallaVik.SharePoint.Types;
using Microsoft.Office.Core;
using XmlConvert = System.Xml.XmlConvert;

namespace RallaVik.DMF.Office
{
    class SpProperty_User : SpProperty
    {
        internal SpProperty_User(FieldValue fieldValue, bool isXmlFileFormat)
            : base(fieldValue, isXmlFileFormat)
        {
            
        }

        internal override string Xml
        {
            get
            {
                var user = string.Empty;

                // When nobody is selected, an empty string is returned, so ApplyXmlProperty adds
                // nothing for this field.
                if (fieldValue.SelectedPeople.Count > 0)
                {
                    foreach (miveRenPersonOrGroup person in fieldValue.SelectedPeople)
                    {
                        user += string.Format("<UserInfo><DisplayName>{0}</DisplayName>" +
                        "<AccountId {2}>{1}</AccountId><AccountType/></UserInfo>",
                            StringUtils.EscapeToXmlSafe(GetName(person)), person.Id, string.Empty);
                    }

                    if (string.IsNullOrEmpty(user))
                    {
                        user = string.Format("<UserInfo><DisplayName>{0}</DisplayName>" +
                            "<AccountId {2}>{1}</AccountId><AccountType/></UserInfo>",
                            string.Empty, string.Empty, GetNil());
                    }

                    return string.Format("<{0} xmlns='{1}'>{2}</{0}>",
                                         fieldValue.Field.InternalName, 
                                         SourceID,
                                         user);
                }
                return string.Empty;
            }
        }

        internal override void SetCustomDocumentProperty(DocumentProperties props)
        {
            string value = GetDisplayValue(fieldValue);

            props.TrySetPropertyValue(XmlConvert.DecodeName(fieldValue.Field.InternalName), value);
        }

        /// <summary>
        /// A field counts as single-user when it has no "Mult" key or when Mult equals FALSE
        /// ignoring case; it then gets the first person's id, such as "7". Otherwise the value is
        /// built as pairs and the trailing separators are trimmed. For people (7, A) and (9, B),
        /// "7;#A;#9;#B;#" becomes "7;#A;#9;#B;" after TrimEnd('#') and "7;#A;#9;#B" after
        /// TrimEnd(';').
        /// </summary>
        internal static string GetDisplayValue(FieldValue fieldValue)
        {
            string value = string.Empty;
            if (!fieldValue.Field.Properties.ContainsKey("Mult") ||
                (fieldValue.Field.Properties.ContainsKey("Mult") &&
                 fieldValue.Field.Properties["Mult"].Equals("FALSE",
                                                            System.
                                                                StringComparison.
                                                                InvariantCultureIgnoreCase)))
            {
                if (fieldValue.SelectedPeople.Count > 0)
                    value = System.Convert.ToString(fieldValue.SelectedPeople[0].Id);
            }
            else
            {
                foreach (miveRenPersonOrGroup person in fieldValue.SelectedPeople)
                {
                    value += string.Format(@"{0};#{1};#", person.Id, GetName(person));
                }
            }

            return value.TrimEnd('#').TrimEnd(';');
        }

        /// <summary>
        /// Falls back to LoginName when DisplayName is null or empty.
        /// </summary>
        private static string GetName(miveRenPersonOrGroup user)
        {
            var name = user.DisplayName;
            if (string.IsNullOrEmpty(name))
                name = user.LoginName;
            return name;
        }
    }
}
